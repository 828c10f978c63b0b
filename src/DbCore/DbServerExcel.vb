Namespace DbCore

    ''' <summary>
    ''' Excel workbooks through the ACE or Jet OLE DB providers or the ODBC Excel driver. The
    ''' workbook is the file and each sheet or named range a table; Jet SQL brackets quote names.
    ''' </summary>
    Friend Class DbServerExcel
        Inherits DbServer

        Friend Sub New()
            MyBase.New(DbServerType.Excel)
            Name = "Microsoft Excel"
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
            IsFolderAsDatabase = False
            IsFileNameSupported = True
            FileNameFilter = "Microsoft Excel Workbooks (*.xlsx;*.xlsm;*.xlsb;*.xls)|*.xlsx;*.xlsm;*.xlsb;*.xls|All files (*.*)|*.*"
            IsSqlDB = True
            IsStoredProcedureSupported = False
            ' The ISAM drivers do not take part in transactions.
            IsTransactionSupported = False
            IsMultiCommandsSupported = False
            ' No metadata queries exist for sheets, so objects are read with SELECT *.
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
