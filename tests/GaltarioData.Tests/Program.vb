Imports System.Diagnostics
Imports System.IO
Imports System.Text

''' <summary>
''' Runs the built program the way a user does: dotnet gsqlcmd.dll mode parameters options.
''' </summary>
Friend NotInheritable Class Program

    Private Sub New()
    End Sub

    ''' <summary>The main project's build output, beside which the provider DLLs lie.</summary>
    Friend Shared ReadOnly Property Dll As String = FindDll()

    Private Shared Function FindDll() As String
        ' The test assembly lies in tests/GaltarioData.Tests/bin/<Configuration>/net10.0.
        Dim dir = New DirectoryInfo(AppContext.BaseDirectory)
        Dim configuration = dir.Parent.Name
        Do Until File.Exists(Path.Combine(dir.FullName, "src", "GaltarioData.vbproj"))
            dir = dir.Parent
        Loop
        Return Path.Combine(dir.FullName, "src", "bin", configuration, "net10.0", "gsqlcmd.dll")
    End Function

    ''' <summary>A new empty folder to run in.</summary>
    Friend Shared Function NewFolder() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "gsqlcmd-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Runs gsqlcmd with the arguments in the folder; returns the exit code and the output.</summary>
    Friend Shared Function Run(folder As String, ParamArray args() As String) As (ExitCode As Integer, Output As String)
        Dim info As New ProcessStartInfo("dotnet") With {
            .WorkingDirectory = If(folder, Path.GetTempPath()),
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .RedirectStandardInput = True,
            .UseShellExecute = False,
            .StandardOutputEncoding = Encoding.UTF8
        }
        info.ArgumentList.Add(Dll)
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
