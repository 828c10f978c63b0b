' Keeps authentication data for web services in memory, indexed by service URL, and persists it as
' connection strings in a per-user configuration file. The first lookup loads every connection
' string of the web data provider from that file, passing each through LoadFromConnectionString
' into UpdateAuthData, which performs all inserts into the cache. Within each service URL, an
' entry is stored under its serialized text and, when cached and named, also under its name, so
' one shared instance per name receives updates. SaveConnectionString writes a single entry back
' and replaces a file that cannot be parsed.
Imports System.Configuration
Imports System.IO

Namespace WebAuth
    Friend NotInheritable Class WebAuthCache
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Service URL to per-service dictionary; both levels compare keys ordinally and
        ''' case-sensitively.
        ''' </summary>
        Private Shared ReadOnly Cache As New Dictionary(Of String, IDictionary(Of String, IAuthData))(StringComparer.Ordinal)

        Private Shared ReadOnly Serializer As IWebAuthSerializer = New WebAuthSerialization

        ''' <summary>
        ''' Set before the file is read, so a missing or unreadable file is not retried until
        ''' LoadCache is called with reload True.
        ''' </summary>
        Private Shared CacheLoaded As Boolean

        'Try to recover AuthData of the given address from local cache
        Friend Shared Function GetAuthData(serviceUrl As String) As IList(Of IAuthData)
            Dim result As New List(Of IAuthData)
            If String.IsNullOrEmpty(serviceUrl) Then Return result
            LoadCache(False)
            Dim v As IDictionary(Of String, IAuthData) = Nothing
            If Not Cache.TryGetValue(serviceUrl, v) Then Return result
            ' Only entries whose key equals their own Name are returned, which filters out the
            ' same objects stored under their connection-string keys.
            For Each kvp In v
                If kvp.Value IsNot Nothing AndAlso String.Equals(kvp.Key, kvp.Value.Name, StringComparison.Ordinal) Then result.Add(kvp.Value)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Without a service URL, the text is deserialized into a fresh object that is not cached.
        ''' With one, UpdateAuthData returns the instance already cached for that text, or
        ''' deserializes, merges and caches it. Empty or unreadable data gives Nothing.
        ''' </summary>
        Friend Shared Function GetAuthData(serviceUrl As String, data As String) As IAuthData
            If String.IsNullOrEmpty(data) Then Return Nothing
            Dim v As IAuthData = Nothing
            If String.IsNullOrEmpty(serviceUrl) Then
                v = Serializer.ReadObject(data)
                If v Is Nothing Then Return Nothing
                v.ConnectionString = data
                Return v
            Else
                LoadCache(False)
                UpdateAuthData(serviceUrl, data, v)
                Return v
            End If
        End Function

        ''' <summary>
        ''' ByRef lets the cache replace the caller's object with the shared instance held under the
        ''' same name.
        ''' </summary>
        Friend Shared Sub UpdateAuthData(ByRef authData As IAuthData)
            If authData Is Nothing Then Return
            UpdateAuthData(authData.ServiceUrl, authData.ConnectionString, authData)
        End Sub

        ''' <summary>
        ''' Requires a service URL and either an object or its serialized text. The per-service
        ''' dictionary is created on first use, even if deserialization then fails.
        ''' </summary>
        Friend Shared Sub UpdateAuthData(serviceUrl As String, data As String, ByRef authData As IAuthData)
            If String.IsNullOrEmpty(serviceUrl) Then Return
            If authData Is Nothing AndAlso String.IsNullOrEmpty(data) Then Return

            Dim l As IDictionary(Of String, IAuthData) = Nothing
            If Not Cache.TryGetValue(serviceUrl, l) Then
                l = New Dictionary(Of String, IAuthData)(StringComparer.Ordinal)
                Cache(serviceUrl) = l
            End If

            If authData Is Nothing AndAlso Not l.TryGetValue(data, authData) Then
                authData = Serializer.ReadObject(data)
                If authData Is Nothing Then Return
                authData.ConnectionString = data
            End If
            Dim v As IAuthData = Nothing
            If authData.Cached AndAlso Not String.IsNullOrEmpty(authData.Name) Then
                If Not l.TryGetValue(authData.Name, v) Then
                    l(authData.Name) = authData
                ElseIf Not Object.ReferenceEquals(authData, v) Then
                    ' When a different instance with the same name is already cached, the one with
                    ' the later LastUpdate supplies the values, but the cached instance is what
                    ' remains and is returned. For example, cached at T2 and incoming at T1 keeps
                    ' the cached values, while incoming at T3 copies its parameters and connection
                    ' string into the cached object.
                    If v.LastUpdate >= authData.LastUpdate Then
                        authData = v
                    Else
                        v.SetParams(authData.GetParams(True))
                        v.ConnectionString = authData.ConnectionString
                        authData = v
                    End If
                End If
            End If
            ' The text key is mapped last, so a later lookup of the same text returns the merged
            ' instance.
            l(data) = authData
        End Sub

        'Load cache from the configuration file
        Friend Shared Sub LoadCache(reload As Boolean)
            LoadCache(ConfigurationFileName, GaltarioWebDataProviderName, reload)
        End Sub

        ''' <summary>
        ''' A reload merges into the existing cache rather than clearing it. Only connection strings
        ''' whose provider name matches, ignoring case, are read.
        ''' </summary>
        Friend Shared Sub LoadCache(configFileName As String, providerName As String, reload As Boolean)
            If CacheLoaded AndAlso Not reload Then
                Return
            End If
            CacheLoaded = True
            If Not File.Exists(configFileName) Then
                Return
            End If

            Dim config As Configuration = OpenConfig(configFileName)
            If config Is Nothing Then Return

            Dim csc As ConnectionStringSettingsCollection = config.ConnectionStrings.ConnectionStrings
            For Each cs As ConnectionStringSettings In csc
                'only load those settings for Galtario.Data.Web provider, ignore others
                If String.Equals(cs.ProviderName, providerName, StringComparison.OrdinalIgnoreCase) Then
                    LoadFromConnectionString(cs.ConnectionString)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Unnamed entries are skipped, and the raw connection string becomes the object's text
        ''' key.
        ''' </summary>
        Private Shared Sub LoadFromConnectionString(connectionString As String)
            Dim authData As IAuthData = WebAuthSerialization.CreateFromConnectionString(connectionString)
            If authData IsNot Nothing AndAlso Not String.IsNullOrEmpty(authData.Name) Then
                authData.ConnectionString = connectionString
                UpdateAuthData(authData)
            End If
        End Sub

        Friend Shared Property GaltarioWebDataProviderName As String = "Galtario.Data.Web"

        Friend Shared Function GetConfigurationFolder() As String
            ' Resolves to a per-user path such as <LocalApplicationData>\Galtario\Connections.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Path.Combine("Galtario", "Connections"))
        End Function

        Friend Shared Function GetDefaultConfigurationFileName() As String
            Return Path.Combine(GetConfigurationFolder, "Galtario.Data.Web.dll.config")
        End Function

        Private Shared _ConfigurationFileName As String
        Friend Shared Property ConfigurationFileName As String
            Get
                ' An empty or Nothing value set below falls back to the default path on the next
                ' read.
                If String.IsNullOrEmpty(_ConfigurationFileName) Then
                    _ConfigurationFileName = GetDefaultConfigurationFileName()
                End If
                Return _ConfigurationFileName
            End Get
            Set(value As String)
                _ConfigurationFileName = value
            End Set
        End Property

        Friend Shared Function SaveConnectionString(authData As IAuthData) As Boolean
            Dim err As String = Nothing
            ' Any error text from the save is discarded; only the Boolean reaches the caller.
            Return SaveConnectionString(ConfigurationFileName, authData.Name, WebAuthCache.GaltarioWebDataProviderName, authData.ConnectionString, err)
        End Function

        Private Shared Function OpenConfig(configFileName As String) As Configuration
            Dim fileMap As ExeConfigurationFileMap
            fileMap = New ExeConfigurationFileMap() With {.ExeConfigFilename = configFileName}
            Dim config As Configuration = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)
            Try
                'throw an error if the file is corrupted and cannot be loaded
                Dim t = config.ConnectionStrings
            Catch ex As ConfigurationErrorsException
                Return Nothing
            End Try
            Return config
        End Function

        ''' <summary>
        ''' A file that cannot be parsed is deleted and reopened as an empty configuration, losing
        ''' all its entries. If deletion fails, message receives the error and Nothing is returned.
        ''' </summary>
        Private Shared Function ForceOpenConfig(configFileName As String, ByRef message As String) As Configuration
            Dim config = OpenConfig(configFileName)
            If config IsNot Nothing Then
                Return config
            End If
            'delete config file if it's corrupted
            Try
                File.Delete(configFileName)
            Catch ex As Exception
                message = ex.Message
                Return Nothing
            End Try
            config = OpenConfig(configFileName)
            Return config
        End Function

        ''' <summary>
        ''' Returns False, leaving message untouched, when any argument is empty. An entry that
        ''' already has the same provider, ignoring case, and the same connection string returns
        ''' True without writing. Otherwise the entry is added or overwritten and the file saved,
        ''' and a save failure is reported through message.
        ''' </summary>
        Friend Shared Function SaveConnectionString(configFileName As String, connectionStringName As String, providerName As String, connectionString As String, ByRef message As String) As Boolean
            If String.IsNullOrEmpty(configFileName) Then Return False
            If String.IsNullOrEmpty(connectionStringName) Then Return False
            If String.IsNullOrEmpty(providerName) Then Return False
            If String.IsNullOrEmpty(connectionString) Then Return False

            Dim config As Configuration = ForceOpenConfig(configFileName, message)
            If config Is Nothing Then Return False

            Dim csc As ConnectionStringSettingsCollection = config.ConnectionStrings.ConnectionStrings
            Dim cs As ConnectionStringSettings = csc(connectionStringName)
            If cs Is Nothing Then
                cs = New ConnectionStringSettings(connectionStringName, connectionString, providerName)
                csc.Add(cs)
            ElseIf String.Equals(cs.ProviderName, providerName, StringComparison.OrdinalIgnoreCase) AndAlso cs.ConnectionString = connectionString Then
                Return True
            Else
                cs.ProviderName = providerName
                cs.ConnectionString = connectionString
            End If
            Try
                config.Save()
            Catch ex As Exception
                message = ex.Message
                Return False
            End Try
            Return True
        End Function

        ''' <summary>
        ''' The serialized text is computed once and stored on the object, so later calls return
        ''' that text even if the object has changed since. Anything that is not an IAuthData gives
        ''' Nothing.
        ''' </summary>
        Friend Shared Function GetSerializedAuthData(authDataObject As Object) As String
            Dim authData As IAuthData = TryCast(authDataObject, IAuthData)
            If authData Is Nothing Then Return Nothing
            If String.IsNullOrEmpty(authData.ConnectionString) Then
                authData.ConnectionString = Serializer.WriteObject(authData)
            End If
            Return authData.ConnectionString
        End Function
    End Class
End Namespace
