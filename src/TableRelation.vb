''' <summary>
''' Tells Content how to fill FieldToFill. The value in this record's Key field is matched against
''' ForeignKey in ForeignTable, and ForeignField is copied. Table is only checked for being
''' non-empty.
''' </summary>
Public Class TableRelation
	'This class should contain all the elements necessary for adding
	'to the columns.
	Dim strTable As String
	'The table to add all fields to
	Dim strForeignTable As String
	'The parent table to get the relationship from
	Dim strKey As String
	' The field in the strTable that has the foreign key.
	Dim strForeignKey As String
	'This is the tables key.
	Dim strFieldToFill As String
	' This is the field needing to be filled
	Dim strForeignField As String
	'The field in the parent table to be used at data.

	Public Property Table() As String
		Get
			Return strTable
		End Get
		Set(ByVal Value As String)
			strTable = Value
		End Set
	End Property

	Public Property ForeignTable() As String
		Get
			Return strForeignTable
		End Get
		Set(ByVal Value As String)
			strForeignTable = Value
		End Set
	End Property

	Public Property Key() As String
		Get
			Return strKey
		End Get
		Set(ByVal Value As String)
			strKey = Value
		End Set
	End Property

	Public Property ForeignKey() As String
		Get
			Return strForeignKey
		End Get
		Set(ByVal Value As String)
			strForeignKey = Value
		End Set
	End Property

	Public Property FieldToFill() As String
		Get
			Return strFieldToFill
		End Get
		Set(ByVal Value As String)
			strFieldToFill = Value
		End Set
	End Property

	Public Property ForeignField() As String
		Get
			Return strForeignField
		End Get
		Set(ByVal Value As String)
			strForeignField = Value
		End Set
	End Property

	''' <summary>
	''' Starts every value empty, so an unset relation has Table = "" and CreateContentObject skips
	''' it.
	''' </summary>
	Public Sub New()
		strTable = ""
		strForeignTable = ""
		strKey = ""
		strForeignKey = ""
		strFieldToFill = ""
		strForeignField = ""
	End Sub

End Class
