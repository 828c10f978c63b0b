Imports System.Diagnostics
Imports System.IO
Imports System.Text

''' <summary>
''' Runs the built program the way a user does: dotnet gsqlcmd.dll mode parameters options.
''' </summary>
Friend NotInheritable Class Program

    Private Sub New()
    End Sub

    ''' <summary>The program as the build copies it beside the tests, with the provider DLLs and stand-ins.</summary>
    Friend Shared ReadOnly Property Dll As String = Path.Combine(AppContext.BaseDirectory, "gsqlcmd.dll")

    ''' <summary>The MariaDB test database that .ci/run starts on 127.0.0.1.</summary>
    Friend Const MariaDb As String = "MySqlConnector;Server=127.0.0.1;Database=gsqltest;User ID=gsqltest;Password=gsqltest"

    ''' <summary>The PostgreSQL test database that .ci/run starts on 127.0.0.1.</summary>
    Friend Const PostgreSql As String = "Npgsql;Host=127.0.0.1;Database=gsqltest;Username=gsqltest;Password=gsqltest"

    ''' <summary>
    ''' The connection of a server name: mariadb, postgresql, or else the SQLite file test.db in
    ''' the folder, made on first use.
    ''' </summary>
    Friend Shared Function Connection(server As String, folder As String) As String
        Select Case server
            Case "mariadb"
                Return MariaDb
            Case "postgresql"
                Return PostgreSql
        End Select
        If Not File.Exists(Path.Combine(folder, "test.db")) Then Run(folder, "create-database", "test.db")
        Return "test.db"
    End Function

    ''' <summary>A new empty folder to run in.</summary>
    Friend Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "gsqlcmd-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Runs gsqlcmd with the arguments in the folder; returns the exit code and the output.</summary>
    Friend Shared Function Run(folder As String, ParamArray args() As String) As (ExitCode As Integer, Output As String)
        Return RunDll(Dll, folder, args)
    End Function

    ''' <summary>Runs a copy of gsqlcmd.dll with the arguments in the folder.</summary>
    Friend Shared Function RunDll(dllPath As String, folder As String, ParamArray args() As String) As (ExitCode As Integer, Output As String)
        Dim info As New ProcessStartInfo("dotnet") With {
            .WorkingDirectory = If(folder, Path.GetTempPath()),
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .RedirectStandardInput = True,
            .UseShellExecute = False,
            .StandardOutputEncoding = Encoding.UTF8
        }
        ' The user's configuration folder is the run's own, so no run sees another's connections.
        info.Environment("XDG_CONFIG_HOME") = Path.Combine(info.WorkingDirectory, ".config")
        info.ArgumentList.Add(dllPath)
        For Each a In args
            info.ArgumentList.Add(a)
        Next
        Using p = Process.Start(info)
            p.StandardInput.Close()
            Dim errorTask = p.StandardError.ReadToEndAsync()
            Dim output = p.StandardOutput.ReadToEnd()
            If Not p.WaitForExit(120000) Then
                p.Kill(True)
                Throw New TimeoutException(String.Join(" ", args))
            End If
            Return (p.ExitCode, output & errorTask.Result)
        End Using
    End Function

End Class
