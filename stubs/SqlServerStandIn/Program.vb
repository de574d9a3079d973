' A stand-in for Microsoft SQL Server, for this project's runs only: SQL Server can't run on these
' machines. It speaks TDS 7.4 to System.Data.SqlClient on 127.0.0.1 and executes every statement it
' receives on SQLite (Mono.Data.Sqlite), one SQLite connection per client on one database file.
' Start: mono SqlServerStandIn.exe <port> <database file> [<sql file> ...]
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Module Program
	Private strDatabase As String

	Sub Main(ByVal args() As String)
		Dim objListener As TcpListener
		Dim objSession As TdsSession
		Dim i As Integer

		strDatabase = args(1)
		Using objConnection As SqliteConnection = OpenDatabase()
			For i = 2 To args.Length - 1
				Using objCommand As New SqliteCommand(ToSqlite(File.ReadAllText(args(i))), objConnection)
					objCommand.ExecuteNonQuery()
				End Using
			Next
		End Using

		objListener = New TcpListener(IPAddress.Loopback, CInt(args(0)))
		objListener.Start()
		Console.WriteLine("Listening on 127.0.0.1:" & args(0))
		Do
			objSession = New TdsSession(objListener.AcceptTcpClient(), OpenDatabase())
			With New Thread(AddressOf objSession.Run)
				.IsBackground = True
				.Start()
			End With
		Loop
	End Sub

	Public Function OpenDatabase() As SqliteConnection
		OpenDatabase = New SqliteConnection("Data Source=" & strDatabase & ";Version=3")
		OpenDatabase.Open()
	End Function

	''' <summary>
	''' SQLite numbers the rows of an INTEGER PRIMARY KEY only, so T-SQL identity columns become one.
	''' </summary>
	Public Function ToSqlite(ByVal strSQL As String) As String
		Return Regex.Replace(strSQL, "\bINT\s+IDENTITY\s*\(\s*1\s*,\s*1\s*\)\s+PRIMARY\s+KEY", "INTEGER PRIMARY KEY", RegexOptions.IgnoreCase)
	End Function
End Module
