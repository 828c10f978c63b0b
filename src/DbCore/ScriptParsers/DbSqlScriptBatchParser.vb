Imports System.Text
Namespace DbCore.ScriptParsers

	''' <summary> This class 'chews' a SQL script, keeping track of "GO"s and strings </summary>
	Friend Class DbSqlScriptBatchParser
		Private ReadOnly Script As String
		Private ReadOnly Terminator As String
		Private ReadOnly ComparisonType As StringComparison
		Private ReadOnly LastCharIndex As Integer
		Private ReadOnly TerminatorLength As Integer
		Private ReadOnly SearchChars() As Char
		Private ReadOnly LineEndChars() As Char = {vbCr, vbLf}
		Private Current As Integer = 0
		Private ReadOnly IsSemicolonTerminator As Boolean
		Public Sub New(script As String, terminator As String, nameDelimiters() As Char)
			Me.Script = script
			Me.Terminator = terminator
			' These are the characters the scanner stops at: quote, dash, slash, CR, LF and the
			' given name delimiters. A closing "]" is seen only if it is in nameDelimiters.
			Dim builder As New StringBuilder("'-/" & vbCrLf)
			For Each c In nameDelimiters
				builder.Append(c)
			Next
			ReDim SearchChars(builder.Length - 1)
			builder.CopyTo(0, SearchChars, 0, builder.Length)
			IsSemicolonTerminator = terminator = ";"
			' ";" is matched exactly. Other terminators, such as GO, match in any case.
			ComparisonType = CType(If(terminator = ";", StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase), StringComparison)
			LastCharIndex = Len(script) - 1
			TerminatorLength = Len(terminator)
		End Sub

		''' <summary> Extract the next command to be delivered to the current data base connection or Nothing if nothing else needs be executed </summary>
		Public Function GetNextCommand() As String
			If Current > LastCharIndex Then Return Nothing
			Dim lastCutoff = Current
			Dim found = Script.IndexOfAny(SearchChars, Current)
			Dim inString = False
			Dim inDelimited = False
			Dim nextDelimiter As Char = Nothing
			Do While found >= 0
				Dim foundChar = Script(found)
				Select Case foundChar
					Case "'"
						' A doubled quote flips the state twice, so escaped quotes leave it
						' unchanged.
						If Not inDelimited Then inString = Not inString
					Case Else
						If Not inString Then
							If foundChar = nextDelimiter Then
								If found < LastCharIndex AndAlso Script(found + 1) = nextDelimiter Then 'skip next delimiter (to allow for escape); performance hit is kind of low here
									found += 1
								Else
									inDelimited = False
									nextDelimiter = Nothing
								End If
							ElseIf Not inDelimited Then
								Select Case foundChar
									Case "["
										inDelimited = True
										nextDelimiter = "]"c
									Case """", "`"
										inDelimited = True
										nextDelimiter = foundChar
									Case "-"
										If found < LastCharIndex AndAlso Script(found + 1) = "-" Then 'skip comments
											' Jump to the end of the comment line and treat CR+LF
											' as one break. With no line end, the rest of the
											' script is comment.
											found = Script.IndexOfAny(LineEndChars, found + 1)
											If found < 0 Then Exit Do
											If found < LastCharIndex AndAlso Script(found + 1) = vbLf Then found += 1
										End If
									Case "/"
										' A block comment is skipped whole, so quotes and
										' terminators inside it count for nothing. Unclosed, it
										' runs to the end of the script.
										If found < LastCharIndex AndAlso Script(found + 1) = "*"c Then
											found = Script.IndexOf("*/", found + 2, StringComparison.Ordinal)
											If found < 0 Then Exit Do
											found += 1
										End If
									Case Else

										' An empty line at the start of a batch. With ";" it
										' yields an empty string, not Nothing. Otherwise the batch
										' start just moves past it.
										If found = lastCutoff Then
											If IsSemicolonTerminator Then
												If foundChar = vbCr AndAlso found < LastCharIndex AndAlso Script(found + 1) = vbLf Then
													Current = found + 2
													Return String.Empty
												Else
													Current = found + 1
													Return String.Empty
												End If
											End If
											lastCutoff = found + 1
										ElseIf found - TerminatorLength >= lastCutoff Then
											' The terminator counts only at the end of a line,
											' trailing blanks aside. For example,
											' "SELECT 1;\r\nSELECT 2" returns "SELECT 1" and resumes
											' at index 11.
											Dim lineEnd = TrimmedLineEnd(found, lastCutoff)
											If IsTerminatorAt(lineEnd, lastCutoff) Then
												If found < LastCharIndex AndAlso Script(found + 1) = vbLf Then 'support windows cr+lf line breaks
													Current = found + 2
												Else
													Current = found + 1
												End If

												Return Script.Substring(lastCutoff, lineEnd - TerminatorLength - lastCutoff)
											End If
											' A leading line of at most five characters that trims
											' to GO is dropped from the batch.
											If found - lastCutoff <= 5 Then
												If String.Equals(Script.Substring(lastCutoff, found - lastCutoff).Trim, "GO", StringComparison.OrdinalIgnoreCase) Then
													lastCutoff = found + 1
												End If
											End If
										End If
								End Select
							End If

						End If
				End Select
				found = Script.IndexOfAny(SearchChars, found + 1)
			Loop

			If Current >= LastCharIndex Then Return Nothing
			' The rest of the script becomes the last command, and the next call returns Nothing.
			' A terminator ending the script is cut off, and a remainder that trims to GO gives
			' Nothing.
			Current = LastCharIndex + 1
			Dim scriptEnd = TrimmedLineEnd(LastCharIndex + 1, lastCutoff)
			If Not IsTerminatorAt(scriptEnd, lastCutoff) OrElse Script(LastCharIndex) = "'"c Then
				Return If(String.Equals(Script.Substring(lastCutoff).Trim, "GO", StringComparison.OrdinalIgnoreCase), Nothing, Script.Substring(lastCutoff))
			End If
			Return Script.Substring(lastCutoff, scriptEnd - TerminatorLength - lastCutoff)
		End Function

		''' <summary> Index just after the last character before lineBreak that is not a space or tab, never below lastCutoff </summary>
		Private Function TrimmedLineEnd(lineBreak As Integer, lastCutoff As Integer) As Integer
			Dim lineEnd = lineBreak
			Do While lineEnd > lastCutoff AndAlso (Script(lineEnd - 1) = " "c OrElse Script(lineEnd - 1) = vbTab)
				lineEnd -= 1
			Loop
			Return lineEnd
		End Function

		''' <summary> True if the terminator ends at lineEnd. A word terminator such as GO must also stand alone on its line, so "SELECT * FROM LOGO" is not cut. </summary>
		Private Function IsTerminatorAt(lineEnd As Integer, lastCutoff As Integer) As Boolean
			Dim start = lineEnd - TerminatorLength
			If start < lastCutoff OrElse Not String.Equals(Script.Substring(start, TerminatorLength), Terminator, ComparisonType) Then Return False
			If IsSemicolonTerminator Then Return True
			Do While start > lastCutoff AndAlso (Script(start - 1) = " "c OrElse Script(start - 1) = vbTab)
				start -= 1
			Loop
			Return start = lastCutoff OrElse Script(start - 1) = vbCr OrElse Script(start - 1) = vbLf
		End Function
	End Class
End Namespace
