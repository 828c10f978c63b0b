Namespace DbCore

    ''' <summary>
    ''' dBase tables read through the Jet or ACE OLE DB providers or the ODBC dBase driver. The
    ''' folder is the database and each .dbf file a table, so there is no server, user, schema or
    ''' stored procedure. Names are quoted in Jet SQL brackets.
    ''' </summary>
    Friend Class DbServerDbf
        Inherits DbServer

        ''' <summary>
        ''' Takes the type so that DbServerFoxPro can share these settings under its own type.
        ''' </summary>
        Friend Sub New(serverType As DbServerType)
            MyBase.New(serverType)
            Name = "dBase"
            DefaultProvider = "Provider=" & DbProviders.OleDbProviderNames.JETOLEDB40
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
            FileNameFilter = "dBase Files (*.dbf)|*.dbf|All files (*.*)|*.*"
            IsSqlDB = True
            IsStoredProcedureSupported = False
            ' The ISAM drivers do not take part in transactions.
            IsTransactionSupported = False
            IsMultiCommandsSupported = False
            ' No metadata queries exist for file tables, so objects are read with SELECT *.
            IsFrameworkSupported = False
            IsQueryListSupported = True
            IsSavingChangesSupported = True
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
