Namespace DbCore

    ''' <summary>
    ''' CSV and other delimited text files through the text drivers of Jet, ACE or ODBC. The folder
    ''' is the database and each file a table, described by the schema.ini beside it: the dBase
    ''' settings with the text driver's own.
    ''' </summary>
    Friend Class DbServerCsv
        Inherits DbServerDbf

        Friend Sub New()
            MyBase.New(DbServerType.CSV)
            Name = "CSV"
            DefaultProvider = "Provider=" & DbProviders.OleDbProviderNames.ACEOLEDB12
            FileNameFilter = "CSV Files (*.csv)|*.csv|Text Files (*.txt)|*.txt|All files (*.*)|*.*"
            ' The text driver can append rows but not update or delete them.
            IsSavingChangesSupported = False
        End Sub

    End Class

End Namespace
