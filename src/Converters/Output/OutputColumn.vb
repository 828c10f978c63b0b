' Describes one output column: where its data comes from (source name and DataIndex), the name it
' is written under, its format string and type, and per-run state such as whether its format has
' been detected and whether it aligns right. The three constructors cover a plain source column,
' an aliased column whose quoted name becomes a fixed string value, and a column carrying a
' literal value.
Namespace Converters.Output

Friend Class OutputColumn

    Public Property SourceColumnName As String

    Public Property AliasColumnName As String

    Public Property DataIndex As Integer

    Public Property Format As String

    Public Property FormatType As OutputFormatType

    Public Property FormatDetected As Boolean

    Public Property AlignRight As Boolean

    Private _Value As Object

    Public Property Value As Object
        Get
            Return _Value
        End Get
        Set(newValue As Object)
            _Value = newValue
        End Set
    End Property

    ''' <summary>Value formatted just before output to a file</summary>
    Public Property FormattedValue As String

    Public Sub New(name As String, index As Integer)
        Me.SourceColumnName = name
        Me.AliasColumnName = name
        Me.DataIndex = index
        Me.Format = "{0}"
    End Sub

    ''' <summary>Directly set quoted string value</summary>
    Public Sub New(name As String, columnAlias As String, index As Integer)
        Me.AliasColumnName = If(String.IsNullOrEmpty(columnAlias), name, columnAlias)
        Me.DataIndex = index
        ' A name wrapped in single quotes is a string literal with doubled quotes undone, so
        ' 'It''s' yields the value It's with FormatType String. The source name then takes the
        ' alias, which is the raw quoted name when no alias is given.
        If Not String.IsNullOrEmpty(name) AndAlso name.Length > 1 AndAlso name(0) = "'"c AndAlso name(name.Length - 1) = "'"c Then
            Me.Value = name.Substring(1, name.Length - 2).Replace("''", "'")
            Me.FormatType = OutputFormatType.String
            Me.SourceColumnName = Me.AliasColumnName
        Else
            Me.SourceColumnName = name
        End If
        Me.Format = "{0}"
    End Sub

    ''' <summary>Directly set literal value</summary>
    Public Sub New(name As String, columnValue As Object)
        Me.SourceColumnName = name
        Me.AliasColumnName = name
        Me.DataIndex = -2
        Me.Format = "{0}"
        Me.Value = columnValue
    End Sub

    Public Overrides Function ToString() As String
        Return SourceColumnName
    End Function

End Class

End Namespace
