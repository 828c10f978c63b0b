Namespace DbCore

    ''' <summary>
    ''' OData and other web services reached through the web provider. The service URL takes the
    ''' place of server and database, queries are URLs rather than SQL, and parameters are written
    ''' as {name} or {name=value} in the URL.
    ''' </summary>
    Friend Class DbServerOData
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.OData)
            Name = "OData"
            DefaultProvider = DbProviders.NetProviderNames.GaltarioDataWeb
            IsServerSupported = False
            IsServerRequired = False
            IsServerNameCaseSensitive = False
            IsDatabaseSupported = False
            IsDatabaseDiscoverable = False
            ' Windows authentication is offered, but a service is anonymous unless told otherwise.
            IsIntegratedSecuritySupported = True
            IsIntegratedSecurityByDefault = False
            IsUserNameSupported = True
            IsPasswordSupported = True
            IsPasswordRequired = False
            IsCommandTimeoutSupported = True
            IsFolderAsDatabase = False
            IsFileNameSupported = False
            FileNameFilter = String.Empty
            IsSqlDB = False
            IsStoredProcedureSupported = False
            IsTransactionSupported = False
            IsMultiCommandsSupported = False
            IsFrameworkSupported = False
            IsQueryListSupported = True
            IsSavingChangesSupported = False
            IsSchemaRequired = False
            IsSchemaSupported = False
            IsDatabaseObjectInUppercase = False
            IsDatabaseObjectInLowercase = False
            IsColumnNameInUppercase = False
            IsColumnNameInLowercase = False
            ' URL names are not quoted.
            ObjectNameFormat = "{0}"
            ColumnNameFormat = "{0}"
            CodeParameterFormat = "{{{0}}}"
            SqlParameterPattern = UrlParameterPattern
            SqlParameterRegex = UrlParameterRegex
            PrintTotalFormat = Nothing
            RegisterDataTypes()
        End Sub

        ''' <summary>
        ''' Registers only the base data types, as for unknown servers.
        ''' </summary>
        Protected Overrides Sub RegisterDataTypes()
            CreateDataTypes()
        End Sub

    End Class

End Namespace
