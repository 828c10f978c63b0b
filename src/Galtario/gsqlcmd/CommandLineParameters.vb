Namespace Global.Galtario.gsqlcmd

''' <summary>
''' The command line of the tool: the mode, its positional parameters and the options. Public
''' read/write properties are the options (-Name or -Name=value, matched by Helpers.CommandLine);
''' Friend members are derived from them and are not options.
''' </summary>
Friend Class CommandLineParameters
    Inherits Galtario.Helpers.CommandLine

    ''' <summary>
    ''' Row cap of the output for a copy that is not a paid edition, except where
    ''' AllowUnlimitedRows lifts it (exec, exec-file, get-schema).
    ''' </summary>
    Friend Const UnpaidEditionRowLimit As Integer = 100

#Region " Enums "

    ''' <summary>
    ''' The modes, matched to the second parameter without case, dots or dashes, "+" read as
    ''' "plus". ParameterCount holds the least and the most parameters the mode takes, counting the
    ''' program and the mode; a maximum of 0 means no limit.
    ''' </summary>
    Friend Enum Modes
        ''' <summary>A word that is no mode, or no mode at all.</summary>
        Unknown = 0
        ''' <summary>A statement in place of the mode: a bare SELECT runs as Convert.</summary>
        <Helpers.ParameterCount(2, 4)> ExecDefault
        ''' <summary>help [chm|online]</summary>
        <Helpers.ParameterCount(2, 3)> Help
        ''' <summary>version [required version]</summary>
        <Helpers.ParameterCount(2, 3)> Version
        ''' <summary>stamp [file|format] [format|file]</summary>
        <Helpers.ParameterCount(2, 4)> Stamp
        ''' <summary>sleep &lt;ms|time&gt;</summary>
        <Helpers.ParameterCount(3, 3)> Sleep
        ''' <summary>Starts the registration program.</summary>
        <Helpers.ParameterCount(2, 2)> Register
        ''' <summary>Starts the updater.</summary>
        <Helpers.ParameterCount(2, 2)> AutoUpdate
        ''' <summary>Shows the console window.</summary>
        <Helpers.ParameterCount(2, 2)> ShowWindow
        ''' <summary>Hides the console window.</summary>
        <Helpers.ParameterCount(2, 2)> HideWindow
        ''' <summary>Minimizes the console window.</summary>
        <Helpers.ParameterCount(2, 2)> MinimizeWindow
        ''' <summary>Restores the console window.</summary>
        <Helpers.ParameterCount(2, 2)> RestoreWindow
        ''' <summary>show-connections [-Location=...]</summary>
        <Helpers.ParameterCount(2, 2)> ShowConnections
        ''' <summary>show-connection &lt;connection&gt; [property]</summary>
        <Helpers.ParameterCount(3, 4)> ShowConnection
        ''' <summary>show-providers</summary>
        <Helpers.ParameterCount(2, 2)> ShowProviders
        ''' <summary>edit-connections [-Location=...]</summary>
        <Helpers.ParameterCount(2, 2)> EditConnections
        ''' <summary>create-database &lt;connection|file&gt;</summary>
        <Helpers.ParameterCount(3, 3)> CreateDatabase
        ''' <summary>exec &lt;connection&gt; [query|file|mask|@list] [output]; no query reads standard input.</summary>
        <Helpers.ParameterCount(3, 5)> Exec
        ''' <summary>exec-file &lt;connection&gt; [file] [output]</summary>
        <Helpers.ParameterCount(3, 5)> ExecFile
        ''' <summary>get-schema &lt;connection&gt; [collection|query] [output]</summary>
        <Helpers.ParameterCount(3, 5)> GetSchema
        ''' <summary>convert [input] [output]; no input reads standard input.</summary>
        <Helpers.ParameterCount(2, 4)> Convert
        ''' <summary>download &lt;url|@list&gt; [output]</summary>
        <Helpers.ParameterCount(3, 4)> Download
        ''' <summary>show-roots [input] [output]</summary>
        <Helpers.ParameterCount(2, 4)> ShowRoots
        ''' <summary>clean-html [input] [output]</summary>
        <Helpers.ParameterCount(2, 4)> CleanHtml
        ''' <summary>show-html-tables [input] [output]</summary>
        <Helpers.ParameterCount(2, 4)> ShowHtmlTables
        ''' <summary>make &lt;connection&gt; [input] [output]</summary>
        <Helpers.ParameterCount(3, 5)> Make
        ''' <summary>import &lt;connection&gt; [input]: the make commands run on the connection.</summary>
        <Helpers.ParameterCount(3, 5)> Import
        ''' <summary>make-table-select &lt;connection&gt; [table] [output]; no table reads a line of standard input.</summary>
        <Helpers.ParameterCount(3, 5)> MakeTableSelect
        ''' <summary>make-create [input] [output]</summary>
        <Helpers.ParameterCount(2, 4)> MakeCreate
        ''' <summary>make-fmt [input] [output]</summary>
        <Helpers.ParameterCount(2, 4)> MakeFmt
        ''' <summary>make-ini &lt;input&gt; [output]</summary>
        <Helpers.ParameterCount(3, 4)> MakeIni
        ''' <summary>make-bulk &lt;input&gt; [output]</summary>
        <Helpers.ParameterCount(3, 4)> MakeBulk
        ''' <summary>make-ace &lt;input&gt; [output]</summary>
        <Helpers.ParameterCount(3, 4)> MakeAce
        ''' <summary>make-select &lt;input&gt; [output]</summary>
        <Helpers.ParameterCount(3, 4)> MakeSelect
        ''' <summary>make-fmt+ &lt;input&gt;: the format, ini, create and select files beside the input.</summary>
        <Helpers.ParameterCount(3, 3)> MakeFmtPlus
        ''' <summary>get-auth-code [output]</summary>
        <Helpers.ParameterCount(2, 3)> GetAuthCode
        ''' <summary>get-token [output]</summary>
        <Helpers.ParameterCount(2, 3)> GetToken
        ''' <summary>refresh-token [output]</summary>
        <Helpers.ParameterCount(2, 3)> RefreshToken
        ''' <summary>revoke-token [output]</summary>
        <Helpers.ParameterCount(2, 3)> RevokeToken
        ''' <summary>del-if-html &lt;mask&gt;</summary>
        <Helpers.ParameterCount(3, 3)> DelIfHtml
        ''' <summary>del-if-empty &lt;mask&gt;</summary>
        <Helpers.ParameterCount(3, 3)> DelIfEmpty
    End Enum

    ''' <summary>
    ''' The configuration files that hold named connections.
    ''' </summary>
    Friend Enum ConnectionLocations
        ''' <summary>Local, User and App in that order.</summary>
        All
        ''' <summary>The configuration file in the current folder.</summary>
        Local
        ''' <summary>The configuration file of the user.</summary>
        User
        ''' <summary>The configuration file beside the program.</summary>
        App
    End Enum

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Parses the command line. args(0) is the program, args(1) the mode.
    ''' </summary>
    Friend Sub New(args() As String)
        Me.ParseCommandLine(args)

        ' The base class leaves Mode alone when the second parameter names no mode, and takes a
        ' number for an enum value, so the mode is settled here by name.
        Dim modeName As String = If(Me.Count >= 2, Me(1), Nothing)
        Dim mode As Modes
        ' ExecDefault stands for a statement, not for a word.
        If GetModeByName(modeName, mode) AndAlso mode <> Modes.ExecDefault Then
            Me.Mode = mode
        ElseIf Not String.IsNullOrEmpty(modeName) AndAlso modeName.IndexOfAny({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}) > 0 Then
            ' A statement, such as a bare SELECT, in place of the mode.
            Me.Mode = Modes.ExecDefault
        Else
            Me.Mode = Modes.Unknown
        End If

        ' The text forms of -NameCase; any other value is read as a Boolean.
        Dim value As String = Nothing
        If Me.GetOptionValue(NameOf(NameCase), value) Then
            If String.Equals(value, "Upper", StringComparison.OrdinalIgnoreCase) Then
                Me.NameCase = True
            ElseIf String.Equals(value, "Lower", StringComparison.OrdinalIgnoreCase) Then
                Me.NameCase = False
            End If
        End If

        If Me.GetOptionValue(NameOf(KeyFields), value) AndAlso Not String.IsNullOrEmpty(value) Then
            Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each key As String In value.Split({","c, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                If Not String.IsNullOrWhiteSpace(key) Then keys.Add(key.Trim())
            Next
            If keys.Count > 0 Then Me._KeyFields = keys
        End If

        ' The echo settings are shared by every task.
        CmdEcho.EchoUrl = Me.EchoUrl
        CmdEcho.EchoPostData = Me.EchoPostData
        CmdEcho.EchoInputFileName = Me.EchoInputFileName
        CmdEcho.EchoOutputFileName = Me.EchoOutputFileName
        CmdEcho.EchoWidth = Me.EchoWidth
    End Sub

    ''' <summary>
    ''' True when name, without dots or dashes and with "+" read as "plus", is the name of a mode
    ''' (any case).
    ''' </summary>
    Private Shared Function GetModeByName(name As String, ByRef mode As Modes) As Boolean
        If String.IsNullOrEmpty(name) Then Return False

        Dim s As String = name.Replace(".", "").Replace("-", "").Replace("+", "plus")
        For Each modeName As String In [Enum].GetNames(GetType(Modes))
            If String.Equals(modeName, s, StringComparison.OrdinalIgnoreCase) Then
                mode = CType([Enum].Parse(GetType(Modes), modeName), Modes)
                Return True
            End If
        Next

        Return False
    End Function

#End Region

#Region " Mode and positional parameters "

    ''' <summary>
    ''' The mode. Main turns ExecDefault with a bare SELECT into Convert.
    ''' </summary>
    Friend Property Mode As Modes

    ''' <summary>
    ''' The indexes of the connection, input and output parameters of the current mode; -1 where
    ''' the mode has none. A connection comes first, then the input, then the output.
    ''' </summary>
    Private Sub GetParameterIndexes(ByRef connectionIndex As Integer, ByRef inputIndex As Integer, ByRef outputIndex As Integer)
        connectionIndex = -1
        inputIndex = -1
        outputIndex = -1

        Select Case Me.Mode
            Case Modes.Exec, Modes.ExecFile, Modes.GetSchema, Modes.Make, Modes.Import, Modes.MakeTableSelect
                connectionIndex = 2
                inputIndex = 3
                outputIndex = 4
            Case Modes.ShowConnection, Modes.CreateDatabase
                connectionIndex = 2
            Case Modes.ExecDefault
                ' The statement stands where the mode would be.
                inputIndex = 1
                outputIndex = 2
            Case Modes.Convert, Modes.Download, Modes.ShowRoots, Modes.CleanHtml, Modes.ShowHtmlTables,
                 Modes.MakeCreate, Modes.MakeFmt, Modes.MakeIni, Modes.MakeBulk, Modes.MakeAce, Modes.MakeSelect,
                 Modes.MakeFmtPlus, Modes.DelIfHtml, Modes.DelIfEmpty
                inputIndex = 2
                outputIndex = 3
            Case Modes.GetAuthCode, Modes.GetToken, Modes.RefreshToken, Modes.RevokeToken
                outputIndex = 2
        End Select
    End Sub

    ''' <summary>
    ''' The connection name, connection string or database file of a mode that takes one.
    ''' </summary>
    Friend ReadOnly Property ConnectionName As String
        Get
            Dim connectionIndex, inputIndex, outputIndex As Integer
            Me.GetParameterIndexes(connectionIndex, inputIndex, outputIndex)
            Return If(connectionIndex < 0, Nothing, Me(connectionIndex))
        End Get
    End Property

    ''' <summary>
    ''' The input: a file, mask, query, URL or task list, as the mode reads it. Empty means
    ''' standard input where the mode allows it.
    ''' </summary>
    Friend ReadOnly Property Input As String
        Get
            Dim connectionIndex, inputIndex, outputIndex As Integer
            Me.GetParameterIndexes(connectionIndex, inputIndex, outputIndex)
            Return If(inputIndex < 0, Nothing, Me(inputIndex))
        End Get
    End Property

    ''' <summary>
    ''' The output file or mask. Empty means the console.
    ''' </summary>
    Friend ReadOnly Property Output As String
        Get
            Dim connectionIndex, inputIndex, outputIndex As Integer
            Me.GetParameterIndexes(connectionIndex, inputIndex, outputIndex)
            Return If(outputIndex < 0, Nothing, Me(outputIndex))
        End Get
    End Property

#End Region

#Region " Connection "

    ''' <summary>
    ''' The connection string, set by SqlExec.ParseConnectionString from ConnectionName.
    ''' </summary>
    Friend Property ConnectionString As String

    ''' <summary>
    ''' The provider, set by SqlExec.ParseConnectionString from ConnectionName.
    ''' </summary>
    Friend Property Provider As Galtario.Data.DbCore.DbProvider

    ''' <summary>
    ''' The target connection of make and import.
    ''' </summary>
    Friend Property Connection As Galtario.Data.DbCore.DbObjectConnection

    ''' <summary>
    ''' The server chosen by a dialect option (-MsSql, -MySql, -PgSql...), or the Unknown server,
    ''' which filters nothing, when none is given.
    ''' </summary>
    Friend ReadOnly Property Server As Galtario.Data.DbCore.DbServer
        Get
            Return Galtario.Data.DbCore.DbServer.GetServer(Me.GetServerType())
        End Get
    End Property

    ''' <summary>
    ''' The server of the dialect option, else the server of the parsed connection, else SQL Server.
    ''' </summary>
    Friend ReadOnly Property ServerOrDefault As Galtario.Data.DbCore.DbServer
        Get
            Dim serverType As Galtario.Data.DbCore.DbServerType = Me.GetServerType()
            If serverType <> Galtario.Data.DbCore.DbServerType.Unknown Then Return Galtario.Data.DbCore.DbServer.GetServer(serverType)
            If Me.Provider IsNot Nothing AndAlso Me.Provider.Server IsNot Nothing AndAlso
               Me.Provider.ServerType <> Galtario.Data.DbCore.DbServerType.Unknown Then Return Me.Provider.Server
            Return Galtario.Data.DbCore.DbServer.GetServer(Galtario.Data.DbCore.DbServerType.SqlServer)
        End Get
    End Property

    Private Function GetServerType() As Galtario.Data.DbCore.DbServerType
        If Me.MsSql Then Return Galtario.Data.DbCore.DbServerType.SqlServer
        If Me.SqlCe Then Return Galtario.Data.DbCore.DbServerType.SqlServerCE
        If Me.MySql Then Return Galtario.Data.DbCore.DbServerType.MySQL
        If Me.PgSql Then Return Galtario.Data.DbCore.DbServerType.PostgreSQL
        If Me.Oracle Then Return Galtario.Data.DbCore.DbServerType.Oracle
        If Me.DB2 Then Return Galtario.Data.DbCore.DbServerType.DB2
        If Me.NuoDB Then Return Galtario.Data.DbCore.DbServerType.NuoDB
        If Me.Snowflake Then Return Galtario.Data.DbCore.DbServerType.Snowflake
        If Me.SQLite Then Return Galtario.Data.DbCore.DbServerType.SQLite
        Return Galtario.Data.DbCore.DbServerType.Unknown
    End Function

    ''' <summary>SQL Server dialect; make-fmt+ also writes the bulk and ACE scripts.</summary>
    Public Property MsSql As Boolean
    ''' <summary>SQL Server Compact dialect.</summary>
    Public Property SqlCe As Boolean
    ''' <summary>MySQL and MariaDB dialect.</summary>
    Public Property MySql As Boolean
    ''' <summary>PostgreSQL dialect.</summary>
    Public Property PgSql As Boolean
    ''' <summary>Oracle dialect.</summary>
    Public Property Oracle As Boolean
    ''' <summary>DB2 dialect.</summary>
    Public Property DB2 As Boolean
    ''' <summary>NuoDB dialect.</summary>
    Public Property NuoDB As Boolean
    ''' <summary>Snowflake dialect.</summary>
    Public Property Snowflake As Boolean
    ''' <summary>SQLite dialect.</summary>
    Public Property SQLite As Boolean

    ''' <summary>The configuration files show-connections and edit-connections use.</summary>
    Public Property Location As ConnectionLocations = ConnectionLocations.All

#End Region

#Region " Options "

    ''' <summary>Target table, view, procedure or SQL code of make, import and make-* modes.</summary>
    Public Property Table As String
    ''' <summary>HTML or XML template of the output.</summary>
    Public Property Template As String
    ''' <summary>Task list file, or connection::query that reads the tasks from a database.</summary>
    Public Property TaskFile As String
    ''' <summary>Format file (.fmt) of a text input.</summary>
    Public Property FormatFile As String
    ''' <summary>Files whose names and contents fill the statement, one statement per file.</summary>
    Public Property FromFiles As String
    ''' <summary>name=value pairs of the command values.</summary>
    Public Property [Set] As String
    ''' <summary>name=value pairs added as output columns.</summary>
    Public Property Add As String
    ''' <summary>Data posted to the URL.</summary>
    Public Property PostData As String
    ''' <summary>Number of pages to download.</summary>
    Public Property Pages As Integer
    ''' <summary>A downloaded file keeps the Last-Modified time of the page.</summary>
    Public Property KeepTimestamp As Boolean
    ''' <summary>Rows of the output; 0 means all (capped for a copy that is not a paid edition).</summary>
    Public Property Limit As Integer
    ''' <summary>Rows skipped before the output starts.</summary>
    Public Property Offset As Integer
    ''' <summary>Commands per group of generated SQL; 0 means no groups.</summary>
    Public Property GroupSize As Integer

    ''' <summary>Quote of object names in generated SQL; empty means none.</summary>
    Public Property ObjectNameQuote As String
    ''' <summary>Quote of column names in generated SQL; empty means none.</summary>
    Public Property ColumnNameQuote As String
    ''' <summary>Quote of names in make-select.</summary>
    Public Property UsersQuoteChar As String
    ''' <summary>Generated inserts include identity columns.</summary>
    Public Property InsertIdentity As Boolean
    ''' <summary>Generated inserts include NULL values.</summary>
    Public Property InsertNulls As Boolean
    ''' <summary>Generated scripts end with the totals.</summary>
    Public Property PrintTotals As Boolean
    ''' <summary>Knex seeds delete the table rows first.</summary>
    Public Property Truncate As Boolean
    ''' <summary>make-bulk writes relative file names.</summary>
    Public Property Relative As Boolean
    ''' <summary>true: names in upper case, false: lower case (also Upper or Lower).</summary>
    Public Property NameCase As Boolean?
    ''' <summary>The key columns of make, comma-separated; Nothing keeps the database keys.</summary>
    Public ReadOnly Property KeyFields As ISet(Of String)

    ''' <summary>Make insert commands (the default).</summary>
    Public Property Insert As Boolean
    ''' <summary>Make update commands.</summary>
    Public Property Update As Boolean
    ''' <summary>Make delete commands.</summary>
    Public Property Delete As Boolean
    ''' <summary>Make merge (upsert) commands.</summary>
    Public Property Merge As Boolean
    ''' <summary>Make a Knex.js seed file.</summary>
    Public Property Knex As Boolean

    ''' <summary>
    ''' The operation of make and import; insert when none is named.
    ''' </summary>
    Friend ReadOnly Property Commands As Make.MakeOperations
        Get
            If Me.Knex Then Return Make.MakeOperations.Knex
            If Me.Merge Then Return Make.MakeOperations.Merge
            If Me.Delete Then Return Make.MakeOperations.Delete
            If Me.Update Then Return Make.MakeOperations.Update
            Return Make.MakeOperations.Insert
        End Get
    End Property

    ''' <summary>Prints the command line first.</summary>
    Public Property Echo As Boolean
    ''' <summary>Echoes the URL of each task.</summary>
    Public Property EchoUrl As Boolean
    ''' <summary>Echoes the post data of each task.</summary>
    Public Property EchoPostData As Boolean
    ''' <summary>Echoes the input file of each task.</summary>
    Public Property EchoInputFileName As Boolean
    ''' <summary>Echoes the output file of each task.</summary>
    Public Property EchoOutputFileName As Boolean
    ''' <summary>Width echo lines are cut to; 0 means no cut.</summary>
    Public Property EchoWidth As Integer
    ''' <summary>Database warnings are not printed.</summary>
    Public Property NoWarnings As Boolean
    ''' <summary>exec prints the split commands instead of running them.</summary>
    Public Property Parse As Boolean
    ''' <summary>exec prints the prepared SQL instead of running it.</summary>
    Public Property Prepare As Boolean
    ''' <summary>The output file is opened when the mode ends.</summary>
    Public Property OpenOutput As Boolean

    ''' <summary>HTML is cleaned before it is parsed or saved.</summary>
    Public Property CleanHtml As Boolean
    ''' <summary>HTML comments are cut.</summary>
    Public Property CutComments As Boolean?
    ''' <summary>HTML scripts are cut.</summary>
    Public Property CutScripts As Boolean?
    ''' <summary>HTML styles are cut.</summary>
    Public Property CutStyles As Boolean?
    ''' <summary>HTML tags closed by the cleaner.</summary>
    Public Property AutoCorrectedTags As String
    ''' <summary>HTML attributes cut by the cleaner.</summary>
    Public Property CutAttributes As String
    ''' <summary>HTML elements cut by id.</summary>
    Public Property CutIDs As String
    ''' <summary>HTML tags cut by the cleaner.</summary>
    Public Property CutTags As String

    ''' <summary>
    ''' The authentication of web requests and token modes, in the auth_method=...;name=value form
    ''' (or the named JSON form), or a file that holds it.
    ''' </summary>
    Public Property Auth As String
    ''' <summary>The refresh token of refresh-token.</summary>
    Public Property RefreshToken As String
    ''' <summary>The file the tokens are written to.</summary>
    Public Property TokenJson As String

    ''' <summary>
    ''' The window setting while the program waits: ShowWindow, HideWindow, MinimizeWindow or
    ''' RestoreWindow (written as the modes are).
    ''' </summary>
    Public Property Window As String

#End Region

#Region " Input and parser options "

    ''' <summary>Code page of text input; without it the encoding is detected.</summary>
    Public Property InputCodePage As Integer = Text.Encoding.UTF8.CodePage
    ''' <summary>Column separator of text input.</summary>
    Public Property InputSeparator As String
    ''' <summary>Date format of text input.</summary>
    Public Property InputDateFormat As String
    ''' <summary>First row of text input to read (1-based).</summary>
    Public Property FirstRow As Integer = 1
    ''' <summary>The first row of text input holds the names.</summary>
    Public Property FirstRowHasNames As Boolean?
    ''' <summary>Values of text input lose their quotes.</summary>
    Public Property Unquote As Boolean?
    ''' <summary>The input has a row number column.</summary>
    Public Property HasRowNum As Boolean?
    ''' <summary>The first row number.</summary>
    Public Property RowNumBase As Integer?
    ''' <summary>A row number column is added.</summary>
    Public Property AddRowNum As Boolean
    ''' <summary>Path of the data root in JSON, XML or HTML.</summary>
    Public Property RootPath As String
    ''' <summary>JSON or XML nodes skipped.</summary>
    Public Property SkippedNodes As String
    ''' <summary>JSON or XML nodes kept.</summary>
    Public Property KeptNodes As String
    ''' <summary>XML attributes read as columns.</summary>
    Public Property AttributedColumns As String
    ''' <summary>XML nodes collapsed into one column.</summary>
    Public Property CollapsedNodes As String
    ''' <summary>XML tags ignored.</summary>
    Public Property IgnoredTags As String
    ''' <summary>JSON values are kept as they are.</summary>
    Public Property AsIs As Boolean
    ''' <summary>JSON or XML values become rows.</summary>
    Public Property RowValues As Boolean
    ''' <summary>JSON names start with a capital letter.</summary>
    Public Property CapitalLetter As Boolean
    ''' <summary>JSON is an API result.</summary>
    Public Property ApiResult As Boolean

    ''' <summary>
    ''' The parser options in the dictionary the parsers read. Only options given on the command
    ''' line are in it, so the parsers keep their own defaults otherwise.
    ''' </summary>
    Friend ReadOnly Property ParserParameters As IDictionary(Of String, Object)
        Get
            If Me._ParserParameters Is Nothing Then
                Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For Each name As String In {NameOf(InputSeparator), NameOf(InputDateFormat), NameOf(FirstRow), NameOf(FirstRowHasNames),
                                            NameOf(Unquote), NameOf(HasRowNum), NameOf(RowNumBase), NameOf(AddRowNum),
                                            NameOf(RootPath), NameOf(SkippedNodes), NameOf(KeptNodes), NameOf(AttributedColumns),
                                            NameOf(CollapsedNodes), NameOf(IgnoredTags), NameOf(AsIs), NameOf(RowValues),
                                            NameOf(CapitalLetter), NameOf(ApiResult)}
                    If Me.HasOption(name) Then d(name) = Me.GetType().GetProperty(name).GetValue(Me)
                Next
                Me._ParserParameters = d
            End If
            Return Me._ParserParameters
        End Get
    End Property
    Private _ParserParameters As IDictionary(Of String, Object)

    ''' <summary>
    ''' The encoding of -InputCodePage, or Nothing to detect it.
    ''' </summary>
    Friend ReadOnly Property InputEncoding As Text.Encoding
        Get
            If Not Me.HasOption(NameOf(InputCodePage)) Then Return Nothing
            Return Text.Encoding.GetEncoding(Me.InputCodePage)
        End Get
    End Property

#End Region

#Region " Output options "

    ''' <summary>Code page of the output; without it files are UTF-8 and the console keeps its own.</summary>
    Public Property OutputCodePage As Integer
    ''' <summary>Column separator of CSV output and of -RequiredColumns.</summary>
    Public Property OutputSeparator As String = ","
    ''' <summary>Quote of CSV values; empty means none.</summary>
    Public Property QuoteChar As String = """"
    ''' <summary>Escape of quotes in CSV values.</summary>
    Public Property EscapeChar As String = """"
    ''' <summary>Culture of numbers and dates in the output.</summary>
    Public Property OutputCulture As String
    ''' <summary>Format of date-time values.</summary>
    Public Property DateTimeFormat As String
    ''' <summary>Format of date values.</summary>
    Public Property DateFormat As String
    ''' <summary>Format of time values.</summary>
    Public Property TimeFormat As String
    ''' <summary>The output is appended to the file.</summary>
    Public Property Append As Boolean
    ''' <summary>The output has no header row.</summary>
    Public Property NoHeaders As Boolean
    ''' <summary>Numbers are not rounded.</summary>
    Public Property NoRound As Boolean
    ''' <summary>Title of HTML output.</summary>
    Public Property Title As String
    ''' <summary>Placeholder of the template the output replaces.</summary>
    Public Property PlaceHolder As String
    ''' <summary>HTML and XML output have no template.</summary>
    Public Property NoTemplate As Boolean
    ''' <summary>Root element of XML output; empty writes the rows without one.</summary>
    Public Property XmlRoot As String = "table"
    ''' <summary>Row element of XML output; empty writes the cells without one.</summary>
    Public Property XmlRow As String = "row"
    ''' <summary>Columns the input must have, separated by OutputSeparator.</summary>
    Public Property RequiredColumns As String

    ''' <summary>Tab-separated text output.</summary>
    Public Property TXT As Boolean
    ''' <summary>CSV output.</summary>
    Public Property CSV As Boolean
    ''' <summary>HTML output.</summary>
    Public Property HTM As Boolean
    ''' <summary>XML output.</summary>
    Public Property XML As Boolean
    ''' <summary>JSON output.</summary>
    Public Property JSON As Boolean
    ''' <summary>One output file per row, named by the output mask.</summary>
    Public Property ToFiles As Boolean

    ''' <summary>
    ''' The format option given, else the one of the output file extension, else TXT.
    ''' </summary>
    Friend ReadOnly Property OutputDataFormat As Galtario.Data.Converters.Output.OutputDataFormat
        Get
            If Me.ToFiles Then Return Galtario.Data.Converters.Output.OutputDataFormat.ToFiles
            If Me.JSON Then Return Galtario.Data.Converters.Output.OutputDataFormat.JSON
            If Me.XML Then Return Galtario.Data.Converters.Output.OutputDataFormat.XML
            If Me.HTM Then Return Galtario.Data.Converters.Output.OutputDataFormat.HTM
            If Me.CSV Then Return Galtario.Data.Converters.Output.OutputDataFormat.CSV
            If Me.TXT Then Return Galtario.Data.Converters.Output.OutputDataFormat.TXT

            Dim fileName As String = Me.Output
            Dim extension As String = Nothing
            If Not String.IsNullOrEmpty(fileName) AndAlso fileName.IndexOfAny(IO.Path.GetInvalidPathChars()) < 0 Then
                extension = IO.Path.GetExtension(fileName)
            End If
            Select Case If(extension, String.Empty).ToLowerInvariant()
                Case ".csv"
                    Return Galtario.Data.Converters.Output.OutputDataFormat.CSV
                Case ".htm", ".html"
                    Return Galtario.Data.Converters.Output.OutputDataFormat.HTM
                Case ".xml"
                    Return Galtario.Data.Converters.Output.OutputDataFormat.XML
                Case ".json"
                    Return Galtario.Data.Converters.Output.OutputDataFormat.JSON
                Case Else
                    Return Galtario.Data.Converters.Output.OutputDataFormat.TXT
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The encoding of -OutputCodePage, or Nothing.
    ''' </summary>
    Friend ReadOnly Property OutputEncoding As Text.Encoding
        Get
            If Not Me.HasOption(NameOf(OutputCodePage)) Then Return Nothing
            Return Text.Encoding.GetEncoding(Me.OutputCodePage)
        End Get
    End Property

    ''' <summary>
    ''' The output settings the converters read, built from the options when first used.
    ''' </summary>
    Friend ReadOnly Property OutputParameters As Galtario.Data.Converters.Output.OutputParameters
        Get
            If Me._OutputParameters Is Nothing Then
                Dim c As New Galtario.Data.Converters.Output.OutputParameters With {
                    .OutputDataFormat = Me.OutputDataFormat,
                    .InputEncoding = Me.InputEncoding,
                    .OutputEncoding = Me.OutputEncoding,
                    .OutputCultureInfo = If(String.IsNullOrEmpty(Me.OutputCulture), Nothing, Globalization.CultureInfo.GetCultureInfo(Me.OutputCulture)),
                    .DateTimeFormat = Me.DateTimeFormat,
                    .DateFormat = Me.DateFormat,
                    .TimeFormat = Me.TimeFormat,
                    .OutputSeparator = Me.OutputSeparator,
                    .QuoteChar = Me.QuoteChar,
                    .EscapeChar = Me.EscapeChar,
                    .Add = Me.Add,
                    .Append = Me.Append,
                    .AddRowNum = Me.AddRowNum,
                    .NoHeaders = Me.NoHeaders,
                    .NoRound = Me.NoRound,
                    .Limit = Me.GetOutputLimit(),
                    .Offset = Me.Offset,
                    .Title = Me.Title,
                    .PlaceHolder = Me.PlaceHolder,
                    .Template = Me.Template,
                    .NoTemplate = Me.NoTemplate,
                    .XmlRoot = Me.XmlRoot,
                    .XmlRow = Me.XmlRow
                }
                ' Split by OutputSeparator, so it is set after it.
                c.RequiredColumns = Me.RequiredColumns
                Me._OutputParameters = c
            End If
            Return Me._OutputParameters
        End Get
    End Property
    Private _OutputParameters As Galtario.Data.Converters.Output.OutputParameters

    Private _UnlimitedRows As Boolean

    ''' <summary>
    ''' Lets the output follow -Limit in any edition (exec, exec-file and get-schema).
    ''' </summary>
    Friend Sub AllowUnlimitedRows()
        Me._UnlimitedRows = True
        If Me._OutputParameters IsNot Nothing Then Me._OutputParameters.Limit = Me.GetOutputLimit()
    End Sub

    ''' <summary>
    ''' -Limit, capped at UnpaidEditionRowLimit for a copy that is not a paid edition; a limit of 0
    ''' (all rows) is capped too.
    ''' </summary>
    Private Function GetOutputLimit() As Integer
        If Me._UnlimitedRows OrElse Galtario.RegisterProduct.RegFunctions.Configuration.IsPaidEdition() Then Return Me.Limit
        If Me.Limit > 0 AndAlso Me.Limit < UnpaidEditionRowLimit Then Return Me.Limit
        Return UnpaidEditionRowLimit
    End Function

    ''' <summary>
    ''' Opens the output file with its program when -OpenOutput is given and the file exists.
    ''' </summary>
    Friend Sub ExecOpenOutput()
        If Not Me.OpenOutput Then Exit Sub

        Dim fileName As String = Me.Output
        If Not FileExists(fileName) Then Exit Sub

        StartProcess(fileName, Nothing)
    End Sub

#End Region

#Region " Web "

    ''' <summary>
    ''' The download settings shared by the tasks, built when first used. The hooks of the
    ''' authentication given by -Auth are set on it.
    ''' </summary>
    Friend ReadOnly Property DownloadParameters As Helpers.DownloadParameters
        Get
            If Me._DownloadParameters Is Nothing Then
                Dim d As New Helpers.DownloadParameters(CStr(Nothing), Helpers.DownloadResult.Auto)
                d.OutputEncoding = Me.OutputEncoding
                d.CleanHtml = Me.CleanHtml
                d.KeepTimestamp = Me.KeepTimestamp

                If Me.AuthData Is Nothing Then Me.CreateAuthData()
                Dim authData As Galtario.Data.WebAuth.AuthDataBase = Me.AuthData
                If authData IsNot Nothing Then
                    d.SetUrlAuth = AddressOf authData.SetUrlAuth
                    d.SetRequestAuth = AddressOf authData.SetRequestAuth
                    d.UpdateCookie = AddressOf authData.UpdateCookie
                    d.RenewAuth = AddressOf authData.RenewAuth
                End If

                Me._DownloadParameters = d
            End If
            Return Me._DownloadParameters
        End Get
    End Property
    Private _DownloadParameters As Helpers.DownloadParameters

    ''' <summary>
    ''' The authentication built by CreateAuthData; Nothing when the command line gives none.
    ''' </summary>
    Friend ReadOnly Property AuthData As Galtario.Data.WebAuth.AuthDataBase
        Get
            Return Me._AuthData
        End Get
    End Property
    Private _AuthData As Galtario.Data.WebAuth.AuthDataBase

    ''' <summary>
    ''' Builds AuthData from -Auth (the text, or the file that holds it), with -RefreshToken as the
    ''' refresh token and -TokenJson as the file the OAuth tokens are saved to.
    ''' </summary>
    Friend Sub CreateAuthData()
        Me._AuthData = Nothing

        Dim text As String = Me.Auth
        If String.IsNullOrEmpty(text) Then Exit Sub
        If FileExists(text) Then text = ReadAllText(text, Me.InputEncoding)

        Dim authData As Galtario.Data.WebAuth.AuthDataBase =
            TryCast(Galtario.Data.WebAuth.WebAuthSerialization.CreateFromString(text), Galtario.Data.WebAuth.AuthDataBase)
        If authData Is Nothing Then Exit Sub

        If Not String.IsNullOrEmpty(Me.RefreshToken) Then
            ' OAuth 1.0 renews its token through the session handle.
            Dim values As IDictionary(Of String, Object) = authData.GetParams(False)
            If TypeOf authData Is Galtario.Data.WebAuth.AuthDataOAuth1 Then
                values(Galtario.Data.WebAuth.CoreOAuth1.Field.oauth_session_handle.ToString()) = Me.RefreshToken
            Else
                values(Galtario.Data.WebAuth.CoreOAuth2.Field.refresh_token.ToString()) = Me.RefreshToken
            End If
            authData.SetParams(values)
        End If

        Dim oauth As Galtario.Data.WebAuth.AuthDataOAuthBase = TryCast(authData, Galtario.Data.WebAuth.AuthDataOAuthBase)
        If oauth IsNot Nothing Then oauth.JsonTokenFileName = Me.TokenJson

        Me._AuthData = authData
    End Sub

#End Region

#Region " Console window "

    Private Const SW_HIDE As Integer = 0
    Private Const SW_SHOW As Integer = 5
    Private Const SW_MINIMIZE As Integer = 6
    Private Const SW_SHOWMINNOACTIVE As Integer = 7
    Private Const SW_RESTORE As Integer = 9

    ''' <summary>True after ApplyWindowSettings changed the window, until RestoreWindowSettings.</summary>
    Private _WindowApplied As Boolean
    Private _WindowWasVisible As Boolean
    Private _WindowWasMinimized As Boolean

    ''' <summary>
    ''' Applies -Window to the console window and remembers its state. Without -Window, or with a
    ''' value that is no window mode, nothing is done.
    ''' </summary>
    Friend Sub ApplyWindowSettings()
        If Me._WindowApplied OrElse String.IsNullOrEmpty(Me.Window) Then Exit Sub

        Dim mode As Modes
        If Not GetModeByName(Me.Window, mode) Then Exit Sub
        Select Case mode
            Case Modes.ShowWindow, Modes.HideWindow, Modes.MinimizeWindow, Modes.RestoreWindow
            Case Else
                Exit Sub
        End Select

        Dim handle As IntPtr = NativeMethods.GetConsoleWindow()
        If handle = IntPtr.Zero Then Exit Sub

        Me._WindowWasVisible = NativeMethods.IsWindowVisible(handle)
        Me._WindowWasMinimized = NativeMethods.IsIconic(handle)
        Me._WindowApplied = True

        Select Case mode
            Case Modes.ShowWindow
                DoShowWindow()
            Case Modes.HideWindow
                DoHideWindow()
            Case Modes.MinimizeWindow
                DoMinimizeWindow()
            Case Modes.RestoreWindow
                DoRestoreWindow()
        End Select
    End Sub

    ''' <summary>
    ''' Puts the console window back as ApplyWindowSettings found it. Changes nothing when no
    ''' setting was applied, so it may run more than once.
    ''' </summary>
    Friend Sub RestoreWindowSettings()
        If Not Me._WindowApplied Then Exit Sub
        Me._WindowApplied = False

        Dim handle As IntPtr = NativeMethods.GetConsoleWindow()
        If handle = IntPtr.Zero Then Exit Sub

        If Not Me._WindowWasVisible Then
            NativeMethods.ShowWindow(handle, SW_HIDE)
        ElseIf Me._WindowWasMinimized Then
            NativeMethods.ShowWindow(handle, SW_SHOWMINNOACTIVE)
        ElseIf NativeMethods.IsIconic(handle) Then
            ' Restore brings back the size the window had before it was minimized.
            NativeMethods.ShowWindow(handle, SW_RESTORE)
        Else
            NativeMethods.ShowWindow(handle, SW_SHOW)
        End If
    End Sub

    ''' <summary>Shows the console window.</summary>
    Friend Shared Sub DoShowWindow()
        ShowConsoleWindow(SW_SHOW)
    End Sub

    ''' <summary>Hides the console window.</summary>
    Friend Shared Sub DoHideWindow()
        ShowConsoleWindow(SW_HIDE)
    End Sub

    ''' <summary>Minimizes the console window.</summary>
    Friend Shared Sub DoMinimizeWindow()
        ShowConsoleWindow(SW_MINIMIZE)
    End Sub

    ''' <summary>Restores the console window to its size and place before it was minimized.</summary>
    Friend Shared Sub DoRestoreWindow()
        ShowConsoleWindow(SW_RESTORE)
    End Sub

    ''' <summary>
    ''' A process without a console window has nothing to change.
    ''' </summary>
    Private Shared Sub ShowConsoleWindow(command As Integer)
        Dim handle As IntPtr = NativeMethods.GetConsoleWindow()
        If handle = IntPtr.Zero Then Exit Sub

        NativeMethods.ShowWindow(handle, command)
    End Sub

    Private NotInheritable Class NativeMethods
        Private Sub New()
        End Sub

        <System.Runtime.InteropServices.DllImport("kernel32.dll")>
        Friend Shared Function GetConsoleWindow() As IntPtr
        End Function

        <System.Runtime.InteropServices.DllImport("user32.dll")>
        Friend Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function

        <System.Runtime.InteropServices.DllImport("user32.dll")>
        Friend Shared Function IsWindowVisible(hWnd As IntPtr) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function

        <System.Runtime.InteropServices.DllImport("user32.dll")>
        Friend Shared Function IsIconic(hWnd As IntPtr) As <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.Bool)> Boolean
        End Function
    End Class

#End Region

End Class

End Namespace
