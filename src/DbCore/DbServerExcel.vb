Namespace DbCore

    ''' <summary>
    ''' Excel workbooks through the ACE or Jet OLE DB providers or the ODBC Excel driver. The
    ''' workbook is the file and each sheet or named range a table: the dBase settings, but with a
    ''' file rather than a folder as the database.
    ''' </summary>
    Friend Class DbServerExcel
        Inherits DbServerDbf

        Friend Sub New()
            MyBase.New(DbServerType.Excel)
            Name = "Microsoft Excel"
            DefaultProvider = "Provider=" & DbProviders.OleDbProviderNames.ACEOLEDB12
            IsFolderAsDatabase = False
            FileNameFilter = "Microsoft Excel Workbooks (*.xlsx;*.xlsm;*.xlsb;*.xls)|*.xlsx;*.xlsm;*.xlsb;*.xls|All files (*.*)|*.*"
        End Sub

    End Class

End Namespace
