Imports System.Data.SqlClient
''' <summary>
''' Checks a user name and password against a table of users. The table and column names have
''' defaults that a caller may override; an empty SupplierID or ActiveName leaves that check out.
''' </summary>
Public Class UserValidation
	Private strConnectionString As String
	Private strSupplierID As String
	Private strTableName As String
	Private strSupplierName As String
	Private strTypeName As String
	Private strUserNameName As String
	Private strPasswordName As String
	Private strActiveName As String
	Private strAdminValue As String

	Public Sub New()
		strConnectionString = ""
		strSupplierID = ""
		strTableName = "Users"
		strSupplierName = "SupplierID"
		strTypeName = "UserType"
		strUserNameName = "UserName"
		strPasswordName = "Password"
		strActiveName = "Active"
		strAdminValue = System.Configuration.ConfigurationSettings.AppSettings("AdminValue")
	End Sub

	''' <summary>
	''' SqlClient or OLE DB style; a Provider keyword is dropped before connecting.
	''' </summary>
	Public Property ConnectionString() As String
		Get
			Return strConnectionString
		End Get
		Set(ByVal Value As String)
			strConnectionString = Value
		End Set
	End Property

	''' <summary>
	''' When set, only users whose SupplierName column holds this value are accepted.
	''' </summary>
	Public Property SupplierID() As String
		Get
			Return strSupplierID
		End Get
		Set(ByVal Value As String)
			strSupplierID = Value
		End Set
	End Property

	Public Property TableName() As String
		Get
			Return strTableName
		End Get
		Set(ByVal Value As String)
			strTableName = Value
		End Set
	End Property

	Public Property SupplierName() As String
		Get
			Return strSupplierName
		End Get
		Set(ByVal Value As String)
			strSupplierName = Value
		End Set
	End Property

	Public Property TypeName() As String
		Get
			Return strTypeName
		End Get
		Set(ByVal Value As String)
			strTypeName = Value
		End Set
	End Property

	Public Property UserNameName() As String
		Get
			Return strUserNameName
		End Get
		Set(ByVal Value As String)
			strUserNameName = Value
		End Set
	End Property

	Public Property PasswordName() As String
		Get
			Return strPasswordName
		End Get
		Set(ByVal Value As String)
			strPasswordName = Value
		End Set
	End Property

	''' <summary>
	''' When set, only users whose column of this name is true are accepted.
	''' </summary>
	Public Property ActiveName() As String
		Get
			Return strActiveName
		End Get
		Set(ByVal Value As String)
			strActiveName = Value
		End Set
	End Property

	''' <summary>
	''' The TypeName value of an administrator, compared ignoring case.
	''' </summary>
	Public Property AdminValue() As String
		Get
			Return strAdminValue
		End Get
		Set(ByVal Value As String)
			strAdminValue = Value
		End Set
	End Property

	''' <summary>
	''' True when a row of TableName has this user name and password and passes the supplier,
	''' active and admin checks that are set. A failed connection or query gives False.
	''' </summary>
	Public Function CheckForUser(ByVal strUserName As String, ByVal strPassword As String, ByVal boolAdminOnly As Boolean) As Boolean
		Dim objBuilder As New Common.DbConnectionStringBuilder()
		Dim objConnection As SqlConnection
		Dim objCommand As New SqlCommand()
		Dim strSQL As String

		strSQL = "SELECT COUNT(*) FROM " & QuoteName(strTableName) & _
			" WHERE " & QuoteName(strUserNameName) & " = @UserName" & _
			" AND " & QuoteName(strPasswordName) & " = @Password"
		objCommand.Parameters.AddWithValue("@UserName", strUserName)
		objCommand.Parameters.AddWithValue("@Password", strPassword)
		If strSupplierID <> "" Then
			strSQL = strSQL & " AND " & QuoteName(strSupplierName) & " = @SupplierID"
			objCommand.Parameters.AddWithValue("@SupplierID", strSupplierID)
		End If
		If strActiveName <> "" Then
			strSQL = strSQL & " AND " & QuoteName(strActiveName) & " = 1"
		End If
		If boolAdminOnly Then
			strSQL = strSQL & " AND UPPER(" & QuoteName(strTypeName) & ") = UPPER(@AdminValue)"
			objCommand.Parameters.AddWithValue("@AdminValue", strAdminValue)
		End If
		objCommand.CommandText = strSQL

		Try
			objBuilder.ConnectionString = strConnectionString
			objBuilder.Remove("Provider")
			objConnection = New SqlConnection(objBuilder.ConnectionString)
			objConnection.Open()
			objCommand.Connection = objConnection
			CheckForUser = (CInt(objCommand.ExecuteScalar()) > 0)
		Catch objErr As Exception
			CheckForUser = False
		Finally
			objCommand.Dispose()
			If Not objConnection Is Nothing Then objConnection.Close()
		End Try
	End Function

	Private Shared Function QuoteName(ByVal strName As String) As String
		Return "[" & Replace(Trim(strName), "]", "]]") & "]"
	End Function

End Class
