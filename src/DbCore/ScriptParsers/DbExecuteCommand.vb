Namespace DbCore.ScriptParsers

	Friend Class DbExecuteCommand
		Private Shared ReadOnly LineBreaks() As Char = {vbCr, vbLf}
		Public Property IsInternal As Boolean
		Public Property CommandText As String
			Set
				' The setter normalizes every assigned text, so reads always return the fixed
				' form.
				_CommandText = Value
				FixCommandText(_CommandText)
			End Set
			Get
				Return _CommandText
			End Get
		End Property
		Dim _CommandText As String


		''' <summary>
		''' If the text starts with SELECT in any case and a CR or LF follows directly, a space is
		''' inserted after the keyword, e.g. "SELECT\r\n*" becomes "SELECT \r\n*". Texts under eight
		''' characters are left unchanged.
		''' </summary>
		Friend Shared Sub FixCommandText(ByRef commandText As String)
			Dim sql = commandText
			If String.IsNullOrEmpty(sql) OrElse sql.Length < ("SELECT".Length + 2) Then Return
			Dim endOfSelect = "SELECT".Length
			If (sql(endOfSelect) = Chr(13) OrElse sql(endOfSelect) = Chr(10)) AndAlso sql.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then commandText = sql.Insert(endOfSelect, " ")
		End Sub


		Public Property IsUse As Boolean
		''' <summary> Determines if the command text is any variant of INSERT, UPDATE, DELETE blind operation </summary>
		Public ReadOnly Property IsInsertUpdateDelete As Boolean
			Get
				If String.IsNullOrEmpty(_CommandText) OrElse _CommandText.Length < 6 Then Return False
				' Only the first six characters are compared, so any text that begins with these
				' words matches. ALTER SESSION counts too.
				Select Case _CommandText.Substring(0,6).ToUpperInvariant
					Case "INSERT", "UPDATE", "DELETE"
						Return True
					Case "ALTER " 'we include the " " to make sure we are not getting false positives
						If CommandText.Substring(6).TrimStart.StartsWith("SESSION", StringComparison.OrdinalIgnoreCase) Then Return True
				End Select
				Return False
			End Get
		End Property
		''' <summary> Return true if this command is an action query </summary>
		Public ReadOnly Property IsNonQuery As Boolean
			Get
				If String.IsNullOrEmpty(_CommandText) OrElse _CommandText.Length < 6 Then Return False
				' The keyword must be followed by a plain space. A tab or line break after it, or
				' leading whitespace, makes this false.
				Dim firstSpace = _CommandText.IndexOf(" "c)
				If firstSpace < 0 Then Return False
				Select Case _CommandText.Substring(0, firstSpace).ToUpperInvariant
					Case "INSERT", "UPDATE", "DELETE", "DROP", "ALTER", "CREATE" : Return True
				End Select
				Return False
			End Get
		End Property
		''' <summary> Return true if this command is an "alter session" command </summary>
		Public ReadOnly Property IsAlterSession As Boolean
			Get
				If String.IsNullOrEmpty(_CommandText) OrElse _CommandText.Length < 6 Then Return False
				' The comparison is ordinal, so lowercase "alter session" is not recognized.
				If _CommandText.StartsWith("ALTER SESSION",StringComparison.Ordinal) OrElse _CommandText.StartsWith("SET SESSION", StringComparison.Ordinal) Then Return True
				Return False
			End Get
		End Property
		''' <summary> Returns true if this command is empty or a comment-only batch; may throw an exception if the input text is too big for this process </summary>
		Public Function IsCommentOnly() As Boolean
			Return IsCommentOnly(Me.CommandText)
		End Function
		''' <summary> Returns true if this command is empty or a comment-only batch; may throw an exception if the input text is too big for this process </summary>
		Public Shared Function IsCommentOnly(commandText As String) As Boolean
			Dim input = commandText
			'1. trim
			If String.IsNullOrWhiteSpace(input) Then Return True
			' Last index where a three-character "-- " marker still fits.
			Dim last = input.Length - 3
			'cant be true if there is no room for <cr><lf>--<anything>
			If last < 0 Then Return False
			Dim current = 0
			Do
				Dim currentChar = input(current)
				Do While currentChar = vbCr OrElse currentChar = vbLf OrElse currentChar = " "c OrElse currentChar = vbTab
					current += 1
					If current > last Then Return String.IsNullOrWhiteSpace(input.Substring(current))
					currentChar = input(current)
				Loop
				' Only "-- " with its trailing space counts. "--x" or block comments make this
				' false.
				If currentChar <> "-"c OrElse input(current + 1) <> "-"c OrElse input(current + 2) <> " "c Then Return False
				'found a comment line; must have a cr/lf after it
				current = input.IndexOfAny(LineBreaks, current + 1)
			Loop While current >= 0 AndAlso current < last

			Return True
		End Function
	End Class

End Namespace
