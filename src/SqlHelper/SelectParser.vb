' Parses the text of a command into the object it reads from, its selected columns with their
' aliases, and its WHERE and ORDER BY text, and can then reshape a column-major result array to
' match that selection. The constructor does the parsing, delegating tokenizing and clause
' extraction to CommandTextTokenizer and SqlParser, and falls back to treating the whole text as
' an object name when it is not a SELECT. Any comma-separated suffix on that object name is split
' off into Restrictions. ConvertArray expands "*", filters on WHERE against source column names,
' builds the projected array, then sorts on ORDER BY against the output names.
Imports System.Globalization

Namespace SqlHelper
    Friend Class SelectParser
        Private _IsSelect As Boolean
        Private _QueryObject As String
        ''' <summary>
        ''' Columns and Aliases are parallel lists: index i of each describes the same selected
        ''' item, and every add, insert and remove below touches both.
        ''' </summary>
        Private _Columns As New List(Of String)
        Private _Aliases As New List(Of String)
        Private _Where As String
        Private _OrderBy As String
        ''' <summary>
        ''' Starts as an empty array. ParseRestrictions replaces it only when the object name
        ''' carries a comma suffix.
        ''' </summary>
        Private _Restrictions As String() = Array.Empty(Of String)()

        Friend ReadOnly Property IsSelect As Boolean
            Get
                Return _IsSelect
            End Get
        End Property

        Friend Property QueryObject As String
            Get
                Return _QueryObject
            End Get
            Set(value As String)
                _QueryObject = value
            End Set
        End Property

        Friend ReadOnly Property Columns As List(Of String)
            Get
                Return _Columns
            End Get
        End Property

        Friend ReadOnly Property Aliases As List(Of String)
            Get
                Return _Aliases
            End Get
        End Property

        Friend ReadOnly Property Where As String
            Get
                Return _Where
            End Get
        End Property

        Friend ReadOnly Property OrderBy As String
            Get
                Return _OrderBy
            End Get
        End Property

        Friend Property Restrictions As String()
            Get
                Return _Restrictions
            End Get
            Set(value As String())
                _Restrictions = value
            End Set
        End Property

        Friend Sub New(commandText As String)
            Me.New(commandText, True)
        End Sub
        ''' <summary>
        ''' When restrictionsAvailable is False, a comma suffix stays part of QueryObject and
        ''' Restrictions keeps its default.
        ''' </summary>
        Friend Sub New(commandText As String, restrictionsAvailable As Boolean)
            If Not String.IsNullOrEmpty(commandText) Then
                If Char.IsWhiteSpace(commandText(0)) Then
                    commandText = commandText.TrimStart
                End If

                ' Text shorter than eight characters after trimming, or not starting with SELECT
                ' in any letter case, is taken as a bare object name.
                If commandText.Length < 8 OrElse Not commandText.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                    _QueryObject = commandText
                    If restrictionsAvailable Then ParseRestrictions()

                    Return
                End If

                Dim tokenizer As New Core.CommandTextTokenizer
                Dim tokens As IList(Of Core.CommandTextToken) = tokenizer.GetTokens(commandText)

                ' The temp table name SqlParser reports is not kept.
                Dim dummyTempTableName As String = Nothing
                _QueryObject = SqlParser.GetSelectObjectFromCommandText(tokens, tokenizer.DelimitedChar, dummyTempTableName)

                ' When no source object can be found, the parser behaves as for non-SELECT text,
                ' and IsSelect stays False.
                If String.IsNullOrEmpty(_QueryObject) Then
                    _QueryObject = commandText
                    If restrictionsAvailable Then ParseRestrictions()

                    Return
                End If

                _IsSelect = True

                Dim destination As New List(Of String)
                Dim nextIndex = 0
                SqlParser.ParseSelectFields(tokens, destination, True, nextIndex)

                For Each name As String In destination
                    ' ParseSelectFields encodes an aliased field as column, NullChar, alias. A
                    ' separator at position 0 is not split, so the whole string becomes both
                    ' column and alias.
                    Dim aliasPos = name.IndexOf(ControlChars.NullChar)

                    If aliasPos > 0 Then
                        Dim columnName As String = name.Substring(0, aliasPos)
                        Dim aliasName As String = name.Substring(aliasPos + 1)

                        _Columns.Add(columnName)
                        _Aliases.Add(aliasName)

                        Continue For
                    End If

                    _Columns.Add(name)
                    _Aliases.Add(name)
                Next

                SqlParser.ParseWhereAndOrderBy(tokens, nextIndex, _Where, _OrderBy)

                If restrictionsAvailable Then ParseRestrictions()
            End If
        End Sub

        ''' <summary>
        ''' Given "Tables,dbo,,X", Restrictions becomes {"dbo", Nothing, "X"} and QueryObject
        ''' becomes "Tables".
        ''' </summary>
        Private Sub ParseRestrictions()
            If Not String.IsNullOrEmpty(_QueryObject) Then
                '------------------------------------------------------------------------------
                ' Quita las restricciones del nombre del objeto que está en QueryObject.

                Dim delimiterPos = _QueryObject.IndexOf(","c)
                Dim delimiterSpacePos = _QueryObject.IndexOf(" "c)

                ' The comma must come before any space, so a comma that only follows a space is
                ' left alone. A comma at position 0 is also ignored.
                If delimiterPos > 0 AndAlso (delimiterSpacePos > delimiterPos OrElse delimiterSpacePos = -1) Then
                    '------------------------------------------------------------------------------
                    ' Se leen las restricciones: toma los valores para las columnas del MODELO.

                    Dim restrict As New List(Of String)

                    For Each restriction As String In _QueryObject.Substring(delimiterPos + 1).Split(","c)
                        restrict.Add(If(String.IsNullOrEmpty(restriction), Nothing, restriction))
                    Next

                    _Restrictions = restrict.ToArray

                    '------------------------------------------------------------------------------
                    ' Se quitan las restricciones del nombre del objeto.

                    _QueryObject = _QueryObject.Substring(0, delimiterPos)

                    '------------------------------------------------------------------------------
                End If
            End If
        End Sub

        ''' <summary>
        ''' The data array is indexed (column, row), and row 0 holds the column names.
        ''' </summary>
        Friend Sub ExpandColumns(data As Object(,))
            ' The loop walks backward because each "*" is replaced in place by several names.
            ' Inserting after i and then removing i leaves the lower, still unvisited indexes
            ' unchanged.
            For i = Me.Columns.Count - 1 To 0 Step -1
                If Me.Columns(i) = "*" Then
                    Dim names As New List(Of String)

                    For column = 0 To data.GetLength(0) - 1
                        names.Add(CStr(data(column, 0)))
                    Next

                    ' Each expanded name serves as its own alias.
                    Me.Columns.InsertRange(i + 1, names)
                    Me.Aliases.InsertRange(i + 1, names)

                    Me.Columns.RemoveAt(i)
                    Me.Aliases.RemoveAt(i)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The map goes from column to alias. If a column is selected twice, the later alias
        ''' overwrites the earlier one.
        ''' </summary>
        Friend Function GetNameAliases() As IDictionary(Of String, String)
            Dim nameAliases As New Dictionary(Of String, String)(5)

            With Me
                For i = 0 To .Aliases.Count - 1
                    nameAliases(.Columns(i)) = .Aliases(i)
                Next
            End With

            Return nameAliases
        End Function

        ''' <summary>
        ''' A single-quoted literal is unquoted with doubled quotes collapsed, so "'it''s'" yields
        ''' "it's". Otherwise Integer is tried before Double, so "5" gives an Integer and "5.5" a
        ''' Double. Boolean parsing comes last. A name of length 1 never passes the quote test.
        ''' </summary>
        Friend Shared Function IsFixedValue(name As String, ByRef value As Object) As Boolean
            If String.IsNullOrEmpty(name) Then Return False

            If name.Length > 1 AndAlso name(0) = "'"c AndAlso name(name.Length - 1) = "'"c Then
                value = name.Substring(1, name.Length - 2).Replace("''", "'")
                Return True
            End If

            Dim resultI As Integer
            If Integer.TryParse(name, NumberStyles.Integer, CultureInfo.InvariantCulture, resultI) Then
                value = resultI
                Return True
            End If

            Dim result As Double
            If Double.TryParse(name, NumberStyles.Number, CultureInfo.InvariantCulture, result) Then
                value = result
                Return True
            End If

            Dim resultB As Boolean
            If Boolean.TryParse(name, resultB) Then
                value = resultB
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' arr is (column, row) with names in row 0, and it is replaced by a new array whose
        ''' columns follow the selection and are named by their aliases.
        ''' </summary>
        Friend Sub ConvertArray(ByRef arr As Object(,), commandValues As IDictionary(Of String, Object))
            'if there are no columns in the model list, don't convert
            If Me.Columns.Count = 0 Then Return

            Me.ExpandColumns(arr)

            ' WHERE filters the source rows, so it may name columns that are not selected.
            ApplyWhereAndOrderBy(arr, Me.Where, Nothing)

            ' Source names are matched ignoring case. When the same name appears twice, the later
            ' column wins.
            Dim positions As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

            For i = 0 To arr.GetUpperBound(0)
                positions(CStr(arr(i, 0))) = i
            Next

            Dim varCopyPosList As New List(Of String)
            'other items: Add a value (from commandValues or null) in its corresponding position
            Dim commandVariables As New List(Of KeyValuePair(Of Integer, Object))
            Dim copyPositions As New List(Of KeyValuePair(Of Integer, Integer))

            ' A leading _RowNum source column is always carried over first as output column 0,
            ' under its source name. A selected _RowNum is skipped below so it is not added twice.
            If String.Equals(CStr(arr(0, 0)), "_RowNum", StringComparison.OrdinalIgnoreCase) Then
                'Indicate to add a row number (in first row)
                copyPositions.Add(New KeyValuePair(Of Integer, Integer)(0, 0))
                'Obtain column name to which the row is copied
                varCopyPosList.Add(CStr(arr(0, 0)))
            End If

            ' Each selected item takes the next output index, varCopyPosList.Count. For SELECT
            ' Name AS N, 1, @p with source columns {Name, Id}, N copies source column 0, "1" fills
            ' every row with the Integer 1, and "@p" fills every row with the value from
            ' commandValues.
            For c = 0 To Me.Columns.Count - 1
                Dim commandValue As Object = Nothing

                If String.Equals(Me.Columns(c), "_RowNum", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                Dim position As Integer
                If positions.TryGetValue(Me.Columns(c), position) Then
                    'copy the column into the same position in arr
                    copyPositions.Add(New KeyValuePair(Of Integer, Integer)(varCopyPosList.Count, position))

                ElseIf IsFixedValue(Me.Columns(c), commandValue) Then
                    commandVariables.Add(New KeyValuePair(Of Integer, Object)(varCopyPosList.Count, commandValue))

                ElseIf Me.Columns(c)(0) = "@"c OrElse Me.Columns(c)(0) = ":"c Then
                    ' The prefix is dropped before lookup, so "@id" and ":id" both look up "id".
                    If commandValues IsNot Nothing AndAlso commandValues.TryGetValue(Me.Columns(c).Substring(1), commandValue) Then
                        commandVariables.Add(New KeyValuePair(Of Integer, Object)(varCopyPosList.Count, commandValue))

                    Else
                        'the value not found: assign null.
                        commandVariables.Add(New KeyValuePair(Of Integer, Object)(varCopyPosList.Count, Nothing))

                    End If

                Else
                    'a null value, a constant or an non-existent column name
                    commandVariables.Add(New KeyValuePair(Of Integer, Object)(varCopyPosList.Count, Nothing))

                End If

                'add name:
                varCopyPosList.Add(Me.Aliases(c))
            Next

            ' The output has one column per name gathered above and keeps the row count of the
            ' already filtered source array.
            Dim newArr(0 To varCopyPosList.Count - 1, 0 To arr.GetUpperBound(1)) As Object

            'Copy first column:
            For r = 0 To varCopyPosList.Count - 1
                newArr(r, 0) = varCopyPosList(r)
            Next

            'Copy columns:
            For q = 1 To arr.GetUpperBound(1)

                For Each item In copyPositions
                    newArr(item.Key, q) = arr(item.Value, q)
                Next

                For Each item In commandVariables
                    newArr(item.Key, q) = item.Value
                Next
            Next

            ' ORDER BY runs on the projected array, so it is matched against aliases, not source
            ' names.
            Me.ApplyWhereAndOrderBy(newArr, Nothing, Me.OrderBy)

            arr = newArr
        End Sub

        ''' <summary>
        ''' Nothing happens when both clauses are empty. Otherwise the array is loaded into a
        ''' DataTable with Object columns named from row 0, and the matching rows are written back.
        ''' </summary>
        Friend Shared Sub ApplyWhereAndOrderBy(ByRef arr As Object(,), where As String, orderBy As String)
            If Not String.IsNullOrEmpty(where) OrElse Not String.IsNullOrEmpty(orderBy) Then
                Dim dt As New DataTable

                For c = 0 To arr.GetUpperBound(0)
                    Dim columnType As Type = Nothing
                    dt.Columns.Add(New DataColumn(CStr(arr(c, 0)), If(columnType, GetType(Object))))
                Next

                For r = 1 To arr.GetUpperBound(1)
                    Dim row As DataRow = dt.NewRow
                    For c = 0 To arr.GetUpperBound(0)
                        row(c) = arr(c, r)
                    Next
                    dt.Rows.Add(row)
                Next

                ' DataTable.Select applies the filter and sort expressions. An empty expression
                ' means no filtering or no sorting.
                Dim rows() As DataRow = dt.Select(where, orderBy)
                ' One header row plus one row per selected DataRow, so a filter matching nothing
                ' leaves just the names.
                Dim newArr(0 To arr.GetUpperBound(0), 0 To rows.Length) As Object

                For c = 0 To arr.GetUpperBound(0)
                    newArr(c, 0) = arr(c, 0)
                Next

                ' When the first column is named _RowNum, it is renumbered instead of copied, so
                ' numbers stay contiguous after filtering or sorting.
                Dim rnc As Integer = If(CStr(arr(0, 0)) = "_RowNum", 1, 0)

                For n = 0 To rows.Length - 1
                    Dim row As DataRow = rows(n)
                    Dim r As Integer = n + 1

                    ' Numbering starts at 0 for the first data row, in the final result order.
                    If rnc = 1 Then newArr(0, r) = CInt(n)

                    For c = rnc To arr.GetUpperBound(0)
                        ' The array holds Nothing for a null cell, where the DataTable holds DBNull.
                        newArr(c, r) = If(row.IsNull(c), Nothing, row(c))
                    Next
                Next

                arr = newArr
            End If
        End Sub
    End Class
End Namespace
