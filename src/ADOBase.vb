''' <summary>
''' Base for the database classes. It holds the connection settings and two error buffers that keep
''' growing until they are read, and each read empties them.
''' </summary>
Public MustInherit Class ADOBase
	Private strCatalog As String
	Private strDataSource As String
	Private strUserName As String
	Private strPassword As String
	Private boolSuppressLog As Boolean
	''' <summary>
	''' These are Friend so subclasses can append messages. The text builds up across calls until
	''' the matching property is read.
	''' </summary>
	Friend strADOUserErrors As String
	Friend strADOErrors As String

	Public Property CatalogName() As String
		Get
			Return strCatalog
		End Get
		Set(ByVal Value As String)
			strCatalog = Value
		End Set
	End Property

	Public Property DataSource() As String
		Get
			Return strDataSource
		End Get
		Set(ByVal Value As String)
			strDataSource = Value
		End Set
	End Property

	Public Property UserName() As String
		Get
			Return strUserName
		End Get
		Set(ByVal Value As String)
			strUserName = Value
		End Set
	End Property

	Public Property Password() As String
		Get
			Return strPassword
		End Get
		Set(ByVal Value As String)
			strPassword = Value
		End Set
	End Property

	''' <summary>
	''' When True, LiveServerADO skips request logging and stops appending to ADOErrors.
	''' </summary>
	Public Property SuppressLog() As Boolean
		Get
			Return boolSuppressLog
		End Get
		Set(ByVal Value As Boolean)
			boolSuppressLog = Value
		End Set
	End Property

	Public ReadOnly Property ADOUserErrors() As String
		Get
			'As the formatted error is read, it set to clear, indicating
			'this error has been collected
			ADOUserErrors = strADOUserErrors
			strADOUserErrors = ""
		End Get
	End Property

	Public ReadOnly Property ADOErrors() As String
		Get
			'As the error log is read, it set to clear.  This prevents
			'that the same error is shown in the error logs over and over again.
			ADOErrors = strADOErrors
			strADOErrors = ""
		End Get
	End Property

End Class
