' Splits a SQL-style field list into items and splits one item into an expression and its alias.
' GetFields cuts the text at top-level separators while skipping quoted names and parenthesised
' groups. GetWhereField passes the first item marked with a leading @ to ParseField. ParseField
' reads the alias from the end of the item and unquotes both parts. The methods are shared and
' keep no state.
Namespace SqlHelper
	Friend NotInheritable Class FieldListParser
		Private Sub New()
		End Sub
		''' <summary>
		''' Returns Nothing for null, empty or all-space input, otherwise the space-trimmed items in
		''' order. An empty item between two separators is added as Nothing, while a trailing
		''' separator adds nothing. Example: "a, (b,c) ; d" gives "a" and "(b,c) ; d".
		''' </summary>
		Friend Shared Function GetFields(ByVal fields As String) As IList(Of String)
			If String.IsNullOrEmpty(fields) Then
				Return Nothing
			End If

			Dim text As String = fields

			Dim i As Integer = 0
			While i < text.Length AndAlso text(i) = " "c
				i += 1
			End While
			If i = text.Length Then
				Return Nothing
			End If
			Dim j As Integer = text.Length
			While text(j - 1) = " "c
				j -= 1
			End While

			' Split fields
			Dim result As New List(Of String)()
			' Whichever of comma or semicolon appears first at top level becomes the only
			' separator; the other one is then kept as ordinary text.
			Dim separator As Char = ControlChars.NullChar
			Dim k As Integer = i
			While k < j
				Select Case text(k)
					Case ","c, ";"c
						If separator = ControlChars.NullChar Then
							separator = text(k)
						End If
						If separator <> text(k) Then
							Exit Select
						End If
						' i marks the start of the current item; skipping its leading spaces stops
						' at k at the latest, because text(k) is the separator and not a space.
						While text(i) = " "c
							i += 1
						End While
						If i = k Then
							result.Add(Nothing)
						Else
							Dim end_ As Integer = k - 1
							While text(end_) = " "c
								end_ -= 1
							End While
							result.Add(text.Substring(i, end_ - i + 1))
						End If
						i = k + 1

					' Skips a quoted name or string, where a doubled closing quote is an escaped
					' quote. k ends on the closing quote so the outer k += 1 steps past it; an
					' unclosed quote runs to the end of the text.
					Case """"c, "'"c, "["c, "`"c
						Dim endQuote As Char = (If(text(k) = "[", "]", CStr(text(k))))(0)
						Dim m As Integer = k + 1
						While m < j
							k += 1
							If text(m) = endQuote Then
								m += 1
								If m = j OrElse text(m) <> endQuote Then
									Exit While
								End If
								k += 1
							End If
							m += 1
						End While

					' Skips a parenthesised group while counting nested parentheses, so separators
					' inside function calls or subqueries do not split the list.
					Case "("c
						Dim depth As Integer = 1
						Dim m As Integer = k + 1
						While m < j
							k += 1
							If text(m) = ")"c Then
								depth -= 1
								If depth = 0 Then
									Exit While
								End If
							ElseIf text(m) = "("c Then
								depth += 1
							End If
							m += 1
						End While

				End Select
				k += 1
			End While
			' The text after the last separator becomes the final item.
			If i < j Then
				While text(i) = " "c
					i += 1
				End While
				result.Add(text.Substring(i, j - i))
			End If
			Return result
		End Function

		Friend Shared Function GetWhereField(ByVal code As String) As String
			If String.IsNullOrEmpty(code) Then
				Return Nothing
			End If

			Dim list As IList(Of String) = FieldListParser.GetFields(code)
			If list Is Nothing Then
				Return Nothing
			End If

			For Each item As String In list
				If Not String.IsNullOrEmpty(item) AndAlso item.StartsWith("@", StringComparison.Ordinal) AndAlso item.Length > 1 Then
					Dim fieldName As String = Nothing
					Dim fieldAlias As String = Nothing
					ParseField(item.Substring(1), fieldName, fieldAlias)
					Return fieldName
				End If
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Both outputs start as Nothing. Example: "Price AS Cost" gives fieldName "Price" and
		''' fieldAlias "Cost", while "a + b" gives fieldName "a + b" and no alias, because an
		''' operator precedes the last word.
		''' </summary>
		Friend Shared Sub ParseField(ByVal name As String, ByRef fieldName As String, ByRef fieldAlias As String)
			fieldName = Nothing
			fieldAlias = Nothing
			If String.IsNullOrEmpty(name) Then
				Return
			End If

			' Only a leading space triggers trimming; text without any space is a single name and
			' goes to NameParser.RemoveNameBrackets.
			Dim start As Integer = name.IndexOf(" "c)
			If start = 0 Then
				name = name.Trim()
				start = name.IndexOf(" "c)
			End If
			If start < 0 Then
				fieldName = NameParser.RemoveNameBrackets(name)
				Return
			End If

			Dim aliasStart As Integer = -1
			Select Case name(name.Length - 1)
				' A trailing single quote means the item ends in a string literal, so the whole
				' text is the field name without an alias.
				Case "'"c
					fieldName = name
					Return

				' Scans back for the opening quote of a quoted alias, stepping over doubled
				' quotes.
				Case """"c, "`"c
					Dim i As Integer = name.Length - 2
					While i >= 0
						If name(i) = name(name.Length - 1) Then
							If i > 0 AndAlso name(i - 1) = name(name.Length - 1) Then
								i -= 1
							Else
								aliasStart = i
								Exit While
							End If
						End If
						i -= 1
					End While

				' Keeps the leftmost [ seen before reaching a lone ], which would close an earlier
				' bracketed name.
				Case "]"c
					Dim i As Integer = name.Length - 2
					While i >= 0
						If name(i) = "["c Then
							aliasStart = i
						ElseIf name(i) = "]"c Then
							If i > 0 AndAlso name(i - 1) = "]"c Then
								i -= 1
							Else
								Exit While
							End If
						End If
						i -= 1
					End While

				' An unquoted alias is the last word after the final space.
				Case Else
					Dim i As Integer = name.Length - 2
					While i >= 0
						If name(i) = " "c Then
							aliasStart = i + 1
							Exit While
						End If
						i -= 1
					End While
			End Select

			' An aliasStart of 0 means the whole item is one quoted name, and -1 means no opening
			' was found; either way there is no alias.
			If aliasStart <= 0 Then
				Select Case name(name.Length - 1)
					Case """"c
						fieldName = name.Substring(1, name.Length - 2).Replace("""""", """")
					Case "`"c
						fieldName = name.Substring(1, name.Length - 2).Replace("``", "`")
					Case "]"c
						fieldName = name.Substring(1, name.Length - 2).Replace("]]", "]")
					Case Else
						fieldName = name
				End Select
				Return
			End If

			start = aliasStart - 1
			While name(start) = " "c
				start -= 1
			End While
			' Skips an AS keyword, in any letter case, between the expression and the alias.
			If start > 2 AndAlso name(start - 2) = " "c AndAlso (name(start) = "s"c OrElse name(start) = "S"c) AndAlso (name(start - 1) = "a"c OrElse name(start - 1) = "A"c) Then
				start -= 3
				While name(start) = " "c
					start -= 1
				End While
			ElseIf "+-*/%&|^=><.".IndexOf(name(start)) >= 0 Then
				fieldName = name
				Return
			End If

			fieldAlias = name.Substring(aliasStart)
			Select Case name(name.Length - 1)
				Case """"c
					fieldAlias = fieldAlias.Substring(1, fieldAlias.Length - 2).Replace("""""", """")
				Case "`"c
					fieldAlias = fieldAlias.Substring(1, fieldAlias.Length - 2).Replace("``", "`")
				Case "]"c
					fieldAlias = fieldAlias.Substring(1, fieldAlias.Length - 2).Replace("]]", "]")
			End Select

			fieldName = name.Substring(0, start + 1)
			' The field name is unquoted only when it is one quoted or bracketed name. Any other
			' shape, such as an expression or a name with an unescaped inner quote, is returned as
			' written.
			Select Case fieldName(fieldName.Length - 1)
				Case """"c, "`"c
					If fieldName(0) <> fieldName(fieldName.Length - 1) Then
						Return
					End If
					Dim i As Integer = fieldName.Length - 2
					While i >= 0
						If fieldName(i) = fieldName(fieldName.Length - 1) Then
							If i = 0 OrElse fieldName(i - 1) <> fieldName(fieldName.Length - 1) Then
								If i > 0 Then
									Return
								End If
								Exit While
							End If
							i -= 1
						End If
						i -= 1
					End While

				Case "]"c
					If fieldName(0) <> "["c Then
						Return
					End If
					Dim i As Integer = fieldName.Length - 2
					While i >= 0
						If fieldName(i) = "]"c Then
							If i <= 0 OrElse fieldName(i - 1) <> "]"c Then
								Return
							End If
							i -= 1
						End If
						i -= 1
					End While

				Case Else
					Return
			End Select

			Select Case fieldName(fieldName.Length - 1)
				Case """"c
					fieldName = fieldName.Substring(1, fieldName.Length - 2).Replace("""""", """")
				Case "`"c
					fieldName = fieldName.Substring(1, fieldName.Length - 2).Replace("``", "`")
				Case "]"c
					fieldName = fieldName.Substring(1, fieldName.Length - 2).Replace("]]", "]")
			End Select
		End Sub
	End Class
End Namespace
