' Recognises and splits a request written as an HTTP message, as a bare URL, or as a SELECT
' statement whose queried object holds such a message. The public constructor parses the text into
' the properties and sets Parsed on success, while IsHttpCommand and IsHttpMessage run the same
' parser on a throwaway instance only to test the format. ParseHttpMessage locates the URL and the
' method word, ParseMessage cuts out the request line, headers and body, and GetHeaders and
' GetParameters turn those texts into case-insensitive dictionaries on first use. Properties set
' by one call, such as IsSelect, steer later calls on the same instance.
Imports System.Globalization

Namespace SqlHelper
	Friend Class HttpCommand
		Private Sub New()
			MyBase.New()
		End Sub
		''' <summary>
		''' Parsed stays False when the text is not recognised, though some properties may already
		''' hold values set during the attempt.
		''' </summary>
		Friend Sub New(ByVal value As String)
			MyBase.New()
			If ParseHttpCommand(value, False) Then
				Parsed = True
			End If
		End Sub

		'*** SPECIAL METHODS ***
		Friend Shared Function IsHttpCommand(ByVal value As String) As Boolean
			Dim instance As New HttpCommand()
			Return instance.ParseHttpCommand(value, True)
		End Function
		''' <summary>
		''' Unlike IsHttpCommand, does not look inside a SELECT statement.
		''' </summary>
		Friend Shared Function IsHttpMessage(ByVal value As String) As Boolean
			Dim instance As New HttpCommand()
			Dim urlStart As Integer = 0
			Return instance.ParseHttpMessage(value, True, urlStart)
		End Function

		'*** PARSER METHODS ***
		Private Function ParseHttpCommand(ByVal value As String, ByVal checkFormatOnly As Boolean) As Boolean
			Dim urlStart As Integer = 0

			' First tries the whole text as a message. A failure still leaves IsSelect set when
			' the first word was SELECT, and that flag chooses the second path.
			If ParseHttpMessage(value, checkFormatOnly, urlStart) Then
				MessageStart = 0
				MessageEnd = value.Length
				Return True
			End If
			If Not IsSelect Then
				Return False
			End If

			' For a format check, an http URL directly after a space plus an opening [ or double
			' quote counts as a match without running the SELECT parser; if none is found, the
			' full parse below decides.
			If checkFormatOnly Then
				While urlStart > 0
					If value(urlStart - 1) = "["c OrElse value(urlStart - 1) = """"c Then
						If value(urlStart - 2) = " "c AndAlso IsHttpProtocol(value, urlStart) Then
							Exit While
						End If
					End If
					urlStart = value.IndexOf("http", urlStart + 4, StringComparison.Ordinal)
				End While
				If urlStart > 0 Then
					Return True
				End If
			End If

			Me.SelectParser = New SelectParser(value, False)
			Dim query As String = Me.SelectParser.QueryObject
			If String.IsNullOrEmpty(query) OrElse query.Length < 3 Then
				Return False
			End If

			urlStart = 0
			' MessageStart and MessageEnd locate the message inside the original text, excluding
			' one enclosing [ or double quote on each side.
			Dim nameBrackets As Integer = If((query(0) = "["c OrElse query(0) = """"c), 1, 0)
			Me.MessageStart = value.IndexOf(query, StringComparison.Ordinal) + nameBrackets
			Me.MessageEnd = Me.MessageStart + query.Length - nameBrackets - nameBrackets
			If nameBrackets = 1 Then
				query = query.Substring(1, query.Length - 2)
			End If
			If ParseHttpMessage(query, checkFormatOnly, urlStart) Then
				Return True
			Else
				Return False
			End If
		End Function
		''' <summary>
		''' Returns True when the text is a message. urlStart is set to the first "http" or, failing
		''' that, to the {$url} placeholder, and keeps that value for the caller even when the
		''' result is False.
		''' </summary>
		Private Function ParseHttpMessage(ByVal value As String, ByVal checkFormatOnly As Boolean, ByRef urlStart As Integer) As Boolean
			If String.IsNullOrEmpty(value) Then
				Return False
			End If

			urlStart = value.IndexOf("http", StringComparison.Ordinal)
			If urlStart < 0 Then
				urlStart = value.IndexOf("{$url}", StringComparison.Ordinal)
				If urlStart < 0 Then
					Return False
				End If
			End If

			Dim startIndex As Integer = 0
			If urlStart > 0 Then
				MoveToChar(value, startIndex)
			End If

			' Any text before the URL must be one method word followed directly by the URL. A
			' SELECT word sets IsSelect but leaves startIndex in place, so the second check always
			' rejects it.
			If urlStart > startIndex Then
				If Not FindMethodOrSelect(value, startIndex) Then
					Return False
				End If
				If urlStart > startIndex Then
					Return False
				End If
			Else
				' Minimal url - No space
				Me.IsSimpleUrl = Not Me.IsSelect
			End If

			If value(urlStart) = "h" Then
				If Not IsHttpProtocol(value, urlStart) Then
					Return False
				End If
				If checkFormatOnly Then
					Return True
				End If
				If Not Me.HasMethod Then
					Me.Method = "GET"
				End If

			Else
				If Not Me.HasMethod Then
					Me.IsSelect = False
					Return False
				End If
			End If

			' Parse remainder of message
			Call ParseMessage(value, urlStart)

			Return True
		End Function

		'*** PARSER HELPER METHODS ***
		Private Function FindMethodOrSelect(ByVal value As String, ByRef startIndex As Integer) As Boolean
			' The word runs from startIndex to the next whitespace; it must be 3 to 6 characters
			' long and must not end the text. For a method, startIndex moves to the first
			' character of the next word.
			Dim endIndex As Integer = startIndex + 1
			MoveToSpace(value, endIndex)
			If endIndex = value.Length Then
				Return False
			End If

			Dim textLength As Integer = endIndex - startIndex
			If textLength < 3 OrElse textLength > 6 Then
				Return False
			End If
			Dim method As String = value.Substring(startIndex, textLength).ToUpperInvariant()
			Select Case method

				Case "SELECT"
					Me.IsSelect = True
				Case "GET", "POST", "HEAD", "PUT", "PATCH", "MERGE", "DELETE"
					Me.HasMethod = True
					Me.Method = method
					startIndex = endIndex + 1
					MoveToChar(value, startIndex)
				Case Else
					Return False
			End Select
			Return True
		End Function
		Private Sub ParseMessage(ByVal value As String, ByVal startIndex As Integer)
			'{METHOD} {URL} {HTTP-VERSION}
			'{OCTETS}
			Dim headerIndex As Integer = value.IndexOf(CChar(ControlChars.Lf), startIndex)
			Dim bodyIndex As Integer
			Dim newline As String = Nothing
			' The first LF after the URL ends the request line, and a CR just before it switches
			' the newline to CR LF; without any LF, a lone CR is used. headerIndex then points at
			' the start of that newline.
			If headerIndex > 0 Then
				If value(headerIndex - 1) = CChar(ControlChars.Cr) Then
					'CR LF
					headerIndex -= 1
					newline = ControlChars.CrLf
					bodyIndex = value.IndexOf(newline & newline, headerIndex, StringComparison.Ordinal)
				Else
					'LF
					newline = ControlChars.Lf
					bodyIndex = value.IndexOf(newline & newline, headerIndex, StringComparison.Ordinal)
				End If
			Else
				headerIndex = value.IndexOf(CChar(ControlChars.Cr), startIndex)
				If headerIndex > 0 Then
					'CR
					newline = ControlChars.Cr
					bodyIndex = value.IndexOf(ControlChars.Cr & ControlChars.Cr, headerIndex, StringComparison.Ordinal)
				End If
			End If
			' The body follows the first blank line. When that blank line comes right after the
			' request line, headerIndex equals bodyIndex and no headers are stored.
			If bodyIndex > 0 Then
				Me.Body = value.Substring(bodyIndex + newline.Length + newline.Length)
				If headerIndex < bodyIndex Then
					Me.Headers = value.Substring(headerIndex + newline.Length, bodyIndex - headerIndex - newline.Length)
				End If
			ElseIf headerIndex > 0 Then
				Me.Headers = value.Substring(headerIndex + newline.Length)
			End If
			Dim endIndex As Integer = value.Length
			If headerIndex > 0 Then
				endIndex = headerIndex
				Me.IsSimpleUrl = False
			End If
			' Drops a trailing 9-character HTTP version together with the whitespace before it.
			If IsHttpVersion(value, endIndex) Then
				endIndex -= 9
				While Char.IsWhiteSpace(value(endIndex - 1))
					endIndex -= 1
				End While
			End If
			Me.UrlAndParameters = value.Substring(startIndex, endIndex - startIndex)
			' Parameters follow the first semicolon, and the query follows the first ? in the
			' remaining URL.
			headerIndex = Me.UrlAndParameters.IndexOf(";"c)
			If headerIndex >= 0 Then
				Me.Parameters = Me.UrlAndParameters.Substring(headerIndex + 1)
				Me.Url = Me.UrlAndParameters.Substring(0, headerIndex)
			Else
				Me.Url = Me.UrlAndParameters
			End If
			headerIndex = Me.Url.IndexOf("?"c)
			If headerIndex > 0 Then
				Me.Query = Me.Url.Substring(headerIndex + 1)
			End If
		End Sub

		'*** STATIC PARSER HELPER METHODS ***
		Private Shared Sub MoveToChar(ByVal value As String, ByRef index As Integer)
			' Has no end check, so callers rely on a non-whitespace character, such as the URL,
			' lying at or after index.
			While Char.IsWhiteSpace(value(index))
				index += 1
			End While
		End Sub
		Private Shared Sub MoveToSpace(ByVal value As String, ByRef index As Integer)
			While index < value.Length AndAlso Not Char.IsWhiteSpace(value(index))
				index += 1
			End While
		End Sub
		Friend Shared Function IsHttpProtocol(ByVal value As String, ByVal index As Integer) As Boolean
			If index + 7 > value.Length Then
				Return False
			End If
			index += 4
			If value(index) = "s"c Then
				index += 1
			End If
			Return value(index) = ":"c AndAlso value(index + 1) = "/"c AndAlso index + 2 < value.Length AndAlso value(index + 2) = "/"c
		End Function
		Friend Shared Function IsHttpVersion(ByVal value As String, ByVal endIndex As Integer) As Boolean
			' Checks fixed positions of a 9-character suffix: a space, then H, with /, . and 1 in
			' the places they take in " HTTP/1.1".
			If endIndex > 8 AndAlso value(endIndex - 9) = " "c AndAlso value(endIndex - 8) = "H"c AndAlso value(endIndex - 1) = "1" AndAlso value(endIndex - 2) = "." AndAlso value(endIndex - 4) = "/" Then
				Return True
			End If
			Return False
		End Function


			'HEADER
		Public Function GetAccept() As String
			Return Me.GetHeader("Accept")
		End Function
		Public Function GetReferrer() As String
			Return Me.GetHeader("Referer")
		End Function
		Public Function GetUserAgent() As String
			Return Me.GetHeader("User-Agent")
		End Function

			'PARAMETER
		Public Function GetTimeout() As Integer
			' Returns 0 when the Timeout parameter is missing or is not an integer.
			Return GetInteger(Me.GetParameters(), "Timeout", 0)
		End Function
		Public Function GetPages() As Integer
			Return GetInteger(Me.GetParameters(), "Pages", 0)
		End Function
		Public Function GetParameter(ByVal name As String) As Object
			Return GetValue(Me.GetParameters(), name)
		End Function


		'*** OBJECT PROPERTIES ***
		Friend Property Parsed() As Boolean
		''' <summary>
		''' Set when the text begins with the URL itself and no header lines follow it.
		''' </summary>
		Friend Property IsSimpleUrl() As Boolean
		Friend Property IsSelect() As Boolean
		Friend Property HasMethod() As Boolean
		Friend Property Method() As String
		Friend Property UrlAndParameters() As String
		Friend Property Url() As String
		Friend Property Query() As String
		Friend Property Parameters() As String
		Friend Property Headers() As String
		Friend Property Body() As String
		''' <summary>
		''' Set only when the text was parsed as a SELECT statement.
		''' </summary>
		Friend Property SelectParser() As SelectParser
		Friend Property MessageStart() As Integer
		Friend Property MessageEnd() As Integer

		'*** PARAMETER VALUES ***
		Public Function GetParameters() As IDictionary(Of String, Object)
			' The dictionary is built once from Parameters and cached, so later changes to
			' Parameters are not reflected.
			If _ParameterValues IsNot Nothing Then
				Return _ParameterValues
			End If
			_ParameterValues = New Dictionary(Of String, Object)(System.StringComparer.OrdinalIgnoreCase)
			If String.IsNullOrEmpty(Me.Parameters) Then
				Return _ParameterValues
			End If
			ParseValues(Me.Parameters, _ParameterValues, New Char() {";"c}, "="c)
			Return _ParameterValues
		End Function
		Private _ParameterValues As IDictionary(Of String, Object)
		Private _HeaderValues As IDictionary(Of String, Object)

		'*** HEADER VALUES ***
		Public Function GetHeader(ByVal name As String) As String
			Return GetString(Me.GetHeaders(), name)
		End Function
		Public Function GetHeaders() As IDictionary(Of String, Object)
			' Cached like GetParameters. Header lines split on CR or LF, with name and value
			' divided at the first colon, so "Host: a:80" gives the value "a:80".
			If _HeaderValues IsNot Nothing Then
				Return _HeaderValues
			End If
			_HeaderValues = New Dictionary(Of String, Object)(System.StringComparer.OrdinalIgnoreCase)
			If String.IsNullOrEmpty(Me.Headers) Then
				Return _HeaderValues
			End If
			ParseValues(Me.Headers, _HeaderValues, New Char() {ControlChars.Cr, ControlChars.Lf}, ":"c)
			Return _HeaderValues
		End Function
		''' <summary>
		''' Items without the separator are skipped, a later duplicate key overwrites an earlier
		''' one, and only the value is trimmed. A separator at the very end of an item stores
		''' Nothing.
		''' </summary>
		Private Shared Sub ParseValues(ByVal contents As String, ByVal values As IDictionary(Of String, Object), ByVal parameterSeparators As Char(), ByVal valueSeparator As Char)
			If String.IsNullOrEmpty(contents) Then
				Return
			End If
			Dim items() As String = contents.Split(parameterSeparators, StringSplitOptions.RemoveEmptyEntries)
			For Each item As String In items
				Dim index As Integer = item.IndexOf(valueSeparator)
				If index >= 0 Then
					If index = item.Length - 1 Then
						values(item.Substring(0, index)) = Nothing
					Else
						values(item.Substring(0, index)) = item.Substring(index + 1).Trim()
					End If
				End If
			Next
		End Sub

		'*** STATIC VALUE METHODS ***
		Private Shared Function GetValue(ByVal values As IDictionary(Of String, Object), ByVal name As String) As Object
			' A missing name gives Nothing, the same result as a stored Nothing.
			If name Is Nothing Then
				Return Nothing
			End If
			Dim value As Object = Nothing
			If values.TryGetValue(name, value) Then
				Return value
			End If
			Return Nothing
		End Function
		Private Shared Function GetString(ByVal values As IDictionary(Of String, Object), ByVal name As String) As String
			If name Is Nothing Then
				Return Nothing
			End If
			Dim value As Object = Nothing
			If values.TryGetValue(name, value) AndAlso value IsNot Nothing Then
				Return value.ToString()
			End If
			Return Nothing
		End Function
		Private Shared Function GetNullableInteger(ByVal values As IDictionary(Of String, Object), ByVal name As String) As Integer?
			If name Is Nothing Then
				Return Nothing
			End If
			Dim value As Object = Nothing
			If values.TryGetValue(name, value) AndAlso value IsNot Nothing Then
				Dim result As Integer
				' Parses with the invariant culture, so the result does not depend on the current
				' culture; text that does not parse gives Nothing.
				If Integer.TryParse(value.ToString(), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then
					Return result
				End If
			End If
			Return Nothing
		End Function
		Private Shared Function GetInteger(ByVal values As IDictionary(Of String, Object), ByVal name As String, ByVal defaultValue As Integer) As Integer
			Dim value As Integer? = GetNullableInteger(values, name)
			If value.HasValue Then
				Return value.GetValueOrDefault()
			Else
				Return defaultValue
			End If
		End Function
	End Class
End Namespace
