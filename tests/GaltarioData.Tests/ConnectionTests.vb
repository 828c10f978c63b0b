Imports System.IO
Imports System.Text
Imports Galtario.gsqlcmd
Imports Xunit

''' <summary>
''' The connection jobs: named connections in the local, user and application configuration
''' files, show-connection, show-providers, edit-connections and create-database.
''' </summary>
Public Class ConnectionTests

    Private Const MariaDbConnection As String = "Server=127.0.0.1;Database=gsqltest;User ID=gsqltest;Password=gsqltest"
    Private Const PostgreSqlConnection As String = "Host=127.0.0.1;Database=gsqltest;Username=gsqltest;Password=gsqltest"

    ''' <summary>A configuration file with the named connections, each name, provider, connection string.</summary>
    Private Shared Function ConfigXml(ParamArray connections()() As String) As String
        ' Each argument is a three-item array of name, provider and connection string. The values
        ' are written into the attributes as they are, so they must hold no quote, ampersand or
        ' angle bracket. Called with no arguments, it gives an empty connectionStrings section.
        Dim sb As New StringBuilder("<?xml version=""1.0"" encoding=""utf-8""?><configuration><connectionStrings>")
        For Each c In connections
            sb.AppendFormat("<add name=""{0}"" providerName=""{1}"" connectionString=""{2}"" />", c(0), c(1), c(2))
        Next
        Return sb.Append("</connectionStrings></configuration>").ToString()
    End Function

    ''' <summary>Writes the local file in the folder, and the user file when given.</summary>
    Private Shared Sub WriteConfigs(folder As String, local As String, Optional user As String = Nothing)
        ' The local file is gsqlcmd.dll.config in the working folder. The user file goes under
        ' .config/Galtario/gsqlcmd in the same folder, the path that edit-connections
        ' -Location=User reports.
        File.WriteAllText(Path.Combine(folder, "gsqlcmd.dll.config"), local)
        If user IsNot Nothing Then
            ' CreateDirectory makes every missing level and does nothing when the folder exists.
            Dim userFolder = Path.Combine(folder, ".config", "Galtario", "gsqlcmd")
            Directory.CreateDirectory(userFolder)
            File.WriteAllText(Path.Combine(userFolder, "gsqlcmd.dll.config"), user)
        End If
    End Sub

    ''' <summary>
    ''' A private program folder: links to the built program's files with a copy of gsqlcmd.dll and
    ''' its own application configuration file, so the real program folder is never written.
    ''' </summary>
    Private Shared Function ProgramCopy(appConfig As String) As String
        Dim source = Path.GetDirectoryName(Program.Dll)
        Dim copy = Program.NewFolder()
        ' Subfolders and the other files are linked rather than copied, so a copy costs little.
        ' gsqlcmd.dll and its configuration are skipped here because the copy gets its own.
        For Each entry In Directory.GetFileSystemEntries(source)
            Dim name = Path.GetFileName(entry)
            Dim target = Path.Combine(copy, name)
            If Directory.Exists(entry) Then
                Directory.CreateSymbolicLink(target, entry)
            ElseIf name <> "gsqlcmd.dll" AndAlso name <> "gsqlcmd.dll.config" Then
                File.CreateSymbolicLink(target, entry)
            End If
        Next
        ' The program file is copied, so the configuration written beside it is the copy's
        ' application file, the one show-connections lists as App.
        File.Copy(Program.Dll, Path.Combine(copy, "gsqlcmd.dll"))
        File.WriteAllText(Path.Combine(copy, "gsqlcmd.dll.config"), appConfig)
        Return copy
    End Function

    ''' <summary>Runs the gsqlcmd.dll of a program copy in the folder.</summary>
    Private Shared Function RunCopy(copy As String, folder As String, ParamArray args() As String) As (ExitCode As Integer, Output As String)
        ' The copy runs with folder as its working folder and returns the exit code and output of
        ' Program.RunDll.
        Return Program.RunDll(Path.Combine(copy, "gsqlcmd.dll"), folder, args)
    End Function

    Private Shared Function Lines(output As String) As String()
        ' Splitting on both CR and LF and dropping empty entries handles either line ending. For
        ' example, "a\r\n\r\n b" gives {"a", "b"} after the trim, so the assertions compare whole
        ' rows.
        Return output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim()).ToArray()
    End Function

    <Fact>
    Public Sub ShowConnectionsListsLocalUserAndAppConnections()
        ' Connections come from three sources: the application file of the copy, and the local and
        ' user files of a separate working folder.
        Dim copy = ProgramCopy(ConfigXml({"conn_app", "System.Data.SQLite", "Data Source=app.db"}))
        Dim folder = Program.NewFolder()
        WriteConfigs(folder,
                     ConfigXml({"conn_maria", "MySqlConnector", MariaDbConnection}, {"conn_lite", "System.Data.SQLite", "Data Source=l.db"}),
                     ConfigXml({"conn_user", "Npgsql", PostgreSqlConnection}))

        Dim all = RunCopy(copy, folder, "show-connections")
        Assert.Equal(0, all.ExitCode)
        ' The expected order is the local connections in file order, then the user ones, then the
        ' application ones, each after a location label padded to a fixed width.
        Assert.Equal({"Local           conn_maria", "Local           conn_lite", "User            conn_user", "App             conn_app"}, Lines(all.Output))
        ' -Location=User keeps only the rows from the user file.
        Assert.Equal({"User            conn_user"}, Lines(RunCopy(copy, folder, "show-connections", "-Location=User").Output))
        ' A dialect option keeps only the connections of its server.
        Assert.Equal({"Local           conn_maria"}, Lines(RunCopy(copy, folder, "show-connections", "-MySql").Output))
        ' Run in the program folder, the local and the application file are one file, listed once.
        Assert.Equal({"Local           conn_app"}, Lines(RunCopy(copy, copy, "show-connections").Output))
    End Sub

    <Fact>
    Public Sub ShowConnectionPrintsServerDatabaseAndUser()
        Dim folder = Program.NewFolder()
        WriteConfigs(folder, ConfigXml({"conn_maria", "MySqlConnector", MariaDbConnection},
                                       {"conn_pg", "Npgsql", PostgreSqlConnection},
                                       {"conn_lite", "System.Data.SQLite", "Data Source=conn.db"}))

        ' Both server providers print the same labels, so one loop checks them despite their
        ' different key names.
        For Each name In {"conn_maria", "conn_pg"}
            Dim r = Program.Run(folder, "show-connection", name)
            Assert.Equal(0, r.ExitCode)
            Assert.Contains("Connection:     " & name, r.Output)
            Assert.Contains("Server:         127.0.0.1", r.Output)
            Assert.Contains("Database:       gsqltest", r.Output)
            Assert.Contains("Username:       gsqltest", r.Output)
        Next
        Dim lite = Program.Run(folder, "show-connection", "conn_lite")
        Assert.Equal(0, lite.ExitCode)
        ' A SQLite connection shows its Data Source as Filename instead of server and database.
        Assert.Contains("Filename:       conn.db", lite.Output)

        ' A second argument selects one parameter, and the output is its bare value, compared
        ' after a trim.
        Assert.Equal("MySqlConnector", Program.Run(folder, "show-connection", "conn_maria", "provider").Output.Trim())
        Assert.Equal("Npgsql", Program.Run(folder, "show-connection", "conn_pg", "provider").Output.Trim())
        Assert.Equal("gsqltest", Program.Run(folder, "show-connection", "conn_pg", "username").Output.Trim())

        ' The SQL Server provider's builder gives Encrypt as a Boolean.
        Dim sql = Program.Run(folder, "show-connection", "Microsoft.Data.SqlClient;Server=localhost;Database=x;User ID=u;Password=p;Encrypt=true", "connectionstring")
        Assert.Equal(0, sql.ExitCode)
        ' The provider's builder renames Server to Data Source and Database to Initial Catalog,
        ' orders the keys and adds nothing else.
        Assert.Equal("Data Source=localhost;Initial Catalog=x;Password=p;User ID=u;Encrypt=True", sql.Output.Trim())
    End Sub

    <Fact>
    Public Sub ShowConnectionRefusesUnknownParametersAndNames()
        Dim folder = Program.NewFolder()
        WriteConfigs(folder, ConfigXml({"conn_pg", "Npgsql", PostgreSqlConnection}))

        Dim parameter = Program.Run(folder, "show-connection", "conn_pg", "nosuchparameter")
        ' An unknown parameter exits with 2 and an unknown connection name with 3. The output is
        ' the message alone.
        Assert.Equal(2, parameter.ExitCode)
        Assert.Equal("Unknown configuration name: nosuchparameter", parameter.Output.Trim())
        Dim name = Program.Run(folder, "show-connection", "conn_nosuch")
        Assert.Equal(3, name.ExitCode)
        Assert.Equal("Unknown connection: conn_nosuch", name.Output.Trim())
    End Sub

    <Fact>
    Public Sub LocalConnectionsComeBeforeUserConnectionsOfTheSameName()
        Dim folder = Program.NewFolder()
        WriteConfigs(folder,
                     ConfigXml({"conn_same", "Npgsql", PostgreSqlConnection.Replace("gsqltest;User", "localdb;User")}),
                     ConfigXml({"conn_same", "Npgsql", PostgreSqlConnection.Replace("gsqltest;User", "userdb;User")},
                               {"conn_useronly", "MySqlConnector", MariaDbConnection}))

        ' The local definition wins over the user one of the same name, and a name found only in
        ' the user file is still found.
        Assert.Equal("localdb", Program.Run(folder, "show-connection", "conn_same", "database").Output.Trim())
        Assert.Equal("127.0.0.1", Program.Run(folder, "show-connection", "conn_useronly", "server").Output.Trim())
    End Sub

    <Fact>
    Public Sub ShowProvidersListsTheInstalledProvidersDefaultConnectionStrings()
        ' No working folder is given, so only the installed providers are listed.
        Dim r = Program.Run(Nothing, "show-providers")
        Assert.Equal(0, r.ExitCode)
        ' A .NET provider's default connection string is its name, which begins a connection string.
        Dim providers = Lines(r.Output)
        Assert.Contains("MySqlConnector", providers)
        Assert.Contains("Npgsql", providers)
        Assert.Contains("System.Data.SQLite", providers)
        ' The -PgSql option narrows the list to the PostgreSQL provider.
        Assert.Equal({"Npgsql"}, Lines(Program.Run(Nothing, "show-providers", "-PgSql").Output))

        ' A provider DLL that fails to load is skipped; the others are still listed.
        Dim copy = ProgramCopy(ConfigXml())
        ' A file that is not a valid assembly takes the name of a provider library in the copy, so
        ' loading it fails.
        File.WriteAllText(Path.Combine(copy, "MySql.Data.dll"), "garbage")
        r = RunCopy(copy, Program.NewFolder(), "show-providers")
        Assert.Equal(0, r.ExitCode)
        Assert.Contains("Npgsql", Lines(r.Output))
    End Sub

    <Fact>
    Public Sub EditConnectionsStartsTheConnectionManagerOnTheChosenFile()
        Dim folder = Program.NewFolder()
        ' edit-connections prints the configuration file it opens after the gConnectionManager
        ' prefix.
        Dim user = Program.Run(folder, "edit-connections", "-Location=User")
        Assert.Equal(0, user.ExitCode)
        Assert.Equal("gConnectionManager: " & Path.Combine(folder, ".config", "Galtario", "gsqlcmd", "gsqlcmd.dll.config"), user.Output.Trim())
        ' Any other location than User or App opens the local file.
        Assert.Equal("gConnectionManager: " & Path.Combine(folder, "gsqlcmd.dll.config"), Program.Run(folder, "edit-connections").Output.Trim())
    End Sub

    <Fact>
    Public Sub CreateDatabaseMakesASQLiteDatabaseThatExecUses()
        Dim folder = Program.NewFolder()
        ' A name ending in .db is taken as a SQLite file, created in the working folder.
        Dim r = Program.Run(folder, "create-database", "conn.db")
        Assert.Equal(0, r.ExitCode)
        Assert.Contains("conn.db", r.Output)
        Assert.True(File.Exists(Path.Combine(folder, "conn.db")))

        ' The file name serves as the connection, and one call runs two statements separated by a
        ' semicolon. The query output is a header row followed by the value rows.
        Assert.Equal(0, Program.Run(folder, "exec", "conn.db", "CREATE TABLE conn_t (id integer, name text); INSERT INTO conn_t VALUES (1, 'one')").ExitCode)
        Dim rows = Program.Run(folder, "exec", "conn.db", "SELECT name FROM conn_t")
        Assert.Equal(0, rows.ExitCode)
        Assert.Equal({"name", "one"}, Lines(rows.Output))

        ' exec takes the engine's own command too.
        Assert.Equal(0, Program.Run(folder, "exec", "other.db", "CreateDatabase").ExitCode)
        ' The engine command CreateDatabase creates the file named as the connection.
        Assert.True(File.Exists(Path.Combine(folder, "other.db")))

        ' Without a known file type there is no database to create.
        Dim unknown = Program.Run(folder, "create-database", "conn.txt")
        ' conn.txt resolves to no connection, so it fails with the same exit code 3 as an unknown
        ' name.
        Assert.Equal(3, unknown.ExitCode)
        Assert.Contains("Unknown connection: conn.txt", unknown.Output)
    End Sub

    <Fact>
    Public Sub AppSettingsFallBackToTheirDefaults()
        Dim configFile = Path.Combine(Program.NewFolder(), "app.config")
        ' The values cover padded text (" True "), lower-case false, an empty value and a value
        ' that is not a Boolean.
        File.WriteAllText(configFile, "<?xml version=""1.0""?><configuration><appSettings>" &
                             "<add key=""Yes"" value="" True "" /><add key=""No"" value=""false"" />" &
                             "<add key=""Empty"" value="""" /><add key=""Other"" value=""maybe"" />" &
                             "</appSettings></configuration>")
        Dim config As New AppConfig(Configuration.ConfigurationManager.OpenMappedExeConfiguration(
            New Configuration.ExeConfigurationFileMap With {.ExeConfigFilename = configFile}, Configuration.ConfigurationUserLevel.None))

        ' The padded " True " reads as True, so the value is trimmed before parsing.
        Assert.True(AppConfigHelper.GetAppSettingsBoolean(config, "Yes", False))
        Assert.False(AppConfigHelper.GetAppSettingsBoolean(config, "No", True))
        ' With True as the default, "maybe" reads as True.
        Assert.True(AppConfigHelper.GetAppSettingsBoolean(config, "Other", True))
        ' An empty value returns the default, here Nothing.
        Assert.Null(AppConfigHelper.GetAppSettingsNullableBoolean(config, "Empty", Nothing))
        ' A missing key returns the default too.
        Assert.False(AppConfigHelper.GetAppSettingsNullableBoolean(config, "Missing", False))
        ' An empty string value falls back to the default "d". A non-empty value is returned as
        ' written.
        Assert.Equal("d", AppConfigHelper.GetAppSettingsString(config, "Empty", "d"))
        Assert.Equal("maybe", AppConfigHelper.GetAppSettingsString(config, "Other", "d"))
        ' The shipped file leaves every setting empty, so each takes the code's default.
        Assert.Null(AppConfigHelper.GetAppSettingsString(AppConfigHelper.OpenExeConfiguration(), "CutTags", Nothing))
    End Sub

End Class
