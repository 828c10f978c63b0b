' Describes one database column type: how its name is written, how it is selected and how its
' values are formatted. The name and the select expression are both built from composite format
' strings. DbDataTypes creates each instance and passes itself in. Clone copies the settings so a
' caller can change a copy without touching the registered entry. FormatDataType fills the name
' format and strips empty parameter lists, while FormatSelectField escapes a field name and wraps
' it in the select format.
Imports System.Globalization

Namespace DbCore
    Friend Class DbDataTypeProperties

        Friend Property DataTypes As DbDataTypes

        Property SafeDataType As DbDataTypeProperties
        Property ExcelDataType As DbDataTypeProperties
        Property DataType As String
        Property ExcelType As DbExcelType = DbExcelType.Unknown
        Property DbType As DbTypeEx = DbTypeEx.Object
        Property DataTypeNameFormat As String
        Property SelectFieldFormat As String
        Property IsWhereSuitable As Boolean
        Property SqlValueFormat As String
        Property ToStringFormat As String
        Property MaxSelectLength As Integer
        Property MaxSelectFieldFormat As String

        Property IsReadOnly As Boolean

        Property AliasRequired As Boolean

        Private Sub New()
        End Sub

        Friend Sub New(dataTypes As DbDataTypes, dataType As String, excelType As DbExcelType, dbType As DbTypeEx,
                       dataTypeNameFormat As String,
                       selectFieldFormat As String, isWhereSuitable As Boolean,
                       sqlValueFormat As String, toStringFormat As String,
                       maxSelectLength As Integer,
                       maxSelectFieldFormat As String)
            Me.DataTypes = dataTypes
            Me.DataType = dataType
            Me.ExcelType = excelType
            Me.DbType = dbType
            Me.DataTypeNameFormat = dataTypeNameFormat
            Me.SelectFieldFormat = selectFieldFormat
            Me.IsWhereSuitable = isWhereSuitable
            Me.SqlValueFormat = sqlValueFormat
            Me.ToStringFormat = toStringFormat
            Me.MaxSelectLength = maxSelectLength
            Me.MaxSelectFieldFormat = maxSelectFieldFormat

            ' A type is read-only when its Excel type is NotSupported or Blob, or when it has no
            ' SQL value format. Only the constructor derives this, so both Clone overloads set it
            ' explicitly; a value changed after construction therefore survives copying.
            IsReadOnly = excelType = DbExcelType.NotSupported OrElse excelType = DbExcelType.Blob OrElse String.IsNullOrEmpty(sqlValueFormat)
        End Sub

        Friend Function Clone() As DbDataTypeProperties
            Return New DbDataTypeProperties(Me.DataTypes, Me.DataType, Me.ExcelType, Me.DbType,
                                            Me.DataTypeNameFormat,
                                            Me.SelectFieldFormat, Me.IsWhereSuitable, Me.SqlValueFormat,
                                            Me.ToStringFormat, Me.MaxSelectLength, Me.MaxSelectFieldFormat) With {
                    .IsReadOnly = Me.IsReadOnly
                }
        End Function

        ''' <summary>
        ''' Makes the same copy as Clone, except that the given select field format replaces the
        ''' current one.
        ''' </summary>
        Friend Function Clone(selectFieldFormat As String) As DbDataTypeProperties
            Return New DbDataTypeProperties(Me.DataTypes, Me.DataType, Me.ExcelType, Me.DbType,
                                            Me.DataTypeNameFormat,
                                            selectFieldFormat, Me.IsWhereSuitable, Me.SqlValueFormat,
                                            Me.ToStringFormat, Me.MaxSelectLength, Me.MaxSelectFieldFormat) With {
                    .IsReadOnly = Me.IsReadOnly
                }
        End Function

        ''' <summary>
        ''' The format receives {0} the type name, {1} the max length, {2} the precision and {3} the
        ''' scale, which is zero when missing. A null length or precision formats as empty text, and
        ''' the Replace calls then strip it. For example, "{0}({1})" with varchar and no length
        ''' gives "varchar()" and then "varchar". A length of -1 for varbinary becomes
        ''' "varbinary(max)". "{0}({2},{3})" with no precision and no scale gives "numeric(,0)" and
        ''' then "numeric".
        ''' </summary>
        Public Function FormatDataType(maxLength As Long?, precision As Integer?, scale As Integer?) As String
            If String.IsNullOrEmpty(DataType) OrElse String.IsNullOrEmpty(DataTypeNameFormat) Then Return Nothing
            ' DECFLOAT skips the format. A precision of 8 maps to DECFLOAT(16), and any other
            ' precision, or none, maps to DECFLOAT(34).
            If String.Equals(DataType, "DECFLOAT", StringComparison.OrdinalIgnoreCase) Then
                If precision.HasValue AndAlso precision.Value = 8 Then Return "DECFLOAT(16)"
                Return "DECFLOAT(34)"
            End If
            Return String.Format(CultureInfo.InvariantCulture, DataTypeNameFormat, Me.DataType, maxLength, precision,
                                 scale.GetValueOrDefault).Replace("(,)", String.Empty).Replace("()", String.Empty) _
                                                                                      .Replace(
                                                                                          "varbinary(-1)",
                                                                                          "varbinary(max)").Replace(
                                                                                                               "(,0)",
                                                                                                               "")
        End Function

        ''' <summary>
        ''' This overload discards whether the select format casts the field.
        ''' </summary>
        Public Function FormatSelectField(fieldName As String) As String
            Return FormatSelectField(fieldName, Nothing)
        End Function

        Public Function FormatSelectField(fieldName As String, ByRef isCasted As Boolean) As String
            ' On these early returns isCasted is left as the caller passed it.
            If String.IsNullOrEmpty(fieldName) Then Return String.Empty
            If String.IsNullOrEmpty(SelectFieldFormat) Then Return String.Empty
            ' isCasted is true only when the format has a parenthesis after its first character,
            ' as in a format starting with CAST(.
            isCasted = SelectFieldFormat.IndexOf("("c) > 0
            ' The last character of the format picks the quoting style. If it is a double quote, a
            ' closing bracket or a backtick, that character is doubled inside the name. For
            ' example, "[{0}]" with the name a]b gives "[a]]b]".
            Dim delimiter As String = SelectFieldFormat.Chars(SelectFieldFormat.Length - 1)
            If delimiter = """"c OrElse delimiter = "]"c OrElse delimiter = "`"c Then
                fieldName = fieldName.Replace(delimiter, delimiter & delimiter)
            End If
            Return String.Format(CultureInfo.InvariantCulture, SelectFieldFormat, fieldName)
        End Function

        ''' <summary>
        ''' Returns the DbTypeEx value rather than the database type name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.DbType.ToString
        End Function
    End Class
End Namespace
