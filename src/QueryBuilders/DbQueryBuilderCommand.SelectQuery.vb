' Builds SELECT statement text from a DbProvider or DbServer and a set of query-builder field
' descriptions. The SelectQuery overloads all funnel into the schema/name overload. That overload
' lets DbQueryFields produce the select list, alias, WHERE and ORDER BY pieces, then fills one of
' the server's select format strings with them. SelectValuesQuery builds a value-list query; when
' no select list is given, FindValueSelectColumns picks a value column and a display column, and
' DISTINCT is dropped once a key column makes rows unique. SelectFieldValues and SelectFieldQuery
' build single-column queries, the latter matching key columns against code parameters.
Imports System.Globalization
Imports System.Text
Imports Galtario.Data.DbCore

Namespace QueryBuilders

   Friend NotInheritable Class DbQueryBuilderCommandSelect

      Private Sub New()
      End Sub

#Region "Select values"

      Public Shared Function SelectQuery(ByVal provider As DbProvider, ByVal queryObject As String,
                                         ByVal fields As IEnumerable(Of IDbQueryBuilderField),
                                         ByVal values As IDictionary(Of String, Object)) _
                                           As String

         ' The shorter overloads pass queryObject in the schema position and Nothing as name, with
         ' no explicit select list, no validation-list flag and limit -1, so SelectFormat rather
         ' than SelectTopFormat is used.
         Return SelectQuery(provider, queryObject, Nothing, fields, values, Nothing, False, -1)

      End Function

      Public Shared Function SelectQuery(ByVal provider As DbProvider, ByVal queryObject As String,
                                         ByVal fields As IEnumerable(Of IDbQueryBuilderField),
                                         ByVal values As IDictionary(Of String, Object),
                                         ByVal selectFields As String) _
                                           As String

         Return SelectQuery(provider, queryObject, Nothing, fields, values, selectFields, False, -1)

      End Function

      Public Shared Function SelectQuery(ByVal provider As DbProvider, ByVal queryObject As String,
                                         ByVal fields As IEnumerable(Of IDbQueryBuilderField),
                                         ByVal values As IDictionary(Of String, Object),
                                         ByVal selectFields As String,
                                         ByVal isValidationList As Boolean, ByVal limit As Integer) _
                                           As String

         If queryObject Is Nothing Then Throw New ArgumentNullException(NameOf(queryObject))

         Return SelectQuery(provider, queryObject, Nothing, fields, values, selectFields, isValidationList, limit)

      End Function

      Public Shared Function SelectQuery(ByVal provider As DbProvider, ByVal schema As String, ByVal name As String,
                                         ByVal fields As IEnumerable(Of IDbQueryBuilderField),
                                         ByVal values As IDictionary(Of String, Object),
                                         ByVal selectFields As String,
                                         ByVal isValidationList As Boolean, ByVal limit As Integer) _
                                           As String

         If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
         If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))

         ' DbQueryFields is built before formatting because every clause below is read from it,
         ' including the alias and the canonical query object.
         Dim dbfields As New DbQueryFields(provider, schema, name, fields, selectFields, isValidationList)

         ' Placeholders are {0} select list, {1} object plus optional alias, {2} WHERE, {3} ORDER
         ' BY and {4} limit; for example limit 10 picks SelectTopFormat with 10 as {4}, while 0 or
         ' -1 picks SelectFormat and any unused argument is ignored by String.Format.
         Return String.Format(CultureInfo.InvariantCulture,
                              If(limit > 0, provider.Server.SelectTopFormat, provider.Server.SelectFormat),
                              " " & dbfields.SelectFieldClause() & " ",
                              If(String.IsNullOrEmpty(dbfields.TableAlias),
                                 " " & dbfields.QueryObject,
                                 " " & dbfields.QueryObject & " " & dbfields.TableAlias),
                              dbfields.WhereClause(values, True, True),
                              dbfields.OrderByClause(),
                              limit)

      End Function

      ''' <summary>
      ''' Chooses a value column and a display column for a lookup list. For fields code:int,
      ''' title:nvarchar and flag:bit with a valueQueryField of type int and empty values, code
      ''' becomes the value by matching type and title becomes the name by containing "char". The
      ''' ByRef outputs are tested inside the loop, so callers pass them in as Nothing.
      ''' </summary>
      Private Shared Sub FindValueSelectColumns(ByVal fields As IEnumerable(Of IDbQueryBuilderField),
                                                ByVal values As IDictionary(Of String, Object),
                                                ByVal valueQueryField As IDbQueryBuilderField,
                                                ByRef valueColumn As IDbQueryBuilderField,
                                                ByRef nameColumn As IDbQueryBuilderField)

         Dim firstColumn As IDbQueryBuilderField = Nothing
         Dim secondColumn As IDbQueryBuilderField = Nothing
         Dim firstName As IDbQueryBuilderField = Nothing
         Dim secondName As IDbQueryBuilderField = Nothing

         For Each qfield As IDbQueryBuilderField In fields

            ' The first two fields seen, before any filtering, are kept as the last-resort pair
            ' used when no candidate survives the filters.
            If firstColumn Is Nothing Then
               firstColumn = qfield
            ElseIf secondColumn Is Nothing Then
               secondColumn = qfield
            End If

            ' A field whose name matches valueQueryField takes the value slot outright and is kept
            ' out of the candidate pair.
            If String.Equals(qfield.Name, valueQueryField.Name, StringComparison.OrdinalIgnoreCase) Then
               valueColumn = qfield
               Continue For
            End If

            ' Fields already supplied through values, context parameters and SkipSelect fields
            ' never become candidates.
            If values.ContainsKey(qfield.Name) OrElse
               qfield.IsContextParameter Then Continue For

            If qfield.SkipSelect Then Continue For

            ' Precedence within the chain: an "id" column fills an empty value slot, a "name"
            ' column always takes the name slot (the last one wins), a same-typed column fills an
            ' empty value slot, and a char-like type fills an empty name slot.
            If valueColumn Is Nothing AndAlso
               String.Equals(qfield.Name, "id", StringComparison.OrdinalIgnoreCase) Then
               valueColumn = qfield

            ElseIf String.Equals(qfield.Name, "name", StringComparison.OrdinalIgnoreCase) Then
               nameColumn = qfield

            ElseIf valueColumn Is Nothing AndAlso
               String.Equals(qfield.DataType, valueQueryField.DataType, StringComparison.OrdinalIgnoreCase) Then
               valueColumn = qfield

            ElseIf nameColumn Is Nothing AndAlso
                  Not String.IsNullOrEmpty(qfield.DataType) AndAlso
                  qfield.DataType.IndexOf("char", StringComparison.OrdinalIgnoreCase) >= 0 Then

               nameColumn = qfield
            End If

            ' firstName and secondName hold the first two fields that passed the filters, whether
            ' or not they matched a rule above.
            If firstName Is Nothing Then
               firstName = qfield
            ElseIf secondName Is Nothing Then
               secondName = qfield
            End If

         Next

         ' The fallback pairs whichever slot was found with the other of the first two candidates,
         ' so the same field is not returned twice.
         If valueColumn Is Nothing OrElse
            nameColumn Is Nothing Then

            If valueColumn IsNot Nothing Then
               nameColumn = If(valueColumn.Equals(firstName), secondName, firstName)

            ElseIf nameColumn IsNot Nothing Then
               If secondName IsNot Nothing Then
                  valueColumn = If(nameColumn.Equals(firstName), secondName, firstName)
               Else
                  ' With a name column but only one candidate, that column becomes the value and
                  ' no display column is returned.
                  valueColumn = nameColumn
                  nameColumn = Nothing
               End If

            Else
               If firstName IsNot Nothing Then
                  valueColumn = firstName
                  nameColumn = secondName

               Else
                  ' No candidates survived, so the first two fields overall are used; valueColumn
                  ' stays Nothing only when fields is empty.
                  valueColumn = firstColumn
                  nameColumn = secondColumn
               End If

            End If

         End If

      End Sub

      ''' <summary>
      ''' Builds a DISTINCT lookup query for valueQueryField, narrowed by values through the WHERE
      ''' clause.
      ''' </summary>
      Public Shared Function SelectValuesQuery(ByVal provider As DbProvider, ByVal queryObject As String,
                                               ByVal fields As IEnumerable(Of IDbQueryBuilderField),
                                               ByVal values As IDictionary(Of String, Object),
                                               ByVal valueQueryField As IDbQueryBuilderField,
                                               ByVal selectFields As String) _
                                                 As String

         If provider Is Nothing Then Throw New ArgumentNullException(NameOf(provider))
         If queryObject Is Nothing Then Throw New ArgumentNullException(NameOf(queryObject))

         If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))
         If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))

         If valueQueryField Is Nothing Then Throw New ArgumentNullException(NameOf(valueQueryField))

         Dim where As String
         Dim server As DbServer = provider.Server
         Dim dbfields As New DbQueryFields(provider, queryObject, fields, selectFields)
         Dim distinct As String = " DISTINCT"

         ' No explicit select list was given, so the value and display columns are chosen here.
         If dbfields.SelectFields.Count = 0 Then
            Dim primaryColumn As IDbQueryBuilderField = Nothing
            Dim nameColumn As IDbQueryBuilderField = Nothing

            FindValueSelectColumns(fields, values,
                                   valueQueryField, primaryColumn, nameColumn)

            ' Reached only for an empty field set; it falls back to SELECT *, keeping DISTINCT
            ' unless the field metadata reports a key.
            If primaryColumn Is Nothing Then
               If dbfields.HasPrimaryKey OrElse
                  dbfields.HasIdentity Then

                  distinct = Nothing
               End If

               where = String.Format(CultureInfo.InvariantCulture,
                                     "SELECT{0} * FROM {1}",
                                     distinct,
                                     server.GetCanonicObject(queryObject))

               Return where

            End If

            ' A key or unique value column already makes every row distinct, so DISTINCT is not
            ' emitted.
            If primaryColumn.IsPrimaryKey OrElse
               primaryColumn.IsPrimaryKey OrElse
               primaryColumn.IsUnique Then

               distinct = Nothing
            End If

            ' The select list becomes value then name, while ordering is by name first and then by
            ' value to break ties.
            dbfields.SelectFields.Add(primaryColumn.Name)
            If nameColumn IsNot Nothing Then
               dbfields.SelectFields.Add(nameColumn.Name)
               dbfields.OrderByFields.Add(server.GetCanonicColumnName(nameColumn.Name))
            End If
            dbfields.OrderByFields.Add(server.GetCanonicColumnName(primaryColumn.Name))

         ElseIf dbfields.HasPrimaryKey OrElse
                dbfields.HasIdentity Then

            ' With an explicit select list, DISTINCT is dropped as soon as any listed column,
            ' after its alias is stripped, is a primary key or identity.
            Dim field As IDbQueryBuilderField = Nothing

            For Each fieldName As String In dbfields.SelectFields

               Dim name As String = Nothing
               Dim alias_ As String = Nothing

               SqlHelper.FieldListParser.ParseField(fieldName, name, alias_)

               If dbfields.FieldsByName.TryGetValue(name, field) Then

                  If field.IsPrimaryKey OrElse
                     field.IsIdentity Then

                     distinct = Nothing
                     Exit For
                  End If

               End If

            Next

         End If

         ' distinct is either " DISTINCT" or Nothing, and both forms are followed by the space
         ' that separates SELECT from the column list.
         where = String.Format(CultureInfo.InvariantCulture,
                               "SELECT{0}FROM {1}{2}{3}",
                               String.Concat(distinct, " ",
                               dbfields.SelectFieldClause(), " "),
                               dbfields.QueryObject,
                               dbfields.WhereClause(values, True, True),
                               dbfields.OrderByClause())

         Return where

      End Function
#End Region

#Region "Select identity value (by PK or Identity)"

      ''' <summary>
      ''' Fills the server's SelectFieldValues format with the canonical object as {0}, the
      ''' canonical column as {1} and limit as {2}.
      ''' </summary>
      Public Shared Function SelectFieldValues(ByVal server As DbServer,
                                               ByVal queryObject As String, ByVal fieldName As String,
                                               ByVal limit As Integer) As String
         If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))

         fieldName = server.GetCanonicColumnName(fieldName)

         Dim sql As String = String.Format(CultureInfo.InvariantCulture,
                                           server.SelectFieldValues, server.GetCanonicObject(queryObject), fieldName, limit)
         Return sql

      End Function

      ''' <summary>
      ''' Builds a query for one column of the row matched by code parameters. The key is chosen as
      ''' all primary key fields, or else all identity fields, or else every non-computed field.
      ''' </summary>
      Public Shared Function SelectFieldQuery(ByVal server As DbServer,
                                              ByVal queryObject As String,
                                              ByVal fields As IEnumerable(Of IDbQueryBuilderField),
                                            ByVal selectField As IDbQueryBuilderField) As String

         If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
         If queryObject Is Nothing Then Throw New ArgumentNullException(NameOf(queryObject))

         If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))
         If selectField Is Nothing Then Throw New ArgumentNullException(NameOf(selectField))

         Dim primaryKey As New List(Of IDbQueryBuilderField)

         For Each qfield As IDbQueryBuilderField In fields
            If qfield.IsPrimaryKey Then
               primaryKey.Add(qfield)
            End If
         Next

         If primaryKey.Count = 0 Then

            For Each qfield As IDbQueryBuilderField In fields
               If qfield.IsIdentity Then
                  primaryKey.Add(qfield)
               End If
            Next

         End If

         If primaryKey.Count = 0 Then

            For Each qfield As IDbQueryBuilderField In fields
               If Not qfield.IsComputed Then
                  primaryKey.Add(qfield)
               End If
            Next

         End If

         Dim where As New StringBuilder()

         ' Each key column is compared with a parameter named after the field with its spaces
         ' removed, and the comparisons are joined with AND; for example "Order Id" is matched
         ' against the parameter formatted from "OrderId".
         For Each qfield As IDbQueryBuilderField In primaryKey
            If where.Length > 0 Then
               where.Append(" AND ")
            End If

            where.Append(server.GetCanonicColumnName(qfield.Name))
            where.Append(" = ")

            where.AppendFormat(server.CodeParameterFormat, qfield.Name.Replace(" ", ""))

         Next

         Dim fieldsql As String = String.Format(CultureInfo.InvariantCulture,
                                                "SELECT {0} FROM {1} WHERE {2}",
                                                server.GetCanonicColumnName(selectField.Name),
                                                server.GetCanonicObject(queryObject),
                                                where.ToString())

         Return fieldsql

      End Function

#End Region

   End Class

End Namespace
