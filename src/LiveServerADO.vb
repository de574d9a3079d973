Imports System.Data.SqlClient
''' <summary>
''' Keeps one connection, opened on first use, and at most one open transaction. Queries run by
''' ExecuteQuery and CreateDataSet join that transaction while it is open.
''' </summary>
Public Class LiveServerADO
	Inherits ADOBase
	Implements IDisposable
	Private objConnection As SqlConnection
	Private objTransaction As SqlTransaction

	Public ReadOnly Property Connection() As SqlConnection
		Get
			Connection = objConnection
		End Get
	End Property

#Region " IDisposable Support "
	' Track whether Dispose has been called.
	Private disposed As Boolean


	Public Overloads Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) below.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub


	' Dispose(ByVal disposing As Boolean) executes in two distinct scenarios.
	' If disposing equals true, the method has been called directly or indirectly by a user's code. Managed and unmanaged resources can be disposed.
	' If disposing equals false, the method has been called by the runtime from inside the finalizer and you should not reference other objects. Only unmanaged resources can be disposed.
	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
		' Check to see if Dispose has already been called.
		If Not Me.disposed Then
			' If disposing equals true, dispose all managed and unmanaged resources.
			If disposing Then
				' Dispose managed resources.
				If Not objConnection Is Nothing Then
					objConnection.Close()
					objConnection = Nothing
				End If
			End If

		End If
		Me.disposed = True
	End Sub

#End Region
	''' <summary>
	''' Settings come from the appSettings keys Catalog, DataSource, UserName and Password. A
	''' missing key leaves the property Nothing, and VB string comparison treats that as empty.
	''' </summary>
	Public Sub New()
		CatalogName = System.Configuration.ConfigurationSettings.AppSettings("Catalog")
		DataSource = System.Configuration.ConfigurationSettings.AppSettings("DataSource")
		UserName = System.Configuration.ConfigurationSettings.AppSettings("UserName")
		Password = System.Configuration.ConfigurationSettings.AppSettings("Password")
		SuppressLog = False
	End Sub

	''' <summary>
	''' objDataSet must already be a DataSet, because Fill adds tables to it. Returns False if no
	''' connection could be made or a SqlException occurs, and adds the message to ADOErrors.
	''' </summary>
	Public Function CreateDataSet(ByVal strSQL As String, ByRef objDataSet As DataSet) As Boolean
		Dim objDataAdapter As SqlClient.SqlDataAdapter

		If SuppressLog = False Then
			modLogging.LogEntry("Dataset Request - " & strSQL, LogLevel.MediumLevelLog)
		End If

		If objConnection Is Nothing Then
			If Not CreateConnection() Then
				'Only procceed if the connection exists, an error log was
				'added in the createconnection and no error message is required here.
				Exit Function
			End If
		End If

		' Success is assumed here, and only the SqlException path sets it back to False.
		CreateDataSet = True

		Try
			objDataAdapter = New SqlClient.SqlDataAdapter(strSQL, objConnection)
			objDataAdapter.SelectCommand.Transaction = objTransaction
			objDataAdapter.Fill(objDataSet)
		Catch SqlEx As SqlClient.SqlException
			If SuppressLog = False Then
				strADOErrors = strADOErrors & "Failed to create Dataset (" & SqlEx.Message & "). "
			End If
			CreateDataSet = False
		Finally
			objDataAdapter.Dispose()
			objDataAdapter = Nothing
		End Try

	End Function

	''' <summary>
	''' Runs a statement that returns no rows. Returns False on a failed connection or a
	''' SqlException.
	''' </summary>
	Public Function ExecuteQuery(ByVal strSQL As String) As Boolean
		Dim objCommand As New SqlClient.SqlCommand

		If SuppressLog = False Then
			modLogging.LogEntry("Execute Request - " & strSQL, LogLevel.MediumLevelLog)
		End If

		If objConnection Is Nothing Then
			If Not CreateConnection() Then
				'Only procceed if the connection exists, an error log was
				'added in the createconnection and no error message is required here.
				Exit Function
			End If
		End If

		ExecuteQuery = True

		Try
			objCommand.Connection = objConnection
			objCommand.CommandText = strSQL
			' While the connection has an open transaction, SqlClient refuses commands that do not
			' carry it.
			If Not objTransaction Is Nothing Then
				objCommand.Transaction = objTransaction
			End If
			objCommand.ExecuteNonQuery()
		Catch SqlEx As SqlClient.SqlException
			If SuppressLog = False Then
				strADOErrors = strADOErrors & "Failed to Execute Query (" & SqlEx.Message & "). "
			End If
			ExecuteQuery = False
		Finally
			objCommand.Dispose()
			objCommand = Nothing
		End Try

	End Function

	''' <summary>
	''' User ID and password are added only when they are non-empty. Otherwise the string holds just
	''' the catalog and data source.
	''' </summary>
	Public Function CreateConnection() As Boolean
		Dim strConn As String
		Dim SqlEx As SqlClient.SqlException
		strConn = "Initial Catalog=" & CatalogName & ";Data Source=" & DataSource & ";"

		If UserName <> "" Then
			strConn = strConn & "User ID=" & UserName & ";"
		End If

		If Password <> "" Then
			strConn = strConn & "password=" & Password & ";"
		End If

		Try
			objConnection = New SqlConnection(strConn)
		Catch SqlEx
			If SuppressLog = False Then
				strADOErrors = strADOErrors & "Failed to create Connection (" & SqlEx.Message & "). "
			End If
			CreateConnection = False
			Exit Function
		End Try
		' The connection is opened outside the Try, so a failure here reaches the caller as an
		' exception rather than a False result, and the next call makes a new connection.
		Try
			objConnection.Open()
		Catch
			objConnection = Nothing
			Throw
		End Try
		CreateConnection = True
	End Function

	''' <summary>
	''' Builds a quoted SQL literal. Nothing or empty text gives NULL, and DBNull gets there through
	''' its empty ToString. Other text is trimmed and single quotes are doubled, so O'Neil becomes
	''' 'O''Neil'. Blank text such as "  " becomes '' rather than NULL.
	''' </summary>
	Public Shared Function GetValueString(ByVal objValue As Object) As String
		If objValue Is Nothing Then
			GetValueString = "NULL"
		ElseIf (IsDBNull(objValue.ToString) Or objValue.ToString = "") Then
			GetValueString = "NULL"
		Else
			GetValueString = "'" & Replace(Replace(Trim(objValue.ToString), """, """"", 1), "'", "''") & "'"
		End If
	End Function

	''' <summary>
	''' Uses the same empty rules as GetValueString but returns the raw text, neither trimmed nor
	''' quoted. Nothing, DBNull and empty all give "".
	''' </summary>
	Public Shared Function FieldValue(ByVal objValue As Object) As String
		If objValue Is Nothing Then
			FieldValue = ""
		ElseIf (IsDBNull(objValue.ToString) Or objValue.ToString = "") Then
			FieldValue = ""
		Else
			FieldValue = objValue.ToString
		End If
	End Function

	''' <summary>
	''' Always 14 digits: four for the year, then two each for month, day, 24-hour hour, minute and
	''' second.
	''' </summary>
	Public Shared Function LiveDtoS(ByVal datDate As DateTime) As String
		LiveDtoS = Format(datDate, "yyyyMMddHHmmss")
	End Function

	''' <summary>
	''' Expects the 14-character form from LiveDtoS. The text is rearranged month first and parsed
	''' with the invariant culture, whatever the current one.
	''' </summary>
	Public Shared Function LiveStoD(ByVal strDate As String) As DateTime
		LiveStoD = DateTime.Parse(Mid(strDate, 5, 2) & "/" & Mid(strDate, 7, 2) & "/" & Left(strDate, 4) & " " & Mid(strDate, 9, 2) & ":" & Mid(strDate, 11, 2) & ":" & Mid(strDate, 13, 2), Globalization.CultureInfo.InvariantCulture)
	End Function

	''' <summary>
	''' Returns the ProductOID mapped to the GUID, inserting a mapping row when none exists. The
	''' insert supplies no ProductOID, so the read-back gets the value set by the table. Returns 0
	''' when the lookup, insert or read-back fails.
	''' </summary>
	Protected Function GetNextOID(ByVal strGUID As String) As Integer

		Dim objProductOID As New DataSet
		Dim intOID As Integer
		Dim strSQL As String

		strSQL = "SELECT ProductOID FROM ProductOIDs WHERE ProductGUID = " & GetValueString(strGUID)
		If CreateDataSet(strSQL, objProductOID) Then
			If objProductOID.Tables(0).Rows.Count <> 0 Then
				intOID = objProductOID.Tables(0).Rows(0).Item("ProductOID")
				objProductOID.Dispose()
				objProductOID = Nothing
				Return intOID
			End If
		End If

		' A new DataSet keeps the read-back from landing in the table filled by the first lookup.
		objProductOID = New DataSet
		strSQL = "INSERT INTO ProductOIDs (ProductGUID) VALUES (" & GetValueString(strGUID) & ")"
		If ExecuteQuery(strSQL) Then
			strSQL = "SELECT ProductOID FROM ProductOIDs WHERE ProductGUID = " & GetValueString(strGUID)
			If CreateDataSet(strSQL, objProductOID) Then
				If objProductOID.Tables(0).Rows.Count <> 0 Then
					intOID = objProductOID.Tables(0).Rows(0).Item("ProductOID")
					objProductOID.Dispose()
					objProductOID = Nothing
					Return intOID
				End If
			End If
		End If

		objProductOID.Dispose()
		objProductOID = Nothing

	End Function

	''' <summary>
	''' A second call while a transaction is open only records a note and keeps the first one. If
	''' the connection fails, no transaction starts and later queries run outside one.
	''' </summary>
	Public Sub StartTransaction()
		If objTransaction Is Nothing Then
			If objConnection Is Nothing Then
				If Not CreateConnection() Then
					'Only procceed if the connection exists, an error log was
					'added in the createconnection and no error message is required here.
					Exit Sub
				End If
			End If
			Try
				objTransaction = objConnection.BeginTransaction
			Catch SqlEx As SqlClient.SqlException
				If SuppressLog = False Then
					strADOErrors = strADOErrors & "StartTransaction - Unable to create transaction - " & SqlEx.Message & ". "
				End If

			End Try
		Else
			If SuppressLog = False Then
				strADOErrors = strADOErrors & "StartTransaction - A transaction already exists, continuing current transaction.. "
			End If
		End If
	End Sub

	''' <summary>
	''' The Finally always drops the transaction, even when Commit fails, so the next
	''' StartTransaction begins a new one.
	''' </summary>
	Public Sub CommitTransaction()
		If Not objTransaction Is Nothing Then
			Try
				objTransaction.Commit()
			Catch SqlEx As SqlClient.SqlException
				If SuppressLog = False Then
					strADOErrors = strADOErrors & "CommitTransaction - Unable to commit transaction - " & SqlEx.Message & ". "
				End If
			Finally
				objTransaction.Dispose()
				objTransaction = Nothing
			End Try
		Else
			If SuppressLog = False Then
				strADOErrors = strADOErrors & "CommitTransaction - Can not Commit transaction.  No transaction is currently active.. "
			End If
		End If
	End Sub

	Public Sub RollbackTransaction()
		If Not objTransaction Is Nothing Then
			Try
				objTransaction.Rollback()
				' This entry is written even when SuppressLog is True.
				modLogging.LogEntry("Rolled back Transaction", LogLevel.BaseLevelLog)
			Catch SqlEx As SqlClient.SqlException
				If SuppressLog = False Then
					strADOErrors = strADOErrors & "RollbackTransaction - Unable to rollback transaction - . "
				End If
			Finally
				objTransaction.Dispose()
				objTransaction = Nothing
			End Try
		Else
			If SuppressLog = False Then
				strADOErrors = strADOErrors & "RollbackTransaction - Can not Rollback transaction.  No transaction is currently active. "
			End If
		End If
	End Sub

End Class
