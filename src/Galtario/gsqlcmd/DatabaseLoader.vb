Imports Galtario.Data
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Globalization
Imports System.Text
Imports Galtario.Data.DbCore
Imports Galtario.Data.DbCore.DefaultObjects

Namespace Global.Galtario.gsqlcmd


    Friend Class DatabaseLoader


        ''' <summary>
        ''' Carries inputs and results between LoadObject and the callback. Schema and Name are
        ''' overwritten with what the server returns, TypeName is filled by the lookup, and Fields
        ''' and Parameters are the caller's own lists.
        ''' </summary>
        Private Class LoaderContext
            Public Connection As DbObjectConnection
            Public Schema As String
            Public Name As String
            Public TypeName As String
            Public Fields As IList(Of DbFieldInfo)
            Public Parameters As IList(Of DbParameterInfo)
        End Class


        ''' <summary>
        ''' Returns False when ExecuteCommand reports failure. Otherwise objectInfo receives the
        ''' schema, name and type found. If the lookup returned no row, the schema and name stay as
        ''' given and the type name is Nothing.
        ''' </summary>
        Friend Shared Function LoadObject(connection As DbObjectConnection, schema As String, name As String, objectInfo As IDbObjectInfo, fields As IList(Of DbFieldInfo), parameters As IList(Of DbParameterInfo)) As Boolean

            ' On MySQL the database plays the role of the schema, so an empty schema defaults to
            ' the connection's database.
            If String.IsNullOrEmpty(schema) AndAlso
               connection.Provider.ServerType = DbServerType.MySQL Then
                schema = connection.Database
            End If

            Dim context As New LoaderContext With {.Connection = connection, .Schema = schema, .Name = name, .Fields = fields, .Parameters = parameters}
            If Not DbSqlConnect.ExecuteCommand(connection.Provider, connection.ConnectionString, AddressOf LoadObject, context, Nothing, False) Then
                Return False
            End If
            objectInfo.SetQueryObject(context.Schema, context.Name, Nothing, context.TypeName)

            Return True
        End Function

#Region "Load Object"

        ''' <summary>
        ''' Looks up the object first, then loads columns for tables and views or parameters for any
        ''' other kind, all on the same command. A provider without server queries leaves the
        ''' context unchanged.
        ''' </summary>
        Private Shared Sub LoadObject(command As DbCommand, ByRef context As LoaderContext, myInfoMessageHandler As DbInfoMessageHandler)

            Dim c As DbObjectConnection = context.Connection

            If c.Provider.Server.Queries Is Nothing Then
                Return
            End If

            command.CommandType = CommandType.Text
            ' QuoteName doubles single quotes before the values go into the format string, so
            ' O'Brien becomes O''Brien.
            command.CommandText = String.Format(CultureInfo.InvariantCulture, c.Provider.Server.Queries.GetObjectsWhereDefault(), QuoteName(context.Schema), QuoteName(context.Name))
            Dim time As Long = 0
            DbSqlConnect.TraceRestart()
            DbSqlConnect.TraceCommand(command)
            Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                If Not reader.Read() Then
                    Return
                End If
                ' Only the first row is read. Trailing spaces are trimmed from the schema but not
                ' from the name.
                context.Schema = GetConfigString(reader, 0)?.TrimEnd
                context.Name = GetConfigString(reader, 1)
                context.TypeName = GetConfigString(reader, 2)

            End Using
            DbSqlConnect.TraceCurrentExecutionTime(time)

            If DbObjectTypes.GetTypeKind(context.TypeName).IsTableOrView() Then
                Dim query As String = String.Format(CultureInfo.InvariantCulture, c.Provider.Server.Queries.GetFields(), QuoteName(context.Schema), QuoteName(context.Name))
                If c.Provider.ServerType = DbServerType.SQLite Then
                    command.CommandText = "PRAGMA table_info(""" & If(context.Name, "").Replace("""", """""") & """)"
                    DbSqlConnect.TraceCommand(command)
                    ' The builder starts out holding the table name.
                    ' ExecuteDataReaderSQLiteColumns reads that name and then replaces it with the
                    ' built subquery.
                    Dim columns As New StringBuilder(context.Name)
                    Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                        ExecuteDataReaderSQLiteColumns(reader, columns)
                    End Using
                    DbSqlConnect.TraceCurrentExecutionTime(time)
                    ' Plain text replacement swaps the view name in the fields query for the
                    ' subquery, so the rest of the query runs unchanged. With no column rows the
                    ' builder is empty and the name is simply removed.
                    query = query.Replace("INFORMATION_SCHEMA.COLUMNS", columns.ToString)
                End If
                command.CommandText = query
                DbSqlConnect.TraceCommand(command)
                Try
                    Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                        ExecuteDataReaderFields(reader, context)
                    End Using
                    DbSqlConnect.TraceCurrentExecutionTime(time)
                Catch ex As Exception
                    ' Only on SQL Server, and only when the message contains sys.columns after its
                    ' first character, is the fields query rerun with
                    ' DbServerQueriesSqlServer2000's query. Any other error is rethrown.
                    If c.Provider.ServerType = DbServerType.SqlServer AndAlso
                       ex.Message.IndexOf("sys.columns", StringComparison.OrdinalIgnoreCase) > 0 Then
                        Dim q As New DbServerQueriesSqlServer2000
                        command.CommandText = String.Format(CultureInfo.InvariantCulture, q.GetFields(), QuoteName(context.Schema), QuoteName(context.Name))
                    Else
                        Throw
                    End If
                    DbSqlConnect.TraceCommand(command)
                    Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                        ExecuteDataReaderFields(reader, context)
                    End Using
                    DbSqlConnect.TraceCurrentExecutionTime(time)
                End Try

            Else
                command.CommandText = String.Format(CultureInfo.InvariantCulture, c.Provider.Server.Queries.GetParameters(), QuoteName(context.Schema), QuoteName(context.Name))
                DbSqlConnect.TraceCommand(command)
                Using reader As DbDataReader = command.ExecuteReader(CommandBehavior.Default)
                    ExecuteDataReaderParameters(reader, context)
                End Using
                DbSqlConnect.TraceCurrentExecutionTime(time)
            End If

        End Sub

        ''' <summary>
        ''' Clears the list, then adds one DbFieldInfo per row from fixed ordinals 0 to 12. When the
        ''' lookup left the name empty, the first row's schema and name fill it in.
        ''' </summary>
        Private Shared Sub ExecuteDataReaderFields(reader As IDataReader, ByRef context As LoaderContext)

            context.Fields.Clear()
            While reader.Read()
                If String.IsNullOrEmpty(context.Name) Then
                    context.Schema = GetConfigString(reader, 0)?.TrimEnd
                    context.Name = GetConfigString(reader, 1)
                End If

                ' NULL flags default to not key, nullable, not identity and not computed. The
                ' ordinal position must not be NULL, since CInt on DBNull throws.
                Dim info As New DbFieldInfo With {
                        .Name = GetConfigString(reader, 2),
                        .OrdinalPosition = CInt(reader.GetValue(3)),
                        .IsPrimaryKey = GetBoolean(reader, 4, False),
                        .IsNullable = GetBoolean(reader, 5, True),
                        .IsIdentity = GetBoolean(reader, 6, False),
                        .IsComputed = GetBoolean(reader, 7, False),
                        .ColumnDefault = GetConfigString(reader, 8),
                        .DataType = GetConfigString(reader, 9),
                        .MaxLength = GetNullableLong(reader, 10),
                        .Precision = GetNullableInteger(reader, 11),
                        .Scale = GetNullableInteger(reader, 12),
                        .Connection = context.Connection
                    }
                context.Fields.Add(info)
            End While

        End Sub

        ''' <summary>
        ''' Clears the list, then adds one DbParameterInfo per row from ordinals 0 to 8, with the
        ''' same name fallback as ExecuteDataReaderFields.
        ''' </summary>
        Private Shared Sub ExecuteDataReaderParameters(reader As IDataReader, ByRef context As LoaderContext)

            context.Parameters.Clear()
            While reader.Read()
                If String.IsNullOrEmpty(context.Name) Then
                    context.Schema = GetConfigString(reader, 0)?.TrimEnd
                    context.Name = GetConfigString(reader, 1)
                End If

                Dim info As New DbParameterInfo With {
                        .OrdinalPosition = CInt(reader.GetValue(2)),
                        .ParameterMode = GetConfigString(reader, 3),
                        .Name = GetConfigString(reader, 4),
                        .DataType = GetConfigString(reader, 5),
                        .MaxLength = GetNullableLong(reader, 6),
                        .Precision = GetNullableInteger(reader, 7),
                        .Scale = GetNullableInteger(reader, 8),
                        .Connection = context.Connection
                    }
                context.Parameters.Add(info)
            End While

        End Sub

        Friend Shared Sub ExecuteDataReaderSQLiteColumns(Of T)(reader As IDataReader, ByRef context As T)

            Dim columns As StringBuilder = DirectCast(DirectCast(context, Object), StringBuilder)
            Dim tableName As String = columns.ToString
            columns.Clear()
            Dim primaryKeys As Integer = 0
            While reader.Read()
                Dim ordinalPosition As Long = reader.GetInt64(0)
                Dim columnName As String = reader.GetString(1)
                Dim dataType As String = reader.GetString(2)
                Dim columnDefault As Object = If(reader.IsDBNull(4), "NULL", reader.GetValue(4))

                ' notnull 0 means the column is nullable, so IS_NULLABLE is 1. pk is nonzero for
                ' every column that belongs to the primary key.
                Dim isNullable As Integer = If(CInt(reader.GetValue(3)) = 0, 1, 0)
                Dim isPrimaryKey As Integer = If(CInt(reader.GetValue(5)) <> 0, 1, 0)
                ' A primary key column typed INTEGER is marked as identity. The flag is cleared at
                ' the end when the key spans several columns.
                Dim isIdentity As Integer = If(isPrimaryKey = 1 AndAlso
                                        String.Equals(dataType, "INTEGER", StringComparison.OrdinalIgnoreCase), 1, 0)
                Dim charMaxLength As String = "NULL"
                Dim precision As String = "NULL"
                Dim scale As String = "NULL"
                ' The default's SQL text becomes a string literal; no default stays the NULL
                ' literal.
                If Not reader.IsDBNull(4) Then
                    columnDefault = "'" & QuoteName(CStr(columnDefault)) & "'"
                End If

                primaryKeys += isPrimaryKey

                ' Type arguments are split off. "VARCHAR(50)" gives type VARCHAR and length 50.
                ' "DECIMAL(10,2)" gives precision 10, scale 2 and no length. A date or time type
                ' keeps its single argument as precision, so "DATETIME(3)" gives precision 3. The
                ' argument text goes into the SQL unquoted.
                Dim index As Integer = dataType.IndexOf("("c)
                If index > 0 AndAlso dataType.EndsWith(")", StringComparison.Ordinal) Then
                    charMaxLength = dataType.Substring(index + 1, dataType.Length - index - 2)
                    dataType = dataType.Substring(0, index)
                    index = charMaxLength.IndexOf(","c)
                    If index > 0 Then
                        precision = charMaxLength.Substring(0, index)
                        scale = charMaxLength.Substring(index + 1)
                        charMaxLength = "NULL"
                    ElseIf dataType.IndexOf("date", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                       dataType.IndexOf("time", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        precision = charMaxLength
                        charMaxLength = "NULL"
                    End If
                End If

                ' The first row opens the parenthesis, and every later row is joined to the one
                ' before with UNION ALL.
                If columns.Length = 0 Then
                    columns.Append("(")
                Else
                    columns.Append("    UNION ALL ")
                End If

                columns.AppendFormat(CultureInfo.InvariantCulture,
                                      "SELECT '{0}' AS TABLE_NAME, '{1}' AS COLUMN_NAME, {2} AS ORDINAL_POSITION, {3} AS COLUMN_DEFAULT, " &
                                      "{4} AS IS_NULLABLE, {5} AS IS_IDENTITY, '{6}' AS DATA_TYPE, {7} AS CHARACTER_MAXIMUM_LENGTH, " &
                                      "{8} AS PRECISION, {9} AS SCALE, {10} AS IS_PRIMARY_KEY",
                                      QuoteName(tableName), QuoteName(columnName), ordinalPosition, columnDefault, isNullable, isIdentity, QuoteName(dataType), charMaxLength, precision, scale, isPrimaryKey)

                columns.AppendLine()
            End While

            If columns.Length > 0 Then
                columns.Append("    )")
            End If

            ' With a composite key no column is treated as identity, so every "1 AS IS_IDENTITY"
            ' in the built SQL becomes 0.
            If primaryKeys > 1 Then
                columns.Replace("1 AS IS_IDENTITY", "0 AS IS_IDENTITY")
            End If

        End Sub

        ''' <summary>
        ''' Doubles single quotes for use inside SQL string literals; null or empty input is
        ''' returned as it is.
        ''' </summary>
        Private Shared Function QuoteName(name As String) As String
            If String.IsNullOrEmpty(name) Then
                Return name
            Else
                Return name.Replace("'", "''")
            End If
        End Function

        ''' <summary>
        ''' A NULL column gives Nothing; any other value is read with GetString.
        ''' </summary>
        Private Shared Function GetConfigString(reader As IDataReader, ordinal As Integer) As String
            If reader.IsDBNull(ordinal) Then
                Return Nothing
            Else
                Return reader.GetString(ordinal)
            End If
        End Function

        ''' <summary>
        ''' A NULL column gives an empty value; anything else goes through CInt, so any numeric type
        ''' or numeric string is accepted.
        ''' </summary>
        Friend Shared Function GetNullableInteger(reader As IDataReader, ordinal As Integer) As Integer?
            If reader.IsDBNull(ordinal) Then
                Return Nothing
            Else
                Return CInt(reader.GetValue(ordinal))
            End If
        End Function

        Friend Shared Function GetNullableLong(reader As IDataReader, ordinal As Integer) As Long?
            If reader.IsDBNull(ordinal) Then
                Return Nothing
            Else
                Return CLng(reader.GetValue(ordinal))
            End If
        End Function

        ''' <summary>
        ''' A NULL column gives defaultValue. Strings TRUE, YES, Y or 1, in any case, are true, and
        ''' a Boolean is returned unchanged. Any other value is true only when its text is "1", so
        ''' the integer 1 is true and 2 is false.
        ''' </summary>
        Friend Shared Function GetBoolean(reader As IDataReader, ordinal As Integer, defaultValue As Boolean) As Boolean
            If reader.IsDBNull(ordinal) Then
                Return defaultValue
            End If

            Dim val As Object = reader.GetValue(ordinal)
            If TypeOf val Is String Then
                Select Case CStr(val).ToUpperInvariant
                    Case "TRUE", "YES", "Y", "1"
                        Return True
                    Case Else
                End Select
            ElseIf TypeOf val Is Boolean Then
                Return CBool(val)
            ElseIf val.ToString = "1" Then
                Return True
            End If
            Return False
        End Function

#End Region

    End Class


End Namespace
