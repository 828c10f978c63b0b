' Merges source rows into a table by feeding two inner builders: one for inserts and, when a
' usable key and an update column exist, one for updates. Initialize classifies the fields once,
' chooses between pure inserts and merge templates, and creates the builders. Each row then passes
' through GetQueries, which fills an insert command and possibly an update command. Shared
' settings are forwarded to both builders. Close, which Query also calls, appends the insert
' output after the update output, in memory or on disk, so the update builder ends up holding the
' whole script and count.
Imports System.Globalization
Imports System.IO
Imports Galtario.Data.DbCore

Namespace QueryBuilders
Partial Friend Class DbQueryBuilderTableMerge
    Implements IDbQueryBuilderTable

    Private Server As DbServer
    Private QueryObject As String
    Private Culture As CultureInfo
    Private Closed As Boolean
    ''' <summary>
    ''' True when no usable key exists, so rows are only inserted with the server's row insert
    ''' format.
    ''' </summary>
    Private PureInsert As Boolean = False
    ''' <summary>
    ''' When this stays empty, GetQueries produces nothing and Query returns a notice instead of
    ''' SQL.
    ''' </summary>
    Private InsertCommandFormat As String
    Private UpdateCommandFormat As String
    Private ReadOnly Fields As New List(Of DbQueryBuilderField)
    ''' <summary>
    ''' Stays Nothing unless a usable key and an update column exist; the insert builder then does
    ''' all the work.
    ''' </summary>
    Private UpdateBuilder As DbQueryBuilderTableBase
    Private InsertBuilder As DbQueryBuilderTableBase

    Public Sub New(ByVal server As DbServer, ByVal queryObject As String, ByVal tableFields As IEnumerable(Of IDbQueryBuilderField), ByVal fieldColumns As IDictionary(Of String, Integer), ByVal values As IDictionary(Of String, Object), ByVal insertIdentity As Boolean, ByVal culture As CultureInfo)
        If tableFields Is Nothing Then Throw New ArgumentNullException(NameOf(tableFields))
        If fieldColumns Is Nothing Then Throw New ArgumentNullException(NameOf(fieldColumns))

        Dim schema As String = Nothing
        Dim name As String = Nothing
        ' Splits the qualified name into schema and name before the shared initialization.
        SqlHelper.NameParser.ParseQueryObject(queryObject, schema, name)
        Initialize(server, schema, name, tableFields, fieldColumns, values, insertIdentity, culture)
    End Sub

    Public Sub New(ByVal server As DbServer, ByVal objectSchema As String, ByVal objectName As String, ByVal tableFields As IEnumerable(Of IDbQueryBuilderField), ByVal fieldColumns As IDictionary(Of String, Integer), ByVal values As IDictionary(Of String, Object), ByVal insertIdentity As Boolean, ByVal culture As CultureInfo)
        If tableFields Is Nothing Then Throw New ArgumentNullException(NameOf(tableFields))
        If fieldColumns Is Nothing Then Throw New ArgumentNullException(NameOf(fieldColumns))

        Initialize(server, objectSchema, objectName, tableFields, fieldColumns, values, insertIdentity, culture)
    End Sub

    Private Sub Initialize(ByVal server As DbServer, ByVal objectSchema As String, ByVal objectName As String, ByVal tableFields As IEnumerable(Of IDbQueryBuilderField), ByVal fieldColumns As IDictionary(Of String, Integer), ByVal values As IDictionary(Of String, Object), ByVal insertIdentity As Boolean, ByVal culture As CultureInfo)
        ' Both timestamp keys get the same instant and are added to the caller's dictionary only
        ' when missing, so values the caller supplied win.
        If values IsNot Nothing Then
            Dim time As DateTime = DateTime.Now
            If Not values.ContainsKey("mergedate") Then values.Add("mergedate", time)
            If Not values.ContainsKey("merge_date") Then values.Add("merge_date", time)
        End If
        Me.Server = server
        QueryObject = server.GetCanonicObject(objectSchema, objectName)
        Me.Culture = culture
        ' Fills Fields from the table fields and column map; a merge passes no loaded columns.
        DbQueryBuilderRowTable.InitializeFields(server, tableFields, fieldColumns, Nothing, values, insertIdentity, Fields)

        Dim hasInsertIdentity As Boolean = False
        ' The first identity field decides whether the insert builder writes identity values.
        If insertIdentity Then
            For Each field As DbQueryBuilderField In Fields
                If field.IsIdentity Then
                    hasInsertIdentity = field.IsInsertField
                    Exit For
                End If
            Next
        End If
        ' hasUsableKey stays Nothing when there are no where fields. It becomes True on the first
        ' where field. Any skipped where field, or a primary key that is not a where field, sets
        ' it to False, and nothing sets it back to True.
        Dim hasUpdateColumn As Boolean = False
        Dim hasUsableKey As Boolean? = Nothing
        For Each field As DbQueryBuilderField In Fields
            If field.IsWhereField Then
                If hasUsableKey Is Nothing Then hasUsableKey = True
                If field.IsSkipField Then hasUsableKey = False
            ElseIf field.IsPrimaryKey Then
                hasUsableKey = False
            End If
            If field.IsUpdateField Then
                hasUpdateColumn = True
            End If
        Next
        ' From here hasUsableKey is never Nothing. False means there is no usable key, so rows are
        ' only inserted.
        If hasUsableKey Is Nothing Then hasUsableKey = False
        ' With no usable key, every insert field becomes a where field, so all inserted columns
        ' take part in matching rows.
        If Not hasUsableKey Then
            For Each field As DbQueryBuilderField In Fields
                If field.IsInsertField Then field.IsWhereField = True
            Next
        End If

        InsertBuilder = New DbQueryBuilderTableBase(server, QueryObject, 1000, culture) With {
                .HasInsertIdentity = hasInsertIdentity
        }

        ' Because hasUsableKey is set by now, this reduces to "a usable key exists". With no
        ' update field, no update builder is made and only the insert side is written.
        If hasUsableKey Is Nothing OrElse hasUsableKey Then
            If hasUpdateColumn AndAlso hasUsableKey IsNot Nothing Then
                UpdateBuilder = New DbQueryBuilderTableBase(server, QueryObject, 1000, culture)
                ' Close later appends the insert output after the update output, so the insert
                ' side drops its own preamble and the combined script carries only the update
                ' builder's preamble.
                InsertBuilder.QueryPreamble = Nothing
            End If
        End If
        ' Pure insert uses the server's row insert format. Otherwise GenerateSqlMergeTemplates
        ' fills both formats through ByRef arguments, and Query treats an empty insert format as
        ' having no common columns.
        If Not hasUsableKey Then
            InsertCommandFormat = DbServer.FormatBatchCommand(server.InsertRowFormat)
            PureInsert = True
        Else
            DbQueryBuilderRowTable.GenerateSqlMergeTemplates(server, QueryObject, Fields, hasUsableKey.Value, InsertCommandFormat, UpdateCommandFormat)
        End If
    End Sub

    Public Property TotalCount As Integer Implements IDbQueryBuilderBase.TotalCount
        Get
            ' The setter throws, because the count belongs to the two inner builders.
            ' After Close the update builder already includes the insert count.
            If Closed AndAlso UpdateBuilder IsNot Nothing Then Return UpdateBuilder.TotalCount
            Return (If(InsertBuilder?.TotalCount, 0) + If(UpdateBuilder?.TotalCount, 0))
        End Get
        Set
            Throw New NotSupportedException
        End Set
    End Property

    Public ReadOnly Property Length As Long Implements IDbQueryBuilderBase.Length
        Get
            ' Sums both builders, and a missing builder counts as 0.
            Return If(InsertBuilder?.Length, 0L) + If(UpdateBuilder?.Length, 0L)
        End Get
    End Property

    Public Property FileName As String Implements IDbQueryBuilderBase.FileName
        Get
            ' The update builder comes first because, after Close, it holds the combined script.
            If UpdateBuilder IsNot Nothing Then
                Return UpdateBuilder.FileName
            ElseIf InsertBuilder IsNot Nothing Then
                Return InsertBuilder.FileName
            End If
            Return Nothing
        End Get
        Set(ByVal value As String)
            ' With both builders, the given file goes to the update builder, and the insert
            ' builder gets its own temporary file or keeps the one it has. Close later appends
            ' that file onto the update file. A null value clears both.
            If UpdateBuilder IsNot Nothing Then
                UpdateBuilder.FileName = value
                If InsertBuilder IsNot Nothing Then
                    InsertBuilder.FileName = If(value IsNot Nothing, If(InsertBuilder.FileName, Path.GetTempFileName), Nothing)
                End If
            ElseIf InsertBuilder IsNot Nothing Then
                InsertBuilder.FileName = value
            End If
        End Set
    End Property

    Public Property Encoding As Text.Encoding Implements IDbQueryBuilderBase.Encoding
        Get
            If UpdateBuilder IsNot Nothing Then
                Return UpdateBuilder.Encoding
            ElseIf InsertBuilder IsNot Nothing Then
                Return InsertBuilder.Encoding
            End If
            Return Nothing
        End Get
        Set(ByVal value As Text.Encoding)
            If UpdateBuilder IsNot Nothing Then
                UpdateBuilder.Encoding = value
            End If
            If InsertBuilder IsNot Nothing Then
                ' When both builders exist and UTF-8 (code page 65001) is chosen, the insert
                ' builder writes without a byte order mark. Its file is appended after the update
                ' file, so a second mark would land inside the text.
                If UpdateBuilder IsNot Nothing AndAlso value IsNot Nothing AndAlso value.CodePage = 65001 Then
                    InsertBuilder.Encoding = New Text.UTF8Encoding(False)
                Else
                    InsertBuilder.Encoding = value
                End If
            End If
        End Set
    End Property

    Public Property InverseArray As Boolean Implements IDbQueryBuilderBase.InverseArray
        Get
            If InsertBuilder IsNot Nothing Then
                Return InsertBuilder.InverseArray
            ElseIf UpdateBuilder IsNot Nothing Then
                Return UpdateBuilder.InverseArray
            End If
            ' Nothing converts to False here, and to 0 in the Integer getters below.
            Return Nothing
        End Get
        Set(ByVal value As Boolean)
            If InsertBuilder IsNot Nothing Then
                InsertBuilder.InverseArray = value
            End If
            If UpdateBuilder IsNot Nothing Then
                UpdateBuilder.InverseArray = value
            End If
        End Set
    End Property

    Public Property GroupSize As Integer Implements IDbQueryBuilderBase.GroupSize
        Get
            If InsertBuilder IsNot Nothing Then
                Return InsertBuilder.GroupSize
            ElseIf UpdateBuilder IsNot Nothing Then
                Return UpdateBuilder.GroupSize
            End If
            Return Nothing
        End Get
        Set(ByVal value As Integer)
            If InsertBuilder IsNot Nothing Then
                InsertBuilder.GroupSize = value
            End If
            If UpdateBuilder IsNot Nothing Then
                UpdateBuilder.GroupSize = value
            End If
        End Set
    End Property

    Public Property MaxMemoryLines As Integer Implements IDbQueryBuilderBase.MaxMemoryLines
        Get
            If InsertBuilder IsNot Nothing Then
                Return InsertBuilder.MaxMemoryLines
            ElseIf UpdateBuilder IsNot Nothing Then
                Return UpdateBuilder.MaxMemoryLines
            End If
            Return Nothing
        End Get
        Set(ByVal value As Integer)
            If InsertBuilder IsNot Nothing Then
                InsertBuilder.MaxMemoryLines = value
            End If
            If UpdateBuilder IsNot Nothing Then
                UpdateBuilder.MaxMemoryLines = value
            End If
        End Set
    End Property

    Private _GetQuerySupported As Boolean = True
    Public Property GetQuerySupported As Boolean Implements IDbQueryBuilderBase.GetQuerySupported
        Get
            Return _GetQuerySupported
        End Get
        Set(ByVal value As Boolean)
            _GetQuerySupported = value
        End Set
    End Property

    Public Sub Close() Implements IDbQueryBuilderBase.Close
        ' The flag makes the body run once, so Query can call Close repeatedly.
        If Not Closed Then
            Closed = True
            InsertBuilder.CloseIdentityInsert()
            If Not String.IsNullOrEmpty(Server.PrintTotalFormat) Then
                ' The word total in the server's format becomes {1}, which receives "merge", while
                ' {0} receives the insert count. For the format "{0} rows total" and 5 inserts,
                ' the directive reads "5 rows merge".
                InsertBuilder.AppendDirective(String.Format(CultureInfo.InvariantCulture, Server.PrintTotalFormat.Replace("total", "{1}"), InsertBuilder.TotalCount, "merge"))
            End If
            InsertBuilder.Close()
            If UpdateBuilder IsNot Nothing Then
                ' An in-memory insert script is appended as a directive to the update builder
                ' before it closes, so the inserts follow the updates.
                If String.IsNullOrEmpty(InsertBuilder.FileName) Then
                    UpdateBuilder.AppendDirective(InsertBuilder.Query)
                    UpdateBuilder.TotalCount += InsertBuilder.TotalCount
                    UpdateBuilder.Close()
                ElseIf String.IsNullOrEmpty(UpdateBuilder.FileName) Then
                    UpdateBuilder.Close()
                    UpdateBuilder.TotalCount += InsertBuilder.TotalCount
                    UpdateBuilder.FileName = InsertBuilder.FileName
                    UpdateBuilder.Encoding = InsertBuilder.Encoding
                    InsertBuilder.FileName = Nothing
                Else
                    ' With both on disk, the insert file's bytes are appended to the end of the
                    ' update file.
                    UpdateBuilder.Close()
                    UpdateBuilder.TotalCount += InsertBuilder.TotalCount
                    Using target As New FileStream(UpdateBuilder.FileName, FileMode.Append), source As New FileStream(InsertBuilder.FileName, FileMode.Open)
                        source.CopyTo(target)
                    End Using
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes both builders first, so this ends the run. With an update builder, its query already
    ''' holds the inserts.
    ''' </summary>
    Public Function Query() As String Implements IDbQueryBuilder.Query
        Close()
        If String.IsNullOrEmpty(InsertCommandFormat) Then Return "-- There are no common columns in source and database tables"
        Return If(UpdateBuilder?.Query(), InsertBuilder.Query)
    End Function

    Public Function HasData() As Boolean Implements IDbQueryBuilderTable.HasData
        ' Initialize always creates the insert builder, so its answer is the one returned.
        If InsertBuilder IsNot Nothing Then Return InsertBuilder.HasData
        If UpdateBuilder IsNot Nothing Then Return UpdateBuilder.HasData
        Return Nothing
    End Function

    Friend Sub AppendDirective(ByVal value As String)
        If String.IsNullOrEmpty(value) Then Return
        ' Directives go to the insert builder, whose output Close places after the update output.
        If InsertBuilder IsNot Nothing Then
            InsertBuilder.AppendDirective(value)
        ElseIf UpdateBuilder IsNot Nothing Then
            UpdateBuilder.AppendDirective(value)
        End If
    End Sub
    Private Sub AppendDirective1(ByVal value As String) Implements IDbQueryBuilderTable.AppendDirective
        AppendDirective(value)
    End Sub

    Public Property BuildCommands As Boolean Implements IDbQueryBuilderBase.BuildCommands
        Get
            If InsertBuilder IsNot Nothing Then
                Return InsertBuilder.BuildCommands
            ElseIf UpdateBuilder IsNot Nothing Then
                Return UpdateBuilder.BuildCommands
            End If
            Return Nothing
        End Get
        Set(ByVal value As Boolean)
            If InsertBuilder IsNot Nothing Then
                InsertBuilder.BuildCommands = value
            End If
            If UpdateBuilder IsNot Nothing Then
                UpdateBuilder.BuildCommands = value
            End If
        End Set
    End Property

    Public ReadOnly Property Commands As IList(Of IList(Of String)) Implements IDbQueryBuilderBase.Commands
        Get
            ' With both builders, the result has two lists: the update builder's first command
            ' list, then the insert builder's, the same order Close writes them in.
            If UpdateBuilder Is Nothing Then Return InsertBuilder.Commands
            Return {UpdateBuilder.Commands(0), InsertBuilder.Commands(0)}
        End Get
    End Property

    ''' <summary>
    ''' Fills the ByRef commands for one row. Pure-insert mode yields only an insert, while merge
    ''' mode may yield both; with an empty insert format both stay Nothing.
    ''' </summary>
    Private Sub GetQueries(ByVal tableData As Object(,), ByVal tableRow As Integer, ByRef insertCommand As String, ByRef updateCommand As String)
        If tableData Is Nothing Then Throw New ArgumentNullException(NameOf(tableData))
        If String.IsNullOrEmpty(InsertCommandFormat) Then Return
        If PureInsert Then
            insertCommand = DbQueryBuilderRowTable.BuildInsertQuery(tableData, tableRow, InverseArray, Culture, QueryObject, Fields, InsertCommandFormat, False)
        Else
            DbQueryBuilderRowTable.BuildMergeQueries(tableData, tableRow, InverseArray, Culture, Fields, InsertCommandFormat, UpdateCommandFormat, insertCommand, updateCommand)
        End If
    End Sub

    Public Overridable Function GetInsertQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal row As Integer) As String Implements IDbQueryBuilderTable.GetInsertQuery
        Dim insertCommand As String = Nothing
        Dim updateCommand As String = Nothing
        GetQueries(tableData, tableRow, insertCommand, updateCommand)
        ' Returns the update command, a newline, then the insert command, or either one alone when
        ' the other is empty.
        If String.IsNullOrEmpty(insertCommand) Then Return updateCommand
        If String.IsNullOrEmpty(updateCommand) Then Return insertCommand
        Return updateCommand & Environment.NewLine & insertCommand
    End Function

    Sub InsertQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal row As Integer) Implements IDbQueryBuilderTable.InsertQuery
        Dim insertCommand As String = Nothing
        Dim updateCommand As String = Nothing
        GetQueries(tableData, tableRow, insertCommand, updateCommand)
        ' Without an update builder, any update command is dropped.
        UpdateBuilder?.AppendCommand(updateCommand)
        InsertBuilder.AppendCommand(insertCommand)
    End Sub

    Public Sub UpdateQuery(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal row As Integer) Implements IDbQueryBuilderTable.UpdateQuery
        ' Delegates to the overload that takes loaded data, passing none.
        UpdateQuery(tableData, tableRow, Nothing, Nothing, row)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Releases both inner builders, skipping a missing update builder.
        UpdateBuilder?.Dispose()
        InsertBuilder?.Dispose()
    End Sub

End Class
End Namespace
