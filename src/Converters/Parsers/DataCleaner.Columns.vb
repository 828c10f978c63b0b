Namespace Converters.Parsers
Partial Friend NotInheritable Class DataCleaner

#Region "Column Conversion"

    ''' <summary>
    ''' Converts the data rows (row 1 on) of one column to numbers. If any value fails, the column
    ''' is left as it was and dataType becomes StringType. A column holding whole numbers only
    ''' becomes IntegerType; its values stay Double (or Decimal for long text).
    ''' </summary>
    Private Shared Sub ChangeToDouble(arr As Object(,), dataIndex As Integer, emptySet As ISet(Of String), culture As Globalization.CultureInfo, ByRef dataType As DataType)

        If arr Is Nothing Then
            Exit Sub
        End If

        ' Values are converted into a copy first, so a failure leaves the column untouched.
        Dim lastRow As Integer = arr.GetUpperBound(1)
        Dim values(lastRow) As Object
        Dim hasDecimals As Boolean = False

        For row = 1 To lastRow
            Dim value As Object = arr(dataIndex, row)
            If Not ChangeToDouble(value, emptySet, culture, hasDecimals) Then
                dataType = DataType.StringType
                Exit Sub
            End If
            values(row) = value
        Next

        For row = 1 To lastRow
            arr(dataIndex, row) = values(row)
        Next

        If Not hasDecimals Then
            dataType = DataType.IntegerType
        End If

    End Sub

    ''' <summary>
    ''' Converts the data rows (row 1 on) of one column to dates with the given format. Values
    ''' that already are dates are kept. If any value fails, or there is no format, the column is
    ''' left as it was and dataType becomes StringType.
    ''' </summary>
    Private Shared Sub ChangeToDate(arr As Object(,), dataIndex As Integer, emptySet As ISet(Of String), dateFormat As Tuple(Of Globalization.CultureInfo, String), ByRef dataType As DataType)

        If arr Is Nothing Then
            Exit Sub
        End If

        If dateFormat Is Nothing Then
            dataType = DataType.StringType
            Exit Sub
        End If

        Dim lastRow As Integer = arr.GetUpperBound(1)
        Dim values(lastRow) As Object

        For row = 1 To lastRow
            Dim value As Object = arr(dataIndex, row)
            ' Typed dates come from the parsers; their text form need not match the format.
            If Not TypeOf value Is Date Then
                If Not ChangeToDate(value, emptySet, dateFormat) Then
                    dataType = DataType.StringType
                    Exit Sub
                End If
            End If
            values(row) = value
        Next

        For row = 1 To lastRow
            arr(dataIndex, row) = values(row)
        Next

    End Sub

#End Region

End Class
End Namespace
