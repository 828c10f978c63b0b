Namespace DbCore

    ''' <summary>
    ''' dBase tables read through the Jet or ACE OLE DB providers or the ODBC dBase driver. The
    ''' folder is the database and each .dbf file a table, so there is no server, user, schema or
    ''' stored procedure. Names are quoted in Jet SQL brackets. The other file databases (FoxPro,
    ''' CSV, Excel) share these settings.
    ''' </summary>
    Friend Class DbServerDbf
        Inherits DbServer

        ''' <summary>
        ''' Takes the type so that the other file databases can share these settings under their
        ''' own type.
        ''' </summary>
        Friend Sub New(serverType As DbServerType)
            MyBase.New(serverType)
            Name = "dBase"
            DefaultProvider = "Provider=" & DbProviders.OleDbProviderNames.JETOLEDB40
            IsServerSupported = False
            IsServerRequired = False
            IsDatabaseSupported = False
            IsIntegratedSecuritySupported = False
            IsIntegratedSecurityByDefault = False
            IsUserNameSupported = False
            IsPasswordSupported = False
            IsPasswordRequired = False
            IsCommandTimeoutSupported = False
            IsFolderAsDatabase = True
            IsFileNameSupported = True
            FileNameFilter = "dBase Files (*.dbf)|*.dbf|All files (*.*)|*.*"
            IsStoredProcedureSupported = False
            ' The ISAM drivers do not take part in transactions.
            IsTransactionSupported = False
            ' No metadata queries exist for file tables, so objects are read with SELECT *.
            IsFrameworkSupported = False
            IsSchemaRequired = False
            IsSchemaSupported = False
            DelimitedChar = "]"c
            ObjectNameFormat = "[{0}]"
            ColumnNameFormat = "[{0}]"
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
