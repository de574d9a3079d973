' The database jobs, through DBLayer and Content as a caller uses them, against the stand-in SQL
' Server. Each test keeps to its own supplier ID, so the tests share one database.
<Collection("Database")>
Public Class DatabaseTests
	Implements IDisposable
	''' <summary>
	''' xUnit builds a new instance for each test, so each test gets its own DBLayer, released in
	''' Dispose. The Database collection keeps these tests from running at the same time as each
	''' other.
	''' </summary>
	Private objDB As New DBLayer()

	Public Sub Dispose() Implements IDisposable.Dispose
		objDB.Dispose()
	End Sub

	''' <summary>
	''' A Content of string fields given as name, value, name, value ...
	''' </summary>
	Private Shared Function NewContent(ByVal strSupplier As String, ByVal strTable As String, ByVal strKeyField As String, _
			ByVal strKey As String, ByVal ParamArray strPairs() As String) As Content
		' Strings are read two at a time. An odd last name is dropped by the integer division, so
		' five strings give two fields, and no pairs give empty arrays.
		Dim intCount As Integer = strPairs.Length \ 2
		Dim objNames(intCount - 1) As Object, objValues(intCount - 1) As Object, objStrings(intCount - 1) As Object
		Dim i As Integer
		For i = 0 To intCount - 1
			objNames(i) = strPairs(2 * i)
			objValues(i) = strPairs(2 * i + 1)
			objStrings(i) = True
		Next
		NewContent = New Content()
		NewContent.CreateContentObject(strSupplier, strTable, strKeyField, strKey, objNames, objValues, objStrings, Nothing)
	End Function

	''' <summary>
	''' Fails the test, with the collected ADO errors as its message, when the query cannot run.
	''' Only the first table's rows are returned.
	''' </summary>
	Private Function Rows(ByVal strSQL As String) As DataRowCollection
		Dim objSet As New DataSet()
		Assert.True(objDB.CreateDataSet(strSQL, objSet), objDB.ADOErrors)
		Return objSet.Tables(0).Rows
	End Function

	<Fact>
	Public Sub UpdateTable_InsertsThenUpdatesTheSameKey()
		Dim objRows As DataRowCollection
		Dim objFirst As Content = NewContent("UPD", "TestItem", "Code", "A1", "Code", "A1", "Name", "first")
		Assert.True(objDB.UpdateTable(objFirst))
		' Backdating LastUpdated lets the next save show that an update stamps it again.
		Assert.True(objDB.ExecuteQuery("UPDATE TestItem SET LastUpdated = '20000101000000' WHERE SupplierID = 'UPD'"))

		Assert.True(objDB.UpdateTable(NewContent("UPD", "TestItem", "Code", "A1", "Code", "A1", "Name", "second")))
		objRows = Rows("SELECT GUID, LastUpdated, Name FROM TestItem WHERE SupplierID = 'UPD'")
		Assert.Equal(1, objRows.Count)
		Assert.Equal("second", objRows(0)("Name"))
		' The update keeps the GUID made for the first record, so the row is found by Code and
		' changed in place rather than replaced.
		Assert.Equal(objFirst("GUID").FieldValue, objRows(0)("GUID"))
		Assert.NotEqual("20000101000000", objRows(0)("LastUpdated"))
	End Sub

	<Fact>
	Public Sub UpdateTable_GivesEachNewProductAnOidAndKeepsItOnUpdate()
		Dim objRows As DataRowCollection
		Assert.True(objDB.UpdateTable(NewContent("PRD", "PRODUCT", "GUID", "G-P1")))
		Assert.True(objDB.UpdateTable(NewContent("PRD", "PRODUCT", "GUID", "G-P2")))
		' Saving G-P1 a second time is an update. Only two products exist, and G-P1 keeps the OID
		' it got on insert.
		Assert.True(objDB.UpdateTable(NewContent("PRD", "PRODUCT", "GUID", "G-P1")))

		objRows = Rows("SELECT PRODUCT.GUID, OID, ID, SERVER_OID, ProductOID FROM PRODUCT " & _
			"JOIN ProductOIDs ON ProductGUID = PRODUCT.GUID WHERE SupplierID = 'PRD' ORDER BY PRODUCT.GUID")
		Assert.Equal(2, objRows.Count)
		Assert.NotEqual(objRows(0)("OID"), objRows(1)("OID"))
		For Each objRow As DataRow In objRows
			Assert.Equal(objRow("ProductOID"), objRow("OID"))
			Assert.Equal(objRow("ProductOID"), objRow("SERVER_OID"))
			Assert.Equal(objRow("ProductOID").ToString(), objRow("ID"))
		Next
	End Sub

	<Fact>
	Public Sub UpdateTable_FindsProductAnnexByProdGuidAndCompoundKeysByEveryPart()
		Dim objRows As DataRowCollection
		' Both records share ProdGUID PG1, and PRODUCTANNEX rows are found by ProdGUID rather than
		' by the SKU key. The second save therefore updates the first row, leaving one.
		Assert.True(objDB.UpdateTable(NewContent("ANX", "PRODUCTANNEX", "SKU", "K1", "ProdGUID", "PG1", "SKU", "K1")))
		Assert.True(objDB.UpdateTable(NewContent("ANX", "PRODUCTANNEX", "SKU", "K2", "ProdGUID", "PG1", "SKU", "K2")))
		Assert.Equal(1, Rows("SELECT GUID FROM PRODUCTANNEX WHERE SupplierID = 'ANX'").Count)

		' A Code+Part key with value X+1 is split on + and matched part by part. X+2 is a second
		' row, and saving X+2 again only changes its Name.
		Assert.True(objDB.UpdateTable(NewContent("CMP", "TestItem", "Code+Part", "X+1", "Code", "X", "Part", "1", "Name", "one")))
		Assert.True(objDB.UpdateTable(NewContent("CMP", "TestItem", "Code+Part", "X+2", "Code", "X", "Part", "2", "Name", "two")))
		Assert.True(objDB.UpdateTable(NewContent("CMP", "TestItem", "Code+Part", "X+2", "Code", "X", "Part", "2", "Name", "TWO")))
		objRows = Rows("SELECT Name FROM TestItem WHERE SupplierID = 'CMP' ORDER BY Part")
		Assert.Equal(2, objRows.Count)
		Assert.Equal("one", objRows(0)("Name"))
		Assert.Equal("TWO", objRows(1)("Name"))
	End Sub

	<Fact>
	Public Sub UpdateTable_RefusesDuplicateKeysAndNoContent()
		Assert.True(objDB.ExecuteQuery("INSERT INTO TestItem (GUID, SupplierID, Code) VALUES ('d1', 'DUP', 'D')"))
		Assert.True(objDB.ExecuteQuery("INSERT INTO TestItem (GUID, SupplierID, Code) VALUES ('d2', 'DUP', 'D')"))
		' Two rows already share the key Code D, so the save is refused and nothing is written.
		' The Name check below confirms this.
		Assert.False(objDB.UpdateTable(NewContent("DUP", "TestItem", "Code", "D", "Code", "D", "Name", "x")))
		Assert.Contains("Key Value is not Unique", objDB.ADOUserErrors)
		Assert.Equal(0, Rows("SELECT GUID FROM TestItem WHERE SupplierID = 'DUP' AND Name IS NOT NULL").Count)

		Assert.False(objDB.UpdateTable(Nothing))
		Assert.Contains("No Content Object provided", objDB.ADOUserErrors)
	End Sub

	<Fact>
	Public Sub RecordExists_MatchesSingleAndCompoundKeysOfTheSupplier()
		Assert.True(objDB.ExecuteQuery("INSERT INTO TestItem (GUID, SupplierID, Code, Part) VALUES ('r1', 'REC', 'R1', 'a')"))
		Assert.True(objDB.ExecuteQuery("INSERT INTO TestItem (GUID, SupplierID, Code, Part) VALUES ('r2', 'REC', 'R1', 'c')"))

		' A key belongs to one supplier: R1 under OTHER is not found. With Code+Part, both parts
		' must match, while Code alone counts both R1 rows, giving 2.
		Assert.True(objDB.RecordExists("TestItem", "Code", "R1", "REC"))
		Assert.False(objDB.RecordExists("TestItem", "Code", "R1", "OTHER"))
		Assert.True(objDB.RecordExists("TestItem", "Code+Part", "R1+a", "REC"))
		Assert.False(objDB.RecordExists("TestItem", "Code+Part", "R1+b", "REC"))
		Assert.Equal(2, objDB.HowManyRecordsExist("TestItem", "Code", "R1", "REC"))
		Assert.Equal(1, objDB.HowManyRecordsExist("TestItem", "Code+Part", "R1+c", "REC"))
		Assert.Equal(0, objDB.HowManyRecordsExist("TestItem", "Code", "R9", "REC"))
	End Sub

	<Fact>
	Public Sub CheckForUser_ChecksThePasswordOverTheDefaultConnection()
		' Under supplier OPEN, ann's right password passes. A wrong password, or a supplier with
		' no user settings such as NOSUPPLIER, is refused.
		Assert.True(objDB.CheckForUser("ann", "pw", "OPEN"))
		Assert.False(objDB.CheckForUser("ann", "wrong", "OPEN"))
		Assert.False(objDB.CheckForUser("ann", "pw", "NOSUPPLIER"))
		' The local user check follows the library's own settings, here a server that isn't there.
		objDB.DataSource = "localhost,1;Connect Timeout=1"
		' A failed connection gives False rather than letting the SqlException through.
		Assert.False(objDB.CheckForUser("ann", "pw", "OPEN"))
	End Sub

	<Fact>
	Public Sub CheckForUser_AppliesSupplierActiveAndAdminRules()
		' OPEN checks neither supplier nor active flag; STRICT checks both and names its own admin value.
		Assert.True(objDB.CheckForUser("bob", "pw", "OPEN"))
		Assert.True(objDB.CheckForUser("cat", "pw", "OPEN"))
		' bob and cat pass under OPEN but not STRICT, so each fails a supplier or active check
		' that only STRICT turns on.
		Assert.False(objDB.CheckForUser("bob", "pw", "STRICT"))
		Assert.False(objDB.CheckForUser("cat", "pw", "STRICT"))
		' The last argument asks for admins only. ann is an admin under STRICT's own admin value,
		' and under OPEN the config value makes dan the admin instead.
		Assert.True(objDB.CheckForUser("ann", "pw", "STRICT", True))
		Assert.False(objDB.CheckForUser("dan", "pw", "STRICT", True))
		' Without AuthAdminValue the config file's AdminValue applies.
		Assert.True(objDB.CheckForUser("dan", "pw", "OPEN", True))
		Assert.False(objDB.CheckForUser("ann", "pw", "OPEN", True))
	End Sub

	<Fact>
	Public Sub CheckForUser_UsesTheAuthColumnsAndRefusesOnAFailedQuery()
		' CUSTOM names its own user and password columns, where eve's password is pw2. BROKEN's
		' settings make the query fail, and a failed query gives False.
		Assert.True(objDB.CheckForUser("eve", "pw2", "CUSTOM", True))
		Assert.False(objDB.CheckForUser("eve", "pw", "CUSTOM"))
		Assert.False(objDB.CheckForUser("ann", "pw", "BROKEN"))
	End Sub

	<Fact>
	Public Sub LockTable_LocksForOneHolderOnly()
		Dim strUser As String = "bob", strInstall As String = "i2", datTime As Date
		Assert.True(objDB.LockTable("LCK", True, "ann", "i1", datTime))
		Assert.True(objDB.ServerLockedByUser("ann", "i1", "LCK"))

		' While ann\i1 holds LCK, bob's lock fails, and the ByRef arguments are overwritten with
		' the holder, the install and the time the lock was taken.
		Assert.False(objDB.LockTable("LCK", True, strUser, strInstall, datTime))
		Assert.Equal("ann", strUser)
		Assert.Equal("i1", strInstall)
		Assert.InRange(datTime, Now.AddMinutes(-1), Now.AddMinutes(1))
		Assert.Contains("already locked by ann\i1", objDB.ADOUserErrors)
		Assert.False(objDB.ServerLockedByUser("bob", "i2", "LCK"))
		' Only the holder may unlock, so bob's unlock is refused.
		Assert.False(objDB.LockTable("LCK", False, "bob", "i2", datTime))

		Assert.True(objDB.LockTable("LCK", False, "ann", "i1", datTime))
		Assert.False(objDB.ServerLockedByUser("ann", "i1", "LCK"))
		' Unlocking a supplier that is not locked still gives True, so an unlock can safely be
		' repeated.
		Assert.True(objDB.LockTable("LCK", False, "ann", "i1", datTime))
	End Sub

	<Fact>
	Public Sub Logging_StampsDataLogAndFiltersTheDailyFile()
		Dim objRows As DataRowCollection
		Dim strLog As String
		' The log variables are set through a Shared method, so they stamp every DataLog row
		' written afterwards. The Nothing date is fine because the lock succeeds and nothing is
		' written back.
		DBLayer.SetDBLogVars("LOG", "logger", "inst-9")
		Assert.True(objDB.LockTable("LOG", True, "logger", "inst-9", Nothing))
		Assert.True(objDB.LockTable("LOG", False, "logger", "inst-9", Nothing))

		objRows = Rows("SELECT Message, UserID, InstallID, EntryType FROM DataLog WHERE SupplierID = 'LOG'")
		Assert.Equal(2, objRows.Count)
		Assert.Equal("Database Locked", objRows(0)("Message"))
		Assert.Equal("Database UnLocked", objRows(1)("Message"))
		For Each objRow As DataRow In objRows
			Assert.Equal("logger", objRow("UserID"))
			Assert.Equal("inst-9", objRow("InstallID"))
			Assert.Equal("Lock", objRow("EntryType"))
		Next

		' LogLevel 0 in App.config: low-level entries are written, medium-level ones are not.
		strLog = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs", "LiveServer" & Format(Now, "yyyyMMdd") & ".log"))
		Assert.Contains("LOG\logger - Database Locked", strLog)
		Assert.DoesNotContain("Dataset Request", strLog)
	End Sub

	<Fact>
	Public Sub Transactions_RollBackOrCommitAndErrorsEmptyWhenRead()
		Dim objRows As DataRowCollection
		' A failed first connection is made anew on the next call.
		Dim strSource As String = objDB.DataSource
		objDB.DataSource = "localhost,1;Connect Timeout=1"
		' Port 1 with a one-second timeout makes the connection fail quickly. ExecuteQuery lets
		' this SqlException through, whereas a failed query gives False. The next call connects
		' again with the restored DataSource.
		Assert.ThrowsAny(Of SqlClient.SqlException)(Function() objDB.ExecuteQuery("SELECT 1"))
		objDB.DataSource = strSource
		objDB.StartTransaction()
		Assert.True(objDB.ExecuteQuery("INSERT INTO TestItem (GUID, SupplierID) VALUES ('t1', 'TRX')"))
		' Inside the transaction, the uncommitted row is already visible on the same connection.
		Assert.Equal(1, Rows("SELECT GUID FROM TestItem WHERE SupplierID = 'TRX'").Count)
		objDB.RollbackTransaction()
		objDB.StartTransaction()
		Assert.True(objDB.ExecuteQuery("INSERT INTO TestItem (GUID, SupplierID) VALUES ('t2', 'TRX')"))
		objDB.CommitTransaction()
		objRows = Rows("SELECT GUID FROM TestItem WHERE SupplierID = 'TRX'")
		' Only t2 remains, because the rollback removed t1.
		Assert.Equal(1, objRows.Count)
		Assert.Equal("t2", objRows(0)("GUID"))

		Assert.False(objDB.ExecuteQuery("INSERT INTO NoSuchTable VALUES (1)"))
		Assert.False(objDB.CreateDataSet("SELECT * FROM NoSuchTable", New DataSet()))
		' Both failures add to ADOErrors. Reading ADOErrors returns both messages and clears them,
		' so the second read is empty.
		Dim strErrors As String = objDB.ADOErrors
		Assert.Contains("Failed to Execute Query (", strErrors)
		Assert.Contains("Failed to create Dataset (", strErrors)
		Assert.Equal("", objDB.ADOErrors)
	End Sub

	<Fact>
	Public Sub CreateContentObject_FillsAFieldFromTheParentRow()
		Dim objRelation As New TableRelation()
		Dim objContent As New Content()
		' The parent PRODUCT row whose GUID equals the record's ProdGUID supplies its ID, which
		' fills the record's SKU field.
		Assert.True(objDB.ExecuteQuery("INSERT INTO PRODUCT (GUID, SupplierID, ID) VALUES ('P-REL', 'REL', 'SKU-9')"))
		objRelation.Table = "PRODUCTANNEX"
		objRelation.ForeignTable = "PRODUCT"
		objRelation.Key = "ProdGUID"
		objRelation.ForeignKey = "GUID"
		objRelation.ForeignField = "ID"
		objRelation.FieldToFill = "SKU"

		objContent.CreateContentObject("REL", "PRODUCTANNEX", "ProdGUID", "P-REL", New Object() {"ProdGUID"}, New Object() {"P-REL"}, New Object() {True}, objRelation)
		Assert.Equal("SKU-9", objContent("SKU").FieldValue)
		' A missing parent row throws with a message containing "does not exist". An unknown
		' foreign table also throws, as the next assertion shows.
		Assert.Contains("does not exist", Assert.ThrowsAny(Of Exception)(Function() New Content().CreateContentObject("REL", "PRODUCTANNEX", "ProdGUID", "P-NONE", _
			New Object() {"ProdGUID"}, New Object() {"P-NONE"}, New Object() {True}, objRelation)).Message)
		objRelation.ForeignTable = "NoSuchTable"
		Assert.ThrowsAny(Of Exception)(Function() New Content().CreateContentObject("REL", "PRODUCTANNEX", "ProdGUID", "P-REL", _
			New Object() {"ProdGUID"}, New Object() {"P-REL"}, New Object() {True}, objRelation))
	End Sub

End Class
