' Builds single-row UPDATE statements for one table. The constructor decides which columns are set
' and which identify the row. It uses either a code list of column names, where "@" names go to
' WHERE, or setColumnNames without DoNotSave columns, keyed on primary key or else identity
' columns that have a value source. On the first Query, PrepareCommand builds composite format
' strings once. Each call then fills them with SQL literals and returns Nothing when either list
' is empty.
Imports System.Text
Imports Galtario.Data.DbCore
Imports Galtario.Data.SqlHelper

Namespace QueryBuilders

   Friend NotInheritable Class DbQueryBuilderCommandUpdate : Implements IDbQueryBuilderCommand, IDbQueryBuilderTableCommand

      Private ReadOnly Server As DbServer
      Friend Property ObjectName As String
      Friend ReadOnly Property SetFields As IList(Of IDbQueryBuilderField) = New List(Of IDbQueryBuilderField)
      Friend ReadOnly Property WhereFields As IList(Of IDbQueryBuilderField) = New List(Of IDbQueryBuilderField)

      Private SetFormat As String
      Private WhereFormat As String
      Private SetValues As Object()
      Private WhereValues As Object()

      Friend SetFieldNames As ISet(Of String)

      ''' <summary>
      ''' Splits on whichever of "," or ";" occurs more often, so "a,b,c" splits on "," and "a,b;c"
      ''' (a tie) splits on ";". Entries are trimmed and unbracketed, empty entries are dropped, and
      ''' null or empty input returns Nothing.
      ''' </summary>
      Private Shared Function GetCsvFields(ByVal csvFields As String) As IList(Of String)
         If String.IsNullOrEmpty(csvFields) Then Return Nothing
         Dim dbfields As New List(Of String)
         Dim delimiter As Char = If(csvFields.Replace(",", "").Length < csvFields.Replace(";", "").Length, ","c, ";"c)
         Dim fields As String() = csvFields.Split(delimiter)
         For Each fieldName As String In fields
            fieldName = Trim(fieldName)
            If Not String.IsNullOrEmpty(fieldName) Then
               fieldName = NameParser.RemoveNameBrackets(fieldName)
               dbfields.Add(fieldName)
            End If
         Next
         Return dbfields
      End Function

      Public Sub New(ByVal server As DbServer,
                     ByVal queryObject As String,
                     ByVal fields As IEnumerable(Of IDbQueryBuilderField),
                     ByVal values As IDictionary(Of String, Object),
                     ByVal columnNumbers As IDictionary(Of String, Integer),
                     ByVal setColumnNames As IEnumerable(Of String),
                     ByVal code As String)

         If server Is Nothing Then Throw New ArgumentNullException(NameOf(server))
         If queryObject Is Nothing Then Throw New ArgumentNullException(NameOf(queryObject))
         If fields Is Nothing Then Throw New ArgumentNullException(NameOf(fields))
         If columnNumbers Is Nothing Then Throw New ArgumentNullException(NameOf(columnNumbers))
         If setColumnNames Is Nothing Then Throw New ArgumentNullException(NameOf(setColumnNames))

         Me.Server = server
         Me.ObjectName = server.GetCanonicObject(queryObject)

         ' The name lookup ignores case, and a later field with the same name replaces an earlier
         ' one.
         Dim allFields As New Dictionary(Of String, IDbQueryBuilderField)(StringComparer.OrdinalIgnoreCase)

         For Each qfield As IDbQueryBuilderField In fields
            allFields(qfield.Name) = qfield
         Next

         Dim fieldNames As IList(Of String) = GetCsvFields(code)

         If fieldNames IsNot Nothing Then

            For Each fieldName As String In fieldNames

               ' Chars(0) is always present because empty entries were removed by GetCsvFields.
               Select Case fieldName.Chars(0)

                  ' An "@" name joins WHERE only if it is a known field with a column number or a
                  ' value; otherwise WHERE is emptied and construction stops, so Query yields
                  ' Nothing.
                  Case "@"c
                     If fieldName.Length = 1 Then Continue For
                     fieldName = fieldName.Substring(1)
                     If allFields.ContainsKey(fieldName) Then
                        If columnNumbers.ContainsKey(fieldName) OrElse
                           values.ContainsKey(fieldName) Then

                           Me.WhereFields.Add(allFields(fieldName))
                           Continue For
                        End If
                     End If
                     Me.WhereFields.Clear()
                     Return

                  ' An unknown SET name empties SetFields and stops construction, which also makes
                  ' Query return Nothing.
                  Case Else
                     If allFields.ContainsKey(fieldName) Then
                        Me.SetFields.Add(allFields(fieldName))
                        Continue For
                     End If
                     Me.SetFields.Clear()
                     Return

               End Select

            Next

         End If

         ' When the code list named no SET columns, the columns come from setColumnNames, skipping
         ' unknown names and DoNotSave fields.
         If Me.SetFields.Count = 0 Then
            For Each fieldName As String In setColumnNames
               Dim qfield As IDbQueryBuilderField = Nothing
               If allFields.TryGetValue(fieldName, qfield) AndAlso Not qfield.DoNotSave Then
                  Me.SetFields.Add(qfield)
               End If
            Next
            If Me.SetFields.Count = 0 Then Return
         End If

         ' Every primary key column needs a column number or a value; one missing key empties
         ' WHERE so that no partial key is used.
         If Me.WhereFields.Count = 0 Then
            For Each qfield As IDbQueryBuilderField In fields
               If qfield.IsPrimaryKey Then
                  If Not columnNumbers.ContainsKey(qfield.Name) AndAlso
                     Not values.ContainsKey(qfield.Name) Then

                     Me.WhereFields.Clear()
                     Return
                  End If
                  Me.WhereFields.Add(qfield)
               End If
            Next
            ' Identity columns are tried only without a primary key, and an identity column
            ' lacking a value source ends the search.
            If Me.WhereFields.Count = 0 Then
               For Each qfield As IDbQueryBuilderField In fields
                  If qfield.IsIdentity Then
                     If Not columnNumbers.ContainsKey(qfield.Name) AndAlso
                        Not values.ContainsKey(qfield.Name) Then

                        Return
                     End If
                     Me.WhereFields.Add(qfield)
                  End If
               Next
            End If
         End If

      End Sub

      Private Sub PrepareCommand()

         Dim where As New StringBuilder()
         Dim index As Int32 = 0

         For Each qfield As IDbQueryBuilderField In Me.SetFields
            If where.Length > 0 Then
               where.Append(", ")
            ElseIf Me.Server.ServerType = DbServerType.SqlServer Then
               where.AppendFormat(System.Globalization.CultureInfo.InvariantCulture,
                                  "UPDATE TOP(1) {0} SET ", Me.ObjectName)
            Else
               where.AppendFormat(System.Globalization.CultureInfo.InvariantCulture,
                                  "UPDATE {0} SET ", Me.ObjectName)
            End If
            where.Append(Me.Server.GetCanonicColumnName(qfield.Name))
            ' The doubled braces emit a literal placeholder, giving text such as "UPDATE T SET
            ' Name = {0}, Qty = {1} WHERE " for two SET fields.
            where.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, " = {{{0}}}", index)
            index += 1
         Next

         where.Append(" WHERE ")
         Me.SetFormat = where.ToString()
         where.Clear()
         index = 0

         For Each qfield As IDbQueryBuilderField In Me.WhereFields
            If where.Length > 0 Then
               where.Append(" AND ")
            End If
            where.Append(Me.Server.GetCanonicColumnName(qfield.Name))
            where.AppendFormat(System.Globalization.CultureInfo.InvariantCulture, " = {{{0}}}", index)
            index += 1
         Next

         Me.WhereFormat = where.ToString()
         ' The value arrays are sized once here and refilled by every Query call; SetValues being
         ' Nothing marks the command as not yet prepared.
         Me.SetValues = New Object(Me.SetFields.Count - 1) {}
         Me.WhereValues = New Object(Me.WhereFields.Count - 1) {}

      End Sub

      Public Function Query(values As IDictionary(Of String, Object)) As String Implements IDbQueryBuilderCommand.Query

         If Me.SetFields.Count = 0 OrElse
            Me.WhereFields.Count = 0 Then
            Return Nothing
         End If

         If Me.SetValues Is Nothing Then Me.PrepareCommand()

         For i As Int32 = 0 To Me.SetFields.Count - 1
            Me.SetValues(i) = GetSqlValue(Me.SetFields(i), values)
         Next

         For i As Int32 = 0 To Me.WhereFields.Count - 1
            Me.WhereValues(i) = GetSqlValue(Me.WhereFields(i), values)
         Next

         ' Only the WHERE part turns "= NULL" into "IS NULL", because a comparison with NULL
         ' matches no row while an assignment of NULL is valid.
         Return String.Concat(String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                Me.SetFormat, Me.SetValues),
                              String.Format(System.Globalization.CultureInfo.InvariantCulture,
                                Me.WhereFormat, Me.WhereValues).Replace("= NULL", "IS NULL"), ";" & vbCrLf)

      End Function

      ''' <summary>
      ''' A field missing from values becomes the literal NULL; otherwise the value is formatted
      ''' with the field's data type properties and nullability.
      ''' </summary>
      Private Shared Function GetSqlValue(field As IDbQueryBuilderField, values As IDictionary(Of String, Object)) As String

         Dim value As Object = Nothing
         If Not values.TryGetValue(field.Name, value) Then Return "NULL"
         Return DbSqlValueHelper.FormatSqlValue(value, field.DataTypeProperties, field.IsNullable)

      End Function

   End Class

End Namespace
