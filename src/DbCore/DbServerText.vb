Namespace DbCore

    ''' <summary>
    ''' Text files and pages read by the text provider. The file name or URL is the whole
    ''' connection, queries are not SQL, and parameters are written as {name} or {name=value}, as
    ''' for web services.
    ''' </summary>
    Friend Class DbServerText
        Inherits DbServerOData

        Friend Sub New()
            MyBase.New(DbServerType.Text)
            Name = "Text"
            DefaultProvider = DbProviders.NetProviderNames.GaltarioDataText
            IsIntegratedSecuritySupported = False
            IsIntegratedSecurityByDefault = False
            IsUserNameSupported = False
            IsPasswordSupported = False
            IsPasswordRequired = False
            IsCommandTimeoutSupported = False
            IsFileNameSupported = True
            FileNameFilter = "Text Files (*.txt)|*.txt|All files (*.*)|*.*"
        End Sub

    End Class

End Namespace
