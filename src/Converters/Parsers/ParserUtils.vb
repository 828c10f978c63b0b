' Shared helpers for the parsers: reading typed settings from a parameter dictionary into a
' parser, building the URL of the next page of a paged query, and telling whether text starts like
' an HTTP URL. ParserText's constructor calls SetParserValues, which uses the SetParserValue
' overloads. The Integer and Boolean overloads go through the nullable ones, so a setting that is
' missing, Nothing or unparsable leaves the target unchanged.
Option Strict On
Imports System.Globalization
Imports System.Linq

Namespace Converters.Parsers

    ''' <summary>
    ''' Only Shared members; the private constructor prevents instances.
    ''' </summary>
    Friend NotInheritable Class ParserUtils
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the position of the first value, in array order, found at or after startIndex,
        ''' ignoring case. This is not the earliest position among all values.
        ''' </summary>
        Private Shared Function GetIndexOfAny(
            ByVal s As String,
            ByVal values() As String,
            ByVal startIndex As Integer
        ) As Integer
            For ix As Integer = 0 To values.Length - 1
                Dim pos As Integer = s.IndexOf(values(ix), startIndex, StringComparison.OrdinalIgnoreCase)
                If pos >= 0 Then Return pos
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Reads a page-size parameter and a start parameter from the query and returns the URL
        ''' with the start increased by the size; for example ?$top=50&amp;$skip=100 becomes
        ''' ?$top=50&amp;$skip=150. Returns Nothing if there is no query, either parameter is
        ''' missing, or a value is not an integer.
        ''' </summary>
        Public Shared Function GetNextPageUrl(ByVal url As String) As String
            If String.IsNullOrEmpty(url) Then Return Nothing
            Dim pos As Integer = url.IndexOf("?"c)
            If pos < 0 Then Return Nothing
            Dim limitPos As Integer = GetIndexOfAny(url, New String() {"$limit=", "$top=", "max-results=", "toIndex="}, pos)
            If limitPos < 0 Then Return Nothing
            Dim startPos As Integer = GetIndexOfAny(url, New String() {"$start=", "$offset=", "$skip=", "start-index=", "fromIndex="}, pos)
            If startPos < 0 Then Return Nothing
            ' A parameter value runs from after its = to the next & or the end of the URL.
            Dim p As Integer = url.IndexOf("="c, limitPos)
            Dim f As Integer = url.IndexOf("&"c, p)
            If f = -1 Then f = url.Length
            Dim size As Integer = 0
            If Not Integer.TryParse(url.Substring(p + 1, f - p - 1), NumberStyles.Integer, CultureInfo.InvariantCulture, size) Then Return Nothing
            p = url.IndexOf("="c, startPos)
            f = url.IndexOf("&"c, p)
            If f = -1 Then f = url.Length
            Dim startIndex As Integer = 0
            If Not Integer.TryParse(url.Substring(p + 1, f - p - 1), NumberStyles.Integer, CultureInfo.InvariantCulture, startIndex) Then Return Nothing
            startIndex += size
            ' Only the start value is replaced; the rest of the URL is kept.
            Return url.Remove(p + 1, f - p - 1).Insert(p + 1, startIndex.ToString("G", CultureInfo.InvariantCulture))
        End Function

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object), ByVal name As String, ByRef value As String)
            Dim o As Object = Nothing
            ' A missing key or a Nothing value leaves value as it was.
            If parserParameters.TryGetValue(name, o) AndAlso Not o Is Nothing Then
                value = CStr(o)
            End If
        End Sub

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object), ByVal name As String, ByRef value As Integer)
            Dim temp As Nullable(Of Integer) = Nothing
            SetParserValue(parserParameters, name, temp)
            If temp.HasValue Then value = temp.Value
        End Sub

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object), ByVal name As String, ByRef value As Nullable(Of Integer))
            Dim o As Object = Nothing
            If parserParameters.TryGetValue(name, o) AndAlso Not o Is Nothing Then
                ' A boxed Integer is taken directly; anything else is converted to text and parsed
                ' with invariant culture, and text that does not parse leaves value unchanged.
                If TypeOf (o) Is Integer Then
                    value = CInt(o)
                Else
                    Dim i As Integer
                    If Integer.TryParse(CStr(o), NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then
                        value = i
                    End If
                End If
            End If
        End Sub

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object), ByVal name As String, ByRef value As Boolean)
            Dim temp As Nullable(Of Boolean) = Nothing
            SetParserValue(parserParameters, name, temp)
            If temp.HasValue Then value = temp.Value
        End Sub

        Friend Shared Sub SetParserValue(ByVal parserParameters As IDictionary(Of String, Object), ByVal name As String, ByRef value As Nullable(Of Boolean))
            Dim o As Object = Nothing
            If parserParameters.TryGetValue(name, o) AndAlso Not o Is Nothing Then
                If TypeOf o Is Boolean Then
                    value = CBool(o)
                ElseIf TypeOf o Is Integer Then
                    ' A non-zero Integer is True; text goes through Boolean.TryParse, which
                    ' accepts True or False in any case.
                    value = CInt(o) <> 0
                Else
                    Dim b As Boolean
                    If Boolean.TryParse(CStr(o), b) Then
                        value = b
                    End If
                End If
            End If
        End Sub

        Friend Shared Sub SetParserValues(ByVal parserParameters As IDictionary(Of String, Object), ByVal parser As IParser)
            ' FirstRow is reset to 1 even when no parameters are given.
            parser.FirstRow = 1
            If Not parserParameters Is Nothing Then
                ' Each property is passed ByRef, so Visual Basic copies it in and writes it back
                ' after the call; an absent setting keeps the property's current value.
                SetParserValue(parserParameters, "AddRowNum", parser.AddRowNum)
                SetParserValue(parserParameters, "RowNumBase", parser.RowNumBase)
                SetParserValue(parserParameters, "HasRowNum", parser.HasRowNum)
                SetParserValue(parserParameters, "FirstRow", parser.FirstRow)
                SetParserValue(parserParameters, "FirstRowHasNames", parser.FirstRowHasNames)
            End If
        End Sub

        Friend Shared Function IsUrl(ByVal value As String) As Boolean
            If String.IsNullOrEmpty(value) OrElse value.Length < 11 Then Return False '"http://a.aa"
            If value(6) <> "/"c _
                OrElse value(0) <> "h"c _
                OrElse value(1) <> "t"c _
                OrElse value(2) <> "t"c _
                OrElse value(3) <> "p"c _
            Then Return False
            ' Index 4 decides the form: an s needs :// at 5 to 7, otherwise :// must be at 4 to 6.
            If value(4) = "s"c Then
                If value(5) <> ":"c OrElse value(7) <> "/"c Then Return False
            ElseIf value(4) <> ":"c OrElse value(5) <> "/"c Then
                Return False
            End If
            Return True
        End Function

    End Class

End Namespace
