Imports System.Globalization
Imports Galtario.Data.DbCore

Namespace QueryBuilders

    Partial Friend Class DbQueryBuilderTableBase
        Implements IDbQueryBuilderTable

#Region " Private members "

        Private _Server As DbServer
        Private _QueryObject As String
        Private _HasInsertIdentity As Boolean
        Private _QueryPreamble As String
        Private _ScriptGroupTerminator As String
        Private _Culture As CultureInfo
        ''' <summary>
        ''' Starts with one inner list because every command is added to Commands(0).
        ''' </summary>
        Private _Commands As IList(Of IList(Of String)) = New List(Of IList(Of String)) From {New List(Of String)}

#End Region

#Region " Friend properties "

        Private Protected Property Server As DbServer
            Get
                Return _Server
            End Get
            Set(value As DbServer)
                _Server = value
            End Set
        End Property

        Private Protected Property QueryObject As String
            Get
                Return _QueryObject
            End Get
            Set(value As String)
                _QueryObject = value
            End Set
        End Property

#End Region

#Region " Query scripts options and constraints "

        Public Property HasInsertIdentity As Boolean
            Get
                Return _HasInsertIdentity
            End Get
            Set(value As Boolean)
                _HasInsertIdentity = value
            End Set
        End Property

        Public Property QueryPreamble As String _
            Implements IDbQueryBuilderTable.QueryPreamble
            Get
                Return _QueryPreamble
            End Get
            Set(value As String)
                _QueryPreamble = value
            End Set
        End Property

        Public Property ScriptGroupTerminator As String _
            Implements IDbQueryBuilderTable.ScriptGroupTerminator
            Get
                Return _ScriptGroupTerminator
            End Get
            Set(value As String)
                _ScriptGroupTerminator = value
            End Set
        End Property

        Public ReadOnly Property Culture As CultureInfo _
            Implements IDbQueryBuilderTable.Culture
            Get
                Return _Culture
            End Get
        End Property

#End Region

#Region " DbQueryBuilderTableBase time to live "

        Public Sub New(
                server As DbServer,
                queryObject As String,
                culture As CultureInfo
            )
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            Me.Server = server
            Me.QueryObject = queryObject
            Me.QueryPreamble = DbServer.FormatBatchCommand(server.GetSessionPreamble)
            Me.ScriptGroupTerminator = server.ScriptGroupTerminator
            Me._Culture = culture
            ' -1 keeps all commands in memory unless FileName is set before the first command.
            Me.MaxMemoryLines = -1
        End Sub

        Public Sub New(
                server As DbServer,
                queryObject As String,
                queryPreamble As String,
                scriptGroupTerminator As String,
                culture As CultureInfo
            )
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            Me.Server = server
            Me.QueryObject = queryObject
            ' A caller-supplied preamble goes through the same batch formatting as the server's
            ' own preamble.
            Me.QueryPreamble = DbServer.FormatBatchCommand(queryPreamble)
            Me.ScriptGroupTerminator = scriptGroupTerminator
            Me._Culture = culture
            Me.MaxMemoryLines = -1
        End Sub

        Public Sub New(
                server As DbServer,
                queryObject As String,
                groupSize As Integer,
                culture As CultureInfo
            )
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            Me.Server = server
            Me.QueryObject = queryObject
            Me.QueryPreamble = DbServer.FormatBatchCommand(server.GetSessionPreamble)
            Me.ScriptGroupTerminator = server.ScriptGroupTerminator
            Me.GroupSize = groupSize
            Me._Culture = culture
            Me.MaxMemoryLines = -1
        End Sub

#End Region

#Region " Query output "

        Private TotalQuery As System.Text.StringBuilder
        Private OutputStream As IO.StreamWriter
        Private _Closed As Boolean
        Private _TotalCount As Integer

        Friend Property Closed As Boolean
            Get
                Return _Closed
            End Get
            Private Set(value As Boolean)
                _Closed = value
            End Set
        End Property

        Public Property TotalCount As Integer _
            Implements IDbQueryBuilderTable.TotalCount
            Get
                Return _TotalCount
            End Get
            Set(value As Integer)
                _TotalCount = value
            End Set
        End Property

        Public ReadOnly Property Length As Long _
            Implements IDbQueryBuilderTable.Length
            Get
                If TotalQuery IsNot Nothing Then
                    Return TotalQuery.Length
                ElseIf OutputStream IsNot Nothing Then
                    ' In file mode this is the size of the underlying file, not a character count
                    ' as in memory mode.
                    OutputStream.Flush()
                    Return OutputStream.BaseStream.Length
                ElseIf Not String.IsNullOrEmpty(FileName) AndAlso IO.File.Exists(FileName) Then
                    Return New IO.FileInfo(FileName).Length
                End If
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' The name of the file used to store the query.
        ''' </summary>
        ''' <returns>A string containing the file name.</returns>
        ''' <remarks>This member must be set only directly after the declaration of this class. I.e. at time to live.</remarks>
        Public Property FileName As String _
            Implements IDbQueryBuilderTable.FileName

        ''' <summary>
        ''' The character encoding of the file used to store the query.
        ''' </summary>
        ''' <returns>An Encoding object.</returns>
        ''' <remarks>If this encoding is not set, UTF8 is used.
        ''' This member must be set only directly after the declaration of this class. I.e. at time to live.</remarks>
        Public Property Encoding As Text.Encoding _
            Implements IDbQueryBuilderTable.Encoding

        ''' <summary>
        ''' Indicates whether the cell data must be insert backward.
        ''' This property has no effect if it is called after any cell has been serialized.
        ''' </summary>
        ''' <remarks>For table builder.</remarks>
        Public Overridable Property InverseArray As Boolean _
            Implements IDbQueryBuilderTable.InverseArray

        Private _GroupSize As Integer
        ''' <summary>
        ''' The number of query that must be concatenate together. Default is zero.
        ''' </summary>
        ''' <returns>If zero (default) the GO syntax is not used. If one a GO syntax is concatenated with all commands.
        ''' If 2 or greater, only a few commands are concatanated with the GO syntax and the remaining are write without concatanation.</returns>
        Public Property GroupSize As Integer _
            Implements IDbQueryBuilderTable.GroupSize
            Get
                Return _GroupSize
            End Get
            Set(value As Integer)
                _GroupSize = value
            End Set
        End Property

        ''' <summary>
        ''' The max number of commands that can be stored in memory. If more than this number, the command is stored in a temporary file.
        ''' Set to zero to saving always in file.
        ''' </summary>
        ''' <returns>Negative values (default) never save in file. Little values have better performace if the query is little.</returns>
        Public Property MaxMemoryLines As Integer _
            Implements IDbQueryBuilderTable.MaxMemoryLines

        Private _GetQuerySupported As Boolean
        Public Property GetQuerySupported As Boolean _
            Implements IDbQueryBuilderTable.GetQuerySupported
            Get
                Return _GetQuerySupported
            End Get
            Set(value As Boolean)
                _GetQuerySupported = value
            End Set
        End Property

        Private Sub CreateOutputStream()
            If String.IsNullOrEmpty(FileName) Then FileName = IO.Path.GetTempFileName
            If Encoding Is Nothing Then Encoding = New System.Text.UTF8Encoding(False)
            Dim ffs As IO.FileStream = Nothing
            Try
                ' Append mode keeps any content already in a preset file. GetTempFileName creates
                ' an empty file, so writing starts at its beginning.
                ffs = New IO.FileStream(FileName, IO.FileMode.Append)
                OutputStream = New IO.StreamWriter(ffs, Encoding)
                ' The writer now owns the file stream. Clearing the local means the Finally only
                ' disposes it if the writer could not be built.
                ffs = Nothing
            Finally
                If ffs IsNot Nothing Then ffs.Dispose()
            End Try
        End Sub

        Friend Sub ConvertToStream()
            If Closed Then
                'Convert the Total Query in a stream (closed without a file)
                If TotalQuery IsNot Nothing Then
                    ' Once closed, the whole buffer is written to the file in one go.
                    If String.IsNullOrEmpty(FileName) Then FileName = IO.Path.GetTempFileName
                    If Encoding Is Nothing Then Encoding = New System.Text.UTF8Encoding(False)
                    IO.File.WriteAllText(FileName, TotalQuery.ToString(), Encoding)
                    TotalQuery = Nothing
                End If
            Else
                ' While open, a missing stream means the text is still in memory, so TotalQuery is
                ' not Nothing here. Its contents are moved into the new file.
                If OutputStream Is Nothing Then
                    CreateOutputStream()
                    OutputStream.Write(TotalQuery.ToString())
                    'Delete the Total Query (open without a file)
                    TotalQuery = Nothing
                End If
            End If
        End Sub

        Public Overridable Function HasData() As Boolean _
                Implements IDbQueryBuilderTable.HasData
            ' Only commands are counted, so directives alone do not count as data.
            Return TotalCount > 0
        End Function

        Public Overridable Function Query() As String _
                Implements IDbQueryBuilderTable.Query
            ' Close runs first so the identity-off switch and terminator are included and the file
            ' is flushed before it is read.
            Close()
            ' Output holding only directives has a TotalCount of zero and returns an empty string.
            If TotalCount = 0 Then
                Return String.Empty
            ElseIf Not String.IsNullOrEmpty(FileName) AndAlso Encoding IsNot Nothing Then
                Return IO.File.ReadAllText(FileName, Encoding)
            ElseIf TotalQuery IsNot Nothing Then
                Return TotalQuery.ToString
            End If
            Return String.Empty
        End Function
#End Region

        ''' <summary>
        ''' Guards so the identity-off switch is appended at most once.
        ''' </summary>
        Private IdentityInsertClosed As Boolean
        Public Sub CloseIdentityInsert()
            'Close script.
            If Not IdentityInsertClosed Then
                'Not double call!
                IdentityInsertClosed = True
                'some db server don't have insert identity syntaxes
                If HasInsertIdentity AndAlso
                    Not String.IsNullOrEmpty(Me.QueryObject) AndAlso
                    Not String.IsNullOrEmpty(Me.Server.InsertIdentityOffFormat) Then
                    'Put the terminator only if no errors are occurred and no GO is needed.
                    If (OutputStream IsNot Nothing OrElse TotalQuery IsNot Nothing) Then
                        Me.Append(String.Format(CultureInfo.InvariantCulture, Me.Server.InsertIdentityOffFormat, Me.QueryObject))
                    End If
                End If
            End If
        End Sub

        Public Overridable Sub Close() _
                Implements IDbQueryBuilderTable.Close
            'Close script.
            If Not Me.Closed Then
                'Not double call!
                Me.Closed = True
                If TotalQuery IsNot Nothing OrElse OutputStream IsNot Nothing Then
                    'Close identity insert if needed
                    CloseIdentityInsert()
                    'Put the terminator only if no errors are occurred and no GO is needed.
                    If Not BuildCommands Then Me.Append(Me.ScriptGroupTerminator)
                    ' In command mode the text left in the buffer becomes the last command.
                    If BuildCommands AndAlso TotalQuery IsNot Nothing AndAlso TotalQuery.Length > 0 Then
                        Commands(0).Add(TotalQuery.ToString)
                        TotalQuery.Clear()
                    End If
                    If OutputStream IsNot Nothing Then
                        Me.OutputStream.Close()
                        Me.OutputStream = Nothing
                    End If
                End If
            End If
        End Sub

        Public Property BuildCommands As Boolean _
            Implements IDbQueryBuilderTable.BuildCommands

        Public ReadOnly Property Commands As IList(Of IList(Of String)) _
                Implements IDbQueryBuilderTable.Commands
            Get
                Return _Commands
            End Get
        End Property

        Friend Sub Append(fs As IO.Stream)
            If TotalQuery Is Nothing Then
                ' Flushing the writer before the raw copy keeps earlier text ahead of the copied
                ' bytes. The second flush keeps later writes after them.
                Me.OutputStream.Flush()
                fs.CopyTo(Me.OutputStream.BaseStream)
                Me.OutputStream.Flush()
            Else
                ' The reader, and with it the passed stream, is disposed once read.
                Using r As New IO.StreamReader(fs, Encoding)
                    Me.TotalQuery.Append(r.ReadToEnd())
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Order matters. CheckOutput creates the output and writes the preamble before the first
        ''' command. Counting before appending lets a group terminator land ahead of the command
        ''' that opens a new group. Empty values are not counted.
        ''' </summary>
        Protected Friend Sub AppendCommand(value As String)
            If Not String.IsNullOrEmpty(value) Then
                CheckOutput()
                IncrementCommandCount()
                Me.Append(value)
            End If
        End Sub

        Friend Sub AppendDirective(value As String) _
                Implements IDbQueryBuilderTable.AppendDirective
            ' Directives are not counted, so they never trigger grouping or spilling to the file.
            If Not String.IsNullOrEmpty(value) Then
                CheckOutput()
                Me.Append(value)
            End If
        End Sub

        Private Sub CheckOutput()
            If Me.TotalQuery Is Nothing AndAlso Me.OutputStream Is Nothing Then
                ' The memory buffer is used only when MaxMemoryLines is non-zero and no FileName
                ' was preset. A preset FileName or zero sends output straight to the file.
                If Me.MaxMemoryLines <> 0 AndAlso String.IsNullOrEmpty(Me.FileName) Then
                    Me.TotalQuery = New System.Text.StringBuilder
                Else
                    CreateOutputStream()
                End If
                ' add query preamble
                If Not String.IsNullOrEmpty(Me.QueryPreamble) Then
                    ' The preamble is split on CR and LF, with blank lines dropped. Each line is
                    ' rewritten with Environment.NewLine, so mixed line endings come out uniform.
                    For Each line As String In Me.QueryPreamble.Split(
                            New Char() {ControlChars.Cr, ControlChars.Lf},
                            StringSplitOptions.RemoveEmptyEntries
                    )
                        Me.Append(line & Environment.NewLine)
                    Next
                End If
                'disable insert identity.
                If Me.HasInsertIdentity AndAlso
                        Not String.IsNullOrEmpty(Me.QueryObject) AndAlso
                        Not String.IsNullOrEmpty(Me.Server.InsertIdentityOnFormat) Then
                    ' Identity insert is switched on once, when the output is first created.
                    ' CloseIdentityInsert relies on that to pair its off switch.
                    Me.Append(String.Format(CultureInfo.InvariantCulture, Me.Server.InsertIdentityOnFormat, CObj(Me.QueryObject)))
                End If
            ElseIf Me.TotalCount = Me.MaxMemoryLines Then
                Me.ConvertToStream()
            End If
        End Sub

        Private Sub IncrementCommandCount()
            Me.TotalCount += 1
            'Se il totale dei risultati depositati nel buffer temporaneo è uguale a Group...
            If Me.GroupSize <> 0 Then
                ' With GroupSize 1 every command after the first is preceded by the terminator. In
                ' command mode on a multi-command server the buffer becomes one command instead.
                If Me.GroupSize = 1 AndAlso Me.TotalCount > 1 Then
                    If BuildCommands AndAlso Me.Server.IsMultiCommandsSupported AndAlso TotalQuery IsNot Nothing Then
                        Commands(0).Add(TotalQuery.ToString)
                        TotalQuery.Clear()
                    ElseIf Not BuildCommands Then
                        Me.Append(Me.ScriptGroupTerminator)
                    End If
                ElseIf Me.GroupSize > 0 AndAlso Me.TotalCount Mod Me.GroupSize = 1 AndAlso Me.TotalCount > 1 Then
                    'deve cominciare un nuovo gruppo; svuota il buffer temporaneo
                    If BuildCommands AndAlso Me.Server.IsMultiCommandsSupported AndAlso TotalQuery IsNot Nothing Then
                        ' In command mode on a multi-command server, everything buffered so far
                        ' becomes one command and the buffer restarts for the new group.
                        Commands(0).Add(TotalQuery.ToString)
                        TotalQuery.Clear()
                    Else
                        Me.Append(Me.ScriptGroupTerminator)
                    End If
                End If
            End If
        End Sub

        Private Sub Append(value As String)
            If Not String.IsNullOrEmpty(value) Then
                If TotalQuery Is Nothing Then
                    OutputStream.Write(value)
                ElseIf BuildCommands Then
                    ' A server without multi-command support gets each appended piece as its own
                    ' command, and nothing is buffered.
                    If Not Server.IsMultiCommandsSupported Then
                        Commands(0).Add(value)
                    ElseIf value.StartsWith("--", StringComparison.Ordinal) Then
                        ' syntax
                        If TotalQuery.Length > 0 Then
                            Commands(0).Add(TotalQuery.ToString)
                        End If
                        Commands(0).Add(value)
                        TotalQuery.Clear()
                    ElseIf value.StartsWith("GO", StringComparison.Ordinal) Then
                        ' new line
                        If TotalQuery.Length > 0 Then
                            Commands(0).Add(TotalQuery.ToString)
                        End If
                        ' Whatever follows "GO" on the same value is kept as its own command. For
                        ' example, "GO" plus a newline plus "SET X" yields "SET X".
                        value = value.Substring(2).TrimStart()
                        If Not String.IsNullOrEmpty(value) Then
                            Commands(0).Add(value)
                        End If
                        TotalQuery.Clear()
                    Else
                        TotalQuery.Append(value)
                    End If
                Else
                    TotalQuery.Append(value)
                End If
            End If
        End Sub

#Region " Query builder functions "

        Public Overridable Function GetUpdateQuery(tableData(,) As Object, tableRow As Integer, row As Integer) As String _
                Implements IDbQueryBuilderTable.GetUpdateQuery
            Return GetUpdateQuery(tableData, tableRow, Nothing, 0, row)
        End Function

        Public Overridable Sub InsertQuery(tableData(,) As Object, tableRow As Integer, row As Integer) _
                Implements IDbQueryBuilderTable.InsertQuery
            Me.AppendCommand(Me.GetInsertQuery(tableData, tableRow, row))
        End Sub

        Public Overridable Sub UpdateQuery(tableData(,) As Object, tableRow As Integer, row As Integer) _
                Implements IDbQueryBuilderTable.UpdateQuery
            Me.UpdateQuery(tableData, tableRow, Nothing, 0, row)
        End Sub

        Public Overridable Sub UpdateQuery(tableData(,) As Object, tableRow As Integer, loadedData(,) As Object, loadedRow As Integer, row As Integer) _
                Implements IDbQueryBuilderTable.UpdateQuery
            Me.AppendCommand(Me.GetUpdateQuery(tableData, tableRow, loadedData, loadedRow, row))
        End Sub

        Public Overridable Sub DeleteQuery(loadedData(,) As Object, loadedRow As Integer, row As Integer) _
                Implements IDbQueryBuilderTable.DeleteQuery
            Me.AppendCommand(Me.GetDeleteQuery(loadedData, loadedRow, row))
        End Sub

#End Region

        Public Sub Dispose() _
                Implements IDbQueryBuilderTable.Dispose
            ' The writer is closed first so the file handle is released before deletion. Delete
            ' failures are ignored.
            If Me.OutputStream IsNot Nothing Then Me.OutputStream.Close()
            If Not String.IsNullOrEmpty(Me.FileName) AndAlso IO.File.Exists(Me.FileName) Then
                Try
                    IO.File.Delete(Me.FileName)
                Catch ex As Exception
                    'Provato: File.Exists ritorna False qualunque cosa, anche se il file non espiste non esiste sotto sistemi linux; 
                    'quindi non posso uscire per Exists() = False e non posso entrare nel Try per bloccare quindi ogni errore.
                    'File.Delete manda comunque un errore sotto gitHub
                End Try
            End If
        End Sub

    End Class

End Namespace
