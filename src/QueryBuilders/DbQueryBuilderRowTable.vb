' Generates SQL text for INSERT, UPDATE, merge-style INSERT ... SELECT and DELETE statements, one
' row at a time, from rows held in two-dimensional object arrays. InitializeFields must run first:
' it turns column metadata into a list of DbQueryBuilderField descriptors that record where each
' column's value comes from (a data column, a fixed value or the row number) and whether the
' column is inserted, updated or used as a key. For merges, GenerateSqlMergeTemplates builds
' format strings once from that list, and BuildMergeQueries fills them for each row; the other
' builders take format strings from the caller. Every builder reads the same descriptors, so a
' field's flags and column indexes decide its role in every statement. Values become SQL literals
' through DbSqlValueHelper.FormatSqlValue, and the builders detect a missing value by that literal
' being the text NULL.
Imports Galtario.Data.DbCore
Imports System.Text

Namespace QueryBuilders

    ''' <summary>
    ''' Holds only shared members; the private constructor below prevents instances.
    ''' </summary>
    Friend NotInheritable Class DbQueryBuilderRowTable

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Appends one descriptor to fields for each entry of tableFields, in the same order,
        ''' including columns that end up skipped. fieldColumns maps column names to data-array
        ''' indexes, and values supplies fixed values for columns without one. Passing
        ''' loadedFieldColumns switches to update mode: primary keys become updatable, and a table
        ''' with no identity or primary key falls back to its loaded columns as the key.
        ''' </summary>
        Friend Shared Sub InitializeFields(ByVal server As DbServer, ByVal tableFields As IEnumerable(Of IDbQueryBuilderField), ByVal fieldColumns As IDictionary(Of String, Integer), ByVal loadedFieldColumns As IDictionary(Of String, Integer), ByVal values As IDictionary(Of String, Object), ByVal insertIdentity As Boolean, ByVal fields As IList(Of DbQueryBuilderField))
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))
            If tableFields Is Nothing Then Throw New ArgumentNullException(NameOf(tableFields))
            If fieldColumns Is Nothing Then Throw New ArgumentNullException(NameOf(fieldColumns))
            Dim isUpdate As Boolean = (loadedFieldColumns IsNot Nothing)
            Dim hasInsertFields As Boolean = False
            Dim hasWhereFields As Boolean = False
            For Each tableField As IDbQueryBuilderField In tableFields
                Dim field As New DbQueryBuilderField(server, tableField.Name)
                fields.Add(field)
                field.SqlName = server.GetCanonicColumnName(tableField.Name)
                field.DataTypeProperties = tableField.DataTypeProperties
                ' The format casts the literal to the declared type; with DataType integer, name
                ' id and literal 5, BuildMergeQueries produces 5::integer AS id.
                If server.ServerType = DbServerType.PostgreSQL Then
                    field.ValueFormat = $"{{1}}::{field.DataTypeProperties.DataType} AS {{0}}"
                End If
                field.IsPrimaryKey = tableField.IsPrimaryKey
                field.IsIdentity = tableField.IsIdentity
                field.IsNullable = tableField.IsNullable
                field.ColumnDefault = tableField.ColumnDefault
                Dim loadedColumn As Integer
                ' Only columns present in the loaded data get a LoadedColumn; the builders treat
                ' an index below 1 as having no loaded value.
                If loadedFieldColumns IsNot Nothing AndAlso loadedFieldColumns.TryGetValue(tableField.Name, loadedColumn) Then
                    field.LoadedColumn = loadedColumn
                End If
                ' -1 marks a field with no data column, whose value comes from CommonSQLValue
                ' instead.
                field.TableColumn = -1

                Dim value As Object = Nothing
                ' The value source is picked in priority order: a data column, then a fixed value
                ' from values, then the row-number names; any other column is skipped. A column
                ' named RowNum with no mapping gets TableColumn -2.
                If fieldColumns.TryGetValue(tableField.Name, loadedColumn) Then
                    field.TableColumn = loadedColumn
                ElseIf values IsNot Nothing AndAlso values.TryGetValue(tableField.Name, value) Then
                    field.Value = value
                    field.CommonSQLValue = DbSqlValueHelper.FormatSqlValue(value, field.DataTypeProperties, field.IsNullable)
                Else
                    If String.Equals(tableField.Name, "rownum", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(tableField.Name, "rownum2", StringComparison.OrdinalIgnoreCase) Then
                        field.TableColumn = -2
                    Else
                        field.IsSkipField = True
                        ' Skipped fields leave the loop before any role flag is set.
                        Continue For
                    End If
                    ' Row-number fields read through CommonSQLValue, as BuildUpdateQuery and
                    ' BuildDeleteQuery do, give NULL rather than the row index.
                    field.CommonSQLValue = "NULL"
                End If
                Dim isReadOnly As Boolean = False
                ' A field without DataTypeProperties is neither checked for support nor treated as
                ' read-only.
                If field.DataTypeProperties IsNot Nothing Then
                    If field.DataTypeProperties.ExcelType = DbExcelType.NotSupported Then
                        'Unsupported data type
                        field.IsSkipField = True
                        Continue For
                    End If
                    isReadOnly = field.DataTypeProperties.IsReadOnly
                End If
                ' Identity columns always act as keys, are never updated, and are inserted only
                ' when insertIdentity is set.
                If field.IsIdentity Then
                    field.IsInsertField = insertIdentity AndAlso Not field.IsSkipField
                    field.IsUpdateField = False
                    field.IsWhereField = True
                ElseIf field.IsPrimaryKey Then
                    'Table has no autonumber field
                    field.IsInsertField = True
                    field.IsUpdateField = isUpdate AndAlso Not isReadOnly
                    field.IsWhereField = True
                    ' BuildMergeQueries stops at a required key whose value formats as NULL,
                    ' before it assigns its outputs.
                    field.IsRequired = Not field.IsSkipField AndAlso Not field.IsNullable
                    ' A key gets a generated GUID for empty cells only when the column has no
                    ' default: either its type is flagged as GUID, or IsGuidSuitable accepts its
                    ' native type and length.
                    If field.DataTypeProperties.ExcelType = DbExcelType.Guid Then
                        If String.IsNullOrEmpty(tableField.ColumnDefault) Then
                            field.IsInsertGuid = True
                        End If
                    ElseIf IsGuidSuitable(tableField.DataType, tableField.MaxLength, server.ServerType) AndAlso String.IsNullOrEmpty(tableField.ColumnDefault) Then
                        field.IsInsertGuid = True
                    End If
                Else
                    ' Other columns are written unless computed or read-only, and are keys only if
                    ' the fallback after the loop adds them.
                    field.IsInsertField = Not tableField.IsComputed AndAlso Not isReadOnly
                    field.IsUpdateField = Not tableField.IsComputed AndAlso Not isReadOnly
                End If
                ' DoNotSave overrides the insert and update decisions but leaves key use as it is,
                ' so such a column can still appear in WHERE conditions.
                If tableField.DoNotSave Then
                    field.IsInsertField = False
                    field.IsUpdateField = False
                End If
                If field.IsInsertField Then hasInsertFields = True
                If field.IsWhereField Then hasWhereFields = True
            Next
            ' Update-mode fallback for tables with no identity or primary key: each column with a
            ' loaded index above 0 becomes a key, so updates and deletes match on the whole loaded
            ' row. It needs at least one insert field, so a table with nothing writable gets no
            ' key.
            If hasInsertFields AndAlso Not hasWhereFields AndAlso loadedFieldColumns IsNot Nothing Then
                'If table has no primary key, then use all loaded fields in conditions
                For Each field As DbQueryBuilderField In fields
                    If field.LoadedColumn > 0 Then field.IsWhereField = True
                Next
            End If
        End Sub

        ''' <summary>
        ''' Decides from the native type name, compared case-insensitively, and the length whether a
        ''' column can hold a GUID. SQL Server and SQL Server CE match on the name alone; every
        ''' other server needs a length. For example Oracle RAW with length 16 or CHAR with 36
        ''' returns True, while CHAR with 32, or with no length, returns False. Servers and types
        ''' not listed return False.
        ''' </summary>
        Public Shared Function IsGuidSuitable(ByVal dataType As String, ByVal maxLength As Long?, ByVal serverType As DbServerType) As Boolean
            Select Case serverType
                Case DbServerType.SqlServer, DbServerType.SqlServerCE
                    Return String.Equals(dataType, "uniqueidentifier", StringComparison.OrdinalIgnoreCase)
                Case Else
                    If Not maxLength.HasValue Then Return False
                    Select Case serverType
                        Case DbServerType.Oracle
                            Return (String.Equals(dataType, "RAW", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 16L) OrElse (String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36L)
                        Case DbServerType.DB2
                            Return String.Equals(dataType, "CHARACTER", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36L
                        Case DbServerType.MySQL
                            Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36L
                        Case DbServerType.NuoDB
                            Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36L
                        Case DbServerType.Snowflake
                            Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36L
                        Case DbServerType.SQLite
                            Return String.Equals(dataType, "CHAR", StringComparison.OrdinalIgnoreCase) AndAlso maxLength.Value = 36L
                    End Select
            End Select
            Return False
        End Function

        ''' <summary>
        ''' A cell holding exactly the string &lt;...&gt; is the long-text marker; BuildMergeQueries
        ''' and BuildInsertQuery never write the marker itself.
        ''' </summary>
        Public Shared Function IsLongTextValue(ByVal value As Object) As Boolean
            If value Is Nothing OrElse Not (TypeOf value Is String) Then Return False
            Return CStr(value) = "<...>"
        End Function

        ''' <summary>
        ''' Builds once per field list an INSERT ... SELECT that inserts the source row only when a
        ''' LEFT OUTER JOIN finds no matching target row, plus an UPDATE template when
        ''' isUpdateGenerated is set. Placeholders left for BuildMergeQueries are {0} the per-row
        ''' SELECT of literals, {1} the insert column list, {2} the outer select list, and, when
        ''' isUpdateGenerated is False, {3} the join condition and {4} the key column tested for
        ''' NULL. queryObject is embedded directly, so braces in it would be read as placeholders by
        ''' the later String.Format.
        ''' </summary>
        Friend Shared Sub GenerateSqlMergeTemplates(ByVal server As DbServer, ByVal queryObject As String, ByVal fields As IList(Of DbQueryBuilderField), ByVal isUpdateGenerated As Boolean, ByRef insertCommandFormat As String, ByRef updateCommandFormat As String)
            If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
            If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))
            Dim sb As New StringBuilder
            Dim sbUpdate As New StringBuilder
            Dim sbS As New StringBuilder
            Dim sbWhere As New StringBuilder
            Dim tableKey As String = Nothing
            Dim sbInsertFields As New StringBuilder
            Dim sbInsertValues As New StringBuilder
            Dim generateSource As Boolean = False
            For Each field As DbQueryBuilderField In fields
                If field.IsSkipField Then Continue For
                If field.IsInsertField Then
                    If sbInsertFields.Length > 0 Then sbInsertFields.Append(", ")
                    sbInsertFields.Append(field.SqlName)
                    If sbInsertValues.Length > 0 Then sbInsertValues.Append(", ")
                    sbInsertValues.AppendFormat("s.{0}", field.SqlName)
                    ' An outer SELECT is needed when a non-nullable column with a default may have
                    ' to be left out for a NULL value, or when a key column is selected but not
                    ' inserted; it lets {1} and {2} name fewer columns than the inner select list.
                    ' Without it, every selected column is also an insert column, so the lists
                    ' line up.
                    If Not field.IsNullable AndAlso Not String.IsNullOrEmpty(field.ColumnDefault) AndAlso Not field.IsPrimaryKey AndAlso Not field.IsIdentity Then generateSource = True
                End If
                If field.IsInsertField OrElse field.IsWhereField Then
                    If sbS.Length > 0 Then sbS.Append(", ")
                    sbS.AppendFormat("s.{0}", field.SqlName)
                    If Not field.IsInsertField Then generateSource = True
                End If

                If field.IsWhereField Then
                    ' The first key column is the one tested for NULL in the anti-join when the
                    ' join condition is fixed here.
                    If sbWhere.Length = 0 Then tableKey = field.SqlName
                    If sbWhere.Length > 0 Then sbWhere.Append(" AND ")
                    ' Nullable keys also match when both sides are NULL, since equality alone
                    ' never holds for NULL; a key code becomes (t.code = s.code OR t.code IS NULL
                    ' AND s.code IS NULL).
                    If field.IsNullable Then
                        sbWhere.AppendFormat("(t.{0} = s.{0} OR t.{0} IS NULL AND s.{0} IS NULL)", field.SqlName)
                    Else
                        sbWhere.AppendFormat("t.{0} = s.{0}", field.SqlName)
                    End If
                End If
            Next
            sb.AppendFormat("INSERT INTO {0}", queryObject)
            sb.Append(" ({1})")
            ' For a table T with columns id and name, no outer SELECT and isUpdateGenerated False,
            ' the result is INSERT INTO T ({1}) SELECT s.id, s.name FROM ({0}) s LEFT OUTER JOIN T
            ' t ON {3} WHERE t.{4} IS NULL; with the outer SELECT, that inner part is wrapped as
            ' SELECT {2} FROM (...) s.
            If generateSource Then sb.Append(" SELECT {2} FROM (")
            sb.Append(" SELECT ")
            sb.Append(sbS)
            sb.Append(" FROM")
            sb.Append(" (")
            sb.Append("{0}")
            ' {0} is a SELECT of literals with no FROM clause, which Oracle and NuoDB complete
            ' with DUAL and DB2 with SYSIBM.SYSDUMMY1.
            Select Case server.ServerType
                Case DbServerType.Oracle, DbServerType.NuoDB
                    sb.Append(" FROM DUAL")
                Case DbServerType.DB2
                    sb.Append(" FROM SYSIBM.SYSDUMMY1")
            End Select
            sb.Append(") s")
            sb.AppendFormat(" LEFT OUTER JOIN {0} t ON ", queryObject)
            ' With isUpdateGenerated the join and key are fixed from the field flags; otherwise
            ' BuildMergeQueries picks them per row, so a NULL key value can be compared with IS
            ' NULL.
            If Not isUpdateGenerated Then
                sb.Append("{3}")
            Else
                sb.Append(sbWhere)
            End If
            sb.Append(" WHERE")
            If Not isUpdateGenerated Then
                sb.Append(" t.{4} IS NULL")
            Else
                sb.AppendFormat(" t.{0} IS NULL", tableKey)
            End If
            If generateSource Then sb.Append(") s")
            sb.AppendLine(";")
            insertCommandFormat = sb.ToString()


            ' The UPDATE template embeds the table and leaves {0} for the SET list and {1} for the
            ' WHERE condition; without isUpdateGenerated, updateCommandFormat keeps the caller's
            ' value.
            If isUpdateGenerated Then
                sbUpdate.AppendFormat("UPDATE {0}", queryObject)
                sbUpdate.AppendLine(" SET {0} WHERE {1};")
                updateCommandFormat = sbUpdate.ToString()
            End If

        End Sub

        ''' <summary>
        ''' Fills the GenerateSqlMergeTemplates templates for one row of tableData; inverseArray
        ''' means the array is indexed column first. The outputs are reset to Nothing only after the
        ''' field loop, so an early return for a NULL required or non-nullable key leaves the
        ''' caller's variables as they were. An insert command needs at least one data cell that
        ''' does not format as NULL, and an update command is only built along with it.
        ''' </summary>
        Friend Shared Sub BuildMergeQueries(ByVal tableData(,) As Object, ByVal tableRow As Integer, ByVal inverseArray As Boolean, ByVal culture As Globalization.CultureInfo, ByVal fields As IEnumerable(Of DbQueryBuilderField), ByVal insertCommandFormat As String, ByVal updateCommandFormat As String, ByRef insertCommand As String, ByRef updateCommand As String)
            Dim sbS As New StringBuilder
            Dim sbSet As New StringBuilder
            Dim sbUpdateWhere As New StringBuilder
            Dim sbInsertFields As New StringBuilder
            Dim sbInsertValues As New StringBuilder
            Dim sbInsertWhere As New StringBuilder
            Dim tableKey As String = Nothing
            Dim insert As Boolean = False
            Dim updateWhereIdentity As Boolean = False

            Dim cellData As Object
            Dim value As String
            ' Whether the template has the outer SELECT is read back from its text; the index is
            ' above zero because the text starts with INSERT INTO.
            Dim generateSource As Boolean = (insertCommandFormat.IndexOf(" SELECT {2} FROM (", StringComparison.Ordinal) > 0)

            For Each field As DbQueryBuilderField In fields
                If field.IsSkipField Then Continue For
                Dim isLongText As Boolean = False
                ' Row-number fields give tableRow - 1, so row 5 is written as 4; other fields
                ' without a data column use the value set up by InitializeFields.
                If field.TableColumn < 0 Then
                    If field.TableColumn = -2 Then
                        value = DbSqlValueHelper.FormatSqlValue(tableRow - 1, field.DataTypeProperties, True)
                    Else
                        value = field.CommonSQLValue
                    End If
                Else
                    If inverseArray Then
                        cellData = tableData(field.TableColumn, tableRow)
                    Else
                        cellData = tableData(tableRow, field.TableColumn)
                    End If
                    ' Long text is selected as NULL, as the template lists every column, and is
                    ' not updated.
                    isLongText = IsLongTextValue(cellData)
                    If isLongText Then cellData = Nothing
                    ' An empty key cell that needs a GUID gets a fresh one per row, so rows
                    ' inserted this way get distinct keys.
                    If cellData Is Nothing AndAlso field.IsInsertGuid Then
                        cellData = Guid.NewGuid
                    End If
                    value = DbSqlValueHelper.FormatSqlValue(cellData, field.DataTypeProperties, field.IsNullable, culture)
                    ' Only values read from data cells set insert, so a row whose cells are all
                    ' empty yields no statements even when fixed values exist.
                    If Not String.Equals(value, "NULL", StringComparison.Ordinal) Then
                        insert = True
                    End If
                End If
                Dim isNull As Boolean = String.Equals(value, "NULL", StringComparison.Ordinal)
                If field.IsRequired AndAlso isNull Then Return
                ' Without the outer SELECT every insert column is listed. With it, NULLs of
                ' non-nullable columns and long text are dropped so their defaults apply.
                If field.IsInsertField AndAlso (Not generateSource OrElse Not isNull OrElse field.IsNullable AndAlso Not isLongText) Then
                    If sbInsertFields.Length > 0 Then sbInsertFields.Append(", ")
                    sbInsertFields.Append(field.SqlName)
                    If sbInsertValues.Length > 0 Then sbInsertValues.Append(", ")
                    sbInsertValues.AppendFormat("s.{0}", field.SqlName)
                End If
                ' {0} lists every insert or key column as literal AS name, matching the s.name
                ' list in the template; id 7 and an empty nullable name give SELECT 7 AS id, NULL
                ' AS name.
                If field.IsInsertField OrElse field.IsWhereField Then
                    If sbS.Length = 0 Then
                        sbS.Append("SELECT ")
                    Else
                        sbS.Append(", ")
                    End If
                    If field.ValueFormat Is Nothing Then
                        sbS.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{1} AS {0}", {field.SqlName, value})
                    Else
                        sbS.AppendFormat(Globalization.CultureInfo.InvariantCulture, field.ValueFormat, field.SqlName, value)
                    End If
                End If
                If field.IsWhereField Then
                    If sbUpdateWhere.Length > 0 Then sbUpdateWhere.Append(" AND ")
                    ' A NULL key value is matched with IS NULL on both sides, since equality with
                    ' NULL never holds.
                    If isNull Then
                        sbUpdateWhere.AppendFormat("t.{0} IS NULL AND s.{0} IS NULL", field.SqlName)
                        ' No target row holds a NULL identity, so it serves as the key as well.
                        If tableKey Is Nothing AndAlso field.IsIdentity Then tableKey = field.SqlName
                    Else
                        sbUpdateWhere.AppendFormat("t.{0} = s.{0}", field.SqlName)
                        ' The anti-join key is the first key with a non-NULL value or a NULL
                        ' identity, so t.{4} IS NULL tests a column the join actually compared.
                        If tableKey Is Nothing Then tableKey = field.SqlName
                    End If
                End If
                ' The SET list takes the source literals; long-text columns are left unchanged,
                ' and NULL is only assigned to nullable columns.
                If field.IsUpdateField AndAlso Not isLongText Then
                    If field.IsNullable OrElse Not isNull Then
                        If sbSet.Length > 0 Then sbSet.Append(", ")
                        sbSet.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0} = {1}", field.SqlName, value)
                    End If
                End If
                If field.IsWhereField Then
                    ' A NULL in a non-nullable key only suppresses the UPDATE for an identity; for
                    ' any other key the method returns before assigning its outputs.
                    If Not field.IsNullable AndAlso isNull Then
                        If field.IsIdentity Then
                            updateWhereIdentity = True
                        Else
                            Return
                        End If
                    End If
                    ' This builds the UPDATE's WHERE condition; it uses bare column names because
                    ' the UPDATE template has no t or s alias.
                    If sbInsertWhere.Length > 0 Then sbInsertWhere.Append(" AND ")
                    If isNull Then
                        sbInsertWhere.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0} IS NULL", field.SqlName)
                    Else
                        sbInsertWhere.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0} = {1}", field.SqlName, value)
                    End If
                End If
            Next

            insertCommand = Nothing
            updateCommand = Nothing
            If insert Then
                ' Arguments follow the template's placeholders: {0} row SELECT, {1} insert
                ' columns, {2} outer select list, {3} join condition, {4} anti-join key;
                ' String.Format ignores those the template does not contain.
                insertCommand = String.Format(Globalization.CultureInfo.InvariantCulture, insertCommandFormat, sbS.ToString(), sbInsertFields.ToString(), sbInsertValues.ToString(), sbUpdateWhere.ToString(), tableKey)
                ' A row whose update columns are all NULL and not nullable has nothing to set.
                If Not String.IsNullOrEmpty(updateCommandFormat) AndAlso Not updateWhereIdentity AndAlso sbSet.Length > 0 Then
                    updateCommand = String.Format(Globalization.CultureInfo.InvariantCulture, updateCommandFormat, sbSet.ToString(), sbInsertWhere.ToString())
                End If
            End If
        End Sub

        ''' <summary>
        ''' Builds a plain INSERT for one row from a caller template whose {0} is queryObject, {1}
        ''' the column list and {2} the value list. A column is written when its literal is not
        ''' NULL, or when insertNulls is set and the column is nullable; long-text cells are left
        ''' out. Returns Nothing when no column qualifies.
        ''' </summary>
        Friend Shared Function BuildInsertQuery(ByVal tableData(,) As Object, ByVal tableRow As Integer, ByVal inverseArray As Boolean, ByVal culture As Globalization.CultureInfo, ByVal queryObject As String, ByVal fields As IEnumerable(Of DbQueryBuilderField), ByVal insertCommandFormat As String, ByVal insertNulls As Boolean) As String
            If tableData Is Nothing Then Throw New ArgumentNullException(NameOf(tableData))
            Dim sbFields As New StringBuilder
            Dim sbValues As New StringBuilder
            Dim cellData As Object
            Dim value As String

            For Each field As DbQueryBuilderField In fields
                If Not field.IsInsertField Then Continue For
                If field.TableColumn < 0 Then
                    If field.TableColumn = -2 Then
                        value = DbSqlValueHelper.FormatSqlValue(tableRow - 1, field.DataTypeProperties, True)
                    Else
                        value = field.CommonSQLValue
                    End If
                Else
                    If inverseArray Then
                        cellData = tableData(field.TableColumn, tableRow)
                    Else
                        cellData = tableData(tableRow, field.TableColumn)
                    End If
                    If IsLongTextValue(cellData) Then
                        ' Ignore long text
                        Continue For
                    End If
                    If cellData Is Nothing AndAlso field.IsInsertGuid Then
                        cellData = Guid.NewGuid
                    End If
                    value = DbSqlValueHelper.FormatSqlValue(cellData, field.DataTypeProperties, field.IsNullable, culture)
                End If
                ' With insertNulls False, cells 7 and empty for id and a nullable name give the
                ' column list id and the value list 7.
                If Not String.Equals(value, "NULL", StringComparison.Ordinal) OrElse (insertNulls AndAlso field.IsNullable) Then
                    If sbFields.Length > 0 Then
                        sbFields.Append(", ")
                        sbValues.Append(", ")
                    End If
                    sbFields.Append(field.SqlName)
                    sbValues.Append(value)
                End If
            Next
            If sbFields.Length = 0 Then Return Nothing
            Return String.Format(Globalization.CultureInfo.InvariantCulture, insertCommandFormat, queryObject, sbFields.ToString(), sbValues.ToString())
        End Function

        ''' <summary>
        ''' Builds an UPDATE for one row by comparing each update column's new literal with its
        ''' loaded one, using a caller template with {0} queryObject, {1} the SET list and {2} the
        ''' WHERE condition. loadedData Nothing means the row was not loaded, so key values come
        ''' from tableData. loadedData is always indexed row first, whatever inverseArray says.
        ''' Returns Nothing when nothing changed or there is no key, and switches to
        ''' BuildInsertQuery for a loaded primary key that is NULL.
        ''' </summary>
        Friend Shared Function BuildUpdateQuery(ByVal tableData(,) As Object, ByVal tableRow As Integer, ByVal loadedData(,) As Object, ByVal loadedRow As Integer, ByVal inverseArray As Boolean, ByVal culture As Globalization.CultureInfo, ByVal queryObject As String, ByVal fields As IEnumerable(Of DbQueryBuilderField), ByVal insertCommandFormat As String, ByVal updateCommandFormat As String, ByVal insertNulls As Boolean) As String
            Dim sbSet As New StringBuilder
            Dim sbWhere As New StringBuilder
            Dim newValue As String
            Dim oldValue As String
            Dim cellData As Object
            Dim update As Boolean
            Dim isInsert As Boolean = (loadedData Is Nothing)
            For Each field As DbQueryBuilderField In fields
                If Not field.IsUpdateField AndAlso Not field.IsWhereField Then Continue For
                If field.TableColumn >= 0 Then
                    If inverseArray Then
                        cellData = tableData(field.TableColumn, tableRow)
                    Else
                        cellData = tableData(tableRow, field.TableColumn)
                    End If
                    newValue = DbSqlValueHelper.FormatSqlValue(cellData, field.DataTypeProperties, field.IsNullable, culture)
                Else
                    ' Fields without a data column, row-number fields included, use CommonSQLValue
                    ' here.
                    cellData = Nothing
                    newValue = field.CommonSQLValue
                End If
                ' A loaded index below 1 counts as not loaded and gives NULL as the old value.
                If loadedData Is Nothing OrElse field.LoadedColumn < 1 Then
                    oldValue = "NULL"
                Else
                    oldValue = DbSqlValueHelper.FormatSqlValue(loadedData(loadedRow, field.LoadedColumn), field.DataTypeProperties, field.IsNullable, culture)
                End If

                ' LoadedColumn 0 leaves no old value to compare, so the column is written unless
                ' its cell is long text; otherwise it is written only when the literals differ,
                ' e.g. old 'abc' and new 'abd'.
                If Not field.IsUpdateField Then
                    update = False
                ElseIf field.LoadedColumn = 0 Then
                    update = Not IsLongTextValue(cellData)
                ElseIf newValue = oldValue Then
                    update = False
                Else
                    update = True
                End If
                ' A non-nullable column is never set to NULL.
                If update AndAlso Not field.IsNullable AndAlso String.Equals(newValue, "NULL", StringComparison.OrdinalIgnoreCase) Then
                    update = False
                End If

                If update Then
                    If sbSet.Length > 0 Then sbSet.Append(", ")
                    sbSet.Append(field.SqlName)
                    sbSet.Append(" = ")
                    sbSet.Append(newValue)
                End If
                If field.IsWhereField Then
                    If sbWhere.Length > 0 Then sbWhere.Append(" AND ")
                    sbWhere.Append(field.SqlName)
                    sbWhere.Append(" = ")
                    ' A loaded row is matched on its loaded key values, so an edited key column
                    ' still finds the original row; with no loaded data the new value is used.
                    If isInsert Then
                        sbWhere.Append(newValue)
                    Else
                        sbWhere.Append(oldValue)
                        If field.IsPrimaryKey AndAlso String.Equals(oldValue, "NULL", StringComparison.OrdinalIgnoreCase) Then
                            ' Cannot insert row into table that has only primary keys
                            Return BuildInsertQuery(tableData, tableRow, inverseArray, culture, queryObject, fields, insertCommandFormat, insertNulls)
                        End If
                    End If
                End If
            Next
            ' Both a change and a key are needed; key = NULL then becomes key IS NULL so a NULL
            ' key can match, e.g. code = NULL turns into code IS NULL.
            If sbSet.Length > 0 AndAlso sbWhere.Length > 0 Then
                sbWhere.Replace("= NULL", "IS NULL")
                Return String.Format(Globalization.CultureInfo.InvariantCulture, updateCommandFormat, queryObject, sbSet.ToString(), sbWhere.ToString())
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Builds a DELETE from a caller template with {0} queryObject and {1} the key condition,
        ''' taking key values from loadedData. With useTableColumns the array is read through
        ''' TableColumn and follows inverseArray; otherwise it is read through LoadedColumn, row
        ''' first. With no key fields the condition text is empty.
        ''' </summary>
        Friend Shared Function BuildDeleteQuery(ByVal loadedData(,) As Object, ByVal loadedRow As Integer, ByVal useTableColumns As Boolean, ByVal inverseArray As Boolean, ByVal culture As Globalization.CultureInfo, ByVal queryObject As String, ByVal fields As IEnumerable(Of DbQueryBuilderField), ByVal deleteCommandFormat As String) As String
            If loadedData Is Nothing Then Throw New ArgumentNullException(NameOf(loadedData))
            Dim sbWhere As New StringBuilder
            For Each field As DbQueryBuilderField In fields
                If field.IsWhereField Then
                    If sbWhere.Length > 0 Then sbWhere.Append(" AND ")
                    sbWhere.Append(field.SqlName)
                    sbWhere.Append(" = ")
                    If useTableColumns AndAlso field.TableColumn < 0 Then
                        ' A key with no data column takes its given value, as in BuildUpdateQuery.
                        sbWhere.Append(field.CommonSQLValue)
                    ElseIf useTableColumns Then
                        If inverseArray Then
                            sbWhere.Append(DbSqlValueHelper.FormatSqlValue(loadedData(field.TableColumn, loadedRow), field.DataTypeProperties, field.IsNullable, culture))
                        Else
                            sbWhere.Append(DbSqlValueHelper.FormatSqlValue(loadedData(loadedRow, field.TableColumn), field.DataTypeProperties, field.IsNullable, culture))
                        End If
                    Else
                        sbWhere.Append(DbSqlValueHelper.FormatSqlValue(loadedData(loadedRow, field.LoadedColumn), field.DataTypeProperties, field.IsNullable, culture))
                    End If
                End If
            Next
            sbWhere.Replace("= NULL", "IS NULL")

            Return String.Format(Globalization.CultureInfo.InvariantCulture, deleteCommandFormat, queryObject, sbWhere.ToString())
        End Function

    End Class

End Namespace
