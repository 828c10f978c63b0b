Imports System.Globalization
Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper

Namespace QueryBuilders
    ''' <summary>
    ''' Runs user SQL code once per row, with each parameter placeholder replaced by the row's
    ''' value formatted as an SQL literal.
    ''' </summary>
    Friend Class DbQueryBuilderRowSqlCode
        Implements IDbQueryBuilderRow

        Private ReadOnly Server As DbServer
        Private ReadOnly CommandText As String
        Private ReadOnly Parameters As New List(Of DbQueryBuilderParameter)
        Private ReadOnly RowNumberOffset As Integer

        ''' <summary>
        ''' Binds every placeholder of the code to its data column, loaded column or given value.
        ''' </summary>
        ''' <param name="server">The database server; its SqlParameterRegex finds the placeholders</param>
        ''' <param name="code">The SQL code</param>
        ''' <param name="fieldColumns">The data column index of each column name</param>
        ''' <param name="fieldColumnTypes">The type of each data column, or Nothing</param>
        ''' <param name="loadedFieldColumns">The loaded column index of each column name, or Nothing</param>
        ''' <param name="loadedFieldColumnTypes">The type of each loaded column, or Nothing</param>
        ''' <param name="values">The values of placeholders that have no column, or Nothing</param>
        ''' <param name="jsonFields">The fields written into JSON value placeholders, or Nothing</param>
        ''' <param name="hasHeaders">Whether the first data row holds the column names</param>
        ''' <param name="culture">The culture used to read the cell values</param>
        Public Sub New(ByVal server As DbServer,
                       ByVal code As String,
                       ByVal fieldColumns As IDictionary(Of String, Integer),
                       ByVal fieldColumnTypes As IDictionary(Of Integer, DbExcelType),
                       ByVal loadedFieldColumns As IDictionary(Of String, Integer),
                       ByVal loadedFieldColumnTypes As IDictionary(Of Integer, DbExcelType),
                       ByVal values As IDictionary(Of String, Object),
                       ByVal jsonFields As IList(Of DbQueryBuilderParameter),
                       ByVal hasHeaders As Boolean,
                       ByVal culture As CultureInfo)
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            If code Is Nothing Then Throw New ArgumentNullException(NameOf(code))
            If fieldColumns Is Nothing Then Throw New ArgumentNullException(NameOf(fieldColumns))

            Me.Server = server
            ' Each row's code ends with a terminator, so the rows do not run together in the script.
            Me.CommandText = DbQueryBuilderCommandSqlCode.FormatSqlLineEnd(code)
            Me.Culture = culture
            ' The same offset as DbQueryBuilderJsonCore, so row numbers start at zero either way.
            Me.RowNumberOffset = If(hasHeaders, -1, 0)

            ' Names are listed once, without their prefix; DECLAREd variables are left out.
            Dim names As New List(Of String)
            SqlParser.ExtractParameterNames(Me.CommandText, server.SqlParameterRegex, names)
            For Each name As String In names
                Dim p As New DbQueryBuilderParameter(server, name)
                p.JsonFields = jsonFields
                p.Bind(fieldColumns, fieldColumnTypes, loadedFieldColumns, loadedFieldColumnTypes, values)
                Me.Parameters.Add(p)
            Next
        End Sub

        Public Property InverseArray As Boolean Implements IDbQueryBuilderRow.InverseArray

        Public Property Culture As CultureInfo Implements IDbQueryBuilderRow.Culture

        ''' <summary>
        ''' Returns the code for one row. The values are formatted here by their bound types, so the
        ''' expansion only puts the ready literals in place.
        ''' </summary>
        Public Function Query(ByVal tableData As Object(,), ByVal tableRow As Integer, ByVal loadedData As Object(,), ByVal loadedRow As Integer, ByVal row As Integer) As String Implements IDbQueryBuilderRow.Query
            Dim rowValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each p As DbQueryBuilderParameter In Me.Parameters
                rowValues(p.Name) = p.GetSqlValue(tableData, tableRow, loadedData, loadedRow, row, Me.InverseArray, Me.Culture, Me.RowNumberOffset)
            Next
            Return SqlParser.ExpandDbCodeQuery(Me.CommandText, rowValues, Function(value As Object) CStr(value), Me.Server.SqlParameterRegex)
        End Function

    End Class
End Namespace
