Namespace DbCore

    ''' <summary>
    ''' Visual FoxPro tables through the VFP OLE DB provider: dBase settings with a database
    ''' container (.dbc) or a folder of free tables as the file.
    ''' </summary>
    Friend Class DbServerFoxPro
        Inherits DbServerDbf

        Friend Sub New()
            MyBase.New(DbServerType.FoxPro)
            Name = "Visual FoxPro"
            DefaultProvider = "Provider=" & DbProviders.OleDbProviderNames.VFPOLEDB
            FileNameFilter = "Visual FoxPro Databases (*.dbc)|*.dbc|Visual FoxPro Tables (*.dbf)|*.dbf|All files (*.*)|*.*"
        End Sub

    End Class

End Namespace
