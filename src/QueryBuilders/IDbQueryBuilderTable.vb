Imports System.Globalization

Namespace QueryBuilders

    ''' <summary>
    ''' Represents a builder that returns its whole script as one text
    ''' </summary>
    Friend Interface IDbQueryBuilder

        ''' <summary>
        ''' Closes the builder and returns the generated script
        ''' </summary>
        ''' <returns>The script, or an empty string when no command was built</returns>
        Function Query() As String

    End Interface

    ''' <summary>
    ''' Represents a builder that collects commands in memory, in a file or as a command list
    ''' </summary>
    Friend Interface IDbQueryBuilderBase
        Inherits IDbQueryBuilder

        ''' <summary>
        ''' Gets or sets the number of commands built
        ''' </summary>
        Property TotalCount As Integer

        ''' <summary>
        ''' Gets the length of the script built so far
        ''' </summary>
        ReadOnly Property Length As Long

        ''' <summary>
        ''' Gets or sets the name of the file used to store the script
        ''' </summary>
        Property FileName As String

        ''' <summary>
        ''' Gets or sets the character encoding of the file used to store the script
        ''' </summary>
        Property Encoding As Text.Encoding

        ''' <summary>
        ''' Gets or sets whether the data arrays are indexed (column, row) instead of (row, column)
        ''' </summary>
        Property InverseArray As Boolean

        ''' <summary>
        ''' Gets or sets the number of commands joined in one batch
        ''' </summary>
        Property GroupSize As Integer

        ''' <summary>
        ''' Gets or sets the number of commands kept in memory before the script moves to a file
        ''' </summary>
        Property MaxMemoryLines As Integer

        ''' <summary>
        ''' Gets or sets whether the builder can return single row queries
        ''' </summary>
        Property GetQuerySupported As Boolean

        ''' <summary>
        ''' Ends the script; later calls do nothing
        ''' </summary>
        Sub Close()

        ''' <summary>
        ''' Gets or sets whether the commands are collected in Commands for execution
        ''' </summary>
        Property BuildCommands As Boolean

        ''' <summary>
        ''' Gets the commands collected when BuildCommands is set
        ''' </summary>
        ReadOnly Property Commands As IList(Of IList(Of String))

    End Interface

    ''' <summary>
    ''' Represents a builder of insert, update and delete commands for the rows of a data table
    ''' </summary>
    Friend Interface IDbQueryBuilderTable
        Inherits IDbQueryBuilderBase, IDisposable

        ''' <summary>
        ''' Gets or sets the text written before the first command
        ''' </summary>
        Property QueryPreamble As String

        ''' <summary>
        ''' Gets or sets the text that ends a batch of commands
        ''' </summary>
        Property ScriptGroupTerminator As String

        ''' <summary>
        ''' Gets the culture used to read the cell values
        ''' </summary>
        ReadOnly Property Culture As CultureInfo

        ''' <summary>
        ''' Returns whether any command was built
        ''' </summary>
        Function HasData() As Boolean

        ''' <summary>
        ''' Appends a text that is not counted as a command
        ''' </summary>
        Sub AppendDirective(value As String)

        ''' <summary>
        ''' Returns the insert query of a row without appending it
        ''' </summary>
        ''' <param name="tableData">The array with all the data</param>
        ''' <param name="tableRow">The index of the row in tableData</param>
        ''' <param name="row">The index of the current row</param>
        Function GetInsertQuery(tableData As Object(,), tableRow As Integer, row As Integer) As String

        ''' <summary>
        ''' Returns the update query of a row without appending it
        ''' </summary>
        ''' <param name="tableData">The array with all the data</param>
        ''' <param name="tableRow">The index of the row in tableData</param>
        ''' <param name="row">The index of the current row</param>
        Function GetUpdateQuery(tableData As Object(,), tableRow As Integer, row As Integer) As String

        ''' <summary>
        ''' Appends the insert query of a row
        ''' </summary>
        Sub InsertQuery(tableData As Object(,), tableRow As Integer, row As Integer)

        ''' <summary>
        ''' Appends the update query of a row
        ''' </summary>
        Sub UpdateQuery(tableData As Object(,), tableRow As Integer, row As Integer)

        ''' <summary>
        ''' Appends the update query of a row, comparing it with the row loaded from the database
        ''' </summary>
        ''' <param name="loadedData">The rows loaded in advance, or Nothing</param>
        ''' <param name="loadedRow">The index of the row in loadedData</param>
        Sub UpdateQuery(tableData As Object(,), tableRow As Integer, loadedData As Object(,), loadedRow As Integer, row As Integer)

        ''' <summary>
        ''' Appends the delete query of a row
        ''' </summary>
        Sub DeleteQuery(loadedData As Object(,), loadedRow As Integer, row As Integer)

    End Interface

    ''' <summary>
    ''' Marks a command builder that works on a single table
    ''' </summary>
    Friend Interface IDbQueryBuilderTableCommand

    End Interface

End Namespace
