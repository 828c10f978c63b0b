Namespace Global.Galtario.gsqlcmd

''' <summary>
''' An opened application configuration file, handed back to AppConfigHelper to read settings.
''' </summary>
Friend NotInheritable Class AppConfig

    ''' <summary>
    ''' The configuration as System.Configuration reads it.
    ''' </summary>
    Friend ReadOnly Property Configuration As System.Configuration.Configuration

    Friend Sub New(configuration As System.Configuration.Configuration)
        Me.Configuration = configuration
    End Sub

End Class

End Namespace
