Namespace Global.Galtario.gsqlcmd

''' <summary>
''' The update check options, kept in the Windows registry beside the registration key, and the
''' start of the updater program beside gsqlcmd. Off Windows no options are read or written, so
''' the silent check never starts the updater.
''' </summary>
Friend NotInheritable Class AutoUpdateOptions

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The updater program, in the program folder.
    ''' </summary>
    Private Const UpdaterFileName As String = "AutoUpdate.exe"

    ''' <summary>
    ''' The argument that asks the updater to check quietly and to show itself only when an update
    ''' is found.
    ''' </summary>
    Private Const SilentArgument As String = "-silent"

    ''' <summary>
    ''' The days between two silent checks when the options name none.
    ''' </summary>
    Private Const DefaultCheckPeriod As Integer = 7

    Private Shared _KeyName As String

    ''' <summary>
    ''' Whether silent checks are on (stored as CheckUpdates, a non-zero DWORD).
    ''' </summary>
    Private Shared Property CheckUpdates As Boolean

    ''' <summary>
    ''' The days between silent checks (stored as CheckPeriod).
    ''' </summary>
    Private Shared Property CheckPeriod As Integer = DefaultCheckPeriod

    ''' <summary>
    ''' The time of the last silent check (stored as LastCheckDate, round-trip format);
    ''' Date.MinValue when none.
    ''' </summary>
    Private Shared Property LastCheckDate As Date

    ''' <summary>
    ''' Reads the options from a registry key, such as the registration key's sibling AutoUpdate.
    ''' </summary>
    ''' <param name="keyName">The full key name, starting with HKEY_CURRENT_USER.</param>
    Friend Shared Sub LoadOptions(keyName As String)
        _KeyName = keyName
        ' The registration store reads nothing off Windows, so the options keep their defaults.
        CheckUpdates = RegisterProduct.RegRegistry.GetInteger(keyName, "CheckUpdates", 0) <> 0
        Dim period As Integer = RegisterProduct.RegRegistry.GetInteger(keyName, "CheckPeriod", DefaultCheckPeriod)
        If period >= 0 Then CheckPeriod = period
        LastCheckDate = RegisterProduct.RegRegistry.GetDate(keyName, "LastCheckDate")
    End Sub

    ''' <summary>
    ''' True when silent checks are on and the check period has passed since the last one.
    ''' </summary>
    Friend Shared ReadOnly Property CheckUpdatesRequired As Boolean
        Get
            Return CheckUpdates AndAlso LastCheckDate.AddDays(CheckPeriod) <= Date.Now
        End Get
    End Property

    ''' <summary>
    ''' Starts the updater for a silent check and records the time, so the next check waits for
    ''' the check period.
    ''' </summary>
    Friend Shared Sub StartCheckUpdates()
        LastCheckDate = Date.Now
        If Not String.IsNullOrEmpty(_KeyName) Then
            RegisterProduct.RegRegistry.SetDate(_KeyName, "LastCheckDate", LastCheckDate)
        End If

        Helpers.CommandLine.StartProcess(GetExecutable(), SilentArgument)
    End Sub

    ''' <summary>
    ''' Starts the updater for the user to check and install updates.
    ''' </summary>
    Friend Shared Sub StartExecutable()
        Helpers.CommandLine.StartProcess(GetExecutable(), Nothing)
    End Sub

    ''' <summary>
    ''' The updater's path, in the folder of the program.
    ''' </summary>
    Private Shared Function GetExecutable() As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location), UpdaterFileName)
    End Function

End Class

End Namespace
