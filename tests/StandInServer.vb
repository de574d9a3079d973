' Starts the stand-in SQL Server (stubs/SqlServerStandIn) on localhost, port 1433, where App.config
' points the library, with a fresh database made from db/schema.sql and seed.sql; stops it at the end.
Public Class StandInServer
	Implements IDisposable
	Private objProcess As Process
	Private strDatabase As String = Path.Combine(Path.GetTempPath(), "livedblayer-tests-" & Guid.NewGuid().ToString("N") & ".db")

	Public Sub New()
		Dim strBase As String = AppDomain.CurrentDomain.BaseDirectory
		Dim objStart As New ProcessStartInfo("mono", String.Format("""{0}"" 1433 ""{1}"" ""{2}"" ""{3}""", _
			Path.Combine(strBase, "SqlServerStandIn.exe"), strDatabase, Path.Combine(strBase, "schema.sql"), Path.Combine(strBase, "seed.sql")))
		objStart.UseShellExecute = False
		objStart.RedirectStandardOutput = True
		objProcess = Process.Start(objStart)
		' The stand-in prints one line once it listens.
		objProcess.StandardOutput.ReadLine()
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		objProcess.Kill()
		objProcess.WaitForExit()
		File.Delete(strDatabase)
	End Sub
End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
	Implements ICollectionFixture(Of StandInServer)
End Class
