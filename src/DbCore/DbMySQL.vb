' Turns the text of a MySQL routine declaration into an SQL query that yields one row per
' parameter. GetParameterSectionFromDeclaration cuts out the text between the routine's outer
' parentheses. ParamListParser splits that text with ParseParamList, which parses each declaration
' into a ParameterData record through ParseDeclaration. AppendParameter then writes each record as
' a one-row SELECT, and the rows are joined by UNION with identical column names and order.
Namespace DbCore

Friend NotInheritable Class DbMySQL

    Private Sub New()
    End Sub

    '####################################################################################################
    '### Get parameter section from MySQL routine declaration
    '####################################################################################################
    ''' <summary> Get parameter section from MySQL routine declaration. </summary>
    ''' <param name="s"> Routine declaration. </param>
    ''' <param name="parameterSection"> Parameter section. </param>
    ''' <returns> True or False. </returns>
    Friend Shared Function GetParameterSectionFromDeclaration(s As String, ByRef parameterSection As String) As Boolean
        parameterSection = Nothing
        Dim start As Integer = s.IndexOf("("c)
        ' Only the first '(' and first ')' are checked here; the loop below finds the ')' that
        ' matches the first '('.
        Dim [end] As Integer = s.IndexOf(")"c)

        If start < 0 OrElse [end] < 0 OrElse [end] < start Then
            Return False
        End If

        Dim section_start As Integer = start
        Dim section_end As Integer = -1

        ' scope counts unmatched '(' with the first one already counted; start and end always
        ' point at the next unconsumed '(' and ')'.
        Dim scope As Integer = 1
        start = s.IndexOf("("c, start + 1)

        ' Example: in p(a INT, b DECIMAL(10,2)) BEGIN SELECT (1); END the inner '(' precedes the
        ' first ')', so scope goes to 2, back to 1 after 2, and to 0 at the outer ')', which
        ' becomes section_end.
        While scope > 0 AndAlso [end] >= 0
            If start < 0 AndAlso [end] < 0 Then
                Exit While
            End If

            ' With no '(' left, or a ')' before the next '(', a close is consumed and recorded as
            ' the candidate end; otherwise an open is consumed.
            If start < 0 Then
                scope -= 1
                section_end = [end]
                [end] = s.IndexOf(")"c, [end] + 1)
            ElseIf [end] < 0 Then
                Exit While
            ElseIf [end] < start Then
                scope -= 1
                section_end = [end]
                [end] = s.IndexOf(")"c, [end] + 1)
            Else
                scope += 1
                start = s.IndexOf("("c, start + 1)
            End If
        End While

        If section_end < 0 Then
            Return False
        End If

        ' Takes the text strictly between the parentheses; it is set even when unbalanced input
        ' makes the result False.
        parameterSection = s.Substring(section_start + 1, section_end - section_start - 1)

        Return scope <= 0
    End Function

    '####################################################################################################
    '### Parse the Parameter declaration of a Routine
    '####################################################################################################
    Private Shared Function [ParseDeclaration](s As String, ordinalPosition As Integer) As ParameterData
        ' ---- Init Parameter record
        Dim data As ParameterData = Nothing
        ' Every text field starts as Nothing, so length, precision and scale stay Nothing unless
        ' parentheses are found.
        data.ORDINAL_POSITION = ordinalPosition

        ' ---- Get Character Maximum Length or NumericPrecision and NumericScale
        Dim start As Integer = s.IndexOf("("c)

        ' A '(' at index 0 is ignored. The size runs to the first ')', and text after it, such as
        ' a trailing UNSIGNED, is dropped by the cut below.
        If start > 0 Then
            data.CHARACTER_MAXIMUM_LENGTH = s.Substring(start + 1, s.IndexOf(")"c) - start - 1) 'Character Maximum Length / NumericPrecision and Scale

            s = s.Substring(0, start).Trim() 'Parameter name and type
            ' A comma means precision and scale: DECIMAL(10,2) gives precision 10, scale 2 and no
            ' maximum length.
            If data.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c) > 0 Then
                data.NUMERIC_SCALE = data.CHARACTER_MAXIMUM_LENGTH.Substring(data.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c) + 1)
                data.NUMERIC_PRECISION = data.CHARACTER_MAXIMUM_LENGTH.Substring(0, data.CHARACTER_MAXIMUM_LENGTH.IndexOf(","c))
                data.CHARACTER_MAXIMUM_LENGTH = Nothing
            End If
        End If

        ' ---- Get Parameter Type
        Dim i As Integer = s.IndexOf(" "c)
        ' When the first word is a mode, the search for the space ending the name starts past the
        ' spaces after it: INOUT `qty` DECIMAL finds the space at 11, so the type is DECIMAL.
        If i > 0 AndAlso Array.IndexOf(New String() {"IN", "OUT", "INOUT"}, s.Substring(0, i).ToUpperInvariant()) >= 0 Then
            i = s.IndexOf(" "c, s.Length - s.Substring(i).TrimStart().Length)
        End If
        ' The type is everything after the optional mode and the name. A declaration with no space
        ' at all makes Substring(0, -1) below throw.
        data.DATA_TYPE = s.Substring(i + 1).Trim()
        s = s.Substring(0, i).Trim() 'Parameter name and mode

        ' ---- Get Parameter Name
        i = s.IndexOf(" "c)

        If i >= 0 Then
            data.PARAMETER_NAME = s.Substring(i + 1).Trim() 'Parameter name
            data.PARAMETER_MODE = s.Substring(0, i) 'Parameter mode
        Else
            data.PARAMETER_NAME = s 'Parameter name (no Mode)
            ' A declaration without a mode is treated as IN, MySQL's default; a given mode keeps
            ' its original case.
            data.PARAMETER_MODE = "IN" 'Parameter mode
        End If

        ' Backtick quoting is stripped, so `qty` becomes qty.
        data.PARAMETER_NAME = data.PARAMETER_NAME.Replace("`", "")

        Return data
    End Function

    '####################################################################################################
    '### Append routine parameter in the union statement
    '####################################################################################################
    Private Shared Sub [AppendParameter](sb As Text.StringBuilder, schema As String, [name] As String, parameter As ParameterData)
        ' Ordinal 1 opens the parenthesized query and later ones add UNION SELECT, which relies on
        ' ParseParamList numbering from 1.
        sb.Append(If(parameter.ORDINAL_POSITION = 1, "(SELECT" & vbCrLf, "UNION SELECT"))
        ' Text values go between single quotes after QuoteText; Nothing becomes empty quotes.
        sb.AppendFormat(" '{0}' AS SPECIFIC_SCHEMA", QuoteText(schema))
        sb.AppendFormat(", '{0}' AS SPECIFIC_NAME", QuoteText([name]))
        sb.AppendFormat(", {0} AS ORDINAL_POSITION", parameter.ORDINAL_POSITION)
        sb.AppendFormat(", '{0}' AS PARAMETER_MODE", QuoteText(parameter.PARAMETER_MODE))
        sb.AppendFormat(", '{0}' AS PARAMETER_NAME", QuoteText(parameter.PARAMETER_NAME))
        sb.AppendFormat(", '{0}' AS DATA_TYPE", QuoteText(parameter.DATA_TYPE))
        ' Size, precision and scale are written unquoted as parsed, or NULL when empty, e.g. 20 AS
        ' CHARACTER_MAXIMUM_LENGTH.
        sb.AppendFormat(", {0} AS CHARACTER_MAXIMUM_LENGTH", If(String.IsNullOrEmpty(parameter.CHARACTER_MAXIMUM_LENGTH), "NULL", parameter.CHARACTER_MAXIMUM_LENGTH))
        sb.AppendFormat(", {0} AS NUMERIC_PRECISION", If(String.IsNullOrEmpty(parameter.NUMERIC_PRECISION), "NULL", parameter.NUMERIC_PRECISION))
        sb.AppendFormat(", {0} AS NUMERIC_SCALE", If(String.IsNullOrEmpty(parameter.NUMERIC_SCALE), "NULL", parameter.NUMERIC_SCALE))
        sb.AppendLine()
    End Sub

    ' ---- Double single quotes of a value written into a string literal
    Private Shared Function QuoteText(value As String) As String
        If value Is Nothing Then Return Nothing
        ' Example: O'Brien becomes O''Brien, which reads back unchanged inside a SQL string
        ' literal.
        Return value.Replace("'", "''")
    End Function

    '####################################################################################################
    '### Parse Parameter List of Routine
    '####################################################################################################
    Friend Shared Function [ParamListParser](schema As String, [name] As String, paramList As String) As String
        Dim parameters As IList(Of ParameterData) = ParseParamList(paramList)
        Dim sb As Text.StringBuilder = New Text.StringBuilder()

        For Each parameter As ParameterData In parameters
            AppendParameter(sb, schema, name, parameter)
        Next
        ' Closes the (SELECT opened for the first parameter; without parameters the result stays
        ' empty.
        If sb.Length > 0 Then sb.Append(")"c)
        Return sb.ToString()
    End Function

    '####################################################################################################
    '### Helper function: Parse parameter declaration
    '####################################################################################################
    Private Shared Function [ParseParamList](paramList As String) As IList(Of ParameterData)
        ' ---- Get parameters form the ParameterList (comma separated lists)
        Dim parameters As New List(Of ParameterData)
        ' Line breaks and tabs become spaces, so multi-line declarations parse like one line and
        ' ParseDeclaration can split on spaces.
        Dim s As String = paramList.Trim().Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " ")
        Dim idx_start As Integer = 0
        Dim idx_comma As Integer = s.IndexOf(","c)
        Dim idx_par_open As Integer = s.IndexOf("("c)
        ' The positions of the first '(' and ')' from the declaration start tell separating commas
        ' apart from commas inside a size such as (10,2).
        Dim idx_par_close As Integer = s.IndexOf(")"c)

        ' Example: a INT, b DECIMAL(10,2), c CHAR(1) splits at the first comma, skips the one
        ' inside (10,2), splits after ')', then finds the parentheses of c CHAR(1) afresh; a comma
        ' at index 0 ends the loop.
        While idx_comma > 0
            If idx_comma > idx_par_open AndAlso idx_comma > idx_par_close Then
                parameters.Add(ParseDeclaration(s.Substring(idx_start, idx_comma - idx_start).Trim(), parameters.Count + 1))
                idx_start = idx_comma + 1
                idx_comma = s.IndexOf(","c, idx_comma + 1)
                idx_par_open = s.IndexOf("("c, idx_start)
                idx_par_close = s.IndexOf(")"c, idx_start)
            ElseIf idx_comma > idx_par_open AndAlso idx_comma < idx_par_close Then
                idx_comma = s.IndexOf(","c, idx_par_close + 1)
            Else
                parameters.Add(ParseDeclaration(s.Substring(idx_start, idx_comma - idx_start).Trim(), parameters.Count + 1))
                idx_start = idx_comma + 1
                idx_comma = s.IndexOf(","c, idx_comma + 1)
            End If
        End While

        ' Text after the last separating comma is the final declaration; a trailing comma adds
        ' nothing.
        If idx_start < s.Length Then parameters.Add(ParseDeclaration(s.Substring(idx_start).Trim(), parameters.Count + 1))
        Return parameters
    End Function

    ''' <summary>
    ''' Field names match the column aliases AppendParameter writes; sizes stay text because they
    ''' are copied into the query unchanged.
    ''' </summary>
    Private Structure ParameterData
        Friend PARAMETER_NAME As String
        Friend ORDINAL_POSITION As Integer
        Friend PARAMETER_MODE As String
        Friend DATA_TYPE As String
        Friend CHARACTER_MAXIMUM_LENGTH As String
        Friend NUMERIC_PRECISION As String
        Friend NUMERIC_SCALE As String
    End Structure
End Class
End Namespace
