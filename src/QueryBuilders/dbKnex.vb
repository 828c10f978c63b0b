' Writes a Knex seed script that inserts a two-dimensional data array into one table. A ".js" file
' name gives JavaScript with a promise chain; any other name gives TypeScript with async/await.
' WriteKnexText picks the columns, then writes the header, one object literal per record and the
' footer into one builder, while key values gather in a second builder. That second builder
' becomes a delete step spliced in after the truncate line. FormatKnexValue turns each cell into
' JavaScript text, and BinToUuid1 reads binary MySQL UUIDs.
Imports Galtario.Data.DbCore

Namespace QueryBuilders

    Public Class dbKnex

        ''' <summary>
        ''' Writes input data as Knex text
        ''' </summary>
        ''' <param name="server">DB Server</param>
        ''' <param name="objectInfo">Table or view information definition</param>
        ''' <param name="fields">Collection of field definitions</param>
        ''' <param name="arr">Data to insert</param>
        ''' <param name="inverseArray">Array is inverted</param>
        ''' <param name="culture">Culture info</param>
        ''' <param name="hasHeaders">Rows used as header</param>
        ''' <param name="fieldColumns">Field names and column index</param>
        ''' <param name="insertIdentity">Insert identity fields - default=false</param>
        ''' <param name="truncate">Truncate data - default=true</param>
        ''' <param name="fileName">Insert text into this file</param>
        ''' <remarks>
        ''' 'import { Knex } from 'knex';
        '''
        ''' exports.seed = function (knex: Knex) {
        '''  // Deletes ALL existing entries
        '''  return knex('inventory').del().then(function () {
        '''    // Inserts seed entries
        '''    return knex('inventory').insert([
        '''      { account_id: '05266645-3a59-4793-b44c-5de91cc1982d', },
        '''      { account_id: 'a0706aac-57c8-4b81-9698-0a68357f4687' },
        '''      { account_id: 'a0706aac-57c8-4b81-9698-0a68357f4687' }
        '''    ]);
        '''  });
        ''');
        '''};
        ''' </remarks>
        Friend Shared Sub WriteKnexText(ByVal server As DbServer, ByVal objectInfo As IDbObjectInfo, ByVal fields As IEnumerable(Of IDbFieldInfo), ByVal arr As Object(,), ByVal inverseArray As Boolean, ByVal culture As Globalization.CultureInfo,
                                        ByVal hasHeaders As Boolean, ByVal fieldColumns As IDictionary(Of String, Integer), ByVal insertIdentity As Boolean, ByVal truncate As Boolean, ByVal fileName As String)
            Dim serverType As DbServerType = server.ServerType

            ' Each tuple holds the " name: " text written before a value, the field's index into
            ' arr, and the field itself.
            Dim columns As New List(Of Tuple(Of String, Integer, IDbFieldInfo))
            Dim uuid1 As Boolean = False
            Dim uuid As Boolean = False
            Dim pos As Integer
            Dim pkCount As Integer = 0
            Dim pkField As IDbFieldInfo = Nothing
            Dim idField As IDbFieldInfo = Nothing

            ' A field is written only when fieldColumns maps it and it is not computed. Identity
            ' fields also need insertIdentity, and unsupported or read-only types are skipped.
            ' pkCount and pkField are set before that type check; idField and pkField keep the
            ' last such field seen.
            For Each field As IDbFieldInfo In fields
                If fieldColumns.TryGetValue(field.Name, pos) AndAlso Not field.IsComputed Then
                    If field.IsIdentity Then
                        If Not insertIdentity Then Continue For
                        idField = field
                    End If

                    If field.IsPrimaryKey Then
                        pkCount += 1
                        pkField = field
                    End If

                    Dim p As DbDataTypeProperties = field.DataTypeProperties

                    If p IsNot Nothing Then
                        If p.ExcelType = DbExcelType.NotSupported OrElse p.IsReadOnly Then Continue For

                        ' Only MySQL UUID types matter here. They decide which UUID helper import
                        ' the script needs, matching the calls FormatKnexValue writes.
                        Select Case server.ServerType
                            Case DbServerType.MySQL
                                If p.DataType = "uuid1" Then
                                    uuid1 = True
                                ElseIf p.DataType = "uuid0" OrElse p.DataType = "uuid" Then
                                    uuid = True
                                End If
                        End Select
                    End If

                    columns.Add(New Tuple(Of String, Integer, IDbFieldInfo)(" " & field.Name & ": ", pos, field))
                End If
            Next field

            Dim isJavaScript As Boolean = String.Equals(IO.Path.GetExtension(fileName), ".js", StringComparison.OrdinalIgnoreCase)
            ' MySQL takes the bare object name; other servers get the server's canonical form
            ' built from schema and name.
            Dim objectName As String = If(serverType = DbServerType.MySQL, objectInfo.ObjectName, server.GetCanonicObject(objectInfo.ObjectSchema, objectInfo.ObjectName))
            Dim sbBefore As New Text.StringBuilder
            Dim sbAfter As New Text.StringBuilder
            Dim rowPrefix As String = Nothing

            ' The Knex type import is needed only for TypeScript output; the UUID imports are
            ' written for both forms.
            If Not isJavaScript Then sbBefore.AppendLine("import { Knex } from 'knex';")
            If uuid Then sbBefore.AppendLine("import { parse } from 'uuid';")
            If uuid1 Then sbBefore.AppendLine("import { toBinaryUUID } from 'binary-uuid';")

            sbBefore.AppendLine()

            ' In the JavaScript form, rowPrefix indents the chain one more level when an outer raw
            ' statement wraps it. That happens for identity insert on SQL Server and for foreign
            ' key checks on MySQL.
            If isJavaScript Then
                sbBefore.AppendLine("exports.seed = function (knex" & If(isJavaScript, "", ": Knex") & ") {")

                Select Case serverType
                    Case DbServerType.SqlServer, DbServerType.SqlServerCE
                        If idField IsNot Nothing Then
                            'https://stackoverflow.com/questions/43359287/how-to-turn-on-off-identity-insert-using-knexjs
                            sbBefore.AppendLine("return knex.schema.raw('SET IDENTITY_INSERT " & objectName & " ON;').then(function () {")
                            rowPrefix = "  "
                        End If
                    Case DbServerType.MySQL
                        ' With truncate on, the foreign key wrapper is written commented out, and
                        ' the footer comments its closing lines the same way.
                        sbBefore.AppendLine((If(truncate, "  // ", "  ")) & "return knex.schema.raw('SET FOREIGN_KEY_CHECKS=0').then(function () {")
                        rowPrefix = "  "
                End Select

                sbBefore.AppendLine(rowPrefix & "  return knex('" & objectName & "')")
                ' Only one of truncate and the key-based delete is active. Truncate is commented
                ' out when not wanted, and the delete built later is commented out when it is.
                sbBefore.AppendLine(rowPrefix & (If(truncate, "    ", "    // ")) & ".truncate()")
                ' pos marks where the delete chain from sbAfter is inserted, after the truncate
                ' line, so its .del() call chains onto the same knex(...) query before .then.
                pos = sbBefore.Length
                sbBefore.AppendLine(rowPrefix & "    .then(function () {")
                sbBefore.AppendLine(rowPrefix & "      return knex('" & objectName & "').insert([")
            Else
                sbBefore.AppendLine("exports.seed = async function (knex" & If(isJavaScript, "", ": Knex") & ") {")

                Select Case serverType
                    Case DbServerType.SqlServer, DbServerType.SqlServerCE
                        If idField IsNot Nothing Then
                            sbBefore.AppendLine("  await knex.schema.raw('SET IDENTITY_INSERT " & objectName & " ON;');")
                        End If
                    Case DbServerType.MySQL
                        sbBefore.AppendLine((If(truncate, "  // ", "  ")) & "await knex.schema.raw('SET FOREIGN_KEY_CHECKS=0');")
                End Select

                sbBefore.AppendLine((If(truncate, "  ", "  // ")) & "await knex('" & objectName & "').truncate();")
                ' Here pos marks the spot after the truncate statement where the separate delete
                ' statement goes.
                pos = sbBefore.Length
                sbBefore.AppendLine("  await knex('" & objectName & "').insert([")
            End If

            ' whereStart opens one .orWhere({ ... }) line per record for a composite key. It is
            ' commented out when truncate is on, like the delete it follows.
            Dim whereStart As String = If(isJavaScript, (rowPrefix & If(truncate, "    // ", "    ")), If(truncate, "  //   ", "    ")) & ".orWhere({"

            Dim itemPrefix As String = If(isJavaScript, rowPrefix & "        {", "    {")

            ' With inverseArray, the second index of arr selects the record and the first selects
            ' the field; otherwise the roles swap. In both cases the lowest record index is
            ' skipped.
            If inverseArray Then
                For y As Integer = arr.GetLowerBound(1) + 1 To arr.GetUpperBound(1)
                    Dim x As Integer = 0
                    Dim whereCount As Integer = 0

                    For Each col As Tuple(Of String, Integer, IDbFieldInfo) In columns
                        Dim v = arr(col.Item2, y)

                        If v Is Nothing Then Continue For

                        Dim value As String = FormatKnexValue(v, col.Item3, culture, serverType)

                        If value Is Nothing Then Continue For

                        ' A record's object is opened only by its first written value, so a record
                        ' whose values are all omitted writes nothing. Values id 1 and name n give
                        ' "{ id: 1, name: n },".
                        If x = 0 Then
                            sbBefore.Append(itemPrefix)
                        Else
                            sbBefore.Append(",")
                        End If

                        x += 1
                        sbBefore.Append(col.Item1)
                        sbBefore.Append(value)

                        ' Key values also go to sbAfter. With one key column they form a list such
                        ' as "1, 2, 3" for whereIn. With several, each record adds its own line,
                        ' such as ".orWhere({ a: 1, b: 2 })".
                        If col.Item3.IsPrimaryKey Then
                            If pkCount = 1 Then
                                If sbAfter.Length > 0 Then sbAfter.Append(", ")
                                sbAfter.Append(value)
                            Else
                                sbAfter.Append(If(whereCount = 0, whereStart, ","))
                                whereCount += 1
                                sbAfter.Append(col.Item1)
                                sbAfter.Append(value)
                            End If
                        End If
                    Next col

                    If x > 0 Then sbBefore.AppendLine(" },")
                    If pkCount > 1 AndAlso whereCount > 0 Then sbAfter.AppendLine(" })")
                Next y
            Else
                ' Same steps with records along the first index; here y counts the values written
                ' to the record.
                For x As Integer = arr.GetLowerBound(0) + 1 To arr.GetUpperBound(0)
                    Dim y As Integer = 0
                    Dim whereCount As Integer = 0

                    For Each col As Tuple(Of String, Integer, IDbFieldInfo) In columns
                        Dim v = arr(x, col.Item2)

                        If v Is Nothing Then Continue For

                        Dim value As String = FormatKnexValue(v, col.Item3, culture, serverType)

                        If value Is Nothing Then Continue For

                        If y = 0 Then
                            sbBefore.Append(itemPrefix)
                        Else
                            sbBefore.Append(",")
                        End If

                        y += 1
                        sbBefore.Append(col.Item1)
                        sbBefore.Append(value)

                        If col.Item3.IsPrimaryKey Then
                            If pkCount = 1 Then
                                If sbAfter.Length > 0 Then sbAfter.Append(", ")
                                sbAfter.Append(value)
                            Else
                                sbAfter.Append(If(whereCount = 0, whereStart, ","))
                                whereCount += 1
                                sbAfter.Append(col.Item1)
                                sbAfter.Append(value)
                            End If
                        End If
                    Next col

                    If y > 0 Then sbBefore.AppendLine(" },")
                    If pkCount > 1 AndAlso whereCount > 0 Then sbAfter.AppendLine(" })")
                Next x
            End If

            ' The footer closes what the header opened, under the same truncate and server rules.
            ' For SQL Server, identity insert is switched off after the insert.
            If isJavaScript Then
                sbBefore.AppendLine(rowPrefix & "      ]);")

                Select Case serverType
                    Case DbServerType.SqlServer, DbServerType.SqlServerCE
                        If idField IsNot Nothing Then
                            sbBefore.AppendLine("      })")
                            sbBefore.AppendLine("      .then(function () {")
                            sbBefore.AppendLine("        knex.schema.raw('SET IDENTITY_INSERT " & objectName & " OFF;');")
                            sbBefore.AppendLine("      });")
                            sbBefore.AppendLine("  });")
                        Else
                            sbBefore.AppendLine("    });")
                        End If
                    Case DbServerType.MySQL
                        sbBefore.AppendLine((If(truncate, "      // ", "      ")) & "})")
                        sbBefore.AppendLine((If(truncate, "      // ", "      ")) & ".then(function () {")
                        sbBefore.AppendLine((If(truncate, "        // ", "        ")) & "return knex.schema.raw('SET FOREIGN_KEY_CHECKS=1');")
                        sbBefore.AppendLine("      });")
                        sbBefore.AppendLine(If(truncate, "  // });", "  });"))
                    Case Else
                        sbBefore.AppendLine("    });")
                End Select

                sbBefore.AppendLine("};")
            Else
                sbBefore.AppendLine("  ]);")

                Select Case serverType
                    Case DbServerType.SqlServer, DbServerType.SqlServerCE
                        If idField IsNot Nothing Then
                            sbBefore.AppendLine("  await knex.schema.raw('SET IDENTITY_INSERT " & objectName & " OFF;');")
                        End If
                    Case DbServerType.MySQL
                        sbBefore.AppendLine((If(truncate, "  // ", "  ")) & "await knex.schema.raw('SET FOREIGN_KEY_CHECKS=1');")
                End Select

                sbBefore.AppendLine("};")
            End If

            ' With no key values collected, no delete is written and only the truncate line
            ' remains. For one key column the delete reads ".del().whereIn('id', [1, 2, 3])"; for
            ' several, ".del()" is followed by the .orWhere lines.
            If sbAfter.Length > 0 Then
                Dim s As String

                If isJavaScript Then
                    If pkCount = 1 Then
                        s = rowPrefix & (If(truncate, "    // ", "    ")) & ".del().whereIn('" & pkField.Name & "', [" & sbAfter.ToString & "])" & Environment.NewLine
                    Else
                        s = rowPrefix & (If(truncate, "    // ", "    ")) & ".del()" & Environment.NewLine &
                        sbAfter.ToString
                    End If
                Else
                    If pkCount = 1 Then
                        s = (If(truncate, "  // ", "  ")) & "await knex('" & objectName & "').del().whereIn('" & pkField.Name & "', [" & sbAfter.ToString & "]);" & Environment.NewLine
                    Else
                        ' The TypeScript delete is one statement ending with the last .orWhere
                        ' line, so its semicolon goes just before that line's final newline.
                        sbAfter.Insert(sbAfter.Length - Environment.NewLine.Length, ";")
                        s = (If(truncate, "  // ", "  ")) & "await knex('" & objectName & "')" & Environment.NewLine &
                        (If(truncate, "  //   ", "    ")) & ".del()" & Environment.NewLine &
                        sbAfter.ToString
                    End If
                End If

                sbBefore.Insert(pos, s)
            End If

            ' Without a file name the script goes to the console; otherwise it is written as UTF-8
            ' without a byte order mark.
            If String.IsNullOrEmpty(fileName) Then
                Console.Write(sbBefore.ToString)
            Else
                IO.File.WriteAllText(fileName, sbBefore.ToString, New Text.UTF8Encoding(False))
            End If


        End Sub

        ''' <summary>
        ''' Returns the JavaScript text for one cell, or Nothing to leave the property out so the
        ''' column keeps its default. A value is left out when its text, or its SQL form, equals
        ''' ColumnDefault.
        ''' </summary>
        Private Shared Function FormatKnexValue(ByVal value As Object, ByVal field As IDbFieldInfo, ByVal culture As Globalization.CultureInfo, ByVal serverType As Galtario.Data.DbCore.DbServerType) As String
            If value Is Nothing Then Return Nothing

            Dim s As String = value.ToString

            If String.Equals(s, field.ColumnDefault, StringComparison.Ordinal) Then Return Nothing

            Dim p As DbDataTypeProperties = field.DataTypeProperties
            Dim t As String = Nothing

            Select Case serverType
                Case DbServerType.MySQL
                    ' MySQL UUID columns accept a Guid string, a Guid or its bytes. uuid1 is
                    ' written as toBinaryUUID(...) and the other UUID types as parse(...). A
                    ' string that does not parse as a Guid falls through to the SQL formatting
                    ' below.
                    Select Case p?.DataType
                        Case "uuid1", "uuid0", "uuid"
                            Dim done As Boolean = False
                            Dim guid As Guid

                            If TypeOf value Is String Then
                                If Guid.TryParse(s, guid) Then
                                    done = True
                                End If
                            ElseIf TypeOf value Is Guid Then
                                guid = CType(value, Guid)
                                done = True
                            ElseIf TypeOf value Is Byte() Then
                                guid = BinToUuid1(CType(value, Byte()))
                                done = True
                            End If

                            If done Then
                                If p.DataType = "uuid1" Then
                                    Return $"toBinaryUUID('{guid.ToString}')"
                                Else
                                    Return $"parse('{guid.ToString}')"
                                End If
                            End If
                    End Select
            End Select

            If t Is Nothing Then t = DbSqlValueHelper.FormatSqlValue(value, p, field.IsNullable, culture)
            If field.ColumnDefault IsNot Nothing AndAlso t = field.ColumnDefault Then Return Nothing
            ' The SQL literal is mapped to JavaScript. NULL becomes null, quoted or N-quoted
            ' strings become a JSON value, and boolean words become lowercase. 0x hex becomes a
            ' quoted string, while X'...' literals and call-like text go into knex.raw with a
            ' template string.
            If t = "NULL" Then Return "null"
            If t(0) = "'"c Then Return DbQueryBuilderJsonHelper.GetJsonValue(value, p.ExcelType, culture)
            If t.StartsWith("N'") Then Return DbQueryBuilderJsonHelper.GetJsonValue(value, p.ExcelType, culture)
            If t.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return "true"
            If t.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return "false"
            If t.StartsWith("0x", StringComparison.Ordinal) Then Return "'" & t & "'"
            If t.StartsWith("X'", StringComparison.Ordinal) Then Return "knex.raw(`" & t & "`)"
            ' Text such as "NOW()" counts as a call: it ends with ")" and has "(" after its first
            ' character.
            If t.EndsWith(")", StringComparison.Ordinal) AndAlso t.IndexOf("("c) > 0 Then Return "knex.raw(`" & t & "`)"
            ' Long literals are quoted, because JavaScript numbers are doubles that are exact only
            ' up to 2^53. More than 16 characters, or exactly 16 with no dot, is quoted. For
            ' example, 1234567890123456 becomes "1234567890123456".
            If t.Length > 16 OrElse t.Length = 16 AndAlso t.IndexOf("."c) < 0 Then Return """" & t & """"

            Return t
        End Function

        ''' <summary>
        ''' For 16 bytes, the first eight are reversed before the Guid is built. Guid(Byte()) reads
        ''' its first three groups little-endian, so the text shows stored bytes 4–7, then 2–3, then
        ''' 0–1, then 8–15 in order. Stored bytes 11 22 33 44 55 66 77 88 give text starting
        ''' "55667788-3344-1122".
        ''' </summary>
        Private Shared Function BinToUuid1(ByVal b As Byte()) As Guid
            If b.Length = 16 Then
                Return New Guid({b(7), b(6), b(5), b(4), b(3), b(2), b(1), b(0), b(8), b(9), b(10), b(11), b(12), b(13), b(14), b(15)})
            Else
                Return New Guid(b)
            End If
        End Function
    End Class

End Namespace
