Namespace Global.Galtario.gsqlcmd

''' <summary>
''' Locates the configuration files of the program and reads its appSettings. The files are
''' standard .config XML, read through System.Configuration.
''' </summary>
Friend NotInheritable Class AppConfigHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Opens the application's configuration file, beside the program. A missing file gives a
    ''' configuration without settings, so every value falls back to its default.
    ''' </summary>
    Friend Shared Function OpenExeConfiguration() As AppConfig
        ' The file is mapped by name rather than taken from the entry assembly, so the same file
        ' is read when the program's classes are hosted by another process.
        Dim fileMap As New System.Configuration.ExeConfigurationFileMap() With {.ExeConfigFilename = GetConfigurationFileName()}
        Return New AppConfig(System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(fileMap, System.Configuration.ConfigurationUserLevel.None))
    End Function

    ''' <summary>
    ''' The application's configuration file: the program's assembly file name plus ".config",
    ''' in the program folder, as .NET names it (gsqlcmd.dll.config).
    ''' </summary>
    Friend Shared Function GetConfigurationFileName() As String
        Return Reflection.Assembly.GetExecutingAssembly().Location & ".config"
    End Function

    ''' <summary>
    ''' A configuration file of the same name in the current folder.
    ''' </summary>
    Friend Shared Function GetLocalConfigurationFileName() As String
        Return IO.Path.Combine(Environment.CurrentDirectory, IO.Path.GetFileName(GetConfigurationFileName()))
    End Function

    ''' <summary>
    ''' A configuration file of the same name in a folder under the user's application data, for
    ''' example %APPDATA%\Company\product on Windows or ~/.config/Company/product on Linux.
    ''' </summary>
    ''' <param name="subPath">The folder under the application data folder.</param>
    Friend Shared Function GetUserConfigurationFileName(subPath As String) As String
        ' Not verified: on Linux the folder may not exist yet, and a verified path is then empty.
        Dim folder As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData, Environment.SpecialFolderOption.DoNotVerify), subPath)
        Return IO.Path.Combine(folder, IO.Path.GetFileName(GetConfigurationFileName()))
    End Function

    ''' <summary>
    ''' The text of an appSettings entry; the default when it is missing or empty.
    ''' </summary>
    Friend Shared Function GetAppSettingsString(config As AppConfig, name As String, defaultValue As String) As String
        Dim setting As System.Configuration.KeyValueConfigurationElement = config?.Configuration?.AppSettings.Settings(name)
        If setting Is Nothing OrElse String.IsNullOrEmpty(setting.Value) Then Return defaultValue
        Return setting.Value
    End Function

    ''' <summary>
    ''' An appSettings entry read as True or False; the default when it is missing, empty or
    ''' neither.
    ''' </summary>
    Friend Shared Function GetAppSettingsBoolean(config As AppConfig, name As String, defaultValue As Boolean) As Boolean
        Dim value As Boolean? = GetAppSettingsNullableBoolean(config, name, Nothing)
        Return If(value.HasValue, value.Value, defaultValue)
    End Function

    ''' <summary>
    ''' An appSettings entry read as True or False; the default (which may be Nothing) when it is
    ''' missing, empty or neither.
    ''' </summary>
    Friend Shared Function GetAppSettingsNullableBoolean(config As AppConfig, name As String, defaultValue As Boolean?) As Boolean?
        Dim text As String = GetAppSettingsString(config, name, Nothing)
        Dim result As Boolean
        If Not String.IsNullOrEmpty(text) AndAlso Boolean.TryParse(text.Trim(), result) Then Return result
        Return defaultValue
    End Function

End Class

End Namespace
