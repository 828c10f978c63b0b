' Turns JSON text or already-parsed JSON into a two-dimensional Object array: the first index is
' the column, the second is the row, and row 0 holds the headers. FindRoot picks the list whose
' items become rows. ScanColumns walks every item to build a ColumnDesc tree of nested
' dictionaries, lists and values. SetIndexes gives each leaf of that tree a column. AddData then
' fills one row per item. The tree is returned through context, so a later call with the same
' context and the filled array appends rows under the same columns without rescanning.
Imports System.Text

Imports Galtario.Helpers
Imports Galtario.Helpers.JsonValueParser

Namespace Converters.Parsers
Class JsonRestParser

    ''' <summary>
    ''' Unknown is the default until ScanColumns sees a non-null value for the column.
    ''' </summary>
    Private Enum ColumnType
        Unknown
        [Dictionary]
        [List]
        Value
    End Enum

    ''' <summary>
    ''' One node of the column tree. Header is the dotted path used as the column title, for example
    ''' "b.c" for key c inside key b. OutputIndex is the column in the output array, or -1 when it
    ''' has none.
    ''' </summary>
    Private Class ColumnDesc
        Friend Parent As ColumnDesc
        Friend Name As String
        Friend Header As String
        Friend OutputIndex As Integer
        Friend Type As ColumnType
        Friend Children As IDictionary(Of String, ColumnDesc)
        Friend Converter As GetValueFunction

        Friend Sub New(name As String, parent As ColumnDesc)
            Me.Name = name
            Me.Parent = parent
            If parent IsNot Nothing Then
                ' The root node has no parent, so its Header stays Nothing. Its direct children
                ' get their bare key as Header, and deeper nodes get the parent Header joined with
                ' a dot.
                Me.Header = If(parent.Header Is Nothing, name, parent.Header & "." & name)
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return If(Header Is Nothing, Name, Header)
        End Function
    End Class

    ''' <summary>
    ''' Same as the context overload, but the column layout is not kept for later calls.
    ''' </summary>
    Friend Shared Function ConvertToArray(
      content As String,
      ByRef data As Object(,),
      addRowNum As Boolean,
      rootPath As String) As Boolean

        Return ConvertToArray(content, data, addRowNum, rootPath, Nothing)
    End Function

    ''' <summary>
    ''' Parses the text with JsonHelper.ParseJsonRaw and hands the result to ConvertJsonToArray. A
    ''' null parse result makes it return False.
    ''' </summary>
    Friend Shared Function ConvertToArray(
      content As String,
      ByRef data As Object(,),
      addRowNum As Boolean,
      rootPath As String,
      ByRef context As Object) As Boolean

        Dim json As Object = JsonHelper.ParseJsonRaw(content)
        Return ConvertJsonToArray(json, data, addRowNum, rootPath, context)
    End Function

    Friend Shared Function ConvertJsonToArray(
      json As Object,
      ByRef data As Object(,),
      addRowNum As Boolean,
      rootPath As String) As Boolean

        Return ConvertJsonToArray(json, data, addRowNum, rootPath, Nothing)
    End Function

    ''' <summary>
    ''' Returns False when there is no JSON or no non-empty root list. Otherwise it fills or extends
    ''' data and returns True.
    ''' </summary>
    Friend Shared Function ConvertJsonToArray(
      json As Object,
      ByRef data As Object(,),
      addRowNum As Boolean,
      rootPath As String,
      ByRef context As Object) As Boolean

        If json Is Nothing Then
            Return False
        End If

        Dim name As String = Nothing
        Dim root As IList(Of Object) = FindRoot(json, rootPath,
          name)

        If root Is Nothing OrElse root.Count = 0 Then
            Return False
        End If

        ' An existing array with more than one element is extended in place, and its row-0 headers
        ' decide where values go.
        Dim reusingData As Boolean = data IsNot Nothing AndAlso data.Length > 1
        Dim lastColumnIndex As Integer = If(reusingData,
          data.GetUpperBound(1),
          0)
        ' The row index (named lastColumnIndex) starts at the last existing row, and row numbering
        ' continues from the count of existing data rows. For example, with 5 rows (header plus
        ' 4), new items go to rows 5 onward, numbered 4 onward.
        Dim rowNumStart As Integer = If(reusingData,
          data.GetLength(1) - 1,
          0)

        ' The first item decides the layout. A scalar root takes this single-column branch, while
        ' dictionaries, lists or a leading "null" go through the column tree.
        If Not TypeOf root(0) Is IDictionary(Of String, Object) AndAlso
          Not TypeOf root(0) Is IList(Of Object) AndAlso
          Not "null".Equals(root(0)) Then
            ' Simple list of values.
            If reusingData Then
                ' ReDim Preserve can only resize the last dimension, which is why rows are the
                ' second index.
                ReDim Preserve data(data.GetUpperBound(0),
                  data.GetUpperBound(1) + root.Count)
            ElseIf addRowNum Then
                ReDim data(1, root.Count)
                data(0, 0) = "_RowNum"
                data(0, 1) = If(name, "Value")
            Else
                ReDim data(0, root.Count)
                data(0, 0) = If(name, "Value")
            End If

            ' Values go into the last column, while row numbers go into column 0.
            Dim lastRow As Integer = data.GetUpperBound(0)
            Dim converter As JsonValueParser.GetValueFunction = Nothing
            For i As Integer = 0 To root.Count - 1
                lastColumnIndex += 1
                If addRowNum Then
                    data(0, lastColumnIndex) = rowNumStart
                    rowNumStart += 1
                End If
                ' A single converter variable is passed for every item of the list.
                data(lastRow, lastColumnIndex) = JsonValueParser.GetTypedValue(root(i)?.ToString(), converter)
            Next

            Return True
        End If

        ' When a context is passed in, its tree is reused as is: no rescan, no new indexes, and
        ' keys unseen by the first call are skipped later.
        Dim objectDesc As ColumnDesc = TryCast(context, ColumnDesc)

        If objectDesc Is Nothing Then
            objectDesc = New ColumnDesc(name,
              Nothing)
            context = objectDesc

            For i As Integer = 0 To root.Count - 1
                ' Scanning every item first merges keys that only appear in some rows into one set
                ' of columns.
                ScanColumns(root(i), objectDesc)
            Next

            If reusingData Then
                Dim headers As New Dictionary(Of String, Integer)

                ' Maps each existing header text in row 0 to its column index.
                For i As Integer = data.GetLowerBound(0) To data.GetUpperBound(0)
                    headers(CStr(data(i, 0))) = i
                Next

                SetIndexes(objectDesc, Nothing, headers)
            Else
                Dim newHeaders As New List(Of String)

                If addRowNum Then
                    newHeaders.Add("_RowNum")
                End If

                SetIndexes(objectDesc, newHeaders, Nothing)
                ' The upper bound root.Count gives one header row plus one row per item.
                ReDim data(newHeaders.Count - 1, root.Count)

                For i As Integer = 0 To newHeaders.Count - 1
                    data(i, 0) = newHeaders(i)
                Next
            End If
        End If

        If reusingData Then
            ' The context path also extends the existing rows by one per new item before filling
            ' them.
            ReDim Preserve data(data.GetUpperBound(0),
              data.GetUpperBound(1) + root.Count)
        End If

        For i As Integer = 0 To root.Count - 1
            lastColumnIndex += 1
            If addRowNum Then
                data(0, lastColumnIndex) = rowNumStart
                rowNumStart += 1
            End If
            ' AddData writes into the row given by its row argument.
            AddData(root(i), objectDesc, data, lastColumnIndex)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Writes one item into its row by following the column tree. Nested dictionaries write into
    ''' the same row. Null values, "null", and columns without an index leave the cell empty.
    ''' </summary>
    Private Shared Sub AddData(
      value As Object,
      desc As ColumnDesc,
      data As Object(,),
      row As Integer)

        If value Is Nothing OrElse
          "null".Equals(value) Then
            Exit Sub
        End If

        Select Case desc.Type
            Case ColumnType.Value
                If desc.OutputIndex >= 0 Then
                    data(desc.OutputIndex, row) =
                      GetTypedValue(value, desc.Converter)
                End If
            ' Only non-empty lists are written, as one JSON-like text cell built by AddValue.
            Case ColumnType.List
                If desc.OutputIndex >= 0 Then
                    Dim list As IList(Of Object) = TryCast(value, IList(Of Object))

                    If list IsNot Nothing AndAlso list.Count <> 0 Then
                        Dim sb As New StringBuilder()

                        AddValue(sb, value)
                        data(desc.OutputIndex, row) = sb.ToString()
                    End If
                End If
            Case ColumnType.Dictionary
                If desc.Children IsNot Nothing Then
                    Dim dictionary As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))

                    If dictionary IsNot Nothing Then
                        For Each pair As KeyValuePair(Of String, Object) In dictionary
                            Dim childDesc As ColumnDesc = Nothing

                            ' Keys absent from the tree, such as keys first seen after a reused
                            ' context was built, are ignored.
                            If Not desc.Children.TryGetValue(pair.Key, childDesc) Then
                                Continue For
                            End If

                            AddData(pair.Value, childDesc, data, row)

                        Next
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Builds compact JSON-like text recursively. Keys are wrapped in quotes as they are, while
    ''' other values are appended in their ToString form without quotes. For example, a list holding
    ''' 1 and a dictionary {k:"v"} becomes [1,{"k":v}].
    ''' </summary>
    Private Shared Sub AddValue(sb As StringBuilder, value As Object)
        Dim list As IList(Of Object) = TryCast(value, IList(Of Object))

        If list IsNot Nothing Then
            sb.Append("["c)

            For i As Integer = 0 To list.Count - 1
                If i > 0 Then
                    sb.Append(","c)
                End If

                AddValue(sb, list(i))
            Next

            sb.Append("]"c)
            Exit Sub
        End If

        Dim dict As IDictionary(Of String, Object) = TryCast(value, IDictionary(Of String, Object))

        If dict IsNot Nothing Then
            sb.Append("{"c)

            Dim first As Boolean = True

            For Each pair As KeyValuePair(Of String, Object) In dict
                If Not first Then
                    sb.Append(","c)
                End If
                first = False

                sb.Append(""""c)
                sb.Append(pair.Key)
                sb.Append(""":")
                AddValue(sb, pair.Value)
            Next

            sb.Append("}"c)
            Exit Sub
        End If

        sb.Append(value)
    End Sub

    ''' <summary>
    ''' Grows the column tree from one value. An Unknown node takes the type of the first non-null
    ''' value it sees. List and Value nodes ignore later values, and Dictionary nodes keep merging
    ''' child keys across rows.
    ''' </summary>
    Private Shared Sub ScanColumns(
      value As Object,
      desc As ColumnDesc)

        If value Is Nothing Then
            Exit Sub
        End If

        Select Case desc.Type
            Case ColumnType.Dictionary, ColumnType.Unknown
                Dim container As IDictionary(Of String, Object)

                If desc.Type = ColumnType.Unknown Then
                    ' Skipping "null" leaves the node Unknown, so a later row can still decide its
                    ' type.
                    If "null".Equals(value) Then
                        Exit Sub
                    End If

                    container = TryCast(value, IDictionary(Of String, Object))

                    If container IsNot Nothing Then
                        desc.Type = ColumnType.Dictionary
                        desc.Children = New Dictionary(Of String, ColumnDesc)
                    Else
                        If TypeOf value Is IList(Of Object) Then
                            desc.Type = ColumnType.List
                        Else
                            desc.Type = ColumnType.Value
                        End If

                        Exit Sub
                    End If
                Else
                    ' Once a node is a Dictionary, later non-dictionary values for it are ignored.
                    container = TryCast(value, IDictionary(Of String, Object))
                    If container Is Nothing Then
                        Exit Sub
                    End If
                End If

                For Each pair As KeyValuePair(Of String, Object) In container
                    Dim child As ColumnDesc = Nothing

                    If Not desc.Children.TryGetValue(pair.Key, child) Then
                        child = New ColumnDesc(pair.Key, desc)
                        desc.Children(pair.Key) = child
                    End If

                    ScanColumns(pair.Value, child)
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Assigns columns depth-first in child enumeration order. On a new array each leaf (any
    ''' non-Dictionary node, including Unknown) appends its Header. For example, rows
    ''' {"a":1,"b":{"c":2}} with row numbers give _RowNum, a and b.c at 0, 1 and 2.
    ''' </summary>
    Private Shared Sub SetIndexes(
      desc As ColumnDesc,
      headers As IList(Of String),
      outputHeaders As IDictionary(Of String, Integer))

        Select Case desc.Type
            Case ColumnType.Dictionary
                For Each pair As KeyValuePair(Of String, ColumnDesc) In desc.Children
                    SetIndexes(pair.Value, headers, outputHeaders)
                Next
            Case Else
                If outputHeaders Is Nothing Then
                    desc.OutputIndex = headers.Count
                    headers.Add(desc.Header)
                    Exit Sub
                End If

                ' On a reused array a header missing from row 0 gets -1, so AddData writes nothing
                ' for that column.
                If Not outputHeaders.TryGetValue(desc.Header,
                  desc.OutputIndex) Then
                    desc.OutputIndex = -1
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Chooses the list whose items become rows and returns the key it came from through name.
    ''' Returning an empty list or Nothing makes the caller return False.
    ''' </summary>
    Private Shared Function FindRoot(json As Object, rootPath As String, ByRef name As String) As IList(Of Object)
        Dim root As IDictionary(Of String, Object) = TryCast(json, IDictionary(Of String, Object))

        If root Is Nothing Then
            name = Nothing
            Dim list As IList(Of Object) = TryCast(json, IList(Of Object))

            If list Is Nothing Then
                Return Nothing
            End If

            If list.Count = 0 Then
                Return list
            End If

            ' "." forces a top-level list to be used even when the structure check below would
            ' reject it.
            If rootPath = "." Then
                Return list
            End If

            If String.IsNullOrEmpty(rootPath) = False Then
                Return Nothing  ' Root is list but a name is being searched for: No match.
            End If

            ' Check if this is an obviously useful list or should we look for something else.
            If list.Count = 1 Then
                ' Single value is most probably not useful.
            ElseIf IsStructuredList(list(0), list(1)) Then
                ' More than one value and the two first entries have the same structure: useful.
                Return list
            End If

            Return Nothing
        End If

        Dim bestMatch As IList(Of Object) = Nothing

        ' A top-level dictionary is searched key by key in its enumeration order.
        For Each pair As KeyValuePair(Of String, Object) In root
            Dim values As IList(Of Object) = TryCast(pair.Value, IList(Of Object))

            ' A given rootPath only matches a key case-insensitively. Its value is returned even
            ' when it is not a list, in which case the result is Nothing.
            If String.IsNullOrEmpty(rootPath) = False Then
                If String.Equals(pair.Key,
                  rootPath,
                  StringComparison.OrdinalIgnoreCase) Then
                    name = pair.Key
                    Return values
                Else
                    Continue For
                End If
            End If

            ' Keys "value" and "data" win at once. The four keys below end the search with no
            ' result, even if a best match was already found.
            Select Case pair.Key.ToLowerInvariant()
                Case "value", "data"
                    name = pair.Key
                    Return values
                Case "quotesummary", "quoteresponse", "optionchain", "chart"
                    Return Nothing
                Case Else
            End Select

            If values Is Nothing Then
                Continue For
            End If

            ' The largest list wins. With <=, a tie goes to the later key.
            If bestMatch Is Nothing OrElse bestMatch.Count <= values.Count Then
                name = pair.Key
                bestMatch = values
            End If
        Next

        Return bestMatch
    End Function

    ''' <summary>
    ''' For dictionaries, true when every key of x also appears in y (ordinal). So x {a,b} with y
    ''' {a,b,c} is true, but the reverse is false. Two non-dictionaries match only when neither is a
    ''' list.
    ''' </summary>
    Private Shared Function IsStructuredList(x As Object, y As Object) As Boolean
        Dim xd As IDictionary(Of String, Object) = TryCast(x, IDictionary(Of String, Object))
        Dim yd As IDictionary(Of String, Object) = TryCast(y, IDictionary(Of String, Object))

        If (xd Is Nothing) Xor (yd Is Nothing) Then
            Return False ' Not of the same type.
        End If

        If xd Is Nothing Then
            Dim xl As IList(Of Object) = TryCast(x, IList(Of Object))
            Dim yl As IList(Of Object) = TryCast(y, IList(Of Object))

            Return xl Is Nothing AndAlso yl Is Nothing
        End If

        Dim keys As New HashSet(Of String)(xd.Keys, StringComparer.Ordinal)

        For Each pair As KeyValuePair(Of String, Object) In yd
            keys.Remove(pair.Key)
        Next

        If keys.Count = 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Converts one JSON leaf to a cell value. Non-string objects become text through AddValue.
    ''' Empty text and "null" give Nothing. A stored converter is tried first, and its output is
    ''' used when it returns True.
    ''' </summary>
    Friend Shared Function GetTypedValue(json As Object, ByRef converter As JsonValueParser.GetValueFunction) As Object
        Dim value As String = TryCast(json, String)

        If value Is Nothing Then
            If json Is Nothing Then
                Return Nothing
            End If

            Dim sb As New StringBuilder()
            AddValue(sb, json)
            Return sb.ToString()
        End If

        If String.IsNullOrEmpty(value) Then
            Return Nothing
        End If

        If "null".Equals(value) Then
            Return Nothing
        End If

        Dim treatedValue As Object = Nothing

        If converter?.Invoke(value, treatedValue) Then
            Return treatedValue
        End If

        ' converter is ByRef, and AddData passes desc.Converter, so any converter the fallback
        ' sets is kept on that column for its next values.
        Return JsonValueParser.GetTypedValue(value, converter)
    End Function
End Class

End Namespace
