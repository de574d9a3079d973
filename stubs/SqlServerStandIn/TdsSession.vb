' Part of the stand-in for SQL Server (see Program.vb): one client connection, spoken in TDS 7.4.
Imports System.Globalization
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Public Class TdsSession
	Private Shared ReadOnly bytCollation() As Byte = {9, 4, &HD0, 0, &H34}
	Private objClient As TcpClient
	Private objStream As NetworkStream
	Private objDatabase As SqliteConnection
	Private lngTransaction As Long

	Public Sub New(ByVal objTcpClient As TcpClient, ByVal objConnection As SqliteConnection)
		objClient = objTcpClient
		objStream = objTcpClient.GetStream()
		objDatabase = objConnection
	End Sub

	Public Sub Run()
		Dim bytType As Byte
		Dim bytData() As Byte
		Dim objReply As MemoryStream
		Dim w As BinaryWriter

		Try
			Do
				bytData = ReadMessage(bytType)
				If bytData Is Nothing Then Exit Do
				objReply = New MemoryStream()
				w = New BinaryWriter(objReply)
				Select Case bytType
					Case &H12
						' PRELOGIN: version, no encryption, instance matched, no MARS.
						w.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, _
							15, 0, 7, &HD0, 0, 0, 2, 0, 0})
					Case &H10
						LoginReply(w, bytData)
					Case &H1
						Execute(w, Encoding.Unicode.GetString(bytData, HeadersLength(bytData), bytData.Length - HeadersLength(bytData)), _
							New List(Of SqliteParameter), &HFD, False)
					Case &H3
						RpcReply(w, bytData)
					Case &HE
						TransactionReply(w, bytData)
				End Select
				Send(objReply.ToArray())
			Loop
		Catch objErr As Exception
			' The client went away, or sent what the stand-in does not take: this session ends.
		Finally
			objDatabase.Dispose()
			objClient.Close()
		End Try
	End Sub

#Region " Requests "

	''' <summary>
	''' Any login is accepted: only the database name is read from the login packet, and no user or
	''' password is checked. SQL Server, by contrast, refuses a login whose credentials don't match.
	''' </summary>
	Private Sub LoginReply(ByVal w As BinaryWriter, ByVal bytLogin() As Byte)
		Dim strCatalog As String
		strCatalog = Encoding.Unicode.GetString(bytLogin, BitConverter.ToUInt16(bytLogin, 68), BitConverter.ToUInt16(bytLogin, 70) * 2)
		WriteToken(w, &HE3, Concat(New Byte() {1}, BVarChar(strCatalog), New Byte() {0}))
		WriteToken(w, &HE3, Concat(New Byte() {7, 5}, bytCollation, New Byte() {0}))
		WriteToken(w, &HAD, Concat(New Byte() {1, &H74, 0, 0, 4}, BVarChar("SqlServerStandIn"), New Byte() {1, 0, 0, 0}))
		WriteDone(w, &HFD, 0, 0)
	End Sub

	''' <summary>
	''' sp_executesql: the statement, its declarations, then the named NVARCHAR parameters.
	''' </summary>
	Private Sub RpcReply(ByVal w As BinaryWriter, ByVal bytData() As Byte)
		' The bytes between the headers and the first parameter are skipped unread. Every RPC
		' therefore runs as a statement plus parameters, whatever procedure it names. SQL Server
		' runs the procedure the request names.
		Dim intPos As Integer = HeadersLength(bytData) + 6
		Dim colParameters As New List(Of SqliteParameter)
		Dim strName As String
		Dim intLength As Integer
		Dim objValue As Object

		Do While intPos < bytData.Length
			strName = Encoding.Unicode.GetString(bytData, intPos + 1, bytData(intPos) * 2)
			intPos = intPos + 1 + bytData(intPos) * 2 + 1
			' Any parameter type other than NVARCHAR ends the whole request with an error. SQL
			' Server takes every parameter type.
			If bytData(intPos) <> &HE7 Then
				WriteError(w, "Unsupported parameter type " & bytData(intPos))
				WriteDone(w, &HFE, 2, 0)
				Exit Sub
			End If
			intLength = BitConverter.ToUInt16(bytData, intPos + 8)
			intPos = intPos + 10
			If intLength = &HFFFF Then
				objValue = DBNull.Value
			Else
				objValue = Encoding.Unicode.GetString(bytData, intPos, intLength)
				intPos = intPos + intLength
			End If
			colParameters.Add(New SqliteParameter(strName, objValue))
		Loop

		Execute(w, colParameters(0).Value, colParameters.GetRange(2, colParameters.Count - 2), &HFF, True)
		w.Write(CByte(&H79))
		w.Write(0)
		WriteDone(w, &HFE, 0, 0)
	End Sub

	Private Sub TransactionReply(ByVal w As BinaryWriter, ByVal bytData() As Byte)
		Try
			Select Case BitConverter.ToUInt16(bytData, HeadersLength(bytData))
				Case 5
					Scalar("BEGIN")
					lngTransaction = lngTransaction + 1
					WriteToken(w, &HE3, Concat(New Byte() {8, 8}, BitConverter.GetBytes(lngTransaction), New Byte() {0}))
				Case 7
					Scalar("COMMIT")
					WriteToken(w, &HE3, Concat(New Byte() {9, 0, 8}, BitConverter.GetBytes(lngTransaction)))
				Case 8
					Scalar("ROLLBACK")
					WriteToken(w, &HE3, Concat(New Byte() {10, 0, 8}, BitConverter.GetBytes(lngTransaction)))
			End Select
			WriteDone(w, &HFD, 0, 0)
		Catch objErr As SqliteException
			WriteError(w, objErr.Message)
			WriteDone(w, &HFD, 2, 0)
		End Try
	End Sub

	''' <summary>
	''' Runs the SQL on SQLite and writes each result set, then the row counts as SQL Server gives
	''' them: rows of a SELECT, rows changed by INSERT, UPDATE or DELETE, none for the rest.
	''' </summary>
	Private Sub Execute(ByVal w As BinaryWriter, ByVal strSQL As String, ByVal colParameters As List(Of SqliteParameter), _
			ByVal bytDone As Byte, ByVal boolMore As Boolean)
		Dim colCounts As New List(Of Long)
		Dim lngChanges As Long
		Dim i As Integer

		Try
			lngChanges = Scalar("SELECT total_changes()")
			Using objCommand As New SqliteCommand(ToSqlite(strSQL), objDatabase)
				objCommand.Parameters.AddRange(colParameters.ToArray())
				Using objReader As SqliteDataReader = objCommand.ExecuteReader()
					Do
						If objReader.FieldCount > 0 Then colCounts.Add(WriteResult(w, objReader))
					Loop While objReader.NextResult()
				End Using
			End Using
			' Only a batch that begins with INSERT, UPDATE or DELETE reports changed rows, and it
			' gives one total for the whole batch. SQL Server reports a count for each statement.
			If Regex.IsMatch(strSQL, "^\s*(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase) Then
				colCounts.Add(Scalar("SELECT total_changes()") - lngChanges)
			ElseIf colCounts.Count = 0 Then
				colCounts.Add(-1)
			End If
			For i = 0 To colCounts.Count - 1
				WriteDone(w, bytDone, IIf(colCounts(i) >= 0, &H10, 0) Or IIf(boolMore Or i < colCounts.Count - 1, 1, 0), Math.Max(colCounts(i), 0))
			Next
		Catch objErr As SqliteException
			WriteError(w, objErr.Message)
			WriteDone(w, bytDone, 2 Or IIf(boolMore, 1, 0), 0)
		End Try
	End Sub

	Private Function Scalar(ByVal strSQL As String) As Object
		Using objCommand As New SqliteCommand(strSQL, objDatabase)
			Return objCommand.ExecuteScalar()
		End Using
	End Function

#End Region

#Region " Results "

	''' <summary>
	''' Types come from the declared column types; an expression column takes the type of its first
	''' value. Returns the number of rows.
	''' </summary>
	Private Function WriteResult(ByVal w As BinaryWriter, ByVal objReader As SqliteDataReader) As Long
		Dim intColumns As Integer = objReader.FieldCount
		Dim strTypes(intColumns - 1) As String
		Dim colRows As New List(Of Object())
		Dim objRow() As Object
		Dim bytText() As Byte
		Dim i As Integer

		For i = 0 To intColumns - 1
			strTypes(i) = objReader.GetDataTypeName(i).ToUpper()
		Next
		Do While objReader.Read()
			ReDim objRow(intColumns - 1)
			For i = 0 To intColumns - 1
				objRow(i) = ReadValue(objReader, i)
			Next
			colRows.Add(objRow)
		Loop

		w.Write(CByte(&H81))
		w.Write(CUShort(intColumns))
		For i = 0 To intColumns - 1
			strTypes(i) = ColumnType(strTypes(i), colRows, i)
			w.Write(0)
			w.Write(CUShort(9))
			Select Case strTypes(i)
				Case "bit" : w.Write(New Byte() {&H68, 1})
				' Every integer column is sent as an 8-byte value written from CLng, whatever its
				' declared size. SQL Server keeps each column's own integer size.
				Case "int" : w.Write(New Byte() {&H26, 8})
				Case "float" : w.Write(New Byte() {&H6D, 8})
				Case Else
					w.Write(New Byte() {&HE7, &H40, &H1F})
					w.Write(bytCollation)
			End Select
			w.Write(BVarChar(objReader.GetName(i)))
		Next
		For Each objRow In colRows
			w.Write(CByte(&HD1))
			For i = 0 To intColumns - 1
				If IsDBNull(objRow(i)) Then
					If strTypes(i) = "text" Then w.Write(&HFFFFUS) Else w.Write(CByte(0))
				Else
					Select Case strTypes(i)
						Case "bit"
							w.Write(CByte(1))
							w.Write(CByte(IIf(CBool(objRow(i)), 1, 0)))
						Case "int"
							w.Write(CByte(8))
							w.Write(CLng(objRow(i)))
						Case "float"
							w.Write(CByte(8))
							w.Write(CDbl(objRow(i)))
						Case Else
							bytText = Encoding.Unicode.GetBytes(Convert.ToString(objRow(i), CultureInfo.InvariantCulture))
							w.Write(CUShort(bytText.Length))
							w.Write(bytText)
					End Select
				End If
			Next
		Next
		Return colRows.Count
	End Function

	''' <summary>
	''' The stored value; text in a column declared as a date stays the text that was stored.
	''' </summary>
	Private Shared Function ReadValue(ByVal objReader As SqliteDataReader, ByVal i As Integer) As Object
		Try
			Return objReader.GetValue(i)
		Catch objErr As FormatException
			Return objReader.GetString(i)
		End Try
	End Function

	Private Shared Function ColumnType(ByVal strDeclared As String, ByVal colRows As List(Of Object()), ByVal i As Integer) As String
		Dim objRow() As Object
		If strDeclared = "BIT" Then Return "bit"
		If strDeclared.Contains("INT") Then Return "int"
		If strDeclared = "REAL" Or strDeclared = "FLOAT" Or strDeclared = "DOUBLE" Then Return "float"
		If strDeclared = "" Then
			For Each objRow In colRows
				If TypeOf objRow(i) Is Long Then Return "int"
				If TypeOf objRow(i) Is Double Then Return "float"
				If Not IsDBNull(objRow(i)) Then Exit For
			Next
		End If
		' DATETIME and any other type not matched above go out as text. SQL Server sends date
		' columns as dates.
		Return "text"
	End Function

#End Region

#Region " Wire "

	''' <summary>
	''' Reads the packets of one message; Nothing when the client closed the connection.
	''' </summary>
	Private Function ReadMessage(ByRef bytType As Byte) As Byte()
		Dim objMessage As New MemoryStream()
		Dim bytHeader(7) As Byte
		Dim bytBody() As Byte
		Do
			If Not ReadFully(bytHeader) Then Return Nothing
			bytType = bytHeader(0)
			ReDim bytBody(bytHeader(2) * 256 + bytHeader(3) - 9)
			If Not ReadFully(bytBody) Then Return Nothing
			objMessage.Write(bytBody, 0, bytBody.Length)
		Loop Until (bytHeader(1) And 1) = 1
		Return objMessage.ToArray()
	End Function

	Private Function ReadFully(ByVal bytBuffer() As Byte) As Boolean
		Dim intDone As Integer
		Dim intRead As Integer
		Do While intDone < bytBuffer.Length
			intRead = objStream.Read(bytBuffer, intDone, bytBuffer.Length - intDone)
			If intRead = 0 Then Return False
			intDone = intDone + intRead
		Loop
		Return True
	End Function

	''' <summary>
	''' Sends a reply in packets of at most 4096 bytes.
	''' </summary>
	Private Sub Send(ByVal bytData() As Byte)
		Dim intOffset As Integer
		Dim intSize As Integer
		Dim intPacket As Integer = 1
		Do
			intSize = Math.Min(4088, bytData.Length - intOffset)
			objStream.Write(New Byte() {4, IIf(intOffset + intSize = bytData.Length, 1, 0), (intSize + 8) \ 256, (intSize + 8) Mod 256, _
				0, 0, intPacket Mod 256, 0}, 0, 8)
			objStream.Write(bytData, intOffset, intSize)
			intOffset = intOffset + intSize
			intPacket = intPacket + 1
		Loop While intOffset < bytData.Length
	End Sub

	''' <summary>
	''' The length of the ALL_HEADERS block that begins batch, RPC and transaction requests.
	''' </summary>
	Private Shared Function HeadersLength(ByVal bytData() As Byte) As Integer
		Return BitConverter.ToInt32(bytData, 0)
	End Function

	Private Shared Sub WriteToken(ByVal w As BinaryWriter, ByVal bytToken As Byte, ByVal bytBody() As Byte)
		w.Write(bytToken)
		w.Write(CUShort(bytBody.Length))
		w.Write(bytBody)
	End Sub

	Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal bytToken As Byte, ByVal intStatus As Integer, ByVal lngCount As Long)
		w.Write(bytToken)
		w.Write(CUShort(intStatus))
		w.Write(CUShort(0))
		w.Write(lngCount)
	End Sub

	Private Shared Sub WriteError(ByVal w As BinaryWriter, ByVal strMessage As String)
		WriteToken(w, &HAA, Concat(BitConverter.GetBytes(50000), New Byte() {1, 16}, BitConverter.GetBytes(CUShort(strMessage.Length)), _
			Encoding.Unicode.GetBytes(strMessage), BVarChar("SqlServerStandIn"), New Byte() {0}, BitConverter.GetBytes(1)))
	End Sub

	Private Shared Function BVarChar(ByVal strValue As String) As Byte()
		Return Concat(New Byte() {strValue.Length}, Encoding.Unicode.GetBytes(strValue))
	End Function

	Private Shared Function Concat(ByVal ParamArray bytParts()() As Byte) As Byte()
		Dim objAll As New MemoryStream()
		Dim bytPart() As Byte
		For Each bytPart In bytParts
			objAll.Write(bytPart, 0, bytPart.Length)
		Next
		Return objAll.ToArray()
	End Function

#End Region

End Class
