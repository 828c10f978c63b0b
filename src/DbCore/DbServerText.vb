Namespace DbCore

    ''' <summary>
    ''' Text files and pages read by the text provider. The file name or URL is the whole
    ''' connection, queries are not SQL, and parameters are written as {name} or {name=value}.
    ''' </summary>
    Friend Class DbServerText
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.Text)
            Name = "Text"
            DefaultProvider = DbProviders.NetProviderNames.GaltarioDataText
            IsServerSupported = False
            IsServerRequired = False
            IsServerNameCaseSensitive = False
            IsDatabaseSupported = False
            IsDatabaseDiscoverable = False
            IsIntegratedSecuritySupported = False
            IsIntegratedSecurityByDefault = False
            IsUserNameSupported = False
            IsPasswordSupported = False
            IsPasswordRequired = False
            IsCommandTimeoutSupported = False
            IsFolderAsDatabase = False
            IsFileNameSupported = True
            FileNameFilter = "Text Files (*.txt)|*.txt|All files (*.*)|*.*"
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
