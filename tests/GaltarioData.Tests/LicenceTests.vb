Imports System.IO
Imports System.Linq
Imports Galtario.gsqlcmd
Imports Galtario.RegisterProduct
Imports Xunit

''' <summary>
''' Licence state, registration and updates: the edition label, the registration and updater
''' stand-ins, the row cap of a copy that is not a paid edition, and the rules of RegRegistry and
''' PCode those gates rest on.
''' </summary>
Public Class LicenceTests

    ''' <summary>
    ''' The tests read the row cap of an unpaid edition from the code itself, so they never fix its
    ''' value.
    ''' </summary>
    Private Const Cap As Integer = CommandLineParameters.UnpaidEditionRowLimit

    <Fact>
    Public Sub HelpShowsTheVersionWithTheUnregisteredEdition()
        ' help exits with 1. Its output names the version label with Unregistered and lists every
        ' provider option checked below.
        Dim r = Program.Run(Nothing, "help")
        Assert.Equal(1, r.ExitCode)
        Assert.Contains("gsqlcmd " & RegConfiguration.GetVersionLabel() & " Unregistered", r.Output)
        For Each name In {"-MsSql", "-SqlCe", "-MySql", "-PgSql", "-Oracle", "-DB2", "-NuoDB", "-Snowflake", "-SQLite", "-Knex"}
            Assert.Contains(name, r.Output)
        Next
    End Sub

    <Fact>
    Public Sub RegisterStartsTheWizardOrSaysItIsMissing()
        Dim r = Program.Run(Nothing, "register")
        Assert.Equal(0, r.ExitCode)
        ' With the wizard next to the test program, register exits 0, and the started line comes
        ' from the wizard it launches.
        Assert.Contains("RegisterProduct: started", r.Output)

        ' A private program folder without the wizard: register needs only the program's own files.
        Dim folder = Program.NewFolder()
        ' Only files named gsqlcmd.* are copied, so the new folder has no wizard.
        For Each fileName In Directory.GetFiles(AppContext.BaseDirectory, "gsqlcmd.*")
            File.Copy(fileName, Path.Combine(folder, Path.GetFileName(fileName)))
        Next
        ' RunDll runs the copied program with that folder as its working folder. Exit code 3 and
        ' only the not-found message are expected.
        Dim missing = Program.RunDll(Path.Combine(folder, "gsqlcmd.dll"), folder, "register")
        Assert.Equal(3, missing.ExitCode)
        Assert.Equal(Galtario.Data.My.Resources.RegisterProductWizardNotFound, missing.Output.Trim())
    End Sub

    <Fact>
    Public Sub AutoUpdateStartsTheUpdaterAndANormalRunDoesNot()
        Dim r = Program.Run(Nothing, "auto-update")
        Assert.Equal(0, r.ExitCode)
        Assert.Contains("AutoUpdate: started", r.Output)

        ' del-if-empty on a mask that matches nothing is a normal run. It must exit 0 without
        ' starting the updater.
        Dim normal = Program.Run(Program.NewFolder(), "del-if-empty", "nothing*")
        Assert.Equal(0, normal.ExitCode)
        Assert.DoesNotContain("AutoUpdate", normal.Output)
    End Sub

    <Fact>
    Public Sub MakeAndConvertWriteOnlyTheCappedRowsWhileExecReturnsAll()
        Dim folder = Program.NewFolder()
        ' The row count goes 50 past the cap, so any cut is visible.
        Dim rows = Cap + 50
        File.WriteAllLines(Path.Combine(folder, "rows.csv"),
            {"id,name"}.Concat(Enumerable.Range(1, rows).Select(Function(i) i & ",n" & i)))
        Program.Run(folder, "exec", "lic.db", "CREATE TABLE lic_rows (id int, name text)")

        ' make takes its column list from lic_rows and reads rows.csv as the source.
        Dim make = Program.Run(folder, "make", "lic.db", "rows.csv", "rows.sql", "-Table=lic_rows")
        Assert.Equal(0, make.ExitCode)
        Assert.Contains(Galtario.Data.My.Resources.UnregisteredEditionSqlWarning, make.Output)
        Dim inserts = File.ReadAllLines(Path.Combine(folder, "rows.sql")).Where(Function(s) s.StartsWith("INSERT")).ToArray()
        ' Exactly Cap INSERT lines are written, and the last one holds n & Cap. So rows keep file
        ' order and the cut falls right after row Cap.
        Assert.Equal(Cap, inserts.Length)
        Assert.EndsWith("'n" & Cap & "');", inserts.Last())
        ' On the console the warning is an SQL comment, so the printed script runs as it is.
        File.WriteAllText(Path.Combine(folder, "printed.sql"), Program.Run(folder, "make", "lic.db", "rows.csv", "-Table=lic_rows").Output)
        Assert.Equal(0, Program.Run(folder, "exec", "lic.db", "printed.sql").ExitCode)

        Assert.Equal(0, Program.Run(folder, "convert", "rows.csv", "out.csv").ExitCode)
        ' The expected line count is Cap + 1: the header line plus Cap data rows.
        Assert.Equal(Cap + 1, File.ReadAllLines(Path.Combine(folder, "out.csv")).Length)

        ' The recursive query makes the numbers 1 to rows inside the database, so no table has to
        ' hold them.
        Dim query = "WITH RECURSIVE c(x) AS (SELECT 1 UNION ALL SELECT x + 1 FROM c WHERE x < " & rows & ") SELECT x FROM c"
        Assert.Equal(0, Program.Run(folder, "exec", "lic.db", query, "all.csv").ExitCode)
        ' exec writes the header plus every generated row, so it applies no cap.
        Assert.Equal(rows + 1, File.ReadAllLines(Path.Combine(folder, "all.csv")).Length)
    End Sub

    <Fact>
    Public Sub TheLimitFollowsLimitBelowTheCapAndAllRowsOnlyWhereAllowed()
        ' A limit of 10 stays as given, while 500 is cut down to Cap. The test therefore expects
        ' Cap to lie between 10 and 500.
        Assert.Equal(10, New CommandLineParameters({"gsqlcmd", "convert", "-Limit=10"}).OutputParameters.Limit)
        Assert.Equal(Cap, New CommandLineParameters({"gsqlcmd", "convert", "-Limit=500"}).OutputParameters.Limit)

        ' Allowed after the output settings were built, as exec does it.
        Dim p As New CommandLineParameters({"gsqlcmd", "exec", "x.db", "-Limit=500"})
        ' The parameters exec builds are still capped until AllowUnlimitedRows runs. After that
        ' the given 500 applies.
        Assert.Equal(Cap, p.OutputParameters.Limit)
        p.AllowUnlimitedRows()
        Assert.Equal(500, p.OutputParameters.Limit)
    End Sub

    <Fact>
    Public Sub PCodeReadsTheProductAndTheKey()
        ' The dashes are ignored. Of the digits 1521234567890, the first three give product 152
        ' and the other ten give key 1234567890.
        Dim code As New PCode("15212-34567-890")
        Assert.Equal(152, code.Product)
        Assert.Equal(1234567890UI, code.Key)

        ' Each bad input gives zero for both values: Nothing, too few digits, a non-digit, and
        ' 1529999999999. In that last one the key digits 9999999999 exceed the UInteger maximum of
        ' 4294967295.
        For Each bad In {Nothing, "152-1234", "15x1234567890", "1529999999999"}
            code = New PCode(bad)
            Assert.Equal(0, code.Product)
            Assert.Equal(0UI, code.Key)
        Next
    End Sub

    <Fact>
    Public Sub StoredCodesAreNotRegisteredOffWindowsNorWhenWrong()
        ' The checks below are expected to hold only off Windows, so the test returns early on
        ' Windows.
        If OperatingSystem.IsWindows Then Return

        Assert.False(RegRegistry.IsCodeOK())
        Assert.Null(RegRegistry.ProductCode)
        Assert.False(RegFunctions.Configuration.IsPaidEdition())
        Assert.Equal("Unregistered", RegFunctions.Configuration.GetEditionLabel())

        ' The same ACode and RCode checks IsCodeOK makes, on codes given in place of the registry.
        Dim productCode = "15212-34567-890"
        ' RCode.Code builds a registration code from the product code and the name text. Verify
        ' accepts it for that same name and rejects it for any other.
        Dim regCode = RCode.Code(productCode, "A B C")
        Assert.True(RCode.Verify(productCode, regCode, "A B C"))
        Assert.False(RCode.Verify(productCode, regCode, "X Y Z"))
        Dim values As New Dictionary(Of String, String) From {
            {"ProductCode", productCode}, {"RegistrationCode", regCode}, {"ActivationCode", "1.20991231.AAAA"},
            {"InstallVersion", "1.0"}, {"FirstName", "A"}, {"LastName", "B"}, {"Company", "C"}}
        ' The RCode check above passes, yet IsRegistrationOk still rejects this full set of
        ' values.
        Assert.False(RegConfiguration.IsRegistrationOk(values))
    End Sub

End Class
