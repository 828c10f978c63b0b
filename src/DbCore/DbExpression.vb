' Turns filter text such as comparison operators, BETWEEN ranges, IS NULL tests and IN lists into
' DbExpression objects, and also builds date ranges directly from values. TryParse looks at the
' first character to choose a form, and the constructors then set Kind either from the operation
' string through GetTypeKind or from how many values were given. Parsed expressions keep only the
' raw source text and value strings, so Value1, Value2 and Values come from callers or from the
' value constructors. GetPeriodDates reads those values back as a start and end date, and Equals
' compares source text first and falls back to the operation and source values.
Namespace DbCore
    ''' <summary>
    ''' Operation strings that GetTypeKind and GetPeriodDates compare against, so an operation must
    ''' match one of these exactly for its Kind to be anything other than Unary.
    ''' </summary>
    Friend Class DbExpressionOperationNames
        Public Const Gt As String = ">"
        Public Const Ge As String = ">="
        Public Const Lt As String = "<"
        Public Const Le As String = "<="
        Public Const Between As String = "BETWEEN"
        Public Const IsNull As String = "IS NULL"
        Public Const IsNotNull As String = "IS NOT NULL"
        Public Const [In] As String = "IN"
    End Class

    <System.Diagnostics.DebuggerDisplay("{SourceExpression}")>
    Friend Class DbExpression
        Implements IEquatable(Of DbExpression)

        Public Kind As DbExpressionType
        ''' <summary>
        ''' Set only by the constructor that derives Kind from the operation, and only when that
        ''' operation is IN; the same constructor then creates an empty Values list.
        ''' </summary>
        Private _IsArray As Boolean
        Public SourceExpression As String ' example: DOCDATE BETWEEN 20100101 AND 20101231
        Public SourceValue1 As String
        Public SourceValue2 As String

        Public Operation As String
        Public Values As IList(Of Object)
        ''' <summary>
        ''' Holds the single bound for Unary expressions, including the upper bound of a "&lt;="
        ''' built from values.
        ''' </summary>
        Public Value1 As Object
        Public Value2 As Object

        Public ReadOnly Property IsArray As Boolean
            Get
                Return _IsArray
            End Get
        End Property

        Public Property Date1 As Date
            Get
                ' When Value1 is not a Date this converts Nothing to Date, which gives
                ' Date.MinValue, so an unset lower bound reads as open.
                Return CType(If(TypeOf (Value1) Is Date, Value1, Nothing), Date)
            End Get
            Set(value As Date)
                Value1 = value
            End Set
        End Property

        Public Property Date2 As Date
            Get
                ' An unset upper bound reads as Date.MaxValue, so together with Date1 a missing
                ' end behaves as an open range.
                If Not TypeOf (Value2) Is Date Then Return Date.MaxValue
                Return CType(Value2, Date)
            End Get
            Set(value As Date)
                Value2 = value
            End Set
        End Property


        ''' <summary>
        ''' Sets only Kind; the operation, source text and values stay unset.
        ''' </summary>
        Public Sub New(kind As DbExpressionType)
            Me.Kind = kind
        End Sub

        ''' <summary>
        ''' The operation doubles as the source text, so New DbExpression("IS NULL") has Kind IsNull
        ''' and ToString returns "IS NULL".
        ''' </summary>
        Public Sub New(operation As String)
            Me.New(operation, operation)
        End Sub

        Public Sub New(sourceExpression As String, operation As String)
            Me.SourceExpression = sourceExpression
            Me.Operation = operation
            ' "IN" gives Array, "BETWEEN" gives Binary even though no values are set here, and any
            ' other non-empty operation gives Unary.
            Me.Kind = GetTypeKind(operation)
            If Me.Kind = DbExpressionType.Array Then
                Me._IsArray = True
                Me.Values = New List(Of Object)
            End If
        End Sub

        ''' <summary>
        ''' Kind is forced to Unary whatever the operation string says.
        ''' </summary>
        Public Sub New(sourceExpression As String, operation As String, sourceValue1 As String)
            Me.SourceExpression = sourceExpression
            Me.Operation = operation
            Me.SourceValue1 = sourceValue1
            Me.Kind = DbExpressionType.Unary
        End Sub

        Public Sub New(sourceExpression As String, operation As String, sourceValue1 As String, sourceValue2 As String)
            Me.SourceExpression = sourceExpression
            Me.Operation = operation
            Me.SourceValue1 = sourceValue1
            Me.SourceValue2 = sourceValue2
            Me.Kind = DbExpressionType.Binary
        End Sub

        Public Sub New(value1 As Date, value2 As Date) 'binary
            ' Date.MinValue and Date.MaxValue mean an open end and become Nothing, so (2010-01-01,
            ' Date.MaxValue) produces a Unary ">=" with Value1 = 2010-01-01, and two open ends
            ' produce Unknown.
            Me.New(If(value1 = Date.MinValue, Nothing, CType(value1, Object)), If(value2 = Date.MaxValue, Nothing, CType(value2, Object)))
        End Sub

        ''' <summary>
        ''' Leaves SourceExpression and the source value strings unset, so ToString returns Nothing
        ''' and Equals decides using Operation and the source value strings alone.
        ''' </summary>
        Public Sub New(value1 As Object, value2 As Object)
            If value1 IsNot Nothing AndAlso value2 IsNot Nothing Then
                Me.Kind = DbExpressionType.Binary
                Me.Operation = DbExpressionOperationNames.Between
                Me.Value1 = value1
                Me.Value2 = value2
            ElseIf value1 IsNot Nothing Then
                Me.Kind = DbExpressionType.Unary
                Me.Operation = DbExpressionOperationNames.Ge
                Me.Value1 = value1
            ElseIf value2 IsNot Nothing Then
                Me.Kind = DbExpressionType.Unary
                Me.Operation = DbExpressionOperationNames.Le
                ' A lone upper bound is stored in Value1, not Value2; GetPeriodDates reads it back
                ' as the end date because the operation is "<=".
                Me.Value1 = value2
            Else
                'error
                Me.Kind = DbExpressionType.Unknown
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return Me.SourceExpression
        End Function

        ''' <summary>
        ''' Matching is case-sensitive against the constants, so "between" in lower case would yield
        ''' Unary; TryParse always passes the upper-case names.
        ''' </summary>
        Private Shared Function GetTypeKind(operation As String) As DbExpressionType
            If String.IsNullOrEmpty(operation) Then
                Return DbExpressionType.Unknown
            Else
                Select Case operation
                    Case DbExpressionOperationNames.IsNull
                        Return DbExpressionType.IsNull
                    Case DbExpressionOperationNames.IsNotNull
                        Return DbExpressionType.IsNotNull
                    Case DbExpressionOperationNames.In
                        Return DbExpressionType.Array
                    Case DbExpressionOperationNames.Between
                        Return DbExpressionType.Binary
                    Case Else
                        Return DbExpressionType.Unary
                End Select
            End If
        End Function

        Friend Shared Function TryParse(value As String, ByRef expression As DbExpression) As Boolean
            Return TryParse(value, expression, False)
        End Function

        Friend Shared Function TryParse(value As String, ByRef expression As DbExpression, sqlOnly As Boolean) As Boolean
            ' At least two characters are required because Chars(1) is read below without a
            ' further length check.
            If String.IsNullOrEmpty(value) OrElse value.Length < 2 Then Return False
            Dim index As Integer
            Select Case value.Chars(0)

                Case "<"c, ">"c
                    ' ">= 100" gives operation ">=" and value "100", while "<5" gives operation
                    ' "<" and value "5".
                    If value.Chars(1) = "=" Then
                        expression = New DbExpression(value, value.Substring(0, 2), value.Substring(2).Trim())
                    Else
                        expression = New DbExpression(value, value.Chars(0), value.Substring(1).Trim())
                    End If
                    Return True

                Case "B"c, "b"c
                    ' "BETWEEN " is eight characters, so the first value starts at index 8; a
                    ' missing " AND " returns -1 and is rejected. For "BETWEEN 1 AND 5" the index
                    ' is 9, giving "1" and Substring(14) = "5".
                    If value.StartsWith("BETWEEN ", StringComparison.OrdinalIgnoreCase) Then
                        index = value.IndexOf(" AND ", StringComparison.OrdinalIgnoreCase)
                        If index < 8 Then Return False
                        expression = New DbExpression(value, "BETWEEN", value.Substring(8, index - 8).Trim, value.Substring(index + 5).Trim)
                        Return True
                    End If

                Case "I"c, "i"c
                    ' Exact whole-string matches ignoring case, so surrounding spaces or extra
                    ' words fall through to the later checks.
                    If value.Equals("IS NULL", StringComparison.OrdinalIgnoreCase) Then
                        expression = New DbExpression(value, "IS NULL")
                        Return True
                    ElseIf value.Equals("IS NOT NULL", StringComparison.OrdinalIgnoreCase) Then
                        expression = New DbExpression(value, "IS NOT NULL")
                        Return True
                    ElseIf value.Chars(value.Length - 1) = ")"c Then
                        If value.StartsWith("IN (", StringComparison.OrdinalIgnoreCase) OrElse value.StartsWith("IN(", StringComparison.OrdinalIgnoreCase) Then
                            ' The list items are not parsed; they stay only in SourceExpression
                            ' and Values is left empty.
                            expression = New DbExpression(value, "IN")
                            Return True
                        End If
                    End If
            End Select
            ' With sqlOnly set, only the SQL-style forms above are accepted and the shorthand
            ' forms below are never tried.
            If sqlOnly Then Return False
            Select Case value.Chars(0)
                Case "N"c
                    ' Unlike the SQL keywords, the shorthand "Null" and "Not Null" are matched
                    ' case-sensitively.
                    If value.Equals("Null", StringComparison.Ordinal) Then
                        expression = New DbExpression(value, "IS NULL")
                        Return True
                    ElseIf value.Equals("Not Null", StringComparison.Ordinal) Then
                        expression = New DbExpression(value, "IS NOT NULL")
                        Return True
                    End If
                Case "("c
                    ' A bracketed list counts as IN only when it contains a comma after the first
                    ' character, so "(1,2)" matches but "(1)" does not.
                    If value.Chars(value.Length - 1) = ")"c AndAlso value.IndexOf(","c) > 0 Then
                        expression = New DbExpression(value, "IN")
                        Return True
                    End If
                Case "["c
                    If value.Chars(value.Length - 1) = "]"c AndAlso value.IndexOf(","c) > 0 Then
                        expression = New DbExpression(value, "IN")
                        Return True
                    End If
            End Select
            ' Range shorthand: "1..5" becomes BETWEEN with "1" and "5", untrimmed. Index > 0
            ' requires text before the dots, while the part after them may be empty.
            index = value.IndexOf("..", StringComparison.Ordinal)
            If index > 0 Then
                expression = New DbExpression(value, "BETWEEN", value.Substring(0, index), value.Substring(index + 2))
                Return True
            End If
            ' On failure the ByRef expression is left as the caller passed it.
            Return False
        End Function

        ''' <summary>
        ''' "&gt;=" yields Value1 through Date.MaxValue, "&lt;=" yields Date.MinValue through
        ''' Value1, and BETWEEN yields both values. Non-date values, "&gt;" or "&lt;", and other
        ''' kinds return False and leave the ByRef dates untouched.
        ''' </summary>
        Friend Function GetPeriodDates(ByRef startDate As Date, ByRef endDate As Date) As Boolean
            Select Case Me.Kind
                Case DbExpressionType.Unary
                    If Not TypeOf (Value1) Is Date Then Return False
                    Select Case Me.Operation
                        Case DbExpressionOperationNames.Ge
                            startDate = CType(Me.Value1, Date)
                            endDate = Date.MaxValue
                            Return True
                        Case DbExpressionOperationNames.Le
                            startDate = Date.MinValue
                            endDate = CType(Me.Value1, Date)
                            Return True
                        Case Else
                            Return False
                    End Select
                Case DbExpressionType.Binary
                    If Not TypeOf (Value1) Is Date OrElse Not TypeOf (Value2) Is Date Then Return False
                    startDate = CType(Me.Value1, Date)
                    endDate = CType(Me.Value2, Date)
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Checks run in this order: Nothing handling, identical non-null source text, the IN-list
        ''' suffix rule, and finally operation and source values.
        ''' </summary>
        Friend Shared Overloads Function Equals(x As DbExpression, y As DbExpression) As Boolean
            If x Is Nothing Then Return (y Is Nothing)
            If y Is Nothing Then Return False
            If x.SourceExpression = y.SourceExpression AndAlso x.SourceExpression IsNot Nothing Then Return True
            ' Only x is tested for IsArray, so argument order matters. A longer source ending with
            ' the shorter one counts as equal, as with "IN (1,2)" and "(1,2)", while equal lengths
            ' with different text are unequal.
            If x.IsArray AndAlso y.SourceExpression IsNot Nothing Then
                If x.SourceExpression.Length > y.SourceExpression.Length Then
                    Return x.SourceExpression.EndsWith(y.SourceExpression, StringComparison.Ordinal)
                ElseIf x.SourceExpression.Length < y.SourceExpression.Length Then
                    Return y.SourceExpression.EndsWith(x.SourceExpression, StringComparison.Ordinal)
                Else
                    Return False
                End If
            End If
            If x.Operation <> y.Operation Then Return False
            ' VB string comparison treats Nothing and "" as equal, so an unset value matches an
            ' empty one.
            If x.SourceValue1 <> y.SourceValue1 Then Return False
            If x.SourceValue2 <> y.SourceValue2 Then Return False
            Return True
        End Function

        Public Overloads Function Equals(other As DbExpression) As Boolean Implements IEquatable(Of DbExpression).Equals
            Return DbExpression.Equals(Me, other)
        End Function
    End Class
End Namespace
