Imports System.Data.SqlClient
Imports Utilities.OptionKeys
Imports Utilities.Data

Public Class Repository
	''' <summary>
	''' ADataHelper reads this once, on first use. Set it before any data helper is used.
	''' </summary>
	Public Shared ConnectionInfo As String = String.Empty

	Public Shared ApplicationId As String = String.Empty


	''' <summary>
	''' Create a new connection string for the repository
	''' to use.  If needed, change the Network library passed
	''' via the Properties.Settings.Default...networklibrary
	''' from the Options / Paths section of the MAIN platform.
	''' </summary>
	''' <param name="serverName"></param>
	''' <param name="databaseName"></param>
	''' <param name="userName"></param>
	''' <param name="password"></param>
	''' <remarks></remarks>
	Public Shared Sub CreateConnectionString(serverName As String, databaseName As String, userName As String, password As String)
		Dim cstring = New SqlConnectionStringBuilder()
		cstring.IntegratedSecurity = False
		cstring.InitialCatalog = databaseName
		' The tcp: prefix selects the TCP/IP network library (DBMSSOCN).
		cstring.DataSource = "tcp:" & serverName
		cstring.UserID = userName
		cstring.Password = password
		My.Settings.DefaultConnectionString = cstring.ConnectionString
		' Both the setting and the shared field are updated. Data helpers only see this value if
		' it is set before their first use.
		ConnectionInfo = My.Settings.DefaultConnectionString
	End Sub
	Public Shared Sub CreateConnectionString(connectionString As String)
		My.Settings.DefaultConnectionString = connectionString
		ConnectionInfo = My.Settings.DefaultConnectionString
	End Sub

	''' <summary>
	''' Set the Application ID which will determine the specific
	''' options for the application overriding the common options
	''' set up by the DocuPro.Main PlatformHost.
	''' </summary>
	''' <param name="parentId"></param>
	''' <remarks></remarks>
	Public Shared Sub SetApplicationId(parentId As String)
		My.Settings.ApplicationId = parentId
		ApplicationId = parentId
	End Sub
	Private Shared _optionsProvider As AOptionsProvider = Nothing
	Public Shared ReadOnly Property Options() As AOptionsProvider
		Get
			If _optionsProvider Is Nothing Then
				' Created once on first access. The type name must be assembly-qualified unless
				' the type lives in this assembly, and a name that cannot be resolved makes
				' creation throw.
				_optionsProvider = DirectCast(Activator.CreateInstance(Type.GetType(My.Settings.OptionsProvider)), AOptionsProvider)
			End If
			Return _optionsProvider
		End Get
	End Property

	Public Shared Property AuditUser() As String

	Private Shared _pathProvider As APathProvider = Nothing
	Public Shared ReadOnly Property Paths() As APathProvider

		Get
			If _pathProvider Is Nothing Then

				' The type needs a constructor taking one String. AuditUser is read only on this
				' first access, so it must be set before Paths is used.
				_pathProvider = DirectCast(Activator.CreateInstance(Type.GetType(My.Settings.PathProvider), AuditUser), APathProvider)

			End If
			Return _pathProvider
		End Get
	End Property

End Class
