' Represents one database provider entry. Its name, ID and class, provider and server types are
' fixed at construction. The constructor also derives the publish-wizard flag, the query-table
' flag and a default connection string once, from those same inputs. A server helper is built from
' ServerType on first use and cached, and format requests are forwarded to it. The DSN properties
' look up their values through OdbcTools with the provider ID on every read, and a shared Equals
' compares two providers by type, name and ID.
Namespace DbCore


	Friend Class DbProvider

#Region "Declarations"

	Private _ProviderName As String
	Private _Description As String
	Private _Installed As Boolean
	''' <summary>
	''' Serves as the base of the default connection string and as the key passed to every OdbcTools
	''' DSN lookup.
	''' </summary>
	Private _ProviderID As String
	''' <summary>
	''' Starts equal to ProviderID, may be reassigned later, and is not compared by Equals.
	''' </summary>
	Private _ProviderGenericID As String

	Private _ProviderClassType As DbProviderClassType

	Private _ProviderType As DbProviderType
	Private _ServerType As DbServerType

	' this property is "Internal"
	' it provides the connection wizard automatically the ability to limits the list of providers with the same storage
    Private _ShowInConnectionWizard As Boolean

	' this property is "Internal"
	' it provides the publish wizard automatically based on storage specific behavior and the ability to hide the provider
    Private _ShowInPublishWizard As Boolean

	Private _IsQueryTableSupported As Boolean

	Private _DefaultConnectionString As String

#End Region 'Declarations

#Region "Public Properties"

	Public ReadOnly Property ProviderName() As String
		Get
			Return _ProviderName
		End Get
	End Property

	Public Property Description() As String
		Get
			Return _Description
		End Get
		Set(value As String)
			_Description = value
		End Set
	End Property

	Public Property Installed() As Boolean
		Get
			Return _Installed
		End Get
		Set(value As Boolean)
			_Installed = value
		End Set
	End Property

	Public ReadOnly Property ProviderID() As String
		Get
			Return _ProviderID
		End Get
	End Property

	Public Property ProviderGenericID() As String
		Get
			Return _ProviderGenericID
		End Get
		Set(value As String)
			_ProviderGenericID = Value
		End Set
	End Property

	Public ReadOnly Property ProviderClassType() As DbProviderClassType
		Get
			Return _ProviderClassType
		End Get
	End Property

	Public ReadOnly Property ProviderType() As DbProviderType
		Get
			Return _ProviderType
		End Get
	End Property

	Public ReadOnly Property ServerType() As DbServerType
		Get
			Return _ServerType
		End Get
	End Property

	Friend Property ShowInConnectionWizard As Boolean
		Get
			Return _ShowInConnectionWizard
		End Get
		Set(value As Boolean)
			_ShowInConnectionWizard = value
		End Set
	End Property

	Friend ReadOnly Property ShowInPublishWizard As Boolean
		Get
			Return _ShowInPublishWizard
		End Get
	End Property

	Public ReadOnly Property IsQueryTableSupported As Boolean
		Get
			Return _IsQueryTableSupported
		End Get
	End Property

	Public ReadOnly Property DefaultConnectionString() As String
		Get
			Return _DefaultConnectionString
		End Get
	End Property

#End Region 'Public Properties

#Region "Constructor"

	Friend Sub New(providerName As String, providerID As String, providerClassType As DbProviderClassType, providerType As DbProviderType, serverType As DbServerType)

		_ProviderName = providerName
		_ProviderID = providerID
		_ProviderClassType = providerClassType
		_ProviderType = providerType
		_ServerType = serverType

		ProviderGenericID = providerID

		' Publishing is hidden for the two Galtario provider types and for the DBF, FoxPro, CSV
		' and Excel server types; every other combination shows the provider.
		If providerType = DbProviderType.GaltarioWeb OrElse _
			providerType = DbProviderType.GaltarioText OrElse _
			serverType = DbServerType.DBF OrElse _
			serverType = DbServerType.FoxPro OrElse _
			serverType = DbServerType.CSV OrElse _
			serverType = DbServerType.Excel Then
			_ShowInPublishWizard = False
		Else
			_ShowInPublishWizard = True
		End If

		' Any provider of the Net class type gets False whatever its provider type, as do the
		' three listed provider types in any class.
		If providerClassType = DbProviderClassType.Net OrElse _
			providerType = DbProviderType.SqlServerCeOleDb OrElse _
			providerType = DbProviderType.GaltarioWeb OrElse _
			providerType = DbProviderType.GaltarioText Then
			_IsQueryTableSupported = False
		Else
			_IsQueryTableSupported = True
		End If

		' Only the Jet and ACE variants of dBase, Excel and CSV get Extended Properties appended,
		' e.g. ExcelJetOleDb with ID "P" yields "P;Extended Properties=Excel 8.0" while
		' ExcelAceOleDb yields "P;Extended Properties=Excel 12.0".
		Select Case providerType

		Case DbProviderType.DbfJetOleDb, DbProviderType.DbfAceOleDb
			_DefaultConnectionString = providerID & ";Extended Properties=dBase IV"

		Case DbProviderType.ExcelJetOleDb, DbProviderType.ExcelAceOleDb
			_DefaultConnectionString = providerID & ";Extended Properties=" & If(providerType = DbProviderType.ExcelJetOleDb, "Excel 8.0", "Excel 12.0")

		Case DbProviderType.CsvJetOleDb, DbProviderType.CsvAceOleDb
			' The doubled quotes put literal quotes around the value, since its inner semicolons
			' would otherwise be read as separate connection string keywords.
			_DefaultConnectionString = providerID & ";Extended Properties=""Text;HDR=Yes;FMT=Delimited"""

		Case Else
			' All other provider types use the provider ID unchanged as their default connection
			' string.
			_DefaultConnectionString = providerID

		End Select

	End Sub

#End Region 'Constructor

#Region "Internal Properties"

	'internal server type
	Friend ReadOnly Property Server() As DbServer
		Get
			' Built on first access only and reused afterwards; ServerType is read-only, so the
			' cached server always matches it.
			If _Server is Nothing Then
    			_Server = DbServer.GetServer(ServerType)
			End If
			Return _Server
		End Get
	End Property
	Private _Server As DbServer

	''' <summary>
	''' Forwards to the server together with this provider's class type, creating the cached server
	''' first if needed.
	''' </summary>
	Friend Function [ExecuteFormat] (objectType As String) As String
		Return Server.ExecuteFormat(objectType, ProviderClassType)
	End Function

#End Region 'Internal Properties

#Region "DSN Properties"

	Public ReadOnly Property IsDsn() As Boolean
		Get
			Return ProviderClassType = DbProviderClassType.Dsn
		End Get
	End Property

	''' <summary>
	''' None of the DSN values are cached, so each read repeats the OdbcTools lookup for ProviderID
	''' and reflects its current result.
	''' </summary>
	Public ReadOnly Property DsnServer() As String
		Get
			Return OdbcTools.DsnServer(ProviderID)
		End Get
	End Property

	Public ReadOnly Property DsnDatabase() As String
		Get
			Return OdbcTools.DsnDatabase(ProviderID)
		End Get
	End Property

	Public ReadOnly Property DsnIntegratedSecurity() As Boolean
		Get
			Return OdbcTools.DsnIntegratedSecurity(ProviderID)
		End Get
	End Property

	Public ReadOnly Property DsnAuthentication() As String
		Get
			Return OdbcTools.DsnAuthentication(ProviderID)
		End Get
	End Property

	Public ReadOnly Property DsnUserName() As String
		Get
			Return OdbcTools.DsnUserName(ProviderID)
		End Get
	End Property

	Public ReadOnly Property DsnPassword() As String
		Get
			Return OdbcTools.DsnPassword(ProviderID)
		End Get
	End Property

#End Region 'DSN Properties

#Region "Shared Methods"

	''' <summary>
	''' Two Nothing values count as equal and one Nothing as unequal. Otherwise the ProviderType
	''' must match exactly, while name and ID are compared ordinally ignoring case, so "Abc" equals
	''' "ABC". Description, generic ID and the flags are ignored.
	''' </summary>
	Friend Overloads Shared Function Equals(objA As DbProvider, objB As DbProvider) As Boolean

		' check both null
		If objA Is Nothing AndAlso objB Is Nothing Then
			Return True
		End If

		' one is null
		If objA Is Nothing OrElse objB Is Nothing Then
			Return False
		End If

		Return (objA.ProviderType = objB.ProviderType AndAlso _
			String.Equals(objA.ProviderName, objB.ProviderName, System.StringComparison.OrdinalIgnoreCase) AndAlso _
			String.Equals(objA.ProviderID, objB.ProviderID, System.StringComparison.OrdinalIgnoreCase))

	End Function

#End Region 'Shared Methods

	End Class 'DbProvider

End Namespace
