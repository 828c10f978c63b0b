' Turns a compact field-list code and a set of column descriptors into the pieces of a SQL SELECT:
' the column list, the WHERE conditions and the ORDER BY clause. The DbQueryFields constructor
' indexes the descriptors by name and parses the code into three lists. It then adjusts the sort
' order for validation lists. SelectFieldClause, WhereClause and OrderByClause read those lists
' later, and OrderByClause may add default sort columns the first time it runs.
' BuilderParameterNames holds fixed parameter keys and edit-action values used alongside the
' builder.
Imports Galtario.Data.DbCore

Namespace QueryBuilders

    ''' <summary>
    ''' Per-column flags on top of the base parameter that say which statement kinds use the column
    ''' and what constraints it carries; the class only stores them.
    ''' </summary>
    Friend Class DbQueryBuilderField
        Inherits DbQueryBuilderParameter
        Friend IsInsertField As Boolean
        Friend IsUpdateField As Boolean
        Friend IsWhereField As Boolean
        Friend IsInsertGuid As Boolean
        Friend IsNullable As Boolean
        Friend IsPrimaryKey As Boolean
        Friend IsIdentity As Boolean
        Friend IsRequired As Boolean
        Friend IsSkipField As Boolean
        Friend ColumnDefault As String

        Friend Sub New(ByVal server As DbServer, ByVal name As String)
            MyBase.New(server, name)
        End Sub

    End Class

    ''' <summary>
    ''' Holds the parsed field lists for one query object and renders them as SQL fragments; the
    ''' lists are filled by the constructor and read by the clause methods.
    ''' </summary>
    Friend Class DbQueryFields

        ''' <summary>
        ''' Shared across all instances; when set, a SQL Server query with no explicit sort is
        ''' ordered by its HIERARCHYID columns.
        ''' </summary>
        Friend Shared Property SortSqlServerHierarchyIdByDefault As Boolean
        Private ReadOnly Server As DbServer
        Friend Property QueryObject As String
        Friend ReadOnly Property Fields As IEnumerable(Of IDbQueryBuilderField)
        ''' <summary>
        ''' Case-insensitive, so lookups from the parsed code match descriptors whatever the casing;
        ''' a later descriptor with the same name replaces an earlier one.
        ''' </summary>
        Friend ReadOnly Property FieldsByName As New Dictionary(Of String, IDbQueryBuilderField)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Entries are kept as written in the code, including any alias, and are parsed again when
        ''' each clause is built.
        ''' </summary>
        Friend ReadOnly Property SelectFields As New List(Of String)
        Friend ReadOnly Property WhereFields As New List(Of String)
        Friend ReadOnly Property OrderByFields As New List(Of String)
        Friend ReadOnly Property IsValidationList As Boolean
        Friend ReadOnly Property HasPrimaryKey As Boolean
        Friend ReadOnly Property HasIdentity As Boolean
        Friend Property AliasRequired As Boolean
        Friend Property TableAlias As String
        ''' <summary>
        ''' True when the code is "*", which stops SelectFieldClause from collapsing the full column
        ''' list to "*".
        ''' </summary>
        Friend Property ListFields As Boolean

        ''' <summary>
        ''' The four constructors all end in the last one; the overloads without a schema pass
        ''' Nothing as name, and the short forms pass isValidationList as False.
        ''' </summary>
        Public Sub New(provider As DbProvider, queryObject As String, fields As IEnumerable(Of IDbQueryBuilderField), code As String)
            Me.New(provider, queryObject, Nothing, fields, code, False)
        End Sub
        Public Sub New(provider As DbProvider, schema As String, name As String, fields As IEnumerable(Of IDbQueryBuilderField), code As String)
            Me.New(provider, schema, name, fields, code, False)
        End Sub
        Public Sub New(provider As DbProvider, queryObject As String, fields As IEnumerable(Of IDbQueryBuilderField), code As String, isValidationList As Boolean)
            Me.New(provider, queryObject, Nothing, fields, code, isValidationList)
        End Sub
        Public Sub New(provider As DbProvider, schema As String, name As String, fields As IEnumerable(Of IDbQueryBuilderField), code As String, isValidationList As Boolean)
            Server = provider.Server
            Me.Fields = fields
            ' With no name, the first argument alone is made canonical as a whole object name;
            ' otherwise schema and name are combined.
            QueryObject = If(String.IsNullOrEmpty(name), Server.GetCanonicObject(schema), Server.GetCanonicObject(schema, name))
            Me.IsValidationList = isValidationList
            ' Computes HasPrimaryKey and HasIdentity through their backing fields, because the
            ' properties are read-only.
            For Each field In fields
                FieldsByName(field.Name) = field
                If field.IsPrimaryKey Then
                    _HasPrimaryKey = True
                End If
                If field.IsIdentity Then
                    _HasIdentity = True
                End If
            Next

            If code = "*" Then
                ListFields = True
            Else
                ParseCode(Server, code)
            End If
            ' Must run after ParseCode, because it decides from the parsed Select and OrderBy
            ' lists whether to add a sort.
            FixValidationListOrderBy()
        End Sub

        Private Sub ParseCode(server As DbServer, code As String)
            If Not String.IsNullOrEmpty(code) Then
                Dim allFields = SqlHelper.FieldListParser.GetFields(code)
                If allFields IsNot Nothing Then
                    Dim sortFields As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each field In allFields
                        Dim prefix As Char = field(0)
                        If "+-@".IndexOf(prefix) >= 0 Then
                            ' A lone "+", "-" or "@" names nothing and is dropped.
                            If field.Length = 1 Then Continue For
                            field = field.Substring(1)
                        End If
                        Select Case prefix
                            Case "+"c, "-"c
                                Dim fieldName As String = Nothing
                                Dim fieldAlias As String = Nothing
                                ' Only the column name is used for sorting, so "+code AS c" sorts
                                ' on code.
                                SqlHelper.FieldListParser.ParseField(field, fieldName, fieldAlias)
                                Dim dbObject As String = server.GetCanonicColumnName(fieldName)
                                ' Sort columns are de-duplicated on their canonical name, ignoring
                                ' case, so "+code,-CODE" keeps only the ascending entry, while
                                ' both still reach SelectFields.
                                If Not sortFields.Contains(dbObject) Then
                                    sortFields.Add(dbObject)
                                    OrderByFields.Add(dbObject & If(prefix = "-"c, " DESC", Nothing))
                                End If
                            Case "@"c
                                WhereFields.Add(field)
                                ' Skips the SelectFields.Add below, so WHERE-only fields are not
                                ' selected.
                                Continue For
                        End Select
                        SelectFields.Add(field)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' For validation lists, guarantees a sort: the third selected column is placed first, or,
        ''' with no explicit sort, the selected columns are used in reverse order.
        ''' </summary>
        Private Sub FixValidationListOrderBy()
            If Me.IsValidationList Then
                If SelectFields.Count > 0 Then
                    If OrderByFields.Count = 0 Then
                        ' Appending from the last entry backwards reverses the list; "id, code,
                        ' name" gives ORDER BY name, code, id.
                        For i = SelectFields.Count - 1 To 0 Step -1
                            Dim fieldName As String = Nothing
                            Dim fieldAlias As String = Nothing
                            SqlHelper.FieldListParser.ParseField(SelectFields(i), fieldName, fieldAlias)
                            Dim field = DbServer.GetCanonicColumnName(fieldName, Server.ColumnNameFormat)
                            OrderByFields.Add(field)
                        Next
                    ElseIf SelectFields.Count >= 3 Then
                        Dim fieldName As String = Nothing
                        Dim fieldAlias As String = Nothing
                        SqlHelper.FieldListParser.ParseField(SelectFields(2), fieldName, fieldAlias)
                        Dim field = DbServer.GetCanonicColumnName(fieldName, Server.ColumnNameFormat)
                        ' The first sort key already matches when it equals the raw or canonical
                        ' name, or starts with it followed by a space, as in "name DESC"; in that
                        ' case nothing is changed.
                        If Not OrderByFields(0).StartsWith(fieldName, StringComparison.InvariantCultureIgnoreCase) OrElse (OrderByFields(0).Length <> fieldName.Length AndAlso OrderByFields(0)(fieldName.Length) <> " "c) Then
                            If Not OrderByFields(0).StartsWith(field, StringComparison.InvariantCultureIgnoreCase) OrElse (OrderByFields(0).Length <> field.Length AndAlso OrderByFields(0)(field.Length) <> " "c) Then
                                OrderByFields.Insert(0, field)
                                ' The scan runs from the end and stops at its first match, so at
                                ' most one older entry for the same column is removed, and index
                                ' 0, the new entry, is never checked.
                                For i = OrderByFields.Count - 1 To 1 Step -1
                                    If OrderByFields(i).StartsWith(fieldName, StringComparison.InvariantCultureIgnoreCase) AndAlso (OrderByFields(i).Length = fieldName.Length OrElse OrderByFields(i)(fieldName.Length) = " "c) Then
                                        OrderByFields.RemoveAt(i)
                                        Exit For
                                    End If
                                    If OrderByFields(i).StartsWith(field, StringComparison.InvariantCultureIgnoreCase) AndAlso (OrderByFields(i).Length = field.Length OrElse OrderByFields(i)(field.Length) = " "c) Then
                                        OrderByFields.RemoveAt(i)
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                ElseIf WhereFields.Count = 0 Then
                    For Each field In Fields
                        If Not field.SkipSelect Then
                            SelectFields.Add(field.Name)
                            If SelectFields.Count = 3 Then Exit For
                        End If
                    Next
                    For Each field In SelectFields
                        Dim f = DbServer.GetCanonicColumnName(field, Server.ColumnNameFormat)
                        ' Inserting each at the front reverses them; selected a, b, c gives ORDER
                        ' BY c, b, a.
                        OrderByFields.Insert(0, f)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' A known descriptor is formatted by its data type, and the alias, if any, is made
        ''' canonical through the server.
        ''' </summary>
        Private Function GetOutputField(ByVal field As IDbQueryBuilderField, ByVal fieldAlias As String) As String
            Return field.DataTypeProperties.FormatSelectField(field.Name) & If(String.IsNullOrEmpty(fieldAlias), Nothing, " AS " & Server.GetCanonicColumnName(fieldAlias))
        End Function
        Friend Function GetOutputField(ByVal fieldName As String, ByVal fieldAlias As String) As String
            Return GetOutputField(fieldName, fieldAlias, Server.ColumnNameFormat)
        End Function
        ''' <summary>
        ''' Shared form for callers without an instance; both the name and the alias go through the
        ''' given column name format.
        ''' </summary>
        Friend Shared Function GetOutputField(ByVal fieldName As String, ByVal fieldAlias As String, ByVal columnNameFormat As String) As String
            Return DbServer.GetCanonicColumnName(fieldName, columnNameFormat) & If(String.IsNullOrEmpty(fieldAlias), Nothing, " AS " & DbServer.GetCanonicColumnName(fieldAlias, columnNameFormat))
        End Function

        ''' <summary>
        ''' With an explicit list, each entry is rendered by its kind: a known column is formatted
        ''' by its data type, a name with "(" after the first character is copied as written, alias
        ''' included, and any other name is made canonical.
        ''' </summary>
        Friend Function SelectFieldClause() As String
            Dim sb As New Text.StringBuilder
            Dim field As String
            If SelectFields.Count > 0 Then
                Dim fieldInfo As IDbQueryBuilderField = Nothing
                For Each fd In SelectFields
                    Dim fieldName As String = Nothing
                    Dim fieldAlias As String = Nothing
                    SqlHelper.FieldListParser.ParseField(fd, fieldName, fieldAlias)
                    If FieldsByName.TryGetValue(fieldName, fieldInfo) Then
                        field = GetOutputField(fieldInfo, fieldAlias)
                    ElseIf fieldName.IndexOf("("c) > 0 Then
                        field = fd
                    Else
                        field = GetOutputField(fieldName, fieldAlias)
                    End If
                    If sb.Length > 0 Then sb.Append(", ")
                    sb.Append(field)
                Next
            Else
                ' Starts by assuming "*" can stand for every column, unless "*" was requested as
                ' an explicit list.
                Dim star = Not ListFields
                Dim isAliasRequired As Boolean
                For Each fieldInfo In Fields
                    ' Any column that is skipped, renders as empty, or reports isAliasRequired
                    ' must be listed by name, so "*" is no longer possible.
                    If fieldInfo.SkipSelect Then
                        star = False
                    Else
                        field = fieldInfo.DataTypeProperties.FormatSelectField(fieldInfo.Name, isAliasRequired)
                        If String.IsNullOrEmpty(field) Then
                            star = False
                        Else
                            If isAliasRequired Then
                                star = False
                                If fieldInfo.DataTypeProperties.AliasRequired Then
                                    Me.AliasRequired = True
                                    ' Assigns a default alias "t" only when none is set, and
                                    ' records through AliasRequired that the FROM clause needs it.
                                    If String.IsNullOrEmpty(TableAlias) Then TableAlias = "t"
                                    field = TableAlias & "." & field
                                End If
                            End If
                            If sb.Length > 0 Then sb.Append(", ")
                            sb.Append(field)
                        End If
                    End If
                Next
                ' Also returns "*" when every column was skipped, so the clause is never empty.
                If star OrElse sb.Length = 0 Then
                    Return "*"
                End If
            End If
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Returns a string that starts with " WHERE ", an empty string when nothing qualifies, or
        ''' Nothing when values is missing or there are no "@" fields and useValueFields is False.
        ''' </summary>
        Friend Function WhereClause(values As IDictionary(Of String, Object), useValueFields As Boolean, skipNulls As Boolean) As String
            If _WhereFields.Count = 0 AndAlso Not useValueFields OrElse values Is Nothing Then
                Return Nothing
            Else
                Dim sb As New Text.StringBuilder
                Dim value As Object = Nothing
                ' "@" fields take priority; useValueFields is used only when the code named no
                ' WHERE fields.
                If _WhereFields.Count > 0 Then
                    For Each field In _WhereFields
                        Dim fieldName As String = Nothing
                        Dim fieldAlias As String = Nothing
                        SqlHelper.FieldListParser.ParseField(field, fieldName, fieldAlias)
                        Dim fieldInfo As IDbQueryBuilderField = Nothing
                        ' Names without a descriptor are ignored; a name with no supplied value
                        ' becomes Nothing and so renders IS NULL, unless skipNulls drops it.
                        If FieldsByName.TryGetValue(fieldName, fieldInfo) Then
                            If Not values.TryGetValue(fieldName, value) Then value = Nothing
                            If value IsNot Nothing OrElse Not skipNulls Then
                                AddWhereValue(sb, fieldInfo, value)
                            End If
                        End If
                    Next
                ElseIf useValueFields Then
                    For Each fieldInfo In Fields
                        ' Only keys in values take part; with skipNulls, both Nothing and an empty
                        ' string are left out.
                        If values.TryGetValue(fieldInfo.Name, value) AndAlso (Not skipNulls OrElse (value IsNot Nothing AndAlso (Not TypeOf value Is String OrElse Not String.IsNullOrEmpty(value.ToString)))) Then
                            AddWhereValue(sb, fieldInfo, value)
                        End If
                    Next
                End If
                Return sb.ToString
            End If
        End Function

        ''' <summary>
        ''' Appends one condition, joined to the previous ones with AND; a value of Nothing, or one
        ''' that formats to the text "NULL", renders as IS NULL instead of "= NULL".
        ''' </summary>
        Private Sub AddWhereValue(sb As System.Text.StringBuilder, ByVal field As IDbQueryBuilderField, ByVal value As Object)
            sb.Append(If(sb.Length = 0, " WHERE ", " AND "))
            sb.Append(Server.GetCanonicColumnName(field.Name))
            If value Is Nothing Then
                sb.Append(" IS NULL")
            Else
                ' A DbExpression carries its own operator. Unary renders "col op v1", and Binary
                ' renders "col op v1 AND v2", with both values formatted using the field's type.
                If TypeOf value Is DbExpression Then
                    Dim exp As DbExpression = DirectCast(value, DbExpression)
                    Select Case exp.Kind
                        Case DbExpressionType.IsNull
                            sb.Append(" IS NULL")
                        Case DbExpressionType.IsNotNull
                            sb.Append(" IS NOT NULL")
                        Case DbExpressionType.Unary
                            sb.Append(" "c)
                            sb.Append(exp.Operation)
                            sb.Append(" "c)
                            sb.Append(DbSqlValueHelper.FormatSqlValue(exp.Value1, field.DataTypeProperties, True))
                        Case DbExpressionType.Binary
                            sb.Append(" "c)
                            sb.Append(exp.Operation)
                            sb.Append(" "c)
                            sb.Append(DbSqlValueHelper.FormatSqlValue(exp.Value1, field.DataTypeProperties, True))
                            sb.Append(" AND ")
                            sb.Append(DbSqlValueHelper.FormatSqlValue(exp.Value2, field.DataTypeProperties, True))
                        Case DbExpressionType.Array
                            sb.Append(" IN (")
                            ' Nothing items are dropped from the IN list; {1, Nothing, 3} yields
                            ' IN (1,3), and an empty or all-Nothing list yields IN (NULL).
                            For Each val As Object In exp.Values
                                If val IsNot Nothing Then
                                    sb.Append(DbSqlValueHelper.FormatSqlValue(val, field.DataTypeProperties, field.IsNullable))
                                    sb.Append(","c)
                                End If
                            Next
                            ' A trailing comma means at least one item was written; it is removed
                            ' before the list is closed.
                            If sb(sb.Length - 1) = ","c Then
                                sb.Remove(sb.Length - 1, 1)
                            Else
                                sb.Append("NULL")
                            End If
                            sb.Append(")"c)
                    End Select
                Else
                    Dim strValue As String = DbSqlValueHelper.FormatSqlValue(value, field.DataTypeProperties, field.IsNullable)
                    If strValue = "NULL" Then
                        sb.Append(" IS NULL")
                    Else
                        sb.Append(" = ")
                        sb.Append(strValue)
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns " ORDER BY " followed by the sort keys, or Nothing when there are none.
        ''' </summary>
        Friend Function OrderByClause() As String
            ' Default HIERARCHYID sorting applies only on SQL Server. It is added to the stored
            ' list, so later calls reuse it instead of computing it again.
            If _OrderByFields.Count = 0 AndAlso Server.ServerType = DbServerType.SqlServer Then
                If Not SortSqlServerHierarchyIdByDefault Then
                    Return Nothing
                Else
                    For Each field In Fields
                        If String.Equals(field.DataType, "HIERARCHYID", StringComparison.OrdinalIgnoreCase) Then
                            ' With an explicit select list, a HIERARCHYID column is sorted only if
                            ' an entry equals its name exactly, ignoring case; an aliased entry
                            ' such as "node AS n" does not match.
                            If SelectFields.Count > 0 Then
                                For Each selectField In SelectFields
                                    If String.Equals(selectField, field.Name, StringComparison.OrdinalIgnoreCase) Then
                                        _OrderByFields.Add(Server.GetCanonicColumnName(field.Name))
                                        Exit For
                                    End If
                                Next
                            Else
                                _OrderByFields.Add(Server.GetCanonicColumnName(field.Name))
                            End If
                        End If
                    Next
                End If
            End If
            If _OrderByFields.Count = 0 Then
                Return Nothing
            Else
                Dim sb As New Text.StringBuilder
                For Each fd In _OrderByFields
                    sb.Append(If(sb.Length = 0, " ORDER BY ", ", ") & fd)
                Next
                Return sb.ToString
            End If
        End Function


    End Class

    ''' <summary>
    ''' Key strings and edit-action values under the "savetodb::" prefix; the private constructor
    ''' keeps the class from being created.
    ''' </summary>
    Friend NotInheritable Class BuilderParameterNames

        Friend Const TableName As String = "savetodb::table_name"
        Friend Const EditAction As String = "savetodb::edit_action"
        Friend Const EditAction_Insert As String = "insert"
        Friend Const EditAction_Update As String = "update"
        Friend Const EditAction_Delete As String = "delete"
        Friend Const EditAction_Merge As String = "merge"

        Private Sub New()
        End Sub

    End Class

End Namespace
