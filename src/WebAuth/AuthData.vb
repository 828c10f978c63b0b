' Provides the shared helpers that auth data classes use to read and write their settings in a
' string-keyed parameter dictionary. AuthFields names the common keys. AuthParams looks up keys
' with or without underscores, moves the dictionary to and from connection strings, flat JSON,
' text lines and URL query text, and fills "{name}" placeholders in request formats. AuthSecurity
' holds replaceable shared delegates for protecting and unprotecting secrets. By default, each
' delegate returns its input unchanged.
#Region " Imports "

Imports System.Collections.Generic
Imports System.Text
Imports System.Net
Imports System.Globalization

Imports Galtario.Helpers

#End Region

Namespace WebAuth

	''' <summary>
	''' Key names for the parameter dictionary entries that every auth method shares.
	''' </summary>
	Friend Class AuthFields
		Public Const ServiceUrl As String = "service_url"
		Public Const TestedUrl As String = "tested_url"
		Public Const Name As String = "name"
		Public Const Cached As String = "cached"

		Public Const AuthMethod As String = "auth_method"
		Public Const UserName As String = "username"
		Public Const Password As String = "password"
		Public Const Cookie As String = "cookie"

		Public Const AppServiceUrl As String = "app_service_url"
		Public Const UrlParameters As String = "url_parameters"
		Public Const AuthorizationHeader As String = "authorization_header"
		Public Const LastUpdate As String = "last_update"

	End Class

	''' <summary>
	''' Static helpers over IDictionary(Of String, Object). A key is given as any value whose
	''' ToString gives the field name, such as an enum member. A lookup first tries that name and
	''' then the name with every "_" removed, so for token_fields an entry stored as "tokenfields"
	''' is also found. Writes always use the exact name.
	''' </summary>
	Friend Class AuthParams

		#Region " Support Methods "

		''' <summary>
		''' Returns Nothing both when the key is absent and when it holds Nothing, so callers cannot
		''' tell these cases apart.
		''' </summary>
		Friend Shared Function GetStringValue(Of T)(ByVal values As IDictionary(Of String, Object), ByVal key As T) As String
			Dim value As Object = Nothing
			If Not TryGetValue(Of T)(values, key, value) Then
				Return Nothing
			End If
			Return If(value Is Nothing, Nothing, value.ToString())
		End Function

		''' <summary>
		''' Like GetStringValue, but reports whether the key, or its underscore-less form, was
		''' found. A found Nothing still returns True with value Nothing.
		''' </summary>
		Friend Shared Function TryGetValue(Of T)(ByVal values As IDictionary(Of String, Object), ByVal key As T, ByRef value As String) As Boolean
			Dim cvalue As Object = Nothing
			If Not TryGetValue(Of T)(values, key, cvalue) Then
				Return False
			Else
				value = If(cvalue Is Nothing, Nothing, cvalue.ToString())
				Return True
			End If
		End Function

		''' <summary>
		''' Base lookup that the other readers build on. A Nothing dictionary or key simply reports
		''' not found.
		''' </summary>
		Friend Shared Function TryGetValue(Of T)(ByVal values As IDictionary(Of String, Object), ByVal key As T, ByRef value As Object) As Boolean
			If values Is Nothing OrElse key Is Nothing Then Return False
			Dim name As String = key.ToString()
			If values.TryGetValue(name, value) Then
				Return True
			End If
			' The second lookup runs only when the name contains an underscore, since otherwise it
			' would repeat the first.
			If name.IndexOf("_"c) < 0 Then Return False
			Return values.TryGetValue(name.Replace("_", ""), value)
		End Function

		Friend Shared Function ContainsKey(Of T)(ByVal values As IDictionary(Of String, Object), ByVal key As T) As Boolean
			If values Is Nothing OrElse key Is Nothing Then Return False
			Dim name As String = key.ToString()
			If values.ContainsKey(name) Then
				Return True
			End If
			If name.IndexOf("_"c) < 0 Then Return False
			Return values.ContainsKey(name.Replace("_", ""))
		End Function

		''' <summary>
		''' Here "non-empty" means "not Nothing": an empty string still counts. If the exact key
		''' holds Nothing, the underscore-less key is still tried.
		''' </summary>
		Friend Shared Function HasNonEmptyValue(Of T)(ByVal values As IDictionary(Of String, Object), ByVal key As T) As Boolean
			If values Is Nothing OrElse key Is Nothing Then Return False
			Dim name As String = key.ToString()
			Dim value As Object = Nothing
			If values.TryGetValue(name, value) AndAlso value IsNot Nothing Then
				Return True
			End If
			If name.IndexOf("_"c) < 0 Then Return False
			Return values.TryGetValue(name.Replace("_", ""), value) AndAlso value IsNot Nothing
		End Function

		Friend Shared Sub SetValue(Of T)(ByVal values As IDictionary(Of String, Object), ByVal key As T, ByVal value As Object)
			If values Is Nothing OrElse key Is Nothing Then Return
			values(key.ToString()) = value
		End Sub

		''' <summary>
		''' Skips Nothing values only, so an existing entry is kept rather than overwritten with
		''' Nothing. Empty strings are written.
		''' </summary>
		Friend Shared Sub SetNonEmptyValue(Of T)(ByVal values As IDictionary(Of String, Object), ByVal key As T, ByVal value As Object)
			If values Is Nothing OrElse key Is Nothing OrElse value Is Nothing Then Return
			values(key.ToString()) = value
		End Sub

		Friend Shared Sub RemoveValue(Of T)(ByVal values As IDictionary(Of String, Object), ByVal key As T)
			If values Is Nothing OrElse key Is Nothing Then Return
			Dim name As String = key.ToString()
			' Falls back to the underscore-less name only when the exact name was not removed and
			' an underscore appears after the first character.
			If Not values.Remove(name) AndAlso name.IndexOf("_") > 0 Then
				values.Remove(name.Replace("_", ""))
			End If
		End Sub

		#End Region

		#Region " Unpack and Pack Connection Strings "

		''' <summary>
		''' Parses "key=value;key=value" text into the dictionary, overwriting earlier keys. Line
		''' breaks are stripped first. Each part splits at its first "=", so values may contain "=".
		''' A part without "=" stores an empty string. A value wrapped in brackets becomes a List(Of
		''' String) split on commas, with items left untrimmed. For example, "scope=[a,b]; name = x"
		''' gives scope = {"a","b"} and name = "x".
		''' </summary>
		Friend Shared Sub UnpackConnectionString(ByVal connectionString As String, ByVal values As IDictionary(Of String, Object))
			If String.IsNullOrEmpty(connectionString) Then Return

			Dim parts As String() = connectionString.Replace(vbCr, "").Replace(vbLf, "").Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
			For Each part As String In parts
				Dim keyvalue As String() = part.Split(New Char() {"="c}, 2)
				Dim key As String = keyvalue(0).Trim()
				Dim value As String = If(keyvalue.Length > 1, keyvalue(1).Trim(), String.Empty)
				If value.Length > 0 AndAlso value(0) = "["c AndAlso value(value.Length - 1) = "]"c Then
					values(key) = New List(Of String)(value.Substring(1, value.Length - 2).Split(New Char() {","c}))
				Else
					values(key) = value
				End If
			Next

		End Sub

		''' <summary>
		''' Writes only the listed fields that are present, in list order and under the field's own
		''' name, even when the entry was found under its underscore-less form. Lists are written
		''' back in bracket form. Returns Nothing rather than an empty string when no field is
		''' present.
		''' </summary>
		Friend Shared Function PackConnectionString(Of T)(ByVal values As IDictionary(Of String, Object), ByVal fields As IList(Of T)) As String
			Dim result As New StringBuilder()
			Dim value As Object = Nothing

			For Each field As T In fields
				If TryGetValue(Of T)(values, field, value) Then
					If result.Length > 0 Then result.Append(";"c)
					result.Append(field.ToString())
					result.Append("="c)
					If TypeOf value Is IList(Of String) Then
						result.AppendFormat(CultureInfo.InvariantCulture, "[{0}]", String.Join(","c, DirectCast(value, IList(Of String))))
					Else
						result.Append(value)
					End If
				End If
			Next

			Return If(result.Length = 0, Nothing, result.ToString())
		End Function

		''' <summary>
		''' Same format as the overload above, but writes every entry in the dictionary's own
		''' enumeration order.
		''' </summary>
		Friend Shared Function PackConnectionString(ByVal values As IDictionary(Of String, Object)) As String
			Dim result As New StringBuilder()

			For Each value As KeyValuePair(Of String, Object) In values
				If result.Length > 0 Then result.Append(";"c)
				result.Append(value.Key)
				result.Append("="c)
				If TypeOf value.Value Is IList(Of String) Then
					result.AppendFormat(CultureInfo.InvariantCulture, "[{0}]", String.Join(","c, DirectCast(value.Value, IList(Of String))))
				Else
					result.Append(value.Value)
				End If
			Next

			Return If(result.Length = 0, Nothing, result.ToString())
		End Function

		#End Region

		#Region " Support Json "

		''' <summary>
		''' A present key holding Nothing becomes null. Everything else is written between quotes as
		''' its text, escaped as JSON.
		''' </summary>
		Friend Shared Function SerializeToJson(Of T)(ByVal values As IDictionary(Of String, Object), ByVal fields As IList(Of T)) As String
			' The separator starts as "{" and becomes "," after the first written field, which
			' opens the object without a leading comma.
			Dim result As New StringBuilder()
			Dim separator As Char = "{"c
			Dim value As Object = Nothing

			For Each field As T In fields
				If TryGetValue(Of T)(values, field, value) Then
					result.Append(separator)
					result.Append(""""c)
					result.Append(field.ToString())
					result.Append(""":")
					If value Is Nothing Then
						result.Append("null")
					ElseIf TypeOf value Is IList(Of String) Then
						result.Append("["c)
						For Each data As String In DirectCast(value, IList(Of String))
							result.Append(JsonValueFormatter.JsonEncode(data))
							result.Append(","c)
						Next
						' Drops the comma after the last item. An empty list leaves ":" as the
						' last character, so nothing is removed and "[]" results.
						If result(result.Length - 1) = ","c Then
							result.Remove(result.Length - 1, 1)
						End If
						result.Append("]"c)
					Else
						result.Append(JsonValueFormatter.JsonEncode(value.ToString()))
					End If
					separator = ","c
				End If
			Next

			' An empty builder means no listed field was present, so an empty object is returned.
			If result.Length = 0 Then
				Return "{}"
			Else
				result.Append("}"c)
				Return result.ToString()
			End If

		End Function

		''' <summary>
		''' Scans flat JSON text by hand and adds each key it meets to the dictionary. When a value
		''' starts with "{", scanning moves into that object and its keys are stored at the same
		''' level, while the outer key gets no entry. After each value, the scan continues at the
		''' next "," or "}". A "}" moves the scan to the next "{" in the text, and the loop ends
		''' when none is found.
		''' </summary>
		Friend Shared Sub AppendJsonValues(ByVal values As IDictionary(Of String, Object), ByVal contents As String)
			If String.IsNullOrEmpty(contents) Then Exit Sub
			contents = contents.Trim()
			' Only text that starts with "{" and ends with "}" after trimming is parsed. Anything
			' else leaves the dictionary unchanged.
			If Not (contents(0) = "{"c AndAlso contents(contents.Length - 1) = "}"c) Then Exit Sub
			Dim s As Integer = contents.IndexOf("{"c)
			Dim name As String
			Dim index As Integer
			Dim n As Integer, n2 As Integer
			Do While s >= 0
				n = contents.IndexOf(":", s)
				If n < 0 Then Exit Do
				' The key is the text between the current "{" or "," and the next ":", with its
				' quotes removed by GetJsonValue.
				name = GetJsonValue(contents.Substring(s + 1, n - s - 1)).ToString()
				' The first structural character after the colon decides the value kind. Unquoted
				' values such as numbers, true or null run until the next "," or "}".
				index = contents.IndexOfAny(New Char() {"{"c, "["c, """"c, "}"c, ","c}, n + 1)
				If index < 0 Then Exit Do
				Select Case contents(index)
					Case "{"c
						s = index
						Continue Do
					Case "["c
						n2 = contents.IndexOf("]"c, index + 1)
						If n2 < 0 Then Exit Do
						Dim data As New List(Of Object)()
						' Array items are split on commas without regard to quotes, and each item
						' goes through GetJsonValue, so they are stored as a List(Of Object).
						For Each part As String In contents.Substring(index + 1, n2 - index - 1).Split(New Char() {","c})
							data.Add(GetJsonValue(part))
						Next
						values(name) = data
						s = contents.IndexOfAny(New Char() {","c, "}"c}, n2)
						If s < 0 Then Exit Do
						If contents(s) = "}"c Then
							s = contents.IndexOf("{"c, n2 + 1)
						End If
						Continue Do
					Case """"c
						n2 = contents.IndexOf(""""c, index + 1)
						' A quote after an odd run of backslashes is escaped and belongs to the value.
						Do While n2 >= 0 AndAlso contents.Substring(index + 1, n2 - index - 1).Replace("\\", "").EndsWith("\", StringComparison.Ordinal)
							n2 = contents.IndexOf(""""c, n2 + 1)
						Loop
						If n2 < 0 Then Exit Do
						' The value is stored unescaped; an empty one is stored as Nothing.
						values(name) = If(n2 = index + 1, Nothing, JsonHelper.UnquoteValue(contents.Substring(index + 1, n2 - index - 1)))
						s = contents.IndexOfAny(New Char() {","c, "}"c}, n2)
						If s < 0 Then Exit Do
						If contents(s) = "}"c Then
							s = contents.IndexOf("{"c, n2 + 1)
						End If
						Continue Do
					Case "}"c
						values(name) = GetJsonValue(contents.Substring(n + 1, index - n - 1))
						s = contents.IndexOf("{"c, index + 1)
						Continue Do
					Case ","c
						values(name) = GetJsonValue(contents.Substring(n + 1, index - n - 1))
						s = index
						Continue Do
					Case Else
						Exit Do
				End Select
			Loop
		End Sub

		''' <summary>
		''' Returns the text between the first two quotes, or Nothing if the closing quote is
		''' missing. The literal null also gives Nothing. Any other value comes back as trimmed
		''' text, so 42 and true stay strings.
		''' </summary>
		Private Shared Function GetJsonValue(ByVal s As String) As Object
			If String.IsNullOrEmpty(s) Then
				Return Nothing
			End If

			s = s.Trim()
			Dim n As Integer = s.IndexOf("""")
			If n >= 0 Then
				Dim n2 As Integer = s.IndexOf("""", n + 1)
				If n2 < 0 Then Return Nothing
				Return s.Substring(n + 1, n2 - n - 1)
			End If

			If String.Equals(s, "null", StringComparison.Ordinal) Then
				Return Nothing
			End If

			Return s
		End Function

		#End Region

		#Region " Support Text "

		''' <summary>
		''' Reads "key=value" lines split on CR or LF. A line starting with "#" is skipped, and one
		''' leading "/" is dropped. A line starting with "=" is ignored. A line with no "=" stores
		''' its text as a key holding Nothing. For example, "/user = bob" stores user = "bob".
		''' </summary>
		Friend Shared Sub AppendTextValues(ByVal values As IDictionary(Of String, Object), ByVal contents As String)
			If String.IsNullOrEmpty(contents) Then Exit Sub
			Dim lines As String() = contents.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
			For Each lineValue As String In lines
				If String.IsNullOrEmpty(lineValue) Then Continue For
				Dim line As String = lineValue.Trim()
				If String.IsNullOrEmpty(line) Then Continue For
				If line(0) = "#" Then Continue For

				If line(0) = "/" Then
					line = line.Substring(1)
				End If
				Dim n As Integer = line.IndexOf("="c)
				If n = 0 Then Continue For
				If n < 0 Then
					values(line.Trim()) = Nothing
				Else
					values(line.Substring(0, n).Trim()) = line.Substring(n + 1).Trim()
				End If
			Next

		End Sub

		''' <summary>
		''' Splits query-style text on "&amp;" and each part at its first "=". Keys and values are
		''' stored as given, without URL decoding, and a part without "=" stores Nothing.
		''' </summary>
		Friend Shared Sub AppendUrlEncodedValues(ByVal values As IDictionary(Of String, Object), ByVal contents As String)
			If String.IsNullOrEmpty(contents) Then Exit Sub
			Dim parts As String() = contents.Split(New Char() {"&"c}, StringSplitOptions.RemoveEmptyEntries)
			For Each part As String In parts
				If String.IsNullOrEmpty(part) Then Continue For
				Dim keyvalue As String() = part.Split(New Char() {"="c}, 2)
				values(keyvalue(0)) = If(keyvalue.Length > 1, keyvalue(1), Nothing)
			Next
		End Sub

		''' <summary>
		''' Finds the first case-insensitive occurrence of name anywhere in the text, after cutting
		''' a URL down to its query. It returns the text from just after the match up to the next
		''' "&amp;". Passing "code=" for "a=1&amp;code=xyz&amp;b=2" returns "xyz". Passing "code"
		''' would return "=xyz".
		''' </summary>
		Friend Shared Function GetUrlEncodedValue(ByVal contents As String, ByRef name As String) As String
			If String.IsNullOrEmpty(contents) Then Return Nothing

			If NetHelper.IsUrl(contents) Then
				If contents.IndexOf("?"c) < 0 Then Return Nothing
				contents = contents.Substring(contents.IndexOf("?"c) + 1)
			End If

			Dim n As Integer = contents.IndexOf(name, StringComparison.OrdinalIgnoreCase)
			If n < 0 Then Return Nothing
			n += name.Length
			Dim n2 As Integer = contents.IndexOf("&"c, n)
			If n2 < 0 Then Return contents.Substring(n)
			Return contents.Substring(n, n2 - n)
		End Function

		#End Region

		#Region " Request Format "

		''' <summary>
		''' Fills each "{name}" placeholder in format from values. Every placeholder name with no
		''' entry is added to absentNames, so callers can see what is missing.
		''' </summary>
		Friend Shared Function BuildRequest(ByVal format As String,
			ByVal values As IDictionary(Of String, Object),
			ByVal absentNames As ISet(Of String)) As String

			Return BuildRequest(format, values, absentNames, 0)
		End Function

		Private Shared Function BuildRequest(ByVal format As String,
			ByVal values As IDictionary(Of String, Object),
			ByVal absentNames As ISet(Of String),
			ByVal level As Integer) As String

			If String.IsNullOrEmpty(format) Then
				Return Nothing
			End If

			' Placeholders are handled from the last "{" backwards, so each edit in the builder
			' happens after every position still to be read. That keeps positions taken from the
			' unchanged format valid in o.
			Dim startPosition As Integer = format.LastIndexOf("{"c)
			If startPosition < 0 Then Return format
			' A value may itself contain placeholders and is expanded recursively. Past level 2,
			' the text is returned as is, which stops loops where a value refers to itself.
			If level > 2 Then Return format

			Dim o As StringBuilder = New StringBuilder(format)
			Dim encode As Integer = format.IndexOf("?"c)
			Do While startPosition >= 0
				Dim endPosition As Integer = format.IndexOf("}"c, startPosition)
				If endPosition < 0 Then
					' A "{" with no closing "}" cuts the output from that point to the end.
					o = o.Remove(startPosition, o.Length - startPosition)
				Else
					o = o.Remove(startPosition, endPosition - startPosition + 1)

					Dim name As String = format.Substring(startPosition + 1, endPosition - startPosition - 1)
					Dim value As Object = Nothing
					If values.TryGetValue(name, value) OrElse (name.IndexOf("_"c) > 0 AndAlso values.TryGetValue(name.Replace("_", ""), value)) Then
						' A present key holding Nothing removes the placeholder and inserts
						' nothing, and it is not reported as absent.
						If value IsNot Nothing Then
							Dim vdata As String = BuildRequest(value.ToString(), values, absentNames, level + 1)
							If encode >= 0 AndAlso startPosition > encode AndAlso vdata IsNot Nothing Then
								vdata = Uri.EscapeDataString(vdata)
							End If
							o = o.Insert(startPosition, vdata)
						End If
					Else
						absentNames.Add(name)
					End If
				End If

				If startPosition = 0 Then Exit Do
				startPosition = format.LastIndexOf("{"c, startPosition - 1)
			Loop

			Return o.ToString()
		End Function

		''' <summary>
		''' Collects every complete "{name}" placeholder name in format into values. The scan stops
		''' at a "{" with no "}" after it.
		''' </summary>
		Friend Shared Sub GetFormatVariables(ByVal format As String, ByVal values As ISet(Of String))
			If String.IsNullOrEmpty(format) Then Return
			Dim startPosition As Integer = format.LastIndexOf("{"c)
			Do While startPosition >= 0
				Dim endPosition As Integer = format.IndexOf("}"c, startPosition)
				If endPosition < 0 Then Exit Do

				values.Add(format.Substring(startPosition + 1, endPosition - startPosition - 1))
				If startPosition = 0 Then Exit Do
				startPosition = format.LastIndexOf("{"c, startPosition - 1)
			Loop
		End Sub

		#End Region

	End Class

	''' <summary>
	''' Shared hooks for protecting secrets, assigned as plain fields. Protect,
	''' GetAppProtectedValue, GetUserProtectedValue and GetUnprotectedValue default to returning
	''' their input unchanged. Unprotect defaults to copying the input and reporting success.
	''' </summary>
	Friend Class AuthSecurity
		Public Delegate Function ProtectFunction(ByVal value As String) As String
		Public Delegate Function UnprotectFunction(ByVal edata As String, ByRef data As String) As Boolean
		Friend Shared Protect As ProtectFunction = AddressOf NonEncryptedValue
		Friend Shared Unprotect As UnprotectFunction = AddressOf NonEncryptedValue
		Friend Shared GetAppProtectedValue As ProtectFunction = AddressOf NonEncryptedValue
		Friend Shared GetUserProtectedValue As ProtectFunction = AddressOf NonEncryptedValue
		Friend Shared GetUnprotectedValue As ProtectFunction = AddressOf NonEncryptedValue
		Private Shared Function NonEncryptedValue(ByVal value As String) As String
			Return value
		End Function
		Private Shared Function NonEncryptedValue(ByVal edata As String, ByRef data As String) As Boolean
			data = edata
			Return True
		End Function
	End Class

End Namespace
