' Turns rows read from a data reader into a two-dimensional object array, with an optional header
' row, a generated row-number column and a generated edit-link column. SetContainerProperties must
' run first: it fixes the output column order, the types, HasValues and ColumnIndexes, and it maps
' reader columns to output columns, using either the desired column list or the reader's own
' columns. ConvertValuesToArray then fills the array from a list of rows through those mappings,
' the per-column converters and the key functions, and flags each column that receives a value.
' RowColArray makes the array rows-by-columns; without it the array is columns-by-rows.
Imports System.Globalization

Namespace DbCore
Class DataContainer

    ''' <summary>
    ''' Reserved names of the synthetic columns. A reader column with either name is never copied as
    ''' an ordinary data column while the generated column of that name exists.
    ''' </summary>
    Friend Const _RowNum As String = "_RowNum", _EditLink As String = "_EditLink"

    Private _Provider As DbProvider

    Friend Property Provider As DbProvider
        Get
            Return _Provider
        End Get
        Set(ByVal v As DbProvider)
            _Provider = v
        End Set
    End Property

    Friend DataReaderFunctions As DbDataReaderAdaptiveFunctions
    Friend Arr As Object(,)
    Friend IsSameObject, FormatLoaded As Boolean
    ''' <summary>
    ''' AddHeaders is nullable; Nothing lets SetContainerProperties decide HasHeaders from whether
    ''' the desired column list was applied.
    ''' </summary>
    Friend AddRowNum, AddEditLink As Boolean, AddHeaders As Boolean?, HasHeaders As Boolean = True, RowColArray As Boolean
    Friend RowNumColumn, EditLinkColumn As Integer, HeadersQuoted, ValuesQuoted As Boolean
    Friend DataReaderColumnNames, DataReaderColumnTypeNames As IList(Of String), DataReaderColumnTypes As IList(Of Type), DataReaderColumnContexts As DbReaderColumnContext()
    Friend ColumnNames As IList(Of String), ColumnIndexes As IDictionary(Of String, Integer), DataTypes As IList(Of Type), JsonFormColumns As Object(,), HasValues As Boolean()
    Friend AllowAbsentDesiredColumns As Boolean = True
    Friend DesiredColumnNames As IList(Of String), DesiredColumnsLoaded As Boolean
    Friend FormulaColumns As ISet(Of String), FieldTypes As IDictionary(Of String, DbTypeEx)
    ''' <summary>
    ''' Each mapping pairs a reader column index (Item1) with an output column index (Item2).
    ''' </summary>
    Friend ReaderMappings As IList(Of Tuple(Of Integer, Integer)), AppliedFormulaColumns As ISet(Of String), EditLinkFormat As String
    Friend Keys As IList(Of String), KeyFunctions As IList(Of Func(Of Object, Object))

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Names are matched case-insensitively in the current culture, and a duplicate name keeps its
    ''' last index. For example, names A and B with lowerBound 1 give A→1 and B→2.
    ''' </summary>
    Friend Sub UpdateColumnIndexes(ByVal lowerBound As Integer)

        ColumnIndexes = New Dictionary(Of String, Integer)(StringComparer.CurrentCultureIgnoreCase)
        For i = 0 To ColumnNames.Count - 1
            ColumnIndexes(ColumnNames(i)) = lowerBound + i
        Next

    End Sub

    ''' <summary>
    ''' For each column, finds the first non-null cell along the first dimension and records that
    ''' cell's runtime type. It stops once every column has one. A header row in the array counts as
    ''' values, so its columns get String.
    ''' </summary>
    Friend Sub UpdateHasValues()

        If Arr Is Nothing Then
            Exit Sub
        End If

        Dim lb As Integer = Arr.GetLowerBound(1), ub As Integer = Arr.GetUpperBound(1)
        HasValues = New Boolean(ub - lb) {}
        DataTypes = New List(Of Type)

        Dim cl As New List(Of Integer)
        For i = lb To ub
            cl.Add(i)
            DataTypes.Add(Nothing)
        Next

        For j = lb To Arr.GetUpperBound(0)
            ' Walks backwards so that RemoveAt does not shift entries that have not been visited
            ' yet.
            For k = cl.Count - 1 To 0 Step -1
                Dim x As Integer = cl(k)
                If Arr(j, x) IsNot Nothing Then
                    Dim y As Integer = x - lb
                    HasValues(y) = True
                    DataTypes(y) = Arr(j, x).GetType
                    cl.RemoveAt(k)
                End If
            Next
            If cl.Count = 0 Then
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds the output layout. The desired list is used only when it has at least as many names
    ''' as the reader has columns plus the synthetic columns requested. For example, 3 reader
    ''' columns with AddRowNum set need 4 or more desired names.
    ''' </summary>
    Friend Shared Sub SetContainerProperties(ByVal data As DataContainer)

        data.RowNumColumn = -1
        data.EditLinkColumn = -1

        data.DesiredColumnsLoaded = False
        data.ColumnNames = New List(Of String)
        data.DataTypes = New List(Of Type)
        data.ReaderMappings = New List(Of Tuple(Of Integer, Integer))

        Dim ac As Integer = (If(data.AddRowNum, 1, 0)) + (If(data.AddEditLink, 1, 0))

        If data.DesiredColumnNames IsNot Nothing AndAlso data.DesiredColumnNames.Count >= data.DataReaderColumnNames.Count + ac Then

            Dim dd As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To data.DataReaderColumnNames.Count - 1
                dd(data.DataReaderColumnNames(i)) = i
            Next

            For j = 0 To data.DesiredColumnNames.Count - 1

                Dim k As String = data.DesiredColumnNames(j), m As Integer

                ' Removing the matched name means a repeated desired name cannot map the same
                ' reader column twice; any unmatched reader names left in dd later reject the
                ' whole desired layout.
                If dd.TryGetValue(k, m) Then
                    data.ReaderMappings.Add(New Tuple(Of Integer, Integer)(m, data.ColumnNames.Count))
                    data.ColumnNames.Add(data.DataReaderColumnNames(m))
                    data.DataTypes.Add(data.DataReaderColumnTypes(m))
                    dd.Remove(k)
                ElseIf Not data.AllowAbsentDesiredColumns Then
                    data.ReaderMappings.Clear()
                    Exit For
                ElseIf k = _RowNum OrElse k = _EditLink OrElse data.FormulaColumns.Contains(k) Then
                    m = -1
                    data.ColumnNames.Add(k)
                    data.DataTypes.Add(Nothing)
                Else
                    data.ReaderMappings.Clear()
                    Exit For
                End If

                ' If the reader itself supplies _RowNum, its mapping is dropped so the generated
                ' number fills that column.
                If String.Equals(k, _RowNum, StringComparison.OrdinalIgnoreCase) Then
                    data.RowNumColumn = j
                    data.DataTypes(data.DataTypes.Count - 1) = GetType(Integer)
                    If m >= 0 Then
                        data.ReaderMappings.RemoveAt(data.ReaderMappings.Count - 1)
                    End If
                ElseIf String.Equals(k, _EditLink, StringComparison.OrdinalIgnoreCase) Then
                    data.EditLinkColumn = j
                    data.DataTypes(data.DataTypes.Count - 1) = GetType(String)
                End If

            Next

            ' Falls back to the reader's layout when nothing mapped, when some reader column was
            ' not desired, or when the synthetic columns' presence disagrees with
            ' AddRowNum/AddEditLink. For example, a desired _RowNum with AddRowNum false leaves
            ' RowNumColumn at 0 or above, the Xor is true, and the layout is reset.
            If data.ReaderMappings.Count = 0 OrElse dd.Count > 0 OrElse ((data.RowNumColumn >= 0) Xor data.AddRowNum) OrElse ((data.EditLinkColumn >= 0) Xor data.AddEditLink) Then
                data.ReaderMappings.Clear()
                data.ColumnNames.Clear()
                data.DataTypes.Clear()
                data.RowNumColumn = -1
                data.EditLinkColumn = -1
            Else
                data.DesiredColumnsLoaded = True
            End If

        End If

        ' Default layout: _RowNum at index 0, then _EditLink, then the reader columns in reader
        ' order.
        If Not data.DesiredColumnsLoaded Then

            If data.AddRowNum Then
                data.RowNumColumn = 0
                data.ColumnNames.Add(_RowNum)
                data.DataTypes.Add(GetType(Integer))
            End If

            If data.AddEditLink Then
                Dim pos As Integer = If(data.AddRowNum, 1, 0)
                data.EditLinkColumn = pos
                data.ColumnNames.Insert(pos, _EditLink)
                data.DataTypes.Insert(pos, GetType(String))
            End If

            For i = 0 To data.DataReaderColumnNames.Count - 1
                Dim j As String = data.DataReaderColumnNames(i)
                ' A reader column named _RowNum is always skipped here, whether or not a row
                ' number is generated.
                If String.Equals(j, _RowNum, StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If
                ' A reader _EditLink goes into the generated link slot, so a link is built later
                ' only for rows where the reader gave none. Without a generated slot, the reader
                ' column becomes an ordinary column and EditLinkColumn points at it.
                If String.Equals(j, _EditLink, StringComparison.OrdinalIgnoreCase) Then
                    If data.EditLinkColumn >= 0 Then
                        data.ReaderMappings.Add(New Tuple(Of Integer, Integer)(i, data.EditLinkColumn))
                        Continue For
                    End If
                    data.EditLinkColumn = data.ColumnNames.Count
                End If
                data.ReaderMappings.Add(New Tuple(Of Integer, Integer)(i, data.ColumnNames.Count))
                data.ColumnNames.Add(j)
                data.DataTypes.Add(data.DataReaderColumnTypes(i))
            Next

        End If

        ' Generated columns are flagged up front because ConvertValuesToArray fills them without
        ' touching HasValues. A reader-supplied link column is flagged only when values arrive.
        ReDim data.HasValues(data.ColumnNames.Count - 1)
        If data.RowNumColumn >= 0 Then
            data.HasValues(data.RowNumColumn) = True
        End If
        If data.EditLinkColumn >= 0 AndAlso data.AddEditLink Then
            data.HasValues(data.EditLinkColumn) = True
        End If

        ' If AddHeaders is Nothing, headers appear only when the desired layout was not applied.
        data.HasHeaders = If(data.AddHeaders, Not data.DesiredColumnsLoaded)
        data.UpdateColumnIndexes(0)

    End Sub

    ''' <summary>
    ''' Does nothing without desired names. Otherwise it leaves a header-only array whose names are
    ''' the desired list.
    ''' </summary>
    Friend Sub SetEmptyArray()

        If DesiredColumnNames Is Nothing OrElse DesiredColumnNames.Count = 0 Then
            Exit Sub
        End If

        ColumnNames = New List(Of String)(DesiredColumnNames)

        Arr = GetEmptyArray(RowColArray, DesiredColumnNames)

    End Sub

    ''' <summary>
    ''' Returns a single header row or column. For example, three names with rowCol give a 1×3
    ''' array; without rowCol they give a 3×1 array.
    ''' </summary>
    Friend Shared Function GetEmptyArray(ByVal rowCol As Boolean, ByVal columns As IList(Of String)) As Object(,)

        If columns Is Nothing OrElse columns.Count = 0 Then
            Return Nothing
        Else
            Dim arr As Object(,)
            If rowCol Then
                arr = New Object(0, columns.Count - 1) {}
                For i = 0 To columns.Count - 1
                    arr(0, i) = columns(i)
                Next
            Else
                arr = New Object(columns.Count - 1, 0) {}
                For i = 0 To columns.Count - 1
                    arr(i, 0) = columns(i)
                Next
            End If
            Return arr
        End If

    End Function

    ''' <summary>
    ''' Requires SetContainerProperties to have run, since it reads ColumnIndexes, HasValues and the
    ''' mappings. It also requires one DataReaderColumnContexts entry per reader column index.
    ''' </summary>
    Friend Shared Sub ConvertValuesToArray(ByVal data As DataContainer, ByVal list As IList(Of IList(Of Object)))

        ' ro starts at 0 with headers and at -1 without. It is incremented before each row, so
        ' list row i lands at index i+1 or i.
        Dim rowCol As Boolean = data.RowColArray, ro As Integer = If(data.HasHeaders, 0, -1), rowNumColumn As Integer = data.RowNumColumn
        Dim hasNumber As Boolean = rowNumColumn >= 0
        Dim mappings As IList(Of Tuple(Of Integer, Integer)) = data.ReaderMappings
        Dim editLinkColumn As Integer = data.EditLinkColumn, hasEditLinks As Boolean = data.AddEditLink AndAlso editLinkColumn >= 0
        Dim editLinkFormat As String = data.EditLinkFormat, keyNames As IList(Of String) = data.Keys, keyFunctions As IList(Of Func(Of Object, Object)) = data.KeyFunctions
        Dim keyColumns As Integer(), keyValues As Object(), columnIndex As Integer
        Dim arr As Object(,) = Nothing

        ' Every key name must be an output column; one missing key disables link building for all
        ' rows.
        If hasEditLinks Then
            keyColumns = New Integer(keyNames.Count - 1) {}
            keyValues = New Object(keyNames.Count - 1) {}
            For i = 0 To keyNames.Count - 1
                If data.ColumnIndexes.TryGetValue(keyNames(i), columnIndex) Then
                    keyColumns(i) = columnIndex
                Else
                    hasEditLinks = False
                    Exit For
                End If
            Next
        End If

        If rowCol Then
            arr = New Object(list.Count + ro, data.ColumnNames.Count - 1) {}
        Else
            arr = New Object(data.ColumnNames.Count - 1, list.Count + ro) {}
        End If

        If data.HasHeaders Then
            If rowCol Then
                For j = 0 To data.ColumnNames.Count - 1
                    arr(0, j) = data.ColumnNames(j)
                Next
            Else
                For i = 0 To data.ColumnNames.Count - 1
                    arr(i, 0) = data.ColumnNames(i)
                Next
            End If
        End If

        Dim dv As DbReaderColumnContext() = data.DataReaderColumnContexts
        Dim lastKeyIndex As Integer = If(keyValues Is Nothing, 0, keyValues.GetUpperBound(0))

        For i = 0 To list.Count - 1

            ro += 1
            Dim row = list(i)
            If rowCol Then

                If hasNumber Then
                    ' The row number is the zero-based list index, even when a header row shifts
                    ' the array index.
                    arr(ro, rowNumColumn) = i
                End If

                For Each kvp In mappings

                    Dim x = kvp.Item1
                    ' Short rows leave the cells for their missing trailing columns as Nothing.
                    If x < row.Count Then
                        Dim val = row(x)
                        ' Nothing and DBNull leave the cell empty and HasValues unchanged. Other
                        ' values go through the column context's GetValue delegate, which receives
                        ' the value and the context.
                        If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                            data.HasValues(kvp.Item2) = True
                            arr(ro, kvp.Item2) = dv(x).GetValue.Invoke(val, dv(x))
                        End If
                    End If

                Next

                ' Key values are read from cells already filled for this row, transformed by the
                ' matching key function, and placed into EditLinkFormat with invariant culture.
                ' For example, the format "{0}-{1}" with keys 7 and "A" gives "7-A".
                If hasEditLinks AndAlso arr(ro, editLinkColumn) Is Nothing Then
                    For j = 0 To lastKeyIndex
                        keyValues(j) = keyFunctions(j)(arr(ro, keyColumns(j)))
                    Next
                    arr(ro, editLinkColumn) = String.Format(CultureInfo.InvariantCulture, editLinkFormat, keyValues)
                End If

            Else

                ' Same steps as the branch above, with the column index first.
                If hasNumber Then
                    arr(rowNumColumn, ro) = i
                End If

                For Each kvp In mappings

                    Dim x = kvp.Item1
                    If x < row.Count Then
                        Dim val = row(x)
                        If val IsNot Nothing AndAlso Not IsDBNull(val) Then
                            data.HasValues(kvp.Item2) = True
                            arr(kvp.Item2, ro) = dv(x).GetValue.Invoke(val, dv(x))
                        End If
                    End If

                Next

                If hasEditLinks AndAlso arr(editLinkColumn, ro) Is Nothing Then
                    For j = 0 To lastKeyIndex
                        keyValues(j) = keyFunctions(j)(arr(keyColumns(j), ro))
                    Next
                    arr(editLinkColumn, ro) = String.Format(CultureInfo.InvariantCulture, editLinkFormat, keyValues)
                End If

            End If

        Next

        ' The finished array replaces Arr only after every row is written.
        data.Arr = arr

    End Sub

End Class
End Namespace
