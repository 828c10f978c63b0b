Namespace DbCore

    ''' <summary>
    ''' CSV and other delimited text files through the text drivers of Jet, ACE or ODBC. The folder
    ''' is the database and each file a table, described by the schema.ini beside it; Jet SQL
    ''' brackets quote names.
    ''' </summary>
    Friend Class DbServerCsv
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.CSV)
            Name = "CSV"
            DefaultProvider = "Provider=" & DbProviders.OleDbProviderNames.ACEOLEDB12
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
            IsFolderAsDatabase = True
            IsFileNameSupported = True
            FileNameFilter = "CSV Files (*.csv)|*.csv|Text Files (*.txt)|*.txt|All files (*.*)|*.*"
            IsSqlDB = True
            IsStoredProcedureSupported = False
            ' The text driver does not take part in transactions.
            IsTransactionSupported = False
            IsMultiCommandsSupported = False
            ' No metadata queries exist for text files, so objects are read with SELECT *.
            IsFrameworkSupported = False
            IsQueryListSupported = True
            ' The text driver can append rows but not update or delete them.
            IsSavingChangesSupported = False
            IsSchemaRequired = False
            IsSchemaSupported = False
            IsDatabaseObjectInUppercase = False
            IsDatabaseObjectInLowercase = False
            IsColumnNameInUppercase = False
            IsColumnNameInLowercase = False
            DelimitedChar = "]"c
            ObjectNameFormat = "[{0}]"
            ColumnNameFormat = "[{0}]"
            StringValueFormat = "'{0}'"
            ' Jet SQL has TOP without parentheses and no OFFSET, so no skip format is set.
            SelectTopFormat = "SELECT TOP {4}{0}FROM{1}{2}{3}"
            SelectFieldValues = "SELECT DISTINCT TOP {2} {1} FROM {0} ORDER BY {1}"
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
