Namespace Global.Galtario.gsqlcmd

''' <summary>
''' Fills the {name} and {name=default} markers of plain text (post data, -Set and -Add values,
''' output file names) with task values. URLs go through SqlHelper.HttpParser instead, which
''' escapes the values; here they go in as text.
''' </summary>
Friend NotInheritable Class TextParser

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Replaces every {name} marker whose name is in values (names ignore case when values does).
    ''' Text without markers comes back unchanged, apart from empty "{}" pairs, which are dropped as
    ''' in URL expansion.
    ''' </summary>
    ''' <param name="text">The text with markers. Nothing or empty text is returned as it is.</param>
    ''' <param name="values">The task values. Nothing fills no marker.</param>
    ''' <param name="skipAbsentValues">True keeps the marker of a name that values lacks, so a later
    ''' pass can still fill it. False puts in the marker's default text, or nothing.</param>
    Friend Shared Function BuildQuery(text As String, values As IDictionary(Of String, Object), skipAbsentValues As Boolean) As String
        If String.IsNullOrEmpty(text) Then Return text

        Return Galtario.Data.SqlHelper.Core.CoreParser.ExpandCurlyParameters(text, values, AddressOf GetTextValue, skipAbsentValues)
    End Function

    ''' <summary>
    ''' Nothing gives no text. Dates are written in the invariant ISO form, the time only when it is
    ''' not midnight, so they read back with the same value and fit in file names. Other values use
    ''' ToString, so numbers follow the current culture as CommandLineFunctions.GetTypedValue reads
    ''' them back.
    ''' </summary>
    Private Shared Function GetTextValue(value As Object) As String
        If value Is Nothing Then Return Nothing

        If TypeOf value Is Date Then
            Dim d As Date = CDate(value)
            If d.TimeOfDay = TimeSpan.Zero Then
                Return d.ToString("yyyy'-'MM'-'dd", Globalization.CultureInfo.InvariantCulture)
            End If
            Return d.ToString("yyyy'-'MM'-'dd' 'HH':'mm':'ss", Globalization.CultureInfo.InvariantCulture)
        End If

        Return value.ToString()
    End Function

End Class

End Namespace
