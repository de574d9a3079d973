Imports System.Data.SqlClient
Imports LiveUserValidation
Public Class DBLayer
    Inherits LiveServerADO
    ''' <summary>
    ''' Forwards to the module-level log fields that every LogEntry and DataLog call in the process
    ''' then stamps on its entries.
    ''' </summary>
    Public Shared Sub SetDBLogVars(ByVal strSupplierID As String, ByVal strUserName As String, ByVal strInstallationID As String)
        SetLogVars(strSupplierID, strUserName, strInstallationID)
    End Sub
    ''' <summary>
    ''' Inserts the record when no row matches its key and updates it when exactly one matches. Two
    ''' or more matches are refused. Every failure returns False and appends a reason to
    ''' strADOUserErrors instead of throwing.
    ''' </summary>
    Public Function UpdateTable(ByVal objContent As Content) As Boolean
        Dim boolUpdate As Boolean
        Dim i As Integer
        Dim newOID As Integer
        Dim recCount As Integer
        Dim objRecord As ContentRecord
        Dim strErrDescription As String
        Dim sbFields As New System.Text.StringBuilder()
        Dim arrKeyFields() As String, arrKeys() As String
        ' Parameters that are passed to the function
        Dim strTable As String, strKey As String, strSupplier As String, strKeyField As String
        Dim strSQL As String, strKeyWhere As String
        Dim sbValues As New System.Text.StringBuilder()
        Dim strFields As String, strValues As String
        ' Both Err.Raise calls below jump to ErrProc, so they end in a False return with their
        ' description recorded rather than an exception.
        On Error GoTo ErrProc
        If objContent Is Nothing Then
            Err.Raise(vbObjectError + 520, "UpdateTable", "No Content Object provided")
        End If
        ' Parameters that are passed to the function
        '   coming from the content object
        With objContent
            strTable = .TableName
            strKey = .KeyValue
            strSupplier = .SupplierNum
            strKeyField = .KeyField
        End With
        ' Product Annex has no GUID
        If String.Compare(strTable, "PRODUCTANNEX", True) <> 0 Then
            ' A failed count query also yields 0 here, which the code below treats as an insert.
            recCount = HowManyRecordsExist(strTable, strKeyField, strKey, strSupplier)
        Else
            ' PRODUCTANNEX rows are located by ProdGUID rather than the supplied key field, and
            ' its UPDATE below matches on the same column.
            recCount = HowManyRecordsExist(strTable, "ProdGUID", objContent("PRODGUID").FieldValue, strSupplier)
        End If
        ' Any count other than 1 that is not refused here means insert.
        If recCount >= 2 Then
            Err.Raise(vbObjectError + 522, "UpdateTable", _
                "Key Value is not Unique (" & strTable & "/" & strKeyField & "/" & strKey & ")")
            Return False
        End If
        ' To determine if we should do an update or do an
        ' insert we will see if this record already exists.
        boolUpdate = (recCount = 1)
        '1) Loop thru the fieldvalues passing each out to be validated.
        '   A) If the Object is an update we do no include the key value(s).
        If boolUpdate Then
            ' LastUpdated is always set on update and comes first in the SET list. GUID,
            ' CUSTADDR.CUSTOMER_ID, PRODUCTANNEX.SKU and PRODUCT's OID, ID and SERVER_OID are
            ' never changed by an update.
            LogEntry("Updating Record (" & strTable & "\" & strKey & ")", LogLevel.MediumLevelLog)
            sbFields.Append("LastUpdated = " & _
                GetValueString(LiveDtoS(Now())) & ",")
            ' We will write an update query.
            For Each objRecord In objContent.Fields.Values
                ' We do not update the GUID field.
                If (objRecord.FieldName = "GUID") Or _
                    (String.Compare(strTable, "CUSTADDR", True) = 0 And String.Compare(objRecord.FieldName, "CUSTOMER_ID", True) = 0) Or _
                    (String.Compare(strTable, "PRODUCTANNEX", True) = 0 And String.Compare(objRecord.FieldName, "SKU", True) = 0) Then
                    ' Skip this one.
                Else
                    ' We do not update the Product OID or ID fields if the table is PRODUCT.
                    If (String.Compare(strTable, "PRODUCT", True) = 0) And _
                            ((String.Compare(objRecord.FieldName, "OID", True) = 0) Or _
                            (String.Compare(objRecord.FieldName, "ID", True) = 0) Or _
                            (String.Compare(objRecord.FieldName, "SERVER_OID", True) = 0)) Then

                    Else
                        ' Every fragment ends in a comma, and the trailing one is removed after
                        ' the loop.
                        If objRecord.IsStringField Then
                            sbFields.Append(QuoteName(objRecord.FieldName) & " = " & _
                                    GetValueString(objRecord.FieldValue) & ",")

                        Else
                            ' Not a string, the server converts the quoted value
                            ' need to take care of empty strings for 
                            ' integer fields.
                            If objRecord.FieldValue <> "" Then
                                sbFields.Append(QuoteName(objRecord.FieldName) & " = " & _
                                        GetValueString(objRecord.FieldValue) & ",")
                            Else
                                ' An empty non-string value is written as 0, not as an empty
                                ' quoted string.
                                sbFields.Append(QuoteName(objRecord.FieldName) & " = 0,")
                            End If
                        End If
                    End If

                End If

            Next
        Else ' This is an Insert
            LogEntry("Inserting Record (" & strTable & "\" & strKey & ")", LogLevel.MediumLevelLog)
            ' A GUID key is written from strKey itself, ahead of the content fields.
            If String.Compare(strKeyField, "GUID", True) = 0 Then
                sbFields.Append("GUID,")
                sbValues.Append(GetValueString(strKey) & ",")
            End If
            ' SupplierID and LastUpdated are always supplied on insert, whatever the content
            ' object holds.
            sbFields.Append("SupplierID,LastUpdated,")
            sbValues.Append(GetValueString(strSupplier) & "," & _
                                GetValueString(LiveDtoS(Now())) & ",")

            ' We need to Get a new OID for the Product record
            If String.Compare(strTable, "PRODUCT") = 0 Then
                ' This compare is case-sensitive, so only a table named exactly PRODUCT gets an
                ' OID here. It runs before the field loop so the new values are part of the
                ' INSERT. It changes the caller's Content object, and OID and ID are filled only
                ' when they are empty.
                If objContent("SERVER_OID").FieldValue = "" Then
                    If String.Compare(strKeyField, "GUID", True) = 0 Then
                        newOID = GetNextOID(strKey)
                    Else
                        newOID = GetNextOID(objContent("GUID").FieldValue)
                    End If

                    objContent("SERVER_OID").FieldValue = newOID
                    If objContent("OID").FieldValue = "" Then
                        objContent("OID").FieldValue = newOID
                    End If
                    If objContent("ID").FieldValue = "" Then
                        objContent("ID").FieldValue = newOID
                    End If
                End If
            End If
            ' We will write an insert query.
            For Each objRecord In objContent.Fields.Values
                ' Unlike the update path, the SKU match here is case-sensitive.
                If (String.Compare(strTable, "CUSTADDR", True) = 0 And String.Compare(objRecord.FieldName, "CUSTOMER_ID", True) = 0) Or _
                    ((String.Compare(strTable, "PRODUCTANNEX", True) = 0) And (String.Compare(objRecord.FieldName, "SKU") = 0)) Then
                    ' Skip this one.
                Else
                    sbFields.Append(QuoteName(objRecord.FieldName) & ",")

                    If objRecord.IsStringField Then
                        sbValues.Append(GetValueString(objRecord.FieldValue) & ",")

                    Else
                        ' Not a string, the server converts the quoted value
                        ' need to take care of empty strings for 
                        ' integer fields.
                        If objRecord.FieldValue <> "" Then
                            sbValues.Append(GetValueString(objRecord.FieldValue) & ",")
                        Else
                            ' Same empty-to-0 rule as the update path, so numeric columns never
                            ' receive an empty string.
                            sbValues.Append("0,")
                        End If
                    End If
                End If
            Next
        End If
        ' Now that we have the insert/update fields and the values
        '   (if an insert) we need to get the query.
        strFields = sbFields.ToString()
        strValues = sbValues.ToString()
        ' strip off the ending commas out of the values.
        If strFields.Length <> 0 Then
            ' Drops the single trailing comma, e.g. "SupplierID,LastUpdated," becomes
            ' "SupplierID,LastUpdated".
            strFields = Left(strFields, Len(strFields) - 1)
        End If
        If strValues.Length <> 0 Then
            strValues = Left(strValues, Len(strValues) - 1)
        End If
        ' Now we need to complete the query.
        If boolUpdate Then
            If String.Compare(strTable, "PRODUCTANNEX", True) = 0 Then
                strSQL = "UPDATE " & QuoteName(strTable) & " SET " & strFields & _
                            " WHERE ProdGUID = " & GetValueString(objContent("ProdGUID").FieldValue)
            Else
                ' A key of one field splits into one element, so single and compound keys share
                ' this path.
                arrKeyFields = Split(strKeyField, "+", , CompareMethod.Binary)
                arrKeys = Split(strKey, "+", , CompareMethod.Binary)
                ' Resizes arrKeys to one slot more than there are key fields, so indexing by
                ' key-field position stays in range. Missing values become Nothing and surplus
                ' values are dropped. For example "A+B" with key "1" gives arrKeys {"1", Nothing,
                ' Nothing}, and the loop reads indexes 0 and 1.
                ReDim Preserve arrKeys(0 To arrKeyFields.GetLength(0))
                ' The update is always restricted to the caller's supplier.
                strKeyWhere = "SupplierID = " & GetValueString(strSupplier)
                For i = arrKeyFields.GetLowerBound(0) To arrKeyFields.GetUpperBound(0)
                    strKeyWhere = strKeyWhere & " AND " & QuoteName(arrKeyFields(i)) & " = " & GetValueString(arrKeys(i))
                Next

                strSQL = "UPDATE " & QuoteName(strTable) & " SET " & strFields & _
                                    " WHERE " & strKeyWhere
            End If

        Else
            ' Columns and values were appended in the same order in one loop, so they pair up by
            ' position.
            strSQL = "INSERT INTO " & QuoteName(strTable) & " (" & strFields & _
                ") VALUES(" & strValues & ")"
        End If
        ' Now we have a query and are ready to execute it.
        If ExecuteQuery(strSQL) Then
            Return True
        Else
            ' Reached only when ExecuteQuery reports failure; no exception is involved.
            strADOUserErrors = strADOUserErrors & "Unable to Execute Query. "
            Return False
        End If

' Reached only through On Error, because every normal path returns before this label.
ErrProc:
        strErrDescription = Err.Description
        strADOUserErrors = strADOUserErrors & strErrDescription & ". "
        strADOErrors = strADOErrors & "Update Table - " & strErrDescription
        Return False

    End Function
    ' Delimits a table or column name for use in a SQL statement.
    Private Shared Function QuoteName(ByVal strName As String) As String
        ' Trims the name and doubles any closing bracket, e.g. "a]b" becomes "[a]]b]".
        Return "[" & Replace(Trim(strName), "]", "]]") & "]"
    End Function
    '******************************************************************
    ' Purpose   : Determines if a record exists on the database.
    '
    ' Inputs    :
    '
    ' Outputs   : Returns True if the key exists.
    '******************************************************************
    Public Function RecordExists(ByVal strTable As String, ByVal strKeyField As String, ByVal strKey As String, ByVal strSupplierID As String) As Boolean
        ' Compound keys use '+' in both strKeyField and strKey, as in "A+B" with "1+2". The SELECT
        ' names a Guid column, so the table must have one. A failed query returns False, the same
        ' as no match.
        Dim rsAny As New DataSet()
        Dim i As Integer
        Dim arrKeyFields() As String, arrKeys() As String
        Dim strSQL As String, strKeyWhere As String

        ' Determine if we have more than one key.
        If InStr(strKeyField, "+") > 0 Then
            arrKeyFields = Split(strKeyField, "+", , CompareMethod.Binary)
            arrKeys = Split(strKey, "+", , CompareMethod.Binary)
            ' Same padding as in UpdateTable, so fewer key values than key fields does not index
            ' out of range.
            ReDim Preserve arrKeys(0 To arrKeyFields.GetLength(0))
            strKeyWhere = "SupplierID = " & GetValueString(strSupplierID)
            For i = arrKeyFields.GetLowerBound(0) To arrKeyFields.GetUpperBound(0)
                strKeyWhere = strKeyWhere & " AND " & QuoteName(arrKeyFields(i)) & " = " & GetValueString(arrKeys(i))
            Next
            strSQL = "SELECT Guid FROM " & QuoteName(strTable) & " WHERE " & strKeyWhere
        Else
            strSQL = "SELECT Guid FROM " & QuoteName(strTable) & _
                " WHERE SupplierID = " & GetValueString(strSupplierID) & _
                  " AND " & QuoteName(strKeyField) & " = " & GetValueString(strKey)
        End If
        If Not CreateDataSet(strSQL, rsAny) Then Return False
        If rsAny.Tables.Count = 0 Then
            ' Nothing returned
            Return False
        Else
            If rsAny.Tables(0).Rows.Count = 0 Then
                ' No rows in the record set.
                Return False
            Else
                Return True
            End If
        End If
    End Function
    '******************************************************************
    ' Purpose   : Determines how many records exists on the database.
    '
    ' Inputs    :
    '
    ' Outputs   : Returns number of records.
    '******************************************************************
    Public Function HowManyRecordsExist(ByVal strTable As String, ByVal strKeyField As String, ByVal strKey As String, ByVal strSupplierID As String) As Integer
        ' Same WHERE construction as RecordExists, but returns the row count so callers can detect
        ' duplicates.
        Dim rsAny As New DataSet()
        Dim i As Integer
        Dim arrKeyFields() As String, arrKeys() As String
        Dim strSQL As String, strKeyWhere As String

        ' Determine if we have more than one key.
        If InStr(strKeyField, "+") > 0 Then
            arrKeyFields = Split(strKeyField, "+", , CompareMethod.Binary)
            arrKeys = Split(strKey, "+", , CompareMethod.Binary)
            ReDim Preserve arrKeys(0 To arrKeyFields.GetLength(0))
            strKeyWhere = "SupplierID = " & GetValueString(strSupplierID)
            For i = arrKeyFields.GetLowerBound(0) To arrKeyFields.GetUpperBound(0)
                strKeyWhere = strKeyWhere & " AND " & QuoteName(arrKeyFields(i)) & " = " & GetValueString(arrKeys(i))
            Next
            strSQL = "SELECT Guid FROM " & QuoteName(strTable) & " WHERE " & strKeyWhere
        Else
            strSQL = "SELECT Guid FROM " & QuoteName(strTable) & _
                " WHERE SupplierID = " & GetValueString(strSupplierID) & _
                  " AND " & QuoteName(strKeyField) & " = " & GetValueString(strKey)
        End If
        ' Query failure and "no rows" both give 0.
        If Not CreateDataSet(strSQL, rsAny) Then Return 0
        If rsAny.Tables.Count = 0 Then
            ' Nothing returned
            Return 0
        Else
            Return rsAny.Tables(0).Rows.Count
        End If
    End Function
    '******************************************************************
    ' Purpose   : Checks for a user on the database.
    '
    ' Inputs    :
    '
    ' Outputs   : Returns True if the user exists.
    '******************************************************************
    Public Overloads Function CheckForUser(ByVal strUserName As String, ByVal strPassword As String, ByVal strSupplier As String, ByVal boolAdminOnly As Boolean) As Boolean
        ' Loads the supplier's authentication settings from the Suppliers table and passes the
        ' check to UserValidation. An unknown supplier or a failed query returns False.
        Dim boolUserValid As Boolean
        Dim rsSupplier As New DataSet()
        Dim objUserVal As New UserValidation()
        Dim strSQL As String
        Dim tblSuppliers As DataTable

        strSQL = "SELECT UserConnection, CheckSupplier, CheckActive, " & _
            "AuthTableName, AuthSupplierName, AuthTypeName, AuthUserNameName, " & _
            "AuthPasswordName, AuthActiveName, AuthAdminValue FROM Suppliers WHERE " & _
            "SupplierID = " & GetValueString(strSupplier)
        If Not CreateDataSet(strSQL, rsSupplier) Then Return False
        ' Assumes CreateDataSet always yields at least one table on success.
        If rsSupplier.Tables(0).Rows.Count = 0 Then Return False
        tblSuppliers = rsSupplier.Tables(0)
        ' An empty UserConnection means users are checked against the local LiveServer database.
        If FieldValue(tblSuppliers.Rows(0)("UserConnection")) = "" Then
            ' Use local connection: this library's own database settings.
            objUserVal.ConnectionString = "Initial Catalog=" & CatalogName & "; Data Source=" & DataSource & "; " & _
                IIf(UserName <> "", "user id=" & UserName & "; ", "") & IIf(Password <> "", "password=" & Password, "")
        Else
            objUserVal.ConnectionString = FieldValue(tblSuppliers.Rows(0)("UserConnection"))
        End If
        ' Users are filtered by supplier only when the supplier's CheckSupplier flag is set.
        If CBool(tblSuppliers.Rows(0)("CheckSupplier")) Then
            objUserVal.SupplierID = strSupplier
        End If
        ' With CheckActive off, ActiveName is cleared.
        If Not tblSuppliers.Rows(0)("CheckActive") Then
            objUserVal.ActiveName = ""
        Else
            If FieldValue(tblSuppliers.Rows(0)("AuthActiveName")) <> "" Then _
                objUserVal.ActiveName = FieldValue(tblSuppliers.Rows(0)("AuthActiveName"))
        End If

        ' Each Auth* column overrides UserValidation's own setting only when it is non-empty.
        If FieldValue(tblSuppliers.Rows(0)("AuthTableName")) <> "" Then _
            objUserVal.TableName = FieldValue(tblSuppliers.Rows(0)("AuthTableName"))
        If FieldValue(tblSuppliers.Rows(0)("AuthSupplierName")) <> "" Then _
            objUserVal.SupplierName = FieldValue(tblSuppliers.Rows(0)("AuthSupplierName"))
        If FieldValue(tblSuppliers.Rows(0)("AuthTypeName")) <> "" Then _
            objUserVal.TypeName = FieldValue(tblSuppliers.Rows(0)("AuthTypeName"))
        If FieldValue(tblSuppliers.Rows(0)("AuthUserNameName")) <> "" Then _
            objUserVal.UserNameName = FieldValue(tblSuppliers.Rows(0)("AuthUserNameName"))
        If FieldValue(tblSuppliers.Rows(0)("AuthPasswordName")) <> "" Then _
            objUserVal.PasswordName = FieldValue(tblSuppliers.Rows(0)("AuthPasswordName"))
        ' If there is no Admin info on the DB, then this value
        '   will be empty and then we will load from the config file.
        If FieldValue(tblSuppliers.Rows(0)("AuthAdminValue")) <> "" Then _
            objUserVal.AdminValue = UCase(FieldValue(tblSuppliers.Rows(0)("AuthAdminValue")))


        boolUserValid = objUserVal.CheckForUser(strUserName, strPassword, boolAdminOnly)

        tblSuppliers = Nothing
        rsSupplier.Dispose()
        rsSupplier = Nothing

        Return boolUserValid
    End Function
    '******************************************************************
    ' Purpose   : Checks for a user on the database.
    '
    ' Inputs    :
    '
    ' Outputs   :
    '******************************************************************
    Public Overloads Function CheckForUser(ByVal strUserName As String, ByVal strPassword As String, ByVal strSupplier As String) As Boolean
        ' Does not restrict the check to administrators.
        Return CheckForUser(strUserName, strPassword, strSupplier, False)
    End Function
    '******************************************************************
    ' Purpose   : Locks or unlocks the supplier on the database.
    ''  IN general the locking logic should be
    '   Try To get (create) lock 
    '   Try to perform action inside of a Try Catch block so that we can handle problems
    '   Finally Make sure that unlock is called
    '   If the thing trying to unlock is not the same thing as locked it then
    '           Respond with  Something is wrong
    '
    ' Inputs    :
    '
    ' Outputs   :
    '******************************************************************
    Public Function LockTable(ByVal strSupplier As String, ByVal boolLock As Boolean, ByRef strUser As String, ByRef strInstallID As String, ByRef datTimeStamp As Date) As Boolean
        ' Takes or releases the per-supplier row in ServerLocks; only the first row is examined.
        ' The lock belongs to the pair of strUser and strInstallID. When another pair holds it,
        ' all three ByRef arguments are overwritten with the holder's details and False is
        ' returned.
        Dim rsAny As New DataSet()
        Dim strSQL As String
        Dim tblLock As DataTable
        ' error handling
        On Error GoTo ErrProc
        If boolLock Then
            LogEntry("Locking Database", LogLevel.LowLevelLog)
        Else
            LogEntry("UnLocking Database", LogLevel.LowLevelLog)
        End If
        strSQL = "SELECT UserName, InstallID, LockTime " & _
            "FROM ServerLocks " & _
            " WHERE SupplierID = " & GetValueString(strSupplier)
        ' A failed read returns False without any message being added.
        If Not CreateDataSet(strSQL, rsAny) Then
            Return False
        Else
            ' We have a record set
        End If
        ' Now we know if there is a lock either By ME or someone else
        tblLock = rsAny.Tables(0)
        ' Locking again with the same user and install succeeds without touching the row, so
        ' LockTime keeps the original time.
        If boolLock Then
            ' We want to set a lock
            ' Is the database already locked?
            If tblLock.Rows.Count Then
                ' Is it locked by US?
                If strUser = tblLock.Rows(0)("UserName") And _
                        strInstallID = tblLock.Rows(0)("InstallID") Then
                    ' We have already locked it.
                    LogEntry("Database was already locked by this user", LogLevel.LowLevelLog)

                    tblLock = Nothing
                    rsAny.Dispose()
                    rsAny = Nothing
                    Return True
                Else
                    ' Another user has it locked.
                    strUser = tblLock.Rows(0)("UserName")
                    ' These ByRef values now describe the holder, not the caller.
                    strInstallID = tblLock.Rows(0)("InstallID")
                    datTimeStamp = tblLock.Rows(0)("LockTime")
                    strADOUserErrors = strADOUserErrors & _
                        "Database was already locked by " & _
                        strUser & "\" & strInstallID & " (" & datTimeStamp.ToString() & ")"

                    tblLock = Nothing
                    rsAny.Dispose()
                    rsAny = Nothing
                    Return False
                End If  ' strUser = !UserName
            Else ' tblLock.Rows.count = 0
                ' It does not exist. Create it.
                strSQL = "INSERT INTO ServerLocks(SupplierID,UserName, InstallID, LockTime) " & _
                    "Values (" & GetValueString(strSupplier) & "," & _
                    GetValueString(strUser) & "," & _
                    GetValueString(strInstallID) & "," & _
                    GetValueString(Now().ToString("s")) & ")"
                ' The new lock records the current time and is written to both the file log and
                ' DataLog with entry type "Lock".
                If Not ExecuteQuery(strSQL) Then
                    strADOUserErrors = strADOUserErrors & "Lock Failed"
                    tblLock = Nothing
                    rsAny.Dispose()
                    rsAny = Nothing
                    Return False
                Else
                    AllLogs("Database Locked", "Lock")

                    tblLock = Nothing
                    rsAny.Dispose()
                    rsAny = Nothing
                    Return True
                End If
            End If  ' tblLock.Rows.Count = 0
        Else
            ' UnLock the database.
            ' Is the database already locked?
            If tblLock.Rows.Count Then
                ' Is it locked by US?
                If strUser = tblLock.Rows(0)("UserName") And _
                        strInstallID = tblLock.Rows(0)("InstallID") Then
                    ' It is locked by US - delete it
                    strSQL = "DELETE FROM ServerLocks " & _
                        "WHERE SupplierID = " & GetValueString(strSupplier)
                    ' The DELETE removes every ServerLocks row for the supplier, and runs only
                    ' after the holder matched the caller.
                    If Not ExecuteQuery(strSQL) Then
                        strADOUserErrors = strADOUserErrors & "UnLock Failed"
                        tblLock = Nothing
                        rsAny.Dispose()
                        rsAny = Nothing
                        Return False
                    Else
                        AllLogs("Database UnLocked", "Lock")

                        tblLock = Nothing
                        rsAny.Dispose()
                        rsAny = Nothing
                        Return True
                    End If
                Else
                    ' Another user has it locked.
                    strUser = tblLock.Rows(0)("UserName")
                    ' Only the holder may unlock, and the holder's details go back to the caller.
                    strInstallID = tblLock.Rows(0)("InstallID")
                    datTimeStamp = tblLock.Rows(0)("LockTime")
                    strADOUserErrors = strADOUserErrors & _
                        "Can not UnLock.  Lock held by " & _
                        strUser & "\" & strInstallID & " (" & datTimeStamp.ToString() & ")"

                    tblLock = Nothing
                    rsAny.Dispose()
                    rsAny = Nothing
                    Return False
                End If  ' strUser = !UserName
            Else ' tblLock.Rows.count = 0
                ' It is already unlocked, nothing to do
                LogEntry("Database was already unlocked", LogLevel.LowLevelLog)
                ' Unlocking a supplier with no lock row counts as success.
                tblLock = Nothing
                rsAny.Dispose()
                rsAny = Nothing
                Return True
            End If  ' tblLock.Rows.Count = 0
        End If  ' boolLock
' Any runtime error above ends here with False, and the description is appended to both error
' strings.
ErrProc:
        Dim strErrDescription As String
        strErrDescription = Err.Description
        strADOUserErrors = strADOUserErrors & strErrDescription & ". "
        strADOErrors = strADOErrors & "LockTable - " & strErrDescription


        Return False

    End Function
    '******************************************************************
    ' Purpose   : Checks if server is locked by the user that
    '               opened up this connection.
    '
    ' Inputs    :
    '
    ' Outputs   :
    '******************************************************************
    Public Function ServerLockedByUser(ByVal strUserName As String, ByVal strInstallID As String, ByVal strSupplier As String) As Boolean
        ' True only when a lock row exists and both UserName and InstallID match. No lock, another
        ' holder or a failed query all give False.
        Dim rsAny As New DataSet()
        Dim strSQL As String
        Dim tblLock As DataTable

        strSQL = "SELECT UserName, InstallID, LockTime " & _
                 "FROM ServerLocks " & _
                  " WHERE SupplierID = " & GetValueString(strSupplier)
        If Not CreateDataSet(strSQL, rsAny) Then Return False

        tblLock = rsAny.Tables(0)
        ' Any non-zero row count converts to True.
        If tblLock.Rows.Count Then
            If strUserName = tblLock.Rows(0)("UserName") And _
                strInstallID = tblLock.Rows(0)("InstallID") Then
                tblLock = Nothing
                rsAny.Dispose()
                rsAny = Nothing
                Return True
            End If
        End If
        tblLock = Nothing
        rsAny.Dispose()
        rsAny = Nothing
        Return False

    End Function
End Class
