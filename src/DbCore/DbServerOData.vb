Namespace DbCore

    ''' <summary>
    ''' OData and other web services reached through the web provider. The service URL takes the
    ''' place of server and database, queries are URLs rather than SQL, and parameters are written
    ''' as {name} or {name=value} in the URL. The text provider shares these settings.
    ''' </summary>
    Friend Class DbServerOData
        Inherits DbServer

        Friend Sub New()
            Me.New(DbServerType.OData)
            Name = "OData"
            DefaultProvider = DbProviders.NetProviderNames.GaltarioDataWeb
            ' Windows authentication is offered, but a service is anonymous unless told otherwise.
            IsIntegratedSecurityByDefault = False
            IsPasswordRequired = False
        End Sub

        ''' <summary>
        ''' Takes the type so that DbServerText can share these settings under its own type.
        ''' </summary>
        Protected Sub New(serverType As DbServerType)
            MyBase.New(serverType)
            IsServerSupported = False
            IsServerRequired = False
            IsDatabaseSupported = False
            IsSqlDB = False
            IsStoredProcedureSupported = False
            IsTransactionSupported = False
            IsFrameworkSupported = False
            IsSavingChangesSupported = False
            IsSchemaRequired = False
            IsSchemaSupported = False
            ' Names are not quoted.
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
