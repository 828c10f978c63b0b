Namespace DbCore

    ' The database loader formats every statement here with String.Format: {0} is the schema and
    ' {1} the object name, both with single quotes doubled, so each sits inside a quoted literal.
    ' GetObjectsWhereDefault returns schema, name and type name; an empty schema matches every
    ' schema, and the first row, the one the loader keeps, is the object in the connection's own
    ' schema. Tables come back as TABLE or VIEW and routines as PROCEDURE or FUNCTION, the keys of
    ' the servers' execute formats. GetFields returns 0 schema, 1 table, 2 column, 3 ordinal,
    ' 4 primary key, 5 nullable, 6 identity, 7 computed, 8 default, 9 type, 10 length, 11 precision
    ' and 12 scale. GetParameters returns 0 schema, 1 routine, 2 ordinal, 3 mode, 4 name, 5 type,
    ' 6 length, 7 precision and 8 scale. Flags are 1/0, YES/NO, Y/N or Boolean, as the loader
    ' reads all of them. Precision carries the fractional digits of time types, which pick the
    ' registered type, as "datetime2(3)" from "datetime2".

    ''' <summary>
    ''' Catalog queries of SQL Server 2005 and later.
    ''' </summary>
    Friend Class DbServerQueriesSqlServer
        Implements IDbServerQueries

        ''' <summary>
        ''' Reads sys.columns, for the identity and computed flags and the default definition; the
        ''' loader falls back to DbServerQueriesSqlServer2000 when a server lacks sys.columns, so it
        ''' must be the first catalog view named. Lengths are in characters, with -1 for max.
        ''' </summary>
        Friend Overridable Function GetFields() As String Implements IDbServerQueries.GetFields
            Return "SELECT s.name AS TABLE_SCHEMA, o.name AS TABLE_NAME, c.name AS COLUMN_NAME, c.column_id AS ORDINAL_POSITION, " &
                "CASE WHEN pk.column_id IS NULL THEN 0 ELSE 1 END AS IS_PRIMARY_KEY, " &
                "c.is_nullable AS IS_NULLABLE, c.is_identity AS IS_IDENTITY, c.is_computed AS IS_COMPUTED, " &
                "d.definition AS COLUMN_DEFAULT, " &
                "CASE WHEN t.is_user_defined = 1 AND t.is_assembly_type = 0 THEN TYPE_NAME(c.system_type_id) ELSE t.name END AS DATA_TYPE, " &
                "CASE WHEN c.max_length = -1 THEN -1 " &
                "WHEN TYPE_NAME(c.system_type_id) IN ('nchar', 'nvarchar') THEN c.max_length / 2 " &
                "WHEN TYPE_NAME(c.system_type_id) IN ('char', 'varchar', 'binary', 'varbinary') THEN c.max_length END AS CHARACTER_MAXIMUM_LENGTH, " &
                "CASE WHEN TYPE_NAME(c.system_type_id) IN ('decimal', 'numeric') THEN c.precision " &
                "WHEN TYPE_NAME(c.system_type_id) IN ('datetime2', 'datetimeoffset', 'time') THEN c.scale END AS NUMERIC_PRECISION, " &
                "CASE WHEN TYPE_NAME(c.system_type_id) IN ('decimal', 'numeric') THEN c.scale END AS NUMERIC_SCALE " &
                "FROM sys.columns c " &
                "INNER JOIN sys.objects o ON o.object_id = c.object_id " &
                "INNER JOIN sys.schemas s ON s.schema_id = o.schema_id " &
                "INNER JOIN sys.types t ON t.user_type_id = c.user_type_id " &
                "LEFT JOIN sys.default_constraints d ON d.object_id = c.default_object_id " &
                "LEFT JOIN (SELECT ic.object_id, ic.column_id FROM sys.indexes i " &
                "INNER JOIN sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id " &
                "WHERE i.is_primary_key = 1) pk ON pk.object_id = c.object_id AND pk.column_id = c.column_id " &
                "WHERE s.name = N'{0}' AND o.name = N'{1}' " &
                "ORDER BY c.column_id"
        End Function

        ''' <summary>
        ''' Reads INFORMATION_SCHEMA, which SQL Server 2000 has too. Without a schema, the user's
        ''' own schema wins over dbo, as in SQL Server's name resolution.
        ''' </summary>
        Friend Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return "SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM (" &
                "SELECT TABLE_SCHEMA, TABLE_NAME, CASE WHEN TABLE_TYPE = 'VIEW' THEN 'VIEW' ELSE 'TABLE' END AS TABLE_TYPE " &
                "FROM INFORMATION_SCHEMA.TABLES " &
                "UNION ALL " &
                "SELECT ROUTINE_SCHEMA, ROUTINE_NAME, ROUTINE_TYPE FROM INFORMATION_SCHEMA.ROUTINES" &
                ") t " &
                "WHERE (TABLE_SCHEMA = N'{0}' OR N'{0}' = N'') AND TABLE_NAME = N'{1}' " &
                "ORDER BY CASE WHEN TABLE_SCHEMA = USER_NAME() THEN 0 WHEN TABLE_SCHEMA = 'dbo' THEN 1 ELSE 2 END"
        End Function

        ''' <summary>
        ''' The leading "@" is cut from the names, as the server's parameter format adds it. The
        ''' return value of a function, at position 0, is left out.
        ''' </summary>
        Friend Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return "SELECT SPECIFIC_SCHEMA, SPECIFIC_NAME, ORDINAL_POSITION, PARAMETER_MODE, " &
                "SUBSTRING(PARAMETER_NAME, 2, 128) AS PARAMETER_NAME, DATA_TYPE, CHARACTER_MAXIMUM_LENGTH, " &
                "COALESCE(NUMERIC_PRECISION, DATETIME_PRECISION) AS NUMERIC_PRECISION, NUMERIC_SCALE " &
                "FROM INFORMATION_SCHEMA.PARAMETERS " &
                "WHERE SPECIFIC_SCHEMA = N'{0}' AND SPECIFIC_NAME = N'{1}' AND ORDINAL_POSITION > 0 " &
                "ORDER BY ORDINAL_POSITION"
        End Function

    End Class

    ''' <summary>
    ''' Catalog queries of SQL Server 2000, which has no sys.columns.
    ''' </summary>
    Friend Class DbServerQueriesSqlServer2000
        Inherits DbServerQueriesSqlServer

        ''' <summary>
        ''' Reads INFORMATION_SCHEMA, with COLUMNPROPERTY for the identity and computed flags.
        ''' </summary>
        Friend Overrides Function GetFields() As String
            Return "SELECT c.TABLE_SCHEMA, c.TABLE_NAME, c.COLUMN_NAME, c.ORDINAL_POSITION, " &
                "CASE WHEN k.COLUMN_NAME IS NULL THEN 0 ELSE 1 END AS IS_PRIMARY_KEY, " &
                "c.IS_NULLABLE, " &
                "COLUMNPROPERTY(OBJECT_ID(QUOTENAME(c.TABLE_SCHEMA) + '.' + QUOTENAME(c.TABLE_NAME)), c.COLUMN_NAME, 'IsIdentity') AS IS_IDENTITY, " &
                "COLUMNPROPERTY(OBJECT_ID(QUOTENAME(c.TABLE_SCHEMA) + '.' + QUOTENAME(c.TABLE_NAME)), c.COLUMN_NAME, 'IsComputed') AS IS_COMPUTED, " &
                "c.COLUMN_DEFAULT, c.DATA_TYPE, c.CHARACTER_MAXIMUM_LENGTH, " &
                "COALESCE(c.NUMERIC_PRECISION, c.DATETIME_PRECISION) AS NUMERIC_PRECISION, c.NUMERIC_SCALE " &
                "FROM INFORMATION_SCHEMA.COLUMNS c " &
                "LEFT JOIN (SELECT ku.TABLE_SCHEMA, ku.TABLE_NAME, ku.COLUMN_NAME FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS tc " &
                "INNER JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE ku ON ku.CONSTRAINT_SCHEMA = tc.CONSTRAINT_SCHEMA AND ku.CONSTRAINT_NAME = tc.CONSTRAINT_NAME " &
                "WHERE tc.CONSTRAINT_TYPE = 'PRIMARY KEY') k " &
                "ON k.TABLE_SCHEMA = c.TABLE_SCHEMA AND k.TABLE_NAME = c.TABLE_NAME AND k.COLUMN_NAME = c.COLUMN_NAME " &
                "WHERE c.TABLE_SCHEMA = N'{0}' AND c.TABLE_NAME = N'{1}' " &
                "ORDER BY c.ORDINAL_POSITION"
        End Function

    End Class

    ''' <summary>
    ''' Catalog queries of SQL Server Compact, which has tables only and no schemas.
    ''' </summary>
    Friend NotInheritable Class DbServerQueriesSqlServerCE
        Implements IDbServerQueries

        Friend Function GetFields() As String Implements IDbServerQueries.GetFields
            Return "SELECT c.TABLE_SCHEMA, c.TABLE_NAME, c.COLUMN_NAME, c.ORDINAL_POSITION, " &
                "CASE WHEN i.COLUMN_NAME IS NULL THEN 0 ELSE 1 END AS IS_PRIMARY_KEY, " &
                "c.IS_NULLABLE, " &
                "CASE WHEN c.AUTOINC_INCREMENT IS NULL THEN 0 ELSE 1 END AS IS_IDENTITY, " &
                "0 AS IS_COMPUTED, " &
                "c.COLUMN_DEFAULT, c.DATA_TYPE, c.CHARACTER_MAXIMUM_LENGTH, c.NUMERIC_PRECISION, c.NUMERIC_SCALE " &
                "FROM INFORMATION_SCHEMA.COLUMNS c " &
                "LEFT JOIN INFORMATION_SCHEMA.INDEXES i ON i.TABLE_NAME = c.TABLE_NAME AND i.COLUMN_NAME = c.COLUMN_NAME AND i.PRIMARY_KEY = 1 " &
                "WHERE c.TABLE_NAME = N'{1}' " &
                "ORDER BY c.ORDINAL_POSITION"
        End Function

        Friend Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return "SELECT TABLE_SCHEMA, TABLE_NAME, N'TABLE' AS TABLE_TYPE " &
                "FROM INFORMATION_SCHEMA.TABLES " &
                "WHERE TABLE_NAME = N'{1}'"
        End Function

        ''' <summary>
        ''' There are no routines, so the query returns no rows.
        ''' </summary>
        Friend Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return "SELECT TABLE_SCHEMA AS SPECIFIC_SCHEMA, TABLE_NAME AS SPECIFIC_NAME, ORDINAL_POSITION, " &
                "N'IN' AS PARAMETER_MODE, COLUMN_NAME AS PARAMETER_NAME, DATA_TYPE, " &
                "CHARACTER_MAXIMUM_LENGTH, NUMERIC_PRECISION, NUMERIC_SCALE " &
                "FROM INFORMATION_SCHEMA.COLUMNS " &
                "WHERE 1 = 0"
        End Function

    End Class

    ''' <summary>
    ''' Catalog queries of SQLite, which has tables and views only and no schemas.
    ''' </summary>
    Friend NotInheritable Class DbServerQueriesSQLite
        Implements IDbServerQueries

        ''' <summary>
        ''' SQLite has no INFORMATION_SCHEMA: the loader replaces INFORMATION_SCHEMA.COLUMNS with a
        ''' derived table built from PRAGMA table_info, whose column names this query reads.
        ''' </summary>
        Friend Function GetFields() As String Implements IDbServerQueries.GetFields
            Return "SELECT NULL AS TABLE_SCHEMA, c.TABLE_NAME, c.COLUMN_NAME, c.ORDINAL_POSITION, " &
                "c.IS_PRIMARY_KEY, c.IS_NULLABLE, c.IS_IDENTITY, 0 AS IS_COMPUTED, " &
                "c.COLUMN_DEFAULT, c.DATA_TYPE, c.CHARACTER_MAXIMUM_LENGTH, c.PRECISION, c.SCALE " &
                "FROM INFORMATION_SCHEMA.COLUMNS c " &
                "WHERE c.TABLE_NAME = '{1}' " &
                "ORDER BY c.ORDINAL_POSITION"
        End Function

        ''' <summary>
        ''' Names compare without case, as SQLite resolves them, and the stored spelling is
        ''' returned.
        ''' </summary>
        Friend Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return "SELECT NULL AS TABLE_SCHEMA, name AS TABLE_NAME, " &
                "CASE type WHEN 'view' THEN 'VIEW' ELSE 'TABLE' END AS TABLE_TYPE " &
                "FROM sqlite_master " &
                "WHERE type IN ('table', 'view') AND name = '{1}' COLLATE NOCASE"
        End Function

        ''' <summary>
        ''' There are no routines, so the query returns no rows.
        ''' </summary>
        Friend Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return "SELECT NULL AS SPECIFIC_SCHEMA, name AS SPECIFIC_NAME, 0 AS ORDINAL_POSITION, " &
                "NULL AS PARAMETER_MODE, NULL AS PARAMETER_NAME, NULL AS DATA_TYPE, " &
                "NULL AS CHARACTER_MAXIMUM_LENGTH, NULL AS NUMERIC_PRECISION, NULL AS NUMERIC_SCALE " &
                "FROM sqlite_master " &
                "WHERE 1 = 0"
        End Function

    End Class

    ''' <summary>
    ''' Catalog queries of Oracle, on the ALL_* views. '' is NULL in Oracle, so an empty schema is
    ''' tested with IS NULL.
    ''' </summary>
    Friend NotInheritable Class DbServerQueriesOracle
        Implements IDbServerQueries

        ''' <summary>
        ''' ALL_TAB_COLS, unlike ALL_TAB_COLUMNS, has the virtual-column flag; hidden columns are
        ''' left out. IDENTITY_COLUMN needs Oracle 12c. DATA_DEFAULT is a LONG, which Oracle
        ''' refuses in some outer joins, so the key flag comes from a subquery.
        ''' </summary>
        Friend Function GetFields() As String Implements IDbServerQueries.GetFields
            Return "SELECT c.OWNER, c.TABLE_NAME, c.COLUMN_NAME, c.COLUMN_ID, " &
                "CASE WHEN EXISTS (SELECT 1 FROM ALL_CONSTRAINTS p " &
                "INNER JOIN ALL_CONS_COLUMNS pc ON pc.OWNER = p.OWNER AND pc.CONSTRAINT_NAME = p.CONSTRAINT_NAME " &
                "WHERE p.CONSTRAINT_TYPE = 'P' AND p.OWNER = c.OWNER AND p.TABLE_NAME = c.TABLE_NAME AND pc.COLUMN_NAME = c.COLUMN_NAME) " &
                "THEN 1 ELSE 0 END AS IS_PRIMARY_KEY, " &
                "c.NULLABLE, c.IDENTITY_COLUMN, c.VIRTUAL_COLUMN, c.DATA_DEFAULT, c.DATA_TYPE, " &
                "CASE WHEN c.DATA_TYPE LIKE '%CHAR%' THEN c.CHAR_LENGTH WHEN c.DATA_TYPE = 'RAW' THEN c.DATA_LENGTH END AS CHAR_LENGTH, " &
                "c.DATA_PRECISION, c.DATA_SCALE " &
                "FROM ALL_TAB_COLS c " &
                "WHERE c.OWNER = '{0}' AND c.TABLE_NAME = '{1}' AND c.HIDDEN_COLUMN = 'NO' " &
                "ORDER BY c.COLUMN_ID"
        End Function

        Friend Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return "SELECT OWNER, OBJECT_NAME, OBJECT_TYPE " &
                "FROM ALL_OBJECTS " &
                "WHERE OBJECT_TYPE IN ('TABLE', 'VIEW', 'PROCEDURE', 'FUNCTION') " &
                "AND (OWNER = '{0}' OR '{0}' IS NULL) AND OBJECT_NAME = '{1}' " &
                "ORDER BY CASE WHEN OWNER = SYS_CONTEXT('USERENV', 'CURRENT_SCHEMA') THEN 0 ELSE 1 END"
        End Function

        ''' <summary>
        ''' Standalone routines only (no package), top-level arguments only; the nameless row is a
        ''' function's return value or the placeholder of a routine without arguments.
        ''' </summary>
        Friend Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return "SELECT OWNER, OBJECT_NAME, POSITION, IN_OUT, ARGUMENT_NAME, DATA_TYPE, " &
                "CASE WHEN CHAR_LENGTH > 0 THEN CHAR_LENGTH END AS CHAR_LENGTH, DATA_PRECISION, DATA_SCALE " &
                "FROM ALL_ARGUMENTS " &
                "WHERE OWNER = '{0}' AND OBJECT_NAME = '{1}' AND PACKAGE_NAME IS NULL " &
                "AND DATA_LEVEL = 0 AND ARGUMENT_NAME IS NOT NULL " &
                "ORDER BY POSITION"
        End Function

    End Class

    ''' <summary>
    ''' Catalog queries of DB2, on the SYSCAT views.
    ''' </summary>
    Friend NotInheritable Class DbServerQueriesDB2
        Implements IDbServerQueries

        ''' <summary>
        ''' KEYSEQ is set for primary key columns only. LENGTH is the length of strings and the
        ''' precision of decimals; SCALE is also the fractional digits of TIMESTAMP.
        ''' </summary>
        Friend Function GetFields() As String Implements IDbServerQueries.GetFields
            Return "SELECT c.TABSCHEMA, c.TABNAME, c.COLNAME, c.COLNO, " &
                "CASE WHEN c.KEYSEQ IS NULL THEN 0 ELSE 1 END AS IS_PRIMARY_KEY, " &
                "c.NULLS, c.""IDENTITY"", " &
                "CASE WHEN c.""GENERATED"" = 'A' AND c.""IDENTITY"" = 'N' THEN 1 ELSE 0 END AS IS_COMPUTED, " &
                "c.""DEFAULT"", c.TYPENAME, c.LENGTH, " &
                "CASE WHEN c.TYPENAME IN ('DECIMAL', 'DECFLOAT') THEN c.LENGTH END AS PRECISION, c.SCALE " &
                "FROM SYSCAT.COLUMNS c " &
                "WHERE c.TABSCHEMA = '{0}' AND c.TABNAME = '{1}' " &
                "ORDER BY c.COLNO"
        End Function

        ''' <summary>
        ''' Functions come back as FUNCTION_TABLE or FUNCTION_SCALAR, the keys of the DB2 execute
        ''' formats.
        ''' </summary>
        Friend Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return "SELECT OBJECT_SCHEMA, OBJECT_NAME, OBJECT_TYPE FROM (" &
                "SELECT TABSCHEMA AS OBJECT_SCHEMA, TABNAME AS OBJECT_NAME, " &
                "CASE WHEN TYPE = 'V' THEN 'VIEW' ELSE 'TABLE' END AS OBJECT_TYPE " &
                "FROM SYSCAT.TABLES WHERE TYPE IN ('T', 'V', 'G', 'S', 'N') " &
                "UNION ALL " &
                "SELECT ROUTINESCHEMA, ROUTINENAME, " &
                "CASE WHEN ROUTINETYPE = 'P' THEN 'PROCEDURE' WHEN FUNCTIONTYPE = 'T' THEN 'FUNCTION_TABLE' ELSE 'FUNCTION_SCALAR' END " &
                "FROM SYSCAT.ROUTINES WHERE ROUTINETYPE IN ('F', 'P')" &
                ") t " &
                "WHERE (OBJECT_SCHEMA = '{0}' OR '{0}' = '') AND OBJECT_NAME = '{1}' " &
                "ORDER BY CASE WHEN OBJECT_SCHEMA = CURRENT SCHEMA THEN 0 ELSE 1 END"
        End Function

        ''' <summary>
        ''' ROWTYPE P, O and B are the in, out and in-out parameters; the result rows are left
        ''' out. Of overloaded routines, the first specific routine is taken.
        ''' </summary>
        Friend Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return "SELECT p.ROUTINESCHEMA, p.ROUTINENAME, p.ORDINAL, " &
                "CASE p.ROWTYPE WHEN 'O' THEN 'OUT' WHEN 'B' THEN 'INOUT' ELSE 'IN' END AS PARAMETER_MODE, " &
                "p.PARMNAME, p.TYPENAME, p.LENGTH, " &
                "CASE WHEN p.TYPENAME IN ('DECIMAL', 'DECFLOAT') THEN p.LENGTH END AS PRECISION, p.SCALE " &
                "FROM SYSCAT.ROUTINEPARMS p " &
                "WHERE p.ROUTINESCHEMA = '{0}' AND p.ROUTINENAME = '{1}' AND p.ROWTYPE IN ('P', 'O', 'B') " &
                "AND p.SPECIFICNAME = (SELECT MIN(r.SPECIFICNAME) FROM SYSCAT.ROUTINES r " &
                "WHERE r.ROUTINESCHEMA = '{0}' AND r.ROUTINENAME = '{1}') " &
                "ORDER BY p.ORDINAL"
        End Function

    End Class

    ''' <summary>
    ''' Catalog queries of MySQL and MariaDB, on information_schema. The loader passes the
    ''' connection's database as the schema when none is given.
    ''' </summary>
    Friend NotInheritable Class DbServerQueriesMySql
        Implements IDbServerQueries

        ''' <summary>
        ''' EXTRA names auto_increment and the VIRTUAL, STORED or PERSISTENT generated columns;
        ''' MySQL's DEFAULT_GENERATED marks only an expression default.
        ''' </summary>
        Friend Function GetFields() As String Implements IDbServerQueries.GetFields
            Return "SELECT c.TABLE_SCHEMA, c.TABLE_NAME, c.COLUMN_NAME, c.ORDINAL_POSITION, " &
                "CASE WHEN c.COLUMN_KEY = 'PRI' THEN 1 ELSE 0 END AS IS_PRIMARY_KEY, " &
                "c.IS_NULLABLE, " &
                "CASE WHEN c.EXTRA LIKE '%auto_increment%' THEN 1 ELSE 0 END AS IS_IDENTITY, " &
                "CASE WHEN c.EXTRA LIKE '%VIRTUAL%' OR c.EXTRA LIKE '%STORED%' OR c.EXTRA LIKE '%PERSISTENT%' THEN 1 ELSE 0 END AS IS_COMPUTED, " &
                "c.COLUMN_DEFAULT, c.DATA_TYPE, c.CHARACTER_MAXIMUM_LENGTH, " &
                "COALESCE(c.NUMERIC_PRECISION, c.DATETIME_PRECISION) AS NUMERIC_PRECISION, c.NUMERIC_SCALE " &
                "FROM information_schema.COLUMNS c " &
                "WHERE c.TABLE_SCHEMA = '{0}' AND c.TABLE_NAME = '{1}' " &
                "ORDER BY c.ORDINAL_POSITION"
        End Function

        Friend Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return "SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM (" &
                "SELECT TABLE_SCHEMA, TABLE_NAME, CASE WHEN TABLE_TYPE LIKE '%VIEW' THEN 'VIEW' ELSE 'TABLE' END AS TABLE_TYPE " &
                "FROM information_schema.TABLES " &
                "UNION ALL " &
                "SELECT ROUTINE_SCHEMA, ROUTINE_NAME, ROUTINE_TYPE FROM information_schema.ROUTINES" &
                ") t " &
                "WHERE (TABLE_SCHEMA = '{0}' OR '{0}' = '') AND TABLE_NAME = '{1}' " &
                "ORDER BY CASE WHEN TABLE_SCHEMA = DATABASE() THEN 0 ELSE 1 END"
        End Function

        ''' <summary>
        ''' The return value of a function, at position 0, is left out.
        ''' </summary>
        Friend Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return "SELECT SPECIFIC_SCHEMA, SPECIFIC_NAME, ORDINAL_POSITION, PARAMETER_MODE, PARAMETER_NAME, DATA_TYPE, " &
                "CHARACTER_MAXIMUM_LENGTH, COALESCE(NUMERIC_PRECISION, DATETIME_PRECISION) AS NUMERIC_PRECISION, NUMERIC_SCALE " &
                "FROM information_schema.PARAMETERS " &
                "WHERE SPECIFIC_SCHEMA = '{0}' AND SPECIFIC_NAME = '{1}' AND ORDINAL_POSITION > 0 " &
                "ORDER BY ORDINAL_POSITION"
        End Function

    End Class

    ''' <summary>
    ''' Catalog queries of NuoDB, on its SYSTEM tables.
    ''' </summary>
    Friend NotInheritable Class DbServerQueriesNuoDB
        Implements IDbServerQueries

        ''' <summary>
        ''' The lowest bit of FLAGS marks a NOT NULL field, a generator sequence an identity, and
        ''' index type 0 the primary key.
        ''' </summary>
        Friend Function GetFields() As String Implements IDbServerQueries.GetFields
            Return "SELECT f.SCHEMA, f.TABLENAME, f.FIELD, f.FIELDID, " &
                "CASE WHEN k.FIELD IS NULL THEN 0 ELSE 1 END AS IS_PRIMARY_KEY, " &
                "CASE WHEN MOD(f.FLAGS, 2) = 1 THEN 0 ELSE 1 END AS IS_NULLABLE, " &
                "CASE WHEN f.GENERATOR_SEQUENCE IS NULL THEN 0 ELSE 1 END AS IS_IDENTITY, " &
                "0 AS IS_COMPUTED, " &
                "f.DEFAULTVALUE, d.NAME AS DATA_TYPE, f.LENGTH, f.PRECISION, f.SCALE " &
                "FROM SYSTEM.FIELDS f " &
                "INNER JOIN SYSTEM.DATATYPES d ON d.ID = f.DATATYPE " &
                "LEFT JOIN (SELECT x.SCHEMA, x.TABLENAME, x.FIELD FROM SYSTEM.INDEXES i " &
                "INNER JOIN SYSTEM.INDEXFIELDS x ON x.SCHEMA = i.SCHEMA AND x.TABLENAME = i.TABLENAME AND x.INDEXNAME = i.INDEXNAME " &
                "WHERE i.INDEXTYPE = 0) k " &
                "ON k.SCHEMA = f.SCHEMA AND k.TABLENAME = f.TABLENAME AND k.FIELD = f.FIELD " &
                "WHERE f.SCHEMA = '{0}' AND f.TABLENAME = '{1}' " &
                "ORDER BY f.FIELDID"
        End Function

        Friend Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return "SELECT OBJECT_SCHEMA, OBJECT_NAME, OBJECT_TYPE FROM (" &
                "SELECT SCHEMA AS OBJECT_SCHEMA, TABLENAME AS OBJECT_NAME, " &
                "CASE WHEN TYPE LIKE '%VIEW%' THEN 'VIEW' ELSE 'TABLE' END AS OBJECT_TYPE FROM SYSTEM.TABLES " &
                "UNION ALL " &
                "SELECT SCHEMA, PROCEDURENAME, 'PROCEDURE' FROM SYSTEM.PROCEDURES " &
                "UNION ALL " &
                "SELECT SCHEMA, FUNCTIONNAME, 'FUNCTION' FROM SYSTEM.FUNCTIONS" &
                ") t " &
                "WHERE (OBJECT_SCHEMA = '{0}' OR '{0}' = '') AND OBJECT_NAME = '{1}'"
        End Function

        ''' <summary>
        ''' Reads SYSTEM.PROCEDURECOLUMNS, the table the NuoDB server reads parameters from, by
        ''' the column names DbServerNuoDB gives it.
        ''' </summary>
        Friend Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return "SELECT SCHEMA, PROCEDURENAME, ORDINAL, PARAMETER_MODE, NAME, DATATYPENAME, LENGTH, PRECISION, SCALE " &
                "FROM SYSTEM.PROCEDURECOLUMNS " &
                "WHERE SCHEMA = '{0}' AND PROCEDURENAME = '{1}' " &
                "ORDER BY ORDINAL"
        End Function

    End Class

    ''' <summary>
    ''' Catalog queries of PostgreSQL, on information_schema. User-defined types, such as enums,
    ''' are named by their type name rather than "USER-DEFINED".
    ''' </summary>
    Friend NotInheritable Class DbServerQueriesPostgreSql
        Implements IDbServerQueries

        ''' <summary>
        ''' A serial column, whose default draws on a sequence, counts as an identity too.
        ''' </summary>
        Friend Function GetFields() As String Implements IDbServerQueries.GetFields
            Return "SELECT c.table_schema, c.table_name, c.column_name, c.ordinal_position, " &
                "CASE WHEN k.column_name IS NULL THEN 0 ELSE 1 END AS is_primary_key, " &
                "c.is_nullable, " &
                "CASE WHEN c.is_identity = 'YES' OR c.column_default LIKE 'nextval(%' THEN 1 ELSE 0 END AS is_identity, " &
                "CASE WHEN c.is_generated = 'ALWAYS' THEN 1 ELSE 0 END AS is_computed, " &
                "c.column_default, " &
                "CASE WHEN c.data_type = 'USER-DEFINED' THEN c.udt_name ELSE c.data_type END AS data_type, " &
                "c.character_maximum_length, " &
                "COALESCE(c.numeric_precision, c.datetime_precision) AS numeric_precision, c.numeric_scale " &
                "FROM information_schema.columns c " &
                "LEFT JOIN (SELECT ku.table_schema, ku.table_name, ku.column_name FROM information_schema.table_constraints tc " &
                "INNER JOIN information_schema.key_column_usage ku ON ku.constraint_schema = tc.constraint_schema AND ku.constraint_name = tc.constraint_name " &
                "WHERE tc.constraint_type = 'PRIMARY KEY') k " &
                "ON k.table_schema = c.table_schema AND k.table_name = c.table_name AND k.column_name = c.column_name " &
                "WHERE c.table_schema = '{0}' AND c.table_name = '{1}' " &
                "ORDER BY c.ordinal_position"
        End Function

        Friend Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return "SELECT table_schema, table_name, table_type FROM (" &
                "SELECT table_schema, table_name, CASE WHEN table_type = 'VIEW' THEN 'VIEW' ELSE 'TABLE' END AS table_type " &
                "FROM information_schema.tables " &
                "UNION ALL " &
                "SELECT routine_schema, routine_name, routine_type FROM information_schema.routines " &
                "WHERE routine_type IS NOT NULL" &
                ") t " &
                "WHERE (table_schema = '{0}' OR '{0}' = '') AND table_name = '{1}' " &
                "ORDER BY CASE WHEN table_schema = current_schema() THEN 0 ELSE 1 END"
        End Function

        ''' <summary>
        ''' Routines are overloaded by their specific names; the first one is taken, so the lists
        ''' of two overloads do not mix.
        ''' </summary>
        Friend Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return "SELECT p.specific_schema, r.routine_name AS specific_name, p.ordinal_position, p.parameter_mode, p.parameter_name, " &
                "CASE WHEN p.data_type = 'USER-DEFINED' THEN p.udt_name ELSE p.data_type END AS data_type, " &
                "p.character_maximum_length, " &
                "COALESCE(p.numeric_precision, p.datetime_precision) AS numeric_precision, p.numeric_scale " &
                "FROM information_schema.parameters p " &
                "INNER JOIN information_schema.routines r ON r.specific_schema = p.specific_schema AND r.specific_name = p.specific_name " &
                "WHERE p.specific_schema = '{0}' AND p.specific_name = (SELECT MIN(r2.specific_name) FROM information_schema.routines r2 " &
                "WHERE r2.routine_schema = '{0}' AND r2.routine_name = '{1}') " &
                "ORDER BY p.ordinal_position"
        End Function

    End Class

    ''' <summary>
    ''' Catalog queries of Snowflake, on the INFORMATION_SCHEMA of the connection's database.
    ''' </summary>
    Friend NotInheritable Class DbServerQueriesSnowflake
        Implements IDbServerQueries

        ''' <summary>
        ''' INFORMATION_SCHEMA lists no key columns (only SHOW PRIMARY KEYS does), so no column is
        ''' marked as a primary key.
        ''' </summary>
        Friend Function GetFields() As String Implements IDbServerQueries.GetFields
            Return "SELECT c.TABLE_SCHEMA, c.TABLE_NAME, c.COLUMN_NAME, c.ORDINAL_POSITION, " &
                "0 AS IS_PRIMARY_KEY, c.IS_NULLABLE, c.IS_IDENTITY, 0 AS IS_COMPUTED, " &
                "c.COLUMN_DEFAULT, c.DATA_TYPE, c.CHARACTER_MAXIMUM_LENGTH, " &
                "COALESCE(c.NUMERIC_PRECISION, c.DATETIME_PRECISION) AS NUMERIC_PRECISION, c.NUMERIC_SCALE " &
                "FROM INFORMATION_SCHEMA.COLUMNS c " &
                "WHERE c.TABLE_SCHEMA = '{0}' AND c.TABLE_NAME = '{1}' " &
                "ORDER BY c.ORDINAL_POSITION"
        End Function

        Friend Function GetObjectsWhereDefault() As String Implements IDbServerQueries.GetObjectsWhereDefault
            Return "SELECT TABLE_SCHEMA, TABLE_NAME, TABLE_TYPE FROM (" &
                "SELECT TABLE_SCHEMA, TABLE_NAME, CASE WHEN TABLE_TYPE LIKE '%VIEW' THEN 'VIEW' ELSE 'TABLE' END AS TABLE_TYPE " &
                "FROM INFORMATION_SCHEMA.TABLES " &
                "UNION ALL " &
                "SELECT PROCEDURE_SCHEMA, PROCEDURE_NAME, 'PROCEDURE' FROM INFORMATION_SCHEMA.PROCEDURES " &
                "UNION ALL " &
                "SELECT FUNCTION_SCHEMA, FUNCTION_NAME, 'FUNCTION' FROM INFORMATION_SCHEMA.FUNCTIONS" &
                ") t " &
                "WHERE (TABLE_SCHEMA = '{0}' OR '{0}' = '') AND TABLE_NAME = '{1}' " &
                "ORDER BY CASE WHEN TABLE_SCHEMA = CURRENT_SCHEMA() THEN 0 ELSE 1 END"
        End Function

        ''' <summary>
        ''' Snowflake keeps no parameter rows, only an ARGUMENT_SIGNATURE such as "(A NUMBER, B
        ''' VARCHAR)", which is split into one row per "name type" pair.
        ''' </summary>
        Friend Function GetParameters() As String Implements IDbServerQueries.GetParameters
            Return "SELECT r.ROUTINE_SCHEMA, r.ROUTINE_NAME, s.INDEX AS ORDINAL_POSITION, 'IN' AS PARAMETER_MODE, " &
                "SPLIT_PART(TRIM(s.VALUE), ' ', 1) AS PARAMETER_NAME, SPLIT_PART(TRIM(s.VALUE), ' ', 2) AS DATA_TYPE, " &
                "NULL AS CHARACTER_MAXIMUM_LENGTH, NULL AS NUMERIC_PRECISION, NULL AS NUMERIC_SCALE " &
                "FROM (" &
                "SELECT PROCEDURE_SCHEMA AS ROUTINE_SCHEMA, PROCEDURE_NAME AS ROUTINE_NAME, ARGUMENT_SIGNATURE FROM INFORMATION_SCHEMA.PROCEDURES " &
                "UNION ALL " &
                "SELECT FUNCTION_SCHEMA, FUNCTION_NAME, ARGUMENT_SIGNATURE FROM INFORMATION_SCHEMA.FUNCTIONS" &
                ") r, " &
                "LATERAL SPLIT_TO_TABLE(TRIM(r.ARGUMENT_SIGNATURE, '()'), ',') s " &
                "WHERE r.ROUTINE_SCHEMA = '{0}' AND r.ROUTINE_NAME = '{1}' AND TRIM(s.VALUE) <> '' " &
                "ORDER BY s.INDEX"
        End Function

    End Class

End Namespace
