Imports System.IO
Imports Xunit

''' <summary>
''' The jobs of the program's start: help, version, stamp, sleep and the command-line errors.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub NoModeShowsDefaultHelp()
        ' With no folder and no arguments, the run prints the default help, exits with 1 and shows
        ' no key prompt.
        Dim r = Program.Run(Nothing)
        Assert.Equal(1, r.ExitCode)
        Assert.Contains("gsqlcmd", r.Output)
        Assert.DoesNotContain("Press any key", r.Output)
    End Sub

    <Fact>
    Public Sub HelpModeShowsFullHelpAndHelpOptionShortHelp()
        Dim full = Program.Run(Nothing, "help")
        ' The -? option shows short help for the mode. Both forms exit with 1, and the full text
        ' is the longer one.
        Dim [short] = Program.Run(Nothing, "stamp", "-?")
        Assert.Equal(1, full.ExitCode)
        Assert.Equal(1, [short].ExitCode)
        Assert.Contains("make-create", full.Output)
        Assert.True(full.Output.Length > [short].Output.Length)
    End Sub

    <Fact>
    Public Sub VersionPrintsAndComparesVersions()
        Dim r = Program.Run(Nothing, "version")
        Assert.Equal(0, r.ExitCode)
        Assert.Matches("\d+\.\d+", r.Output)
        ' Exit code 3 means the program's version is below the requested one, 0 means it is at
        ' least that version, and 2 means the argument could not be parsed.
        Assert.Equal(3, Program.Run(Nothing, "version", "99.0").ExitCode)
        Assert.Equal(0, Program.Run(Nothing, "version", "0.1").ExitCode)
        Dim bad = Program.Run(Nothing, "version", "abc")
        Assert.Equal(2, bad.ExitCode)
        Assert.Contains("abc", bad.Output)
    End Sub

    <Fact>
    Public Sub StampPrintsNowOrTheTimeOfAFile()
        Dim folder = Program.NewFolder()
        Dim r = Program.Run(folder, "stamp")
        Assert.Equal(0, r.ExitCode)
        ' The default stamp is eight digits, a dash, then six digits. A format argument replaces
        ' that default.
        Assert.Matches("^\d{8}-\d{6}\s*$", r.Output)
        Assert.Matches("^\d{4}-\d{2}-\d{2}\s*$", Program.Run(folder, "stamp", "yyyy-MM-dd").Output)
        File.WriteAllText(Path.Combine(folder, "a.txt"), "x")
        File.SetLastWriteTime(Path.Combine(folder, "a.txt"), New DateTime(2020, 5, 6, 7, 8, 9))
        ' The file's last-write time is used. The file name and the format may come in either
        ' order.
        Assert.Equal("07:08", Program.Run(folder, "stamp", "a.txt", "HH:mm").Output.Trim())
        Assert.Equal("2020", Program.Run(folder, "stamp", "yyyy", "a.txt").Output.Trim())
    End Sub

    <Fact>
    Public Sub SleepWaits()
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Dim r = Program.Run(Nothing, "sleep", "300")
        Assert.Equal(0, r.ExitCode)
        ' The run must not return before the requested 300 milliseconds have passed.
        Assert.True(watch.ElapsedMilliseconds >= 300)
    End Sub

    <Theory>
    <InlineData("nosuchmode", "nosuchmode")>
    <InlineData("stamp -nosuchoption", "nosuchoption")>
    <InlineData("stamp a b c", "c")>
    Public Sub CommandLineErrorsExitWithTwo(commandLine As String, shown As String)
        ' Each case is split at spaces into separate arguments. An unknown mode, an unknown option
        ' or one argument too many each exits with 2, and the offending word is echoed.
        Dim r = Program.Run(Nothing, commandLine.Split(" "c))
        Assert.Equal(2, r.ExitCode)
        Assert.Contains(shown, r.Output)
    End Sub

    <Fact>
    Public Sub TooFewParametersExitWithTwo()
        ' show-connection without its parameters still exits with 2 and prints a message.
        Dim r = Program.Run(Nothing, "show-connection")
        Assert.Equal(2, r.ExitCode)
        Assert.NotEqual("", r.Output.Trim())
    End Sub

End Class
