''' <summary>
''' Holds one column of a Content record, with its name, its value as text and a string-field flag;
''' Content stores each one in its Fields table under the upper-cased column name.
''' </summary>
Public Class ContentRecord

#Region " Instance Variables "

	Dim strFieldName As String
	Dim strFieldValue As String
	Dim boolStringField As Boolean

#End Region

#Region " Constructors "

	''' <summary>
	''' Leaves the name and value as Nothing and the flag False; Content fills them through the
	''' properties afterwards.
	''' </summary>
	Public Sub New()

	End Sub

	Public Sub New(ByVal strName As String, ByVal strValue As String, ByVal boolString As Boolean)
		strFieldName = strName
		strFieldValue = strValue
		boolStringField = boolString
	End Sub

#End Region

#Region " Properties "

	Public Property FieldName() As String
		Get
			Return strFieldName
		End Get
		Set(ByVal Value As String)
			strFieldName = Value
		End Set
	End Property

	Public Property FieldValue() As String
		Get
			Return strFieldValue
		End Get
		Set(ByVal Value As String)
			strFieldValue = Value
		End Set
	End Property

	Public Property IsStringField() As Boolean
		Get
			Return boolStringField
		End Get
		Set(ByVal Value As Boolean)
			boolStringField = Value
		End Set
	End Property

#End Region

End Class
