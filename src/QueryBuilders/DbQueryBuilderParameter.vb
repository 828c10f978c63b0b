' Models one parameter of a generated query: it works out where its value comes from and renders
' that value as SQL text or, on OData servers, as JSON text. The constructors choose the output
' formatter by server type and, for PostgreSQL, a cast format. Bind must run before GetSqlValue.
' It sets TableColumn or LoadedColumn from column-name maps, settles DataTypeProperties, and
' precomputes CommonSQLValue for values that do not change from row to row. GetSqlValue then reads
' each row from the table or loaded arrays, or handles the negative context codes, and applies
' ValueFormat last.
Option Infer Off
Imports System.Globalization
Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper

Namespace QueryBuilders
Friend Class DbQueryBuilderParameter

#Region "Constructors"

    Friend Sub New(ByVal server As DbServer,
            ByVal parameterNameFormat As String,
            ByVal parameter As IDbQueryBuilderField)
        Me.New(server, parameter.Name, parameter.SourceName)
        Me.SqlName = String.Format(CultureInfo.InvariantCulture,
                                   parameterNameFormat,
                                   parameter.Name)
        Me.DataType = parameter.DataType
        Me.DataTypeProperties = parameter.DataTypeProperties
        Me.IsOutputParameter = parameter.IsOutputParameter
        Me.ValueFormat = GetValueFormat(server, parameter)
    End Sub

    ''' <summary>
    ''' Only PostgreSQL parameters with a nonempty type other than bit, character or enum(...) get a
    ''' cast format. For example, DataType "integer" gives "{0}::integer", so a rendered value v
    ''' later becomes v::integer.
    ''' </summary>
    Private Shared Function GetValueFormat(ByVal server As DbServer,
                                           ByVal parameter As IDbQueryBuilderField) As String
        If server.ServerType <> DbServerType.PostgreSQL Then
            Return Nothing
        ElseIf String.IsNullOrEmpty(parameter.DataType) Then
            Return Nothing
        End If

        Select Case parameter.DataType
            Case "bit", "character"
                Return Nothing
        End Select

        ' This is an ordinal, case-sensitive prefix test, so "ENUM(" does not match and would get
        ' a cast.
        If parameter.DataType.StartsWith("enum(", StringComparison.Ordinal) Then
            Return Nothing
        End If
        Return "{0}::" & parameter.DataType
    End Function

    Friend Sub New(ByVal server As DbServer,
            ByVal name As String)
        ' Passes a null source name so that the full constructor derives it from the name.
        Me.New(server, name, CStr(Nothing))
    End Sub

    Friend Sub New(ByVal server As DbServer,
            ByVal name As String,
            ByVal sourceName As String)
        ' Any null or empty source name is replaced by one derived from the name.
        If String.IsNullOrEmpty(sourceName) Then sourceName = NameParser.GetSourceName(name)
        Me.Server = server
        Me.Name = name
        Me.SourceName = sourceName
        ' The formatter is chosen once and cannot change afterwards. On the OData path,
        ' GetJsonValue invokes BodyConvertFunction, so that must be assigned before any value is
        ' rendered.
        If server.ServerType = DbServerType.OData Then
            Me.GetOutputValue = AddressOf Me.GetJsonValue
        Else
            Me.GetOutputValue = AddressOf Me.GetSqlValue
        End If
    End Sub
#End Region

#Region "Properties"

    Friend Server As DbServer
    Friend Name As String
    Friend SourceName As String
    Friend Declaration As String
    Friend SqlName As String
    Friend DataType As String
    Friend DataTypeProperties As DbDataTypeProperties
    Friend ExcelType As DbExcelType

    Friend Property Value As Object
    Friend Property CommonSQLValue As String

    Friend ValueFormat As String
    Friend JsonFields As IList(Of DbQueryBuilderParameter)
    Friend UrlConvertFunction As Func(Of Object, Object)
    Friend BodyConvertFunction As Func(Of Object, Object)

    Friend NameAndSeparator As String

    ''' <summary>
    ''' Falls back to Name when SqlName was never set, which happens with the two- and
    ''' three-argument constructors.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return If(Me.SqlName, Me.Name)
    End Function

    Friend ReadOnly GetOutputValue As Func(Of Object, CultureInfo, String)

    Friend IsOutputParameter As Boolean

#End Region

#Region "Methods"

    ''' <summary>
    ''' Resolves the value source in this order: a table column matched by Name and then by
    ''' SourceName, then a loaded column for "original" names, then a fixed entry in values, and
    ''' finally a context code. Type information flows both ways. Known DataTypeProperties overwrite
    ''' the column's type entry; otherwise they are taken from that entry.
    ''' </summary>
    Friend Sub Bind(ByVal tableColumns As IDictionary(Of String, Integer),
                    ByVal tableColumnTypes As IDictionary(Of Integer, DbExcelType),
                    ByVal loadedColumns As IDictionary(Of String, Integer),
                    ByVal loadedColumnTypes As IDictionary(Of Integer, DbExcelType),
                    ByVal values As IDictionary(Of String, Object))
        Dim column As Integer = 0
        Dim boundValue As Object = Nothing
        Dim columnType As DbExcelType
        If tableColumns.TryGetValue(Me.Name, column) OrElse
            Me.Name <> Me.SourceName AndAlso tableColumns.TryGetValue(Me.SourceName, column) Then
            Me.TableColumn = column
            If tableColumnTypes IsNot Nothing Then
                If Me.DataTypeProperties IsNot Nothing Then
                    tableColumnTypes(column) = Me.DataTypeProperties.ExcelType
                ElseIf tableColumnTypes.TryGetValue(column, columnType) Then
                    Me.DataTypeProperties = Me.Server.DataTypes.GetDataTypeProperties(columnType)
                End If
            End If
        Else
            Me.TableColumn = -1
            If loadedColumns IsNot Nothing Then
                ' AndAlso binds tighter than OrElse, so each prefix test pairs with its own
                ' lookup. "original_Price" looks up "Price"; if that fails, the bare "original"
                ' branch looks up "_Price".
                If Me.Name.StartsWith("original_", StringComparison.OrdinalIgnoreCase) AndAlso
                    loadedColumns.TryGetValue(Me.Name.Substring(9), column) OrElse
                    Me.Name.StartsWith("original", StringComparison.OrdinalIgnoreCase) AndAlso
                    loadedColumns.TryGetValue(Me.Name.Substring(8), column) Then
                    Me.LoadedColumn = column
                    If loadedColumnTypes IsNot Nothing Then
                        If Me.DataTypeProperties IsNot Nothing Then
                            loadedColumnTypes(column) = Me.DataTypeProperties.ExcelType
                        ElseIf loadedColumnTypes.TryGetValue(column, columnType) Then
                            Me.DataTypeProperties = Me.Server.DataTypes.GetDataTypeProperties(columnType)
                        End If
                    End If
                End If
            End If
        End If
        ' If no column type supplied properties, the Object type is used, so the formatters always
        ' have properties to work with.
        If Me.DataTypeProperties Is Nothing Then
            Me.DataTypeProperties = Me.Server.DataTypes.GetDataTypeProperties(DbExcelType.Object)
        End If

        ' Table-bound parameters are read per row in GetSqlValue, so no common value is needed.
        If Me.TableColumn >= 0 Then Exit Sub

        If values IsNot Nothing Then
            ' A fixed value is rendered once, with a null culture, and reused for every row.
            If values.TryGetValue(Me.Name, boundValue) OrElse
                 (Me.Name <> Me.SourceName AndAlso
                 values.TryGetValue(Me.SourceName, boundValue)) Then
                Me.TableColumn = -1
                Me.CommonSQLValue = Me.GetOutputValue.Invoke(boundValue, Nothing)
                Exit Sub
            End If
        End If

        ' For anything else the name selects a context code. CommonSQLValue holds the rendering of
        ' Nothing, which GetSqlValue returns for -1 and for the codes it does not handle itself
        ' (-4, -7, -8, -9).
        Me.TableColumn = GetParameterContext(Me.Name)
        Me.CommonSQLValue = Me.GetOutputValue.Invoke(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' A value of 0 or above is a column index, -1 means no column, and -2 to -9 are context codes
    ''' from GetParameterContext.
    ''' </summary>
    Friend TableColumn As Integer

    ''' <summary>
    ''' GetSqlValue reads a loaded column only when this is greater than zero.
    ''' </summary>
    Friend LoadedColumn As Integer

    ''' <summary>
    ''' Matching is case-insensitive through ToUpperInvariant. For example, "json_values_f1" returns
    ''' -5, and an unknown or empty name returns -1.
    ''' </summary>
    Friend Shared Function GetParameterContext(ByVal name As String) As Integer
        If String.IsNullOrEmpty(name) Then Return -1
        Select Case name.ToUpperInvariant
            Case "ROWNUM", "ROWNUM2"
                Return -2
            Case "CHANGED_ROW_INDEX",
                    "CHANGEDROWINDEX"
                Return -3
            Case "JSONCOLUMNS",
                    "JSON_COLUMNS"
                Return -4
            Case "JSONVALUES",
                    "JSON_VALUES",
                    "JSONVALUESF1",
                    "JSON_VALUES_F1"
                Return -5
            Case "JSONVALUESF2",
                    "JSON_VALUES_F2"
                Return -6
            Case "JSONCHANGES",
                    "JSON_CHANGES",
                    "JSONCHANGESF1",
                    "JSON_CHANGES_F1"
                Return -7
            Case "JSONCHANGESF2",
                    "JSON_CHANGES_F2"
                Return -8
            Case "JSONCHANGESF3",
                    "JSON_CHANGES_F3"
                Return -9
            Case Else
                Return -1
        End Select
    End Function

    ''' <summary>
    ''' When inverseArray is true, both arrays are indexed as (column, row); otherwise they are
    ''' indexed as (row, column). Table columns take priority over loaded columns, which take
    ''' priority over context codes.
    ''' </summary>
    Friend Function GetSqlValue(ByVal tableData(,) As Object,
                                ByVal tableRow As Integer,
                                ByVal loadedData(,) As Object,
                                ByVal loadedRow As Integer,
                                ByVal row As Integer,
                                ByVal inverseArray As Boolean,
                                ByVal culture As CultureInfo,
                                ByVal rowNumberOffset As Integer) As String
        Dim sqlValue As String
        If Me.TableColumn >= 0 Then
            If inverseArray Then
                sqlValue = Me.GetOutputValue.Invoke(tableData(Me.TableColumn, tableRow), culture)
            Else
                sqlValue = Me.GetOutputValue.Invoke(tableData(tableRow, Me.TableColumn), culture)
            End If
        ElseIf Me.LoadedColumn > 0 Then
            If inverseArray Then
                sqlValue = Me.GetOutputValue.Invoke(loadedData(Me.LoadedColumn, loadedRow), culture)
            Else
                sqlValue = Me.GetOutputValue.Invoke(loadedData(loadedRow, Me.LoadedColumn), culture)
            End If
        Else
            Select Case Me.TableColumn
                Case -2
                    ' Row numbers come from the table row plus the offset. For example, tableRow 3
                    ' with offset 1 gives "4".
                    sqlValue = (tableRow + rowNumberOffset).ToString("G", CultureInfo.InvariantCulture)
                Case -5
                    Dim jsonValues As String
                    ' The helper builds JSON from JsonFields for the current row. The final flag
                    ' is False here and True for the F2 variant. The JSON text is then passed
                    ' through the formatter again.
                    jsonValues = DbQueryBuilderJsonHelper.GetJsonValues(tableData,
                                               tableRow,
                                               loadedData,
                                               loadedRow,
                                               row,
                                               inverseArray,
                                               culture,
                                               rowNumberOffset,
                                               Me.JsonFields,
                                               False)
                    sqlValue = Me.GetOutputValue.Invoke(jsonValues, Nothing)
                Case -6
                    Dim jsonValuesF2 As String
                    jsonValuesF2 = DbQueryBuilderJsonHelper.GetJsonValues(tableData,
                                               tableRow,
                                               loadedData,
                                               loadedRow,
                                               row,
                                               inverseArray,
                                               culture,
                                               rowNumberOffset,
                                               Me.JsonFields,
                                               True)
                    sqlValue = Me.GetOutputValue.Invoke(jsonValuesF2, Nothing)
                Case -3
                    ' The changed-row code uses the separate row argument, not tableRow.
                    sqlValue = row.ToString("G", CultureInfo.InvariantCulture)
                Case Else
                    sqlValue = Me.CommonSQLValue
            End Select
        End If
        ' The PostgreSQL cast wraps the result of every branch. A Nothing value formats as an
        ' empty string, leaving just "::type".
        If Me.ValueFormat IsNot Nothing Then
            sqlValue = String.Format(CultureInfo.InvariantCulture,
                                     Me.ValueFormat,
                                     sqlValue)
        End If
        Return sqlValue
    End Function

    Private Function GetSqlValue(ByVal value As Object,
                                 ByVal culture As CultureInfo) As String
        ' Formatting depends on DataTypeProperties, which Bind guarantees is set.
        Return DbSqlValueHelper.FormatSqlValue(value, Me.DataTypeProperties, True, culture)
    End Function

    Private Function GetJsonValue(ByVal value As Object,
                                  ByVal culture As CultureInfo) As String
        ' The value is first parsed to its typed form, then converted for the request body. A
        ' Nothing result from the conversion stays Nothing instead of becoming text.
        Dim typedValue As Object = Me.GetTypedValue(value, culture)
        Dim jsonValue As Object
        jsonValue = Me.BodyConvertFunction.Invoke(typedValue)
        If jsonValue Is Nothing Then Return Nothing
        Return jsonValue.ToString
    End Function

    Friend Function GetTypedValue(value As Object, culture As CultureInfo) As Object
        ' Nothing passes through without parsing.
        If value Is Nothing Then Return value
        Dim valueType As DbExcelType = Me.ExcelType
        If valueType = DbExcelType.DateTimeOffset Then
            If Not TypeOf value Is String Then
                valueType = DbExcelType.DateTime
            Else
                Dim text As String = value
                ' A DateTimeOffset string is parsed as DateTime when it has 13 characters or
                ' fewer, or when it has no '+' after the first character and its last '-' lies
                ' outside the final six characters. For example, a 19-character text with no '+'
                ' and its last '-' at index 7 is parsed as DateTime. A 25-character text ending in
                ' "-05:00" has its last '-' at index 19, past 18, and stays DateTimeOffset.
                If text.Length <= 13 OrElse
                    text.IndexOf("+"c) <= 0 AndAlso
                    text.LastIndexOf("-"c) <= text.Length - 7 Then
                    valueType = DbExcelType.DateTime
                End If
            End If
        End If
        Dim typedValue As Object = Nothing
        ' If parsing fails, the raw value is returned unchanged instead of an error being raised.
        If Not ExcelValueHelper.TryParseExcelValue(value, valueType, culture, typedValue) Then
            typedValue = value
        End If
        Return typedValue
    End Function
#End Region

End Class
End Namespace
