' A caller of LiveDBLayer: checks a user, locks the supplier, saves one product and unlocks.
Module Program
	''' <summary>
	''' Sets the supplier, user and install that later log entries carry, so it has to come before
	''' LockTable, whose lock and unlock are written to the log.
	''' </summary>
	Sub Main(ByVal args() As String)
		Dim objDB As New DBLayer()
		Dim objProduct As New Content()
		Dim objCommand As SqlClient.SqlCommand
		Dim strInstall As String = "example"
		Dim datLocked As Date

		If args.Length < 4 Then
			Console.WriteLine("Usage: Example.exe <supplier> <user> <password> <product GUID>")
			Return
		End If
		DBLayer.SetDBLogVars(args(0), args(1), strInstall)
		Console.WriteLine("User check: " & objDB.CheckForUser(args(1), args(2), args(0)))
		' The user is the lock holder. If the lock is refused, the run ends before anything is
		' saved, and the unlock at the end is reached only after a lock that succeeded.
		If Not objDB.LockTable(args(0), True, args(1), strInstall, datLocked) Then
			Console.WriteLine("Lock refused: " & objDB.ADOUserErrors)
			Return
		End If

		' Empty name, value and string arrays give a record with only the fields
		' CreateContentObject adds itself. For PRODUCT with a GUID key, those are empty OID and
		' SERVER_OID fields and no separate GUID field.
		objProduct.CreateContentObject(args(0), "PRODUCT", "GUID", args(3), New Object() {}, New Object() {}, New Object() {}, Nothing)
		If objDB.HowManyRecordsExist("PRODUCT", "GUID", args(3), args(0)) = 0 Then
			Console.WriteLine("Inserting product " & args(3))
		Else
			Console.WriteLine("Updating product " & args(3))
		End If
		If objDB.UpdateTable(objProduct) Then
			' The OID is read back because UpdateTable assigns a new product's OID itself.
			objCommand = New SqlClient.SqlCommand("SELECT OID FROM PRODUCT WHERE GUID = @GUID AND SupplierID = @SupplierID", objDB.Connection)
			objCommand.Parameters.AddWithValue("@GUID", args(3))
			objCommand.Parameters.AddWithValue("@SupplierID", args(0))
			Console.WriteLine("Product OID: " & objCommand.ExecuteScalar())
		Else
			Console.WriteLine("Save failed: " & objDB.ADOUserErrors)
		End If
		Console.WriteLine("Record exists: " & objDB.RecordExists("PRODUCT", "GUID", args(3), args(0)))

		If Not objDB.LockTable(args(0), False, args(1), strInstall, datLocked) Then
			Console.WriteLine("Unlock refused: " & objDB.ADOUserErrors)
		End If
		objDB.Dispose()
	End Sub
End Module
