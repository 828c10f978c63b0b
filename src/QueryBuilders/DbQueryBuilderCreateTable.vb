' Builds the text of a CREATE TABLE script for one of several database engines from a list of
' field descriptions. GenerateCreateTableSql reads the server type and hands the same inputs to
' one engine-specific builder. Each builder follows the same order: an optional CREATE SCHEMA, an
' optional DROP TABLE, the CREATE TABLE column list, a closing key constraint, then engine extras
' such as sequences, triggers or default constraints. The builders share no state; each call
' starts from its own StringBuilder, and the script is returned as a string without being run.
Namespace QueryBuilders
	''' <summary>
	''' Only shared members are used, and the private constructor keeps the class from being
	''' instantiated.
	''' </summary>
	Friend NotInheritable Class DbQueryBuilderCreateTable
		Private Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' Dispatches on server.ServerType and always passes isTableOnly as False, so every script
		''' it returns includes the schema, drop and progress lines the builder allows. Only the SQL
		''' Server CE, Oracle and DB2 builders receive seed. The SQL Server CE and SQLite builders
		''' ignore schema, and Oracle ignores isNewSchema. File-like and OData server types, and any
		''' type not listed, throw NotImplementedException.
		''' </summary>
		Public Shared Function GenerateCreateTableSql(server As Galtario.Data.DbCore.DbServer, schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo), seed As Int32) As String
			Dim sql As String
			Select Case server.ServerType
				Case DbCore.DbServerType.SqlServer
					sql = DbQueryBuilderCreateTable.GenerateCreateTableSqlServer(schema, name, isNewSchema, isNewTable, False, fields)
				Case DbCore.DbServerType.SqlServerCE
					sql = DbQueryBuilderCreateTable.GenerateCreateTableSqlServerCE(name, isNewTable, False, fields, seed)
				Case DbCore.DbServerType.Oracle
					sql = DbQueryBuilderCreateTable.GenerateCreateTableOracle(schema, name, isNewTable, False, fields, seed)
				Case DbCore.DbServerType.DB2
					sql = DbQueryBuilderCreateTable.GenerateCreateTableDB2(schema, name, isNewSchema, isNewTable, False, fields, seed)
				Case DbCore.DbServerType.MySQL
					sql = DbQueryBuilderCreateTable.GenerateCreateTableMySql(schema, name, isNewSchema, isNewTable, False, fields)
				Case DbCore.DbServerType.NuoDB
					sql = DbQueryBuilderCreateTable.GenerateCreateTableNuoDB(schema, name, isNewSchema, isNewTable, False, fields)
				Case DbCore.DbServerType.PostgreSQL
					sql = DbQueryBuilderCreateTable.GenerateCreateTablePostgreSQL(schema, name, isNewSchema, isNewTable, False, fields)
				Case DbCore.DbServerType.Snowflake
					sql = DbQueryBuilderCreateTable.GenerateCreateTableSnowflake(schema, name, isNewSchema, isNewTable, False, fields)
				Case DbCore.DbServerType.SQLite
					sql = DbQueryBuilderCreateTable.GenerateCreateTableSqlite(name, isNewTable, False, fields)
				' These types get the same exception as Case Else, so adding support for one of
				' them means moving it out of this list into its own Case.
				Case DbCore.DbServerType.OData, DbCore.DbServerType.Text, DbCore.DbServerType.DBF, DbCore.DbServerType.FoxPro, DbCore.DbServerType.Excel, DbCore.DbServerType.CSV
					Throw New NotImplementedException(String.Format(Globalization.CultureInfo.InvariantCulture, "Creating {0} tables not supported", server.ServerType.ToString))
				Case Else
					Throw New NotImplementedException(String.Format(Globalization.CultureInfo.InvariantCulture, "Creating {0} tables not supported", server.ServerType.ToString))
			End Select
			Return sql
		End Function

		''' <summary>
		''' Writes a script in the style of SQL Server tooling, using bracket-quoted names and GO
		''' separators between batches. isTableOnly set to True drops every schema, drop, GO and
		''' print line and keeps only the CREATE TABLE text plus any default constraint. isNewTable
		''' set to False adds a DROP TABLE before the create. A null fields argument throws before
		''' anything is written.
		''' </summary>
		Public Shared Function GenerateCreateTableSqlServer(schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, isTableOnly As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
			If fields Is Nothing Then
				Throw New ArgumentNullException(NameOf(fields))
			End If

			Dim sb As New Text.StringBuilder()
			Dim sbPrimaryKeys As New Text.StringBuilder()
			' Holds the schema prefix, such as "[dbo].", or Nothing when no schema is given, so
			' the format strings below drop the prefix without a separate branch.
			Dim schemaName As String = If(String.IsNullOrEmpty(schema), Nothing, $"[{schema}].")
			If Not isTableOnly Then
				' The schema is created only when the caller marks it new and actually names one,
				' and this happens before the drop so the later statements can refer to it.
				If isNewSchema AndAlso Not String.IsNullOrEmpty(schema) Then
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA [{0}];", schema))
					sb.AppendLine("GO")
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "print N'Schema [{0}] created';", schema))
					sb.AppendLine("GO")
				End If
			End If
			If Not isTableOnly AndAlso Not isNewTable Then
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}[{1}];", schemaName, name))
				sb.AppendLine("GO")
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "print N'Table {0}[{1}] dropped';", schemaName, name))
				sb.AppendLine("GO")
			End If
			' Every column line below ends in a comma because the key constraint line always
			' follows and closes the list.
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}[{1}] (", schemaName, name))
			Dim pkFieldName As String = Nothing
			Dim pkCount As Integer = 0
			For Each field As IDbCreateTableFieldInfo In fields
				' Fields with a null or empty name are skipped entirely, both as columns and as
				' key members.
				If Not String.IsNullOrEmpty(field.FieldName) Then
					' Identity wins over ROWGUIDCOL, which wins over the plain branch. Key
					' membership is checked separately afterward, so an identity column that is
					' also flagged as a key still joins the key list. The identity here is always
					' seeded at 1 with step 1, whatever seed the dispatcher received.
					If field.IsIdentity Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} IDENTITY(1,1) NOT NULL,", field.FieldName, field.DataType))
					ElseIf field.IsRowGuidCol Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} ROWGUIDCOL NOT NULL,", field.FieldName, field.DataType))
						' Despite its name, pkFieldName stores a whole ALTER TABLE statement that
						' adds a newid() default, to be written after the table exists. Brackets
						' are stripped from the field name only inside the constraint name: schema
						' "dbo", table "Orders" and field "[RowId]" give DF_Orders_dbo_RowId. When
						' several fields are ROWGUIDCOL, only the last one's statement survives.
						pkFieldName = String.Format(Globalization.CultureInfo.InvariantCulture, "ALTER TABLE {3}[{1}] ADD CONSTRAINT [DF_{1}_{0}_{2}] DEFAULT (newid()) FOR [{2}];", schema, name, field.FieldName.Replace("[", "").Replace("]", ""), schemaName)
					Else
						If field.IsPrimaryKey Then
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} NOT NULL,", field.FieldName, field.DataType))
						Else
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} NULL,", field.FieldName, field.DataType))
						End If
					End If
					' Key columns are collected in field order as "[A], [B]" and later form the
					' composite primary key.
					If field.IsPrimaryKey Then
						pkCount += 1
						If sbPrimaryKeys.Length > 0 Then
							sbPrimaryKeys.Append(", ")
						End If
						sbPrimaryKeys.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "[{0}]", field.FieldName))
					End If
				End If
			Next
			' Names the key PK_ followed by the table name, then an underscore and the schema when
			' one is given: table "Orders" in schema "dbo" gives PK_Orders_dbo, and with no schema
			' it gives PK_Orders.
			sb.AppendLine(
				String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT [PK_{1}{3}{0}] PRIMARY KEY ({2})", schema, name, sbPrimaryKeys.ToString.TrimStart, If(String.IsNullOrEmpty(schema), Nothing, "_"))
				)
			sb.AppendLine(");")
			If Not isTableOnly Then
				sb.AppendLine("GO")
				' The default constraint must follow the CREATE TABLE, because ALTER TABLE needs
				' the table to exist. In full scripts it gets its own GO batch.
				If pkFieldName IsNot Nothing Then
					sb.AppendLine(pkFieldName)
					sb.AppendLine("GO")
				End If
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "print N'Table {0}[{1}] created';", schemaName, name))
				sb.AppendLine("GO")
			Else
				If pkFieldName IsNot Nothing Then
					sb.AppendLine(pkFieldName)
				End If
			End If
			Return sb.ToString
		End Function

		''' <summary>
		''' Writes a SQL Server CE script with no schema handling. The identity column starts at
		''' seed with a step of 1, so a seed of 100 gives IDENTITY(100,1). Progress messages are
		''' written as "--" comment lines, and blank lines separate the statements where the SQL
		''' Server builder uses GO. ROWGUIDCOL columns get no default constraint here.
		''' </summary>
		Public Shared Function GenerateCreateTableSqlServerCE(name As String, isNewTable As Boolean, isTableOnly As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo), seed As Int32) As String
			If fields Is Nothing Then
				Throw New ArgumentNullException(NameOf(fields))
			End If

			Dim sb As New Text.StringBuilder()
			Dim sbPrimaryKeys As New Text.StringBuilder()
			If Not isTableOnly AndAlso Not isNewTable Then
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE [{0}];", name))
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table [{0}] dropped;", name))
				sb.AppendLine()
			End If
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE [{0}](", name))
			For Each field As IDbCreateTableFieldInfo In fields
				If Not String.IsNullOrEmpty(field.FieldName) Then
					If field.IsIdentity Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} IDENTITY({2},1) NOT NULL,", field.FieldName, field.DataType, seed))
					ElseIf field.IsRowGuidCol Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} ROWGUIDCOL NOT NULL,", field.FieldName, field.DataType))
					Else
						If field.IsPrimaryKey Then
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} NOT NULL,", field.FieldName, field.DataType))
						Else
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} NULL,", field.FieldName, field.DataType))
						End If
					End If
					If field.IsPrimaryKey Then
						If sbPrimaryKeys.Length > 0 Then
							sbPrimaryKeys.Append(", ")
						End If
						sbPrimaryKeys.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "[{0}]", field.FieldName))
					End If
				End If
			Next
			' The key constraint is named only after the table, for example PK_Orders.
			sb.AppendLine(
				String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT [PK_{0}] PRIMARY KEY ({1})", name, sbPrimaryKeys.ToString()))
			sb.AppendLine(");")
			If Not isTableOnly Then
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table [{0}] created;", name))
			End If
			Return sb.ToString
		End Function

		''' <summary>
		''' Writes an Oracle script with double-quoted names. Oracle gets no identity clause here,
		''' so an identity column becomes a plain NOT NULL column, and a sequence plus a BEFORE
		''' INSERT trigger fill it in later. Non-key columns get no NULL keyword, and "prompt" lines
		''' report progress.
		''' </summary>
		Public Shared Function GenerateCreateTableOracle(schema As String, name As String, isNewTable As Boolean, isTableOnly As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo), seed As Int32) As String
			If fields Is Nothing Then
				Throw New ArgumentNullException(NameOf(fields))
			End If

			Dim sb As New Text.StringBuilder()
			Dim sbPrimaryKeys As New Text.StringBuilder()
			' These start as empty strings and hold the names of the last identity and ROWGUIDCOL
			' fields seen. The sequence and trigger names are built from identityFieldName.
			Dim identityFieldName As String = String.Empty
			Dim rowGuidFieldName As String = String.Empty
			Dim schemaName As String = If(String.IsNullOrEmpty(schema), Nothing, $"""{schema}"".")
			If Not isTableOnly AndAlso Not isNewTable Then
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}""{1}"";", schemaName, name))
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "prompt Table {0}""{1}"" dropped", schemaName, name))
				sb.AppendLine()
			End If
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}""{1}"" (", schemaName, name))
			Dim hasIdentity As Boolean = False
			Dim hasRowGuid As Boolean = False
			For Each field As IDbCreateTableFieldInfo In fields
				If Not String.IsNullOrEmpty(field.FieldName) Then
					If field.IsIdentity Then
						hasIdentity = True
						' An identity field always takes over identityFieldName, even if a
						' ROWGUIDCOL came first, so the sequence and trigger follow the identity
						' column in either field order.
						identityFieldName = field.FieldName
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
					ElseIf field.IsRowGuidCol Then
						hasRowGuid = True
						rowGuidFieldName = field.FieldName
						' The sequence and trigger are named after the identity, or else after
						' the ROWGUIDCOL. Table "T" with identity "Id" gives sequence SQ_T_Id and
						' trigger TR_T_Id.
						If Not hasIdentity Then identityFieldName = field.FieldName
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
					Else
						If field.IsPrimaryKey Then
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
						Else
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1},", field.FieldName, field.DataType))
						End If
					End If
					If field.IsPrimaryKey Then
						If sbPrimaryKeys.Length > 0 Then
							sbPrimaryKeys.Append(", ")
						End If
						sbPrimaryKeys.Append(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", field.FieldName))
					End If
				End If
			Next
			sb.AppendLine(
				String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT ""PK_{0}"" PRIMARY KEY ({1})", name, sbPrimaryKeys.ToString())
				)
			sb.AppendLine(");")
			' Sequences and triggers are written only in full scripts, so a table-only call
			' (isTableOnly True) leaves an identity column without its value source.
			If Not isTableOnly Then
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "prompt Table {0}""{1}"" created", schemaName, name))
				If hasIdentity Then
					' When the table replaces an existing one, the old sequence is dropped first
					' so CREATE SEQUENCE does not collide with it.
					If Not isNewTable Then
						sb.AppendLine()
						sb.AppendLine(
									String.Format(Globalization.CultureInfo.InvariantCulture, "DROP SEQUENCE {0}""SQ_{1}_{2}"";", schemaName, name, identityFieldName)
									)
						sb.AppendLine()
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "prompt Sequence {0}""SQ_{1}_{2}"" dropped", schemaName, name, identityFieldName))
					End If
					sb.AppendLine()
					sb.AppendLine(
								String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SEQUENCE {0}""SQ_{1}_{2}"" START WITH {3};", schemaName, name, identityFieldName, seed)
								)
					sb.AppendLine()
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "prompt Sequence {0}""SQ_{1}_{2}"" created", schemaName, name, identityFieldName))
				End If
				' Oracle gets the key value from a BEFORE INSERT trigger. The identity is filled from
				' the sequence and the ROWGUIDCOL from SYS_GUID(), each only when the insert leaves
				' it null, so explicit values are kept.
				If hasIdentity OrElse hasRowGuid Then
					sb.AppendLine()
					sb.AppendLine(
								String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE OR REPLACE TRIGGER {0}""TR_{1}_{2}""", schemaName, name, identityFieldName)
								)
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "BEFORE INSERT ON {0}""{1}""", schemaName, name))
					sb.AppendLine("FOR EACH ROW")
					sb.AppendLine("BEGIN")
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  IF :new.""{0}"" IS NULL THEN", identityFieldName))
					' The first IF block fills the column named by identityFieldName. It uses the
					' sequence when an identity exists, and otherwise uses SYS_GUID() because that
					' column is then the ROWGUIDCOL.
					If hasIdentity Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    SELECT ""SQ_{0}_{1}"".NEXTVAL INTO :new.""{1}"" FROM dual;", name, identityFieldName))
					Else
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    SELECT SYS_GUID() INTO :new.""{0}"" FROM dual;", identityFieldName))
					End If
					sb.AppendLine("  END IF;")
					' A second block is needed only when both kinds exist, since then the
					' ROWGUIDCOL is a different column from the one handled above.
					If hasIdentity AndAlso hasRowGuid Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  IF :new.""{0}"" IS NULL THEN", rowGuidFieldName))
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    SELECT SYS_GUID() INTO :new.""{0}"" FROM dual;", rowGuidFieldName))
						sb.AppendLine("  END IF;")
					End If
					sb.AppendLine("END;")
					' The lone slash ends the PL/SQL block so a script runner executes the trigger
					' body as one statement instead of splitting it at each semicolon.
					sb.AppendLine("/")
					sb.AppendLine()
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "prompt Trigger {0}""TR_{1}_{2}"" created", schemaName, name, identityFieldName))
					sb.AppendLine()
				End If
			End If
			Return sb.ToString
		End Function

		''' <summary>
		''' Writes a DB2 script with double-quoted names and "echo" progress lines. The identity is
		''' declared inline as GENERATED BY DEFAULT, starting at seed with step 1, so explicit
		''' values can still be inserted. ROWGUIDCOL columns get only NOT NULL, and non-key columns
		''' get no NULL keyword.
		''' </summary>
		Public Shared Function GenerateCreateTableDB2(schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, isTableOnly As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo), seed As Int32) As String
			If fields Is Nothing Then
				Throw New ArgumentNullException(NameOf(fields))
			End If

			Dim sb As New Text.StringBuilder()
			Dim sbPrimaryKeys As New Text.StringBuilder()
			Dim schemaName As String = If(String.IsNullOrEmpty(schema), Nothing, $"""{schema}"".")
			' The schema is created only when the script is not table-only, isNewSchema is set and
			' a schema name is given, and it comes before the drop and create that use it.
			If Not isTableOnly Then
				If isNewSchema AndAlso Not String.IsNullOrEmpty(schema) Then
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA ""{0}"";", schema))
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "echo Schema {0} created", schema))
					sb.AppendLine()
				End If
			End If
			If Not isTableOnly AndAlso Not isNewTable Then
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}""{1}"";", schemaName, name))
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "echo Table {0}""{1}"" dropped", schemaName, name))
				sb.AppendLine()
			End If
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}""{1}"" (", schemaName, name))
			For Each field As IDbCreateTableFieldInfo In fields
				If Not String.IsNullOrEmpty(field.FieldName) Then
					If field.IsIdentity Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL GENERATED BY DEFAULT AS IDENTITY (START WITH {2}, INCREMENT BY 1),", field.FieldName, field.DataType, seed))
					ElseIf field.IsRowGuidCol Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
					Else
						If field.IsPrimaryKey Then
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
						Else
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1},", field.FieldName, field.DataType))
						End If
					End If
					If field.IsPrimaryKey Then
						If sbPrimaryKeys.Length > 0 Then
							sbPrimaryKeys.Append(", ")
						End If
						sbPrimaryKeys.Append(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", field.FieldName))
					End If
				End If
			Next
			sb.AppendLine(
				String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT ""PK_{0}"" PRIMARY KEY ({1})", name, sbPrimaryKeys.ToString())
				)
			sb.AppendLine(");")
			If Not isTableOnly Then
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "echo Table {0}""{1}"" created", schemaName, name))
				sb.AppendLine()
			End If
			Return sb.ToString
		End Function

		''' <summary>
		''' Writes a MySQL script with backtick-quoted names and "--" comment lines for progress. An
		''' identity column uses AUTO_INCREMENT, the primary key line has no constraint name, and a
		''' ROWGUIDCOL column is filled with uuid() by a trigger added after the table.
		''' </summary>
		Public Shared Function GenerateCreateTableMySql(schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, isTableOnly As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
			If fields Is Nothing Then
				Throw New ArgumentNullException(NameOf(fields))
			End If

			Dim sb As New Text.StringBuilder()
			Dim sbPrimaryKeys As New Text.StringBuilder()
			Dim schemaName As String = If(String.IsNullOrEmpty(schema), Nothing, $"`{schema}`.")
			If Not isTableOnly Then
				If isNewSchema AndAlso Not String.IsNullOrEmpty(schema) Then
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA `{0}`;", schema))
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Schema {0} created;", schema))
					sb.AppendLine()
				End If
			End If
			If Not isTableOnly AndAlso Not isNewTable Then
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}`{1}`;", schemaName, name))
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}`{1}` dropped;", schemaName, name))
				sb.AppendLine()
			End If
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}`{1}` (", schemaName, name))
			' Only the last ROWGUIDCOL field's trigger text is kept, because each one overwrites
			' this variable.
			Dim sbRowGuidCreatedTrigger As String = Nothing
			For Each field As IDbCreateTableFieldInfo In fields
				If Not String.IsNullOrEmpty(field.FieldName) Then
					If field.IsIdentity Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    `{0}` {1} NOT NULL AUTO_INCREMENT,", field.FieldName, field.DataType))
					ElseIf field.IsRowGuidCol Then
						' The trigger text is built while its field is in scope but written only
						' after CREATE TABLE, since a trigger needs its table. It uses fixed CR LF
						' breaks rather than AppendLine's platform line ending, and its name is
						' before_insert_ plus the table name.
						sbRowGuidCreatedTrigger = vbCrLf & String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TRIGGER {0}`before_insert_{1}` BEFORE INSERT ON {0}`{1}` FOR EACH ROW " & "IF ASCII(new.`{2}`)=0 THEN SET new.`{2}` = uuid(); END IF;", schemaName, name, field.FieldName) & vbCrLf & vbCrLf & String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Trigger {0}`before_insert_{1}` created;", schemaName, name)
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    `{0}` {1} NOT NULL,", field.FieldName, field.DataType))
					Else
						If field.IsPrimaryKey Then
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    `{0}` {1} NOT NULL,", field.FieldName, field.DataType))
						Else
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    `{0}` {1},", field.FieldName, field.DataType))
						End If
					End If
					If field.IsPrimaryKey Then
						If sbPrimaryKeys.Length > 0 Then
							sbPrimaryKeys.Append(", ")
						End If
						sbPrimaryKeys.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "`{0}`", field.FieldName))
					End If
				End If
			Next
			' MySQL gets an unnamed PRIMARY KEY clause, so no name from the table or schema enters
			' the key.
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  PRIMARY KEY ({0})",
										sbPrimaryKeys.ToString
										)
						 )
			sb.AppendLine(");")
			If Not isTableOnly Then
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}`{1}` created;", schemaName, name))
				' The trigger is written only in full scripts, so a table-only call (isTableOnly
				' True) leaves out the ROWGUIDCOL default.
				If sbRowGuidCreatedTrigger IsNot Nothing Then
					sb.AppendLine(sbRowGuidCreatedTrigger)
				End If
				sb.AppendLine()
			End If
			Return sb.ToString
		End Function
		''' <summary>
		''' Writes a NuoDB script with double-quoted names. Identity columns are GENERATED ALWAYS AS
		''' IDENTITY with no start value, and ROWGUIDCOL columns get only NOT NULL. The key clause
		''' is unnamed, as in the MySQL builder.
		''' </summary>
		Public Shared Function GenerateCreateTableNuoDB(schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, isTableOnly As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
			If fields Is Nothing Then
				Throw New ArgumentNullException(NameOf(fields))
			End If

			Dim sb As New Text.StringBuilder()
			Dim sbPrimaryKeys As New Text.StringBuilder()
			Dim schemaName As String = If(String.IsNullOrEmpty(schema), Nothing, $"""{schema}"".")
			If Not isTableOnly Then
				If isNewSchema AndAlso Not String.IsNullOrEmpty(schema) Then
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA ""{0}"";", schema))
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Schema {0} created;", schema))
					sb.AppendLine()
				End If
			End If
			If Not isTableOnly AndAlso Not isNewTable Then
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}""{1}"";", schemaName, name))
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}""{1}"" dropped;", schemaName, name))
				sb.AppendLine()
			End If
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}""{1}"" (", schemaName, name))
			' Nothing in this method assigns this variable, so the trigger block below writes
			' nothing.
			Dim sbRowGuidCreatedTrigger As String = Nothing
			For Each field As IDbCreateTableFieldInfo In fields
				If Not String.IsNullOrEmpty(field.FieldName) Then
					If field.IsIdentity Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL GENERATED ALWAYS AS IDENTITY,", field.FieldName, field.DataType))
					ElseIf field.IsRowGuidCol Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
					Else
						If field.IsPrimaryKey Then
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
						Else
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1},", field.FieldName, field.DataType))
						End If
					End If
					If field.IsPrimaryKey Then
						If sbPrimaryKeys.Length > 0 Then
							sbPrimaryKeys.Append(", ")
						End If
						sbPrimaryKeys.Append(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", field.FieldName))
					End If
				End If
			Next
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  PRIMARY KEY ({0})",
										sbPrimaryKeys.ToString
										)
						 )
			sb.AppendLine(");")
			If Not isTableOnly Then
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print {0}""{1}"" created;", schemaName, name))
				If sbRowGuidCreatedTrigger IsNot Nothing Then
					sb.AppendLine(sbRowGuidCreatedTrigger)
				End If
				sb.AppendLine()
			End If
			Return sb.ToString
		End Function

		''' <summary>
		''' Writes a PostgreSQL script whose schema, drop and create statements use IF EXISTS or IF
		''' NOT EXISTS, so the script can be run again over existing objects without those
		''' statements failing. Identity and ROWGUIDCOL columns get only NOT NULL, with no generator
		''' or default.
		''' </summary>
		Public Shared Function GenerateCreateTablePostgreSQL(schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, isTableOnly As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
			If fields Is Nothing Then
				Throw New ArgumentNullException(NameOf(fields))
			End If

			Dim sb As New Text.StringBuilder()
			Dim sbPrimaryKeys As New Text.StringBuilder()
			Dim schemaName As String = If(String.IsNullOrEmpty(schema), Nothing, $"""{schema}"".")
			If Not isTableOnly Then
				If isNewSchema AndAlso Not String.IsNullOrEmpty(schema) Then
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA IF NOT EXISTS ""{0}"";", schema))
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Schema {0} created;", schema))
					sb.AppendLine()
				End If
			End If
			If Not isTableOnly AndAlso Not isNewTable Then
				' With IF EXISTS, the drop is a no-op when the table is absent, even though
				' isNewTable False implies that it exists.
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE IF EXISTS {0}""{1}"";", schemaName, name))
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}""{1}"" dropped;", schemaName, name))
				sb.AppendLine()
			End If
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE IF NOT EXISTS {0}""{1}"" (", schemaName, name))
			' This method never assigns the variable, so no trigger text is appended.
			Dim sbRowGuidCreatedTrigger As String = Nothing
			For Each field As IDbCreateTableFieldInfo In fields
				If Not String.IsNullOrEmpty(field.FieldName) Then
					If field.IsIdentity Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
					ElseIf field.IsRowGuidCol Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
					Else
						If field.IsPrimaryKey Then
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
						Else
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1},", field.FieldName, field.DataType))
						End If
					End If
					If field.IsPrimaryKey Then
						If sbPrimaryKeys.Length > 0 Then
							sbPrimaryKeys.Append(", ")
						End If
						sbPrimaryKeys.Append(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", field.FieldName))
					End If
				End If
			Next
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  PRIMARY KEY ({0})",
										sbPrimaryKeys.ToString
										)
						 )
			sb.AppendLine(");")
			If Not isTableOnly Then
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}""{1}"" created;", schemaName, name))
				If sbRowGuidCreatedTrigger IsNot Nothing Then
					sb.AppendLine(sbRowGuidCreatedTrigger)
				End If
				sb.AppendLine()
			End If
			Return sb.ToString
		End Function

		''' <summary>
		''' Writes a SQLite script with bracket-quoted names in two passes over fields, so the
		''' sequence must be safe to enumerate twice. The first pass counts key fields and collects
		''' their names. The second pass writes the columns, using that count to choose an inline
		''' PRIMARY KEY or a table constraint. IsRowGuidCol is not consulted, so such fields fall
		''' into the key or nullable branch.
		''' </summary>
		Public Shared Function GenerateCreateTableSqlite(name As String, isNewTable As Boolean, isTableOnly As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
			If fields Is Nothing Then
				Throw New ArgumentNullException(NameOf(fields))
			End If

			Dim sb As New Text.StringBuilder()
			Dim sbPrimaryKeys As New Text.StringBuilder()
			If Not isTableOnly AndAlso Not isNewTable Then
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE [{0}];", name))
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table [{0}] dropped;", name))
				sb.AppendLine()
			End If
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE [{0}] (", name))
			Dim pkCount As Integer = 0
			' This first pass looks only at IsPrimaryKey and does not skip empty names, unlike the
			' column pass below.
			For Each field As IDbCreateTableFieldInfo In fields
				If field.IsPrimaryKey Then
					pkCount += 1
					If sbPrimaryKeys.Length > 0 Then
						sbPrimaryKeys.Append(", ")
					End If
					sbPrimaryKeys.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "[{0}]", field.FieldName))
				End If
			Next
			' pkStr is placed just before NOT NULL: a single key "Id INTEGER" gives "[Id] INTEGER
			' PRIMARY KEY NOT NULL,". With two or more keys it is Nothing, so the same field gives
			' "[Id] INTEGER NOT NULL," and the key goes into a constraint line.
			Dim pkStr As String = If(pkCount = 1, "PRIMARY KEY ", Nothing)
			For Each field As IDbCreateTableFieldInfo In fields
				If Not String.IsNullOrEmpty(field.FieldName) Then
					' Identity columns get no auto-increment keyword; they share the key branch's
					' output and also receive pkStr.
					If field.IsIdentity Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} {2}NOT NULL,", field.FieldName, field.DataType, pkStr))
					ElseIf field.IsPrimaryKey Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} {2}NOT NULL,", field.FieldName, field.DataType, pkStr))
					Else
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    [{0}] {1} NULL,", field.FieldName, field.DataType))
					End If
				End If
			Next
			' Only a composite key gets a named constraint line, for example CONSTRAINT [PK_T]
			' PRIMARY KEY ([A], [B]), which keeps the trailing comma of the last column valid.
			If 1 < pkCount Then
				sb.AppendLine(
					String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT [PK_{0}] PRIMARY KEY ({1})", name, sbPrimaryKeys.ToString)
					)
			Else
				' With one key column or none, no constraint line follows, so the comma that ends
				' the last column line is removed. It is counted back past the line break
				' AppendLine wrote, which is one character on Linux and two on Windows.
				sb.Remove(sb.Length - Environment.NewLine.Length - 1, 1)
			End If
			sb.AppendLine(");")
			If Not isTableOnly Then
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table [{0}] created;", name))
			End If
			Return sb.ToString
		End Function

		''' <summary>
		''' Writes a Snowflake script with double-quoted names. Identity columns use IDENTITY(1,1)
		''' with a fixed start, and the named PK_ constraint is left unquoted. Unlike the other
		''' builders, identity columns join the primary key even when they are not flagged as keys.
		''' </summary>
		Public Shared Function GenerateCreateTableSnowflake(schema As String, name As String, isNewSchema As Boolean, isNewTable As Boolean, isTableOnly As Boolean, fields As IEnumerable(Of IDbCreateTableFieldInfo)) As String
			If fields Is Nothing Then
				Throw New ArgumentNullException(NameOf(fields))
			End If

			Dim sb As New Text.StringBuilder()
			Dim sbPrimaryKeys As New Text.StringBuilder()
			Dim schemaName As String = If(String.IsNullOrEmpty(schema), Nothing, $"""{schema}"".")
			If Not isTableOnly Then
				If isNewSchema AndAlso Not String.IsNullOrEmpty(schema) Then
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE SCHEMA ""{0}"";", schema))
					sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Schema {0} created", schema))
					sb.AppendLine()
				End If
			End If
			If Not isTableOnly AndAlso Not isNewTable Then
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "DROP TABLE {0}""{1}"";", schemaName, name))
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print Table {0}""{1}"" dropped", schemaName, name))
				sb.AppendLine()
			End If
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "CREATE TABLE {0}""{1}"" (", schemaName, name))
			' This method never assigns the variable, so no trigger text is appended.
			Dim sbRowGuidCreatedTrigger As String = Nothing
			For Each field As IDbCreateTableFieldInfo In fields
				If Not String.IsNullOrEmpty(field.FieldName) Then
					If field.IsIdentity Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} IDENTITY(1,1) NOT NULL,", field.FieldName, field.DataType))
					ElseIf field.IsRowGuidCol Then
						sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
					Else
						If field.IsPrimaryKey Then
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1} NOT NULL,", field.FieldName, field.DataType))
						Else
							sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "    ""{0}"" {1},", field.FieldName, field.DataType))
						End If
					End If
					' Identity fields count as key members here: fields Id (identity) and Code
					' (key), in that order, give PRIMARY KEY ("Id", "Code"). A field that is both
					' is added once, because the two flags are joined with OrElse in one test.
					If field.IsPrimaryKey OrElse field.IsIdentity Then
						If sbPrimaryKeys.Length > 0 Then
							sbPrimaryKeys.Append(", ")
						End If
						sbPrimaryKeys.Append(String.Format(Globalization.CultureInfo.InvariantCulture, """{0}""", field.FieldName))
					End If
				End If
			Next
			sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "  CONSTRAINT PK_{0} PRIMARY KEY ({1})",
										name, sbPrimaryKeys.ToString
										)
						 )
			sb.AppendLine(");")
			If Not isTableOnly Then
				sb.AppendLine()
				sb.AppendLine(String.Format(Globalization.CultureInfo.InvariantCulture, "-- print {0}""{1}"" created", schemaName, name))
				If sbRowGuidCreatedTrigger IsNot Nothing Then
					sb.AppendLine(sbRowGuidCreatedTrigger)
				End If
				sb.AppendLine()
			End If
			Return sb.ToString
		End Function
	End Class
End Namespace
