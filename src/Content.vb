Imports LiveUserValidation.ValGeneral
''' <summary>
''' One record to be written. It holds the table, key, supplier and a field map keyed by upper-case
''' field name.
''' </summary>
Public Class Content

#Region " Instance Variables "

	Dim strTable As String
	Dim strKey As String
	Dim strFieldKey As String
	Dim colFields As New Hashtable
	Dim strSupplier As String

#End Region

#Region " Properties "

	Public Property TableName() As String
		Get
			Return strTable
		End Get
		Set(ByVal Value As String)
			strTable = Value
		End Set
	End Property

	Public Property KeyValue() As String
		Get
			Return strKey
		End Get
		Set(ByVal Value As String)
			strKey = Value
		End Set
	End Property

	Public Property KeyField() As String
		Get
			Return strFieldKey
		End Get
		Set(ByVal Value As String)
			strFieldKey = Value
		End Set
	End Property

	Public ReadOnly Property Fields() As Hashtable
		Get
			Return colFields
		End Get
	End Property

	''' <summary>
	''' Names are upper-cased on get and set, so lookups ignore case. An unknown name returns
	''' Nothing, which CreateContentObject relies on to find missing fields.
	''' </summary>
	Public Property Fields(ByVal strFieldName As String) As ContentRecord
		Get
			Return colFields.Item(strFieldName.ToUpper)
		End Get
		Set(ByVal Value As ContentRecord)
			strFieldName = strFieldName.ToUpper
			If Not colFields.ContainsKey(strFieldName) Then
				colFields.Add(strFieldName, Value)
			Else
				colFields.Item(strFieldName) = Value
			End If
		End Set
	End Property

	''' <summary>
	''' Lets a caller index the record directly, as objContent("GUID"), with the same case rules as
	''' Fields.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal strFieldName As String) As ContentRecord
		Get
			Return Fields(strFieldName)
		End Get
	End Property

	Public Property SupplierNum() As String
		Get
			Return strSupplier
		End Get
		Set(ByVal Value As String)
			strSupplier = Value
		End Set
	End Property

#End Region

#Region " Public Methods "

	''' <summary>
	''' Takes parallel arrays, where name, value and string flag share an index. Values and flags
	''' need at least as many entries as names. Returns False only when the table name or an array
	''' is Nothing.
	''' </summary>
	Public Function CreateContentObject(ByVal strSupplierNum As String, ByVal strTableName As String, ByVal strKeyField As String, ByVal strKeyValue As String, _
		 ByVal strFieldNames() As Object, ByVal strFieldValues() As Object, ByVal strIsStrings() As Object, ByVal objRelation As TableRelation) As Boolean

		Dim i As Integer
		Dim objRecord As ContentRecord
		Dim strRelationValue As String

		If strTableName Is Nothing Or strFieldNames Is Nothing Or strFieldValues Is Nothing Or strIsStrings Is Nothing Then
			Return False
		End If

		strSupplier = strSupplierNum
		strTable = strTableName.ToUpper
		strKey = strKeyValue
		strFieldKey = strKeyField

		'Adds all values passed to function to content object
		For i = LBound(strFieldNames) To UBound(strFieldNames)
			objRecord = New ContentRecord
			objRecord.FieldName = (CType(strFieldNames(i), String)).ToUpper
			objRecord.FieldValue = LiveServerADO.FieldValue(strFieldValues(i))
			objRecord.IsStringField = CType(strIsStrings(i), Boolean)
			' Add throws on a repeated name, ignoring case. Because colFields is never cleared, it
			' also throws on a second call for the same object.
			colFields.Add(CType(strFieldNames(i), String).ToUpper, objRecord)
		Next

		'Attempts to add GUID to data passed in.
		If Fields("GUID") Is Nothing Then
			'Check to ensure that GUID not primary key value
			If strKeyField <> "GUID" Then
				'Adds GUID value to data
				objRecord = New ContentRecord
				objRecord.FieldName = "GUID"
				objRecord.FieldValue = System.Guid.NewGuid.ToString
				objRecord.IsStringField = True
				colFields.Add("GUID", objRecord)
			End If
		End If

		'If a product is being created, the SERVER_OID, OID and ID fields need to be set.
		'SERVER_OID is set to "", in order to keep these fields together.  If it is not
		'empty it can not be filled by a .net program.  If these fields don't exist, they 
		'are added.
		If strTable = "PRODUCT" Then
			If Fields("SERVER_OID") Is Nothing Then
				objRecord = New ContentRecord
				objRecord.FieldName = "SERVER_OID"
				objRecord.FieldValue = ""
				objRecord.IsStringField = False
				colFields.Add("SERVER_OID", objRecord)
			End If
			If Fields("OID") Is Nothing Then
				objRecord = New ContentRecord
				objRecord.FieldName = "OID"
				objRecord.FieldValue = ""
				objRecord.IsStringField = False
				colFields.Add("OID", objRecord)
			End If
			If Fields("ID") Is Nothing Then
				objRecord = New ContentRecord
				objRecord.FieldName = "ID"
				objRecord.FieldValue = ""
				objRecord.IsStringField = True
				colFields.Add("ID", objRecord)
			End If
		End If

		'Checks to see if Item has any data that must be completed based on
		'filling from a table relationship.
		If Not objRelation Is Nothing Then
			If objRelation.Table <> "" Then
				' The relation's Key field must be among the fields. Otherwise Fields returns
				' Nothing, and reading FieldValue throws.
				strRelationValue = GetRelationValue(objRelation, Fields(objRelation.Key).FieldValue, strSupplierNum)

				If Fields(objRelation.FieldToFill) Is Nothing Then
					objRecord = New ContentRecord
					objRecord.FieldName = objRelation.FieldToFill
					objRecord.FieldValue = strRelationValue
					objRecord.IsStringField = True
					' The map key is upper-cased, while FieldName keeps the case given in the
					' relation.
					colFields.Add(objRelation.FieldToFill.ToUpper, objRecord)
				Else
					' An existing value is replaced by the parent value.
					Fields(objRelation.FieldToFill).FieldValue = strRelationValue
				End If
			End If
		End If

		modLogging.LogEntry("Created Content Object (" & strSupplierNum & "," & strTableName & "," & strKeyValue & ")", LogLevel.MediumLevelLog)
		Return True

	End Function

#End Region

#Region " Private Methods "

	''' <summary>
	''' Reads ForeignField from the parent row matching ForeignKey and SupplierID. Zero or several
	''' rows raise vbObjectError + 522. A database failure is logged and raises it too.
	''' </summary>
	Private Shared Function GetRelationValue(ByVal objRelation As TableRelation, ByVal strKeyValue As String, ByVal strSupplierID As String) As String
		Dim strSQL As String
		Dim objDataSet As New DataSet
		Dim objDBLayer As New DBLayer
		Dim strReturnValue As String
		strSQL = _
		 "SELECT " & QuoteName(objRelation.ForeignTable) & "." & QuoteName(objRelation.ForeignField) & " " & _
		 "FROM " & QuoteName(objRelation.ForeignTable) & " " & _
		 "WHERE " & QuoteName(objRelation.ForeignTable) & "." & QuoteName(objRelation.ForeignKey) & " = " & LiveServerADO.GetValueString(strKeyValue) & _
		 " AND SupplierID = " & LiveServerADO.GetValueString(strSupplierID)

		If objDBLayer.CreateDataSet(strSQL, objDataSet) Then
			Select Case objDataSet.Tables(0).Rows.Count
				Case 1
					strReturnValue = LiveServerADO.FieldValue(objDataSet.Tables(0).Rows(0).Item(objRelation.ForeignField))
				Case 0
					' Both cases raise the same number and differ only in the description.
					Err.Raise(vbObjectError + 522, "GetRelationValue", "Parent Record does not exist")
				Case Else
					Err.Raise(vbObjectError + 522, "GetRelationValue", "Parent Record is duplicated")
			End Select
		Else
			'Database errors occurred while attempting to build content object.
			modLogging.LogEntry("Database errors occurred: " & objDBLayer.ADOUserErrors & " ADO - " & objDBLayer.ADOErrors, LogLevel.LowLevelLog)
			Err.Raise(vbObjectError + 522, "GetRelationValue", "Parent Record could not be read")
		End If

		Return strReturnValue
	End Function

	''' <summary>
	''' Brackets an identifier and doubles any closing bracket, so a]b becomes [a]]b]. Nothing gives
	''' [].
	''' </summary>
	Private Shared Function QuoteName(ByVal strName As String) As String
		If strName Is Nothing Then
			strName = ""
		End If
		Return "[" & strName.Replace("]", "]]") & "]"
	End Function

#End Region

End Class
