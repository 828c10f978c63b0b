Imports Xunit

''' <summary>
''' The console window modes and the -Window setting of sleep. They call the Windows console API,
''' which is missing here, so a run that reaches it ends with Main's error for a missing library.
''' </summary>
Public Class WindowTests

    <Fact>
    Public Sub EachWindowModeReachesTheConsoleApi()
        If OperatingSystem.IsWindows Then Return

        For Each mode In {"show-window", "hide-window", "minimize-window", "restore-window"}
            Dim r = Program.Run(Nothing, mode)
            Assert.Equal(3, r.ExitCode)
            Assert.Contains("kernel32", r.Output)
            Assert.DoesNotContain("Unhandled exception", r.Output)
        Next
    End Sub

    <Fact>
    Public Sub WindowSettingAppliesOnlyWhileSleepWaits()
        If OperatingSystem.IsWindows Then Return

        Dim applied = Program.Run(Nothing, "sleep", "100", "-Window=hide-window")
        Assert.Equal(3, applied.ExitCode)
        Assert.Contains("kernel32", applied.Output)

        ' No wait, no window mode, or no sleep: nothing is applied and nothing restored.
        For Each args In {({"sleep", "10", "-Window=hide-window"}), ({"sleep", "100", "-Window=stamp"}), ({"stamp", "-Window=HideWindow"})}
            Dim r = Program.Run(Nothing, args)
            Assert.Equal(0, r.ExitCode)
            Assert.DoesNotContain("kernel32", r.Output)
        Next
    End Sub

End Class
