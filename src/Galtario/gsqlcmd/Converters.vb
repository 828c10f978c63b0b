Imports Galtario.Data
Imports System.Collections.Generic
Imports System.IO
Imports Galtario.Data.Converters.Output
Imports Galtario.Data.Converters.Parsers
Imports Galtario.Data.DbCore
Imports Galtario.Data.QueryBuilders
Imports Galtario.Data.SqlHelper
Imports Galtario.Helpers

Namespace Global.Galtario.gsqlcmd
''' <summary>
''' Builds a CREATE TABLE script from a delimited file, inferring column types, a primary key and an
''' identity column from the data.
''' </summary>
Public NotInheritable Class MakeCreate
    Private Sub New()
    End Sub

    Friend Shared Function GetDbType(server As DbServer, t As Type) As String
        ' Server types without a case below get varchar(255) for every .NET type.
        Dim dbType As String = "varchar(255)"
        Select Case server.ServerType
            Case DbServerType.SqlServer, DbServerType.SqlServerCE
                ' Matches on the full type name from Type.ToString. Only these exact types map to
                ' numeric or date columns; anything else becomes text.
                Select Case t.ToString
                    Case "System.DateTime"
                        dbType = "datetime"
                    Case "System.Int32"
                        dbType = "int"
                    Case "System.Int64"
                        dbType = "bigint"
                    Case "System.Double"
                        dbType = "float"
                    Case Else
                        dbType = "nvarchar(255)"
                End Select
            Case DbServerType.MySQL
                Select Case t.ToString
                    Case "System.DateTime"
                        dbType = "datetime"
                    Case "System.Int32"
                        dbType = "int"
                    Case "System.Int64"
                        dbType = "bigint"
                    Case "System.Double"
                        dbType = "float"
                    Case Else
                        dbType = "varchar(255)"
                End Select
            Case DbServerType.Oracle
                Select Case t.ToString
                    Case "System.DateTime"
                        dbType = "TIMESTAMP(0)"
                    Case "System.Int32"
                        dbType = "NUMBER"
                    Case "System.Int64"
                        dbType = "NUMBER"
                    Case "System.Double"
                        dbType = "BINARY_FLOAT"
                    Case Else
                        dbType = "VARCHAR2(255)"
                End Select
            Case DbServerType.DB2
                Select Case t.ToString
                    Case "System.DateTime"
                        dbType = "TIMESTAMP(0)"
                    Case "System.Int32"
                        dbType = "INTEGER"
                    Case "System.Int64"
                        dbType = "BIGINT"
                    Case "System.Double"
                        dbType = "DOUBLE"
                    Case Else
                        dbType = "VARCHAR(255)"
                End Select
            Case DbServerType.NuoDB
                Select Case t.ToString
                    Case "System.DateTime"
                        dbType = "timestamp"
                    Case "System.Int32"
                        dbType = "int"
                    Case "System.Int64"
                        dbType = "bigint"
                    Case "System.Double"
                        dbType = "double"
                    Case Else
                        dbType = "varchar(255)"
                End Select
            Case DbServerType.SQLite
                Select Case t.ToString
                    Case "System.DateTime"
                        dbType = "datetime"
                    Case "System.Int32"
                        dbType = "integer"
                    Case "System.Int64"
                        dbType = "integer"
                    Case "System.Double"
                        dbType = "float"
                    Case Else
                        dbType = "varchar(255)"
                End Select
            Case DbServerType.Snowflake
                Select Case t.ToString
                    Case "System.DateTime"
                        dbType = "datetime"
                    Case "System.Int32"
                        dbType = "int"
                    Case "System.Int64"
                        dbType = "bigint"
                    Case "System.Double"
                        dbType = "double"
                    Case Else
                        dbType = "varchar(255)"
                End Select
        End Select
        Return dbType
    End Function

    Friend Shared Sub GetField(data As Object(,), server As DbServer, field As DbCreateTableFieldInfo, column As Integer, keyFields As ISet(Of String))
        Dim values As New HashSet(Of Object)
        Dim allValues As Boolean = True
        Dim firstValue = True
        Dim firstInteger = False
        Dim allIntegers = True
        Dim allInt32 = True

        field.SystemType = GetType(String)
        Dim value As Object
        ' Row 0 is the header row, so the scan starts at 1, and the array is indexed as (column,
        ' row). With no data rows the loop never runs and allValues stays True. Without key
        ' fields, such a column is then taken as a primary key.
        For row = 1 To data.GetLength(1) - 1
            value = data(column, row)
            ' An empty cell stops the column from becoming an automatic key, but it does not
            ' affect the type or the integer checks.
            If value Is Nothing Then
                allValues = False
            Else
                ' The runtime type of the first non-empty cell decides the column type. Later
                ' cells of other types are not checked, apart from the integer test below. A
                ' column with no values at all stays String.
                If firstValue Then
                    firstValue = False
                    field.SystemType = value.GetType()
                    If TypeOf value Is Double Then
                        firstInteger = True
                    End If
                End If

                ' The integer test runs only when the first value was a Double. It fails as soon
                ' as one value is not a Double or has a fraction.
                If firstInteger Then
                    If allIntegers Then
                        If TypeOf value IsNot Double Then
                            allIntegers = False
                        Else
                            ' CLng rounds to the nearest whole number, so any fractional part
                            ' makes the two sides differ. For example 7.0 passes, while 7.25 and
                            ' 2.5 fail (2.5 rounds to 2). A Double outside the Int64 range makes
                            ' CLng throw an OverflowException, which ends the whole run.
                            If CLng(value) <> CDbl(value) Then
                                allIntegers = False
                            ElseIf CLng(value) > Integer.MaxValue OrElse CLng(value) < Integer.MinValue Then
                                allInt32 = False
                            End If
                        End If
                    End If
                End If


                ' Tracking stops at the first duplicate, so values only holds what was seen up to
                ' that point. Equality is Object.Equals on the boxed cells, so a Double 1 and a
                ' String "1" count as different values.
                If allValues Then
                    If values.Contains(value) Then
                        allValues = False
                    Else
                        values.Add(value)
                    End If
                End If
            End If
        Next

        ' Given key fields turn off uniqueness detection. Only the listed names become keys, even
        ' if their values repeat or are empty.
        If keyFields IsNot Nothing Then
            If keyFields.Contains(field.FieldName) Then
                field.IsPrimaryKey = True
            End If
        Else
            If allValues Then
                field.IsPrimaryKey = True
            End If
        End If

        If field.SystemType Is GetType(Double) Then
            If allIntegers Then
                field.SystemType = If(allInt32, GetType(Integer), GetType(Long))
                If field.IsPrimaryKey Then
                    ' Identity is set only for a single-column key. In automatic mode every unique
                    ' whole-number column qualifies here, and GetFields later keeps only the
                    ' first.
                    If keyFields Is Nothing OrElse keyFields.Count = 1 Then
                        field.IsIdentity = True
                    End If
                End If
            End If
        End If

        field.DataType = GetDbType(server, field.SystemType)
        If field.IsPrimaryKey Then
            ' Key columns get a shorter text type: nvarchar(255) becomes nvarchar(50) and
            ' VARCHAR2(255) becomes VARCHAR2(50). Numeric and date types contain no "(255)" and
            ' are left as they are. This only works while GetDbType uses that exact text.
            field.DataType = field.DataType.Replace("(255)", "(50)")
        End If
    End Sub

    ''' <summary>
    ''' Chooses the casing of a generated key column name from the casing of the existing names.
    ''' Mixed-case names plus any all-upper name give "ID"; mixed-case names plus only all-lower
    ''' names give "Id"; mixed-case names alone give "ID". Only upper-case names give "ID", and only
    ''' lower-case names, or none, give "id". Example: OrderDate and qty give "Id".
    ''' </summary>
    Private Shared Function GetIdColumnName(fields As List(Of DbCreateTableFieldInfo)) As String
        Dim considerUpperCase = False
        Dim considerLowerCase = False
        Dim considerOtherCase = False
        For Each field In fields
            If Not String.IsNullOrEmpty(field.FieldName) Then
                ' A name with no letters, such as "123", equals its own upper case, so it counts
                ' as upper case. ToUpper and ToLower follow the current culture.
                If field.FieldName.ToUpper = field.FieldName Then
                    considerUpperCase = True
                ElseIf field.FieldName.ToLower = field.FieldName Then
                    considerLowerCase = True
                Else
                    considerOtherCase = True
                End If
            End If
        Next

        If considerOtherCase Then
            If considerUpperCase Then
                Return "ID"
            ElseIf considerLowerCase Then
                Return "Id"
            Else
                Return "ID"
            End If
        ElseIf considerUpperCase Then
            Return "ID"
        Else
            Return "id"
        End If
    End Function

    ''' <summary>
    ''' Builds one field per non-skipped CSV column in file order, then reduces the keys. When no
    ''' usable key is found, an integer identity column is inserted first. A keyFields of Nothing
    ''' means automatic key detection.
    ''' </summary>
    Friend Shared Sub GetFields(csv As CsvData, server As DbServer, fields As List(Of DbCreateTableFieldInfo), keyFields As ISet(Of String))
        Dim data = csv.Data

        Dim columns = csv.FieldNames
        Dim skipped = csv.SkippedColumns
        Dim columnIndexes = csv.FieldColumns
        For column = 0 To columns.Count - 1
            ' FieldNames gives the column order. FieldColumns maps each name to its column in the
            ' data array, which may differ from its position in FieldNames.
            Dim name = csv.FieldNames(column)
            If Not skipped.Contains(name) Then
                Dim fld As New DbCreateTableFieldInfo()
                fld.FieldName = name
                GetField(data, server, fld, columnIndexes(name), keyFields)
                fields.Add(fld)
            End If
        Next

        ' When every column is skipped nothing is generated, not even an identity column.
        If fields.Count = 0 Then Return

        Dim keyCount = 0
        Dim identityCount = 0
        For i = 0 To fields.Count - 1
            Dim fld = fields(i)
            ' A _RowNum column is never a key or identity, whatever its letter case.
            If String.Equals(fld.FieldName, "_RowNum", StringComparison.OrdinalIgnoreCase) Then
                fld.IsPrimaryKey = False
                fld.IsIdentity = False
            End If
            If fld.IsPrimaryKey Then keyCount += 1
            If fld.IsIdentity Then identityCount += 1
        Next

        ' In automatic mode several columns can pass as unique whole numbers, and each one gets
        ' flagged as an identity. The first of them stays key and identity, and every other key
        ' and identity flag is cleared. That makes both counts 1, so the check further down
        ' returns. Example: id, code and seq all unique integers leaves only id as key and
        ' identity.
        If identityCount > 1 AndAlso keyFields Is Nothing Then
            Dim idFound = False
            For i = 0 To fields.Count - 1
                Dim fld = fields(i)
                If fld.IsIdentity Then
                    If idFound Then
                        fld.IsIdentity = False
                    Else
                        fld.IsPrimaryKey = True
                        idFound = True
                    End If
                End If
                If Not fld.IsIdentity AndAlso fld.IsPrimaryKey Then
                    fld.IsPrimaryKey = False
                End If
            Next
            identityCount = 1
            keyCount = 1
        End If

        ' Every requested key column was found, so the keys stay exactly as given.
        If keyFields IsNot Nothing AndAlso keyFields.Count = keyCount Then
            ' We trust the exact value
            Return
        End If

        If keyFields Is Nothing AndAlso keyCount = 1 AndAlso identityCount = 1 Then
            ' Exact nice result
            Return
        End If

        ' A single key is kept as it is, even when it is not an identity column.
        If keyCount <> 1 Then
            ' Of several keys, only the identity column stays a key.
            If identityCount = 1 Then
                For i = 0 To fields.Count - 1
                    Dim fld = fields(i)
                    If fld.IsPrimaryKey AndAlso Not fld.IsIdentity Then
                        fld.IsPrimaryKey = False
                    End If
                Next
                Return
            ElseIf keyFields Is Nothing OrElse keyCount = 0 Then
                Dim idColumnName = GetIdColumnName(fields)
                If keyFields IsNot Nothing AndAlso keyFields.Count = 1 Then
                    For Each name In keyFields
                        idColumnName = name
                    Next
                End If
                If keyCount > 0 Then
                    For i = 0 To fields.Count - 1
                        Dim fld = fields(i)
                        If fld.IsPrimaryKey Then
                            fld.IsPrimaryKey = False
                        End If
                    Next
                End If

                Dim field As New DbCreateTableFieldInfo()
                field.FieldName = idColumnName
                field.SystemType = GetType(Integer)
                field.IsPrimaryKey = True
                field.IsIdentity = True
                field.DataType = GetDbType(server, field.SystemType)

                ' The generated column goes in at position 0, before all CSV columns. Its DataType
                ' comes straight from GetDbType, without the "(50)" replacement.
                fields.Insert(0, field)

                Return
            ElseIf identityCount = 0 Then
                Dim considerFirst = False
                For i = 0 To fields.Count - 1
                    Dim fld = fields(i)
                    If fld.IsPrimaryKey AndAlso Not considerFirst Then
                        considerFirst = True
                    ElseIf fld.IsPrimaryKey Then
                        fld.IsPrimaryKey = False
                    End If
                Next
                Return

            Else
                ' Several requested keys include identity columns. The first column that is both
                ' key and identity stays; every other key loses both flags.
                Dim considerFirst = False
                For i = 0 To fields.Count - 1
                    Dim fld = fields(i)
                    If fld.IsPrimaryKey AndAlso fld.IsIdentity AndAlso Not considerFirst Then
                        considerFirst = True
                    ElseIf fld.IsPrimaryKey Then
                        fld.IsPrimaryKey = False
                        fld.IsIdentity = False
                    End If
                Next
                Return

            End If

        End If
    End Sub

    ''' <summary>
    ''' Reads the source text, parses it as CSV, infers the fields and writes the CREATE TABLE
    ''' script for p.Table to outFileName.
    ''' </summary>
    Friend Shared Sub Make(srcFileName As String, outFileName As String, p As CommandLineParameters)
        Dim csvContent = CommandLine.ReadAllText(srcFileName, p.InputEncoding)

        Dim csv As New CsvData(csvContent, p.ParserParameters)
        ' A format file that does not fit the data stops the run. The message gets the source name
        ' ("CSV" when there is none), the data array's column count, the format file and the
        ' number of field names.
        If Not csv.ApplyFormatFile(p.FormatFile, p.InputEncoding) Then
            Throw New InvalidOperationException(
                        String.Format(Globalization.CultureInfo.InvariantCulture,
                        My.Resources.Resources.BadFormatFile,
                        If(srcFileName, "CSV"), csv.Data.GetLength(0), p.FormatFile, csv.FieldNames.Count))
        End If
        ' Cleaning must run before GetFields, which takes each column's type from the runtime type
        ' of its cells.
        DataCleaner.CleanArray(csv.Data, p.InputDateFormat, Nothing, Nothing)

        Dim fields As New List(Of DbCreateTableFieldInfo)
        Dim server = p.ServerOrDefault
        GetFields(csv, server, fields, p.KeyFields)

        ' Recasing happens after key detection, so requested key names are matched against the
        ' names as read. The generated id column is recased too. True means upper case.
        If p.NameCase.HasValue Then
            For Each fld In fields
                If Not String.IsNullOrEmpty(fld.FieldName) Then
                    fld.FieldName = If(p.NameCase.Value, fld.FieldName.ToUpper, fld.FieldName.ToLower)
                End If
            Next
        End If

        Dim schema As String = Nothing
        Dim name As String = Nothing
        ' Splits p.Table into the schema and table name passed to the generator.
        NameParser.ParseQueryObject(p.Table, schema, name)

        Dim sql = DbQueryBuilderCreateTable.GenerateCreateTableSql(server, schema, name, False, True, fields,
            0)

        CommandLine.WriteAllText(outFileName, sql, p.OutputEncoding)

    End Sub



End Class ' MakeCreate
End Namespace


Namespace Converters.Output

    ''' <summary>
    ''' Represents the format of the output data
    ''' </summary>
    Friend Enum OutputDataFormat
        ''' <summary>
        ''' Value not set
        ''' </summary>
        Auto

        ''' <summary>
        ''' Tab separated values
        ''' </summary>
        TXT

        ''' <summary>
        ''' Comma separated values
        ''' </summary>
        CSV

        ''' <summary>
        ''' HTML format
        ''' </summary>
        HTM

        ''' <summary>
        ''' XML format
        ''' </summary>
        XML

        ''' <summary>
        ''' Java Script Object Notation
        ''' </summary>
        JSON

        ''' <summary>
        ''' To distinct files
        ''' </summary>
        ToFiles
    End Enum


    ''' <summary>
    ''' Represents the suggested format to be displayed for a value
    ''' </summary>
    Friend Enum OutputFormatType
        ''' <summary>
        ''' Not set
        ''' </summary>
        Unknown = 0

        ''' <summary>
        ''' Any expression, shown without format
        ''' </summary>
        [String] = 1

        ''' <summary>
        ''' Any expression, shown without format
        ''' </summary>
        [Default] = 2

        ''' <summary>
        ''' Date and time values
        ''' </summary>
        [DateTime] = 3

        ''' <summary>
        ''' Date values
        ''' </summary>
        [Date] = 4

        ''' <summary>
        ''' Time values
        ''' </summary>
        [Time] = 5

        ''' <summary>
        ''' Time span
        ''' </summary>
        TimeSpan = 6

        ''' <summary>
        ''' Date and time offset
        ''' </summary>
        DateTimeOffset = 7

        ''' <summary>
        ''' Any floating point number
        ''' </summary>
        [Double] = 8

        ''' <summary>
        ''' Any integer number
        ''' </summary>
        [Integer] = 9

        ''' <summary>
        ''' Decimal numbers with two decimals
        ''' </summary>
        Currency = 10

        ''' <summary>
        ''' True or false data
        ''' </summary>
        [Boolean] = 11

        ''' <summary>
        ''' Any kind of binary information
        ''' </summary>
        Binary = 12

        ''' <summary>
        ''' Any unique identifier
        ''' </summary>
        Guid = 13

        ''' <summary>
        ''' Any kind of object in general.
        ''' </summary>
        [Object] = 14

        ''' <summary>
        ''' Date and time values with unknown time kind
        ''' </summary>
        DateTimeUnknown = 15
    End Enum

End Namespace

Namespace Converters.Parsers

    ''' <summary>
    ''' Represents a data type
    ''' </summary>
    Friend Enum DataType

        ''' <summary>
        ''' Not set
        ''' </summary>
        Unknown = 0

        ''' <summary>
        ''' Not set yet (the name the type detection reads)
        ''' </summary>
        UnknownType = Unknown

        ''' <summary>
        ''' String value
        ''' </summary>
        StringType

        ''' <summary>
        ''' Floating point value
        ''' </summary>
        NumberType

        ''' <summary>
        ''' Date/Time value
        ''' </summary>
        DateTimeType

        ''' <summary>
        ''' Integer value
        ''' </summary>
        IntegerType

        ''' <summary>
        ''' Date value
        ''' </summary>
        DateType

        ''' <summary>
        ''' Time value
        ''' </summary>
        TimeType

        ''' <summary>
        ''' boolean value (True / False)
        ''' </summary>
        BooleanType
    End Enum
End Namespace

Namespace Converters.Parsers.HTML

    ''' <summary>
    ''' Represents the type of HTML node
    ''' </summary>
    Friend Enum HtmlNodeType

        ''' <summary>
        ''' The root html node
        ''' </summary>
        Root = 0

        ''' <summary>
        ''' A table node
        ''' </summary>
        Table = 1

        ''' <summary>
        ''' A row node
        ''' </summary>
        Row = 2

        ''' <summary>
        ''' A cell (data or header) node
        ''' </summary>
        Cell = 3
    End Enum
End Namespace

Namespace Converters.Parsers.XML

    ''' <summary>
    ''' Represents the type of data.
    ''' </summary>
    Friend Enum ColumnDataType

        ''' <summary>
        ''' Indicates that the data type is unknown
        ''' </summary>
        Unknown

        ''' <summary>
        ''' The value a column starts with, before its type is detected
        ''' </summary>
        DefaultType = Unknown

        ''' <summary>
        ''' Indicates that the data type is string
        ''' </summary>
        StringType

        ''' <summary>
        ''' Indicates that the data type is datetime
        ''' </summary>
        DateTimeType
    End Enum
End Namespace

Namespace Converters.Parsers

    ''' <summary>
    ''' Represents the state of the CSV reader
    ''' </summary>
    Friend Enum CsvReaderState

        ''' <summary>
        ''' File has not yet been read
        ''' </summary>
        FileStart

        ''' <summary>
        ''' Start of a row
        ''' </summary>
        RowStart

        ''' <summary>
        ''' Start of a column
        ''' </summary>
        ColumnStart

        ''' <summary>
        ''' End of a column
        ''' </summary>
        ColumnEnd

        ''' <summary>
        ''' End of a row
        ''' </summary>
        RowEnd

        ''' <summary>
        ''' End of the file. No more row/columns will be read
        ''' </summary>
        FileEnd
    End Enum

    ''' <summary>
    ''' Represents a parser of text data into an array
    ''' </summary>
    Friend Interface IParser

        ''' <summary>
        ''' Parses the text into the array and returns the url of the next page, if any
        ''' </summary>
        Sub ParseText(text As String, ByRef arr As Object(,), ByRef nextUrl As String)

        ''' <summary>
        ''' Gets the roots found in the text
        ''' </summary>
        Function GetRoots(text As String) As String

        ''' <summary>
        ''' Gets or sets whether a _RowNum column is added to the output
        ''' </summary>
        Property AddRowNum As Boolean?

        ''' <summary>
        ''' Gets or sets the number given to the first data row
        ''' </summary>
        Property RowNumBase As Integer?

        ''' <summary>
        ''' Gets or sets whether the input already holds a _RowNum column
        ''' </summary>
        Property HasRowNum As Boolean?

        ''' <summary>
        ''' Gets or sets the 1-based input row the data starts at
        ''' </summary>
        Property FirstRow As Integer?

        ''' <summary>
        ''' Gets or sets whether the first row holds the column names
        ''' </summary>
        Property FirstRowHasNames As Boolean?

        ''' <summary>
        ''' Gets or sets whether the parser has already converted the values, so no cleaning is needed
        ''' </summary>
        Property DataCleaned As Boolean

        ''' <summary>
        ''' Finds the url of the next page in the text; nextUrl holds the current url on entry
        ''' </summary>
        Sub GetNextUrl(text As String, ByRef nextUrl As String)

    End Interface

End Namespace

Namespace Converters.Output

    ''' <summary>
    ''' Represents an object that reads data, so that it can be translated to another format
    ''' </summary>
    Friend Interface IDataSource

        ''' <summary>
        ''' Gets the column count
        ''' </summary>
        ReadOnly Property FieldCount As Integer

        ''' <summary>
        ''' Gets the row count or -1 for unlimited
        ''' </summary>
        ReadOnly Property RowCount As Integer

        ''' <summary>
        ''' Gets or sets whether to consider or not the first row as headers
        ''' </summary>
        Property HasHeaders As Boolean

        ''' <summary>
        ''' Advances to the next row
        ''' </summary>
        ''' <returns><c>True</c> if there is another row, <c>False</c> if no more rows are found.</returns>
        Function Read() As Boolean

        ''' <summary>
        ''' Gets a value that indicates a <c>null</c> value.
        ''' </summary>
        Function IsDBNull(i As Integer) As Boolean

        ''' <summary>
        ''' Gets the value at the field/column index
        ''' </summary>
        Function GetValue(i As Integer) As Object

        ''' <summary>
        ''' Gets the name of the field at the index
        ''' </summary>
        Function GetName(i As Integer) As String

        ''' <summary>
        ''' Gets the data type name of the value at the field/column index or <c>Nothing</c> if unknown.
        ''' </summary>
        Function GetDataTypeName(i As Integer) As String

        ''' <summary>
        ''' Gets the system data type of the value at the field/column index or <c>Nothing</c> if unknown.
        ''' </summary>
        Function GetFieldType(i As Integer) As Type

        ''' <summary>
        ''' Reads the value at the given row and column
        ''' </summary>
        ''' <remarks>If the rows overflow, before getting the last one, get all the previous</remarks>
        Function Value(row As Integer, col As Integer) As Object

    End Interface

End Namespace


Namespace DbCore

    ''' <summary>
    ''' This enum represents data types especific to Excel
    ''' </summary>
    Friend Enum DbExcelType

        ''' <summary>
        ''' Not set </summary>
        Unknown

        ''' <summary>
        ''' Binary data. </summary>
        Binary

        ''' <summary>
        ''' Boolean data. </summary>
        [Boolean]

        ''' <summary>
        ''' Date without time. </summary>
        [Date]

        ''' <summary>
        ''' A combination of date and time. </summary>
        DateTime

        ''' <summary>
        ''' A combination of date and time with the time zone offset. </summary>
        DateTimeOffset

        ''' <summary>
        ''' Double-precision floating point number. </summary>
        [Double]

        ''' <summary>
        ''' A Globally Unique Identifier (GUID) </summary>
        [Guid]

        ''' <summary>
        ''' Image </summary>
        Image

        ''' <summary>
        ''' Integer number. </summary>
        [Integer]

        ''' <summary>
        ''' Object data. </summary>
        [Object]

        ''' <summary>
        ''' String data. </summary>
        [String]

        ''' <summary>
        ''' Time only data. </summary>
        Time

        ''' <summary>
        ''' Additional types that are unknown
        ''' </summary>
        NotSupported

        ''' <summary>
        ''' Large binary data that is not written back as a value. </summary>
        Blob
    End Enum

    ''' <summary>
    ''' Represents the kind of data provider
    ''' </summary>
    Friend Enum DbDataProviderType
        NET = 0
        Odbc = 1
        OleDb = 2
    End Enum

    ''' <summary>
    ''' Represents the status of an execution
    ''' </summary>
    Friend Enum DbExecuteStatus
        NotInitialized = 0
        Ok = 1
        BadConnectionString = 2
        ServerNotFound = 3
        DatabaseNotFound = 4
        LoginNotFound = 5
        SqlError = 6
        GeneralError = 7
        CertificateNotTrusted = 8
        EncryptionNotSupported = 9
        SysNotSupported = 10
        BracketsNotSupported = 11
        ProviderNotInstalled = 12
        NoPermission = 13
        UnknownProviderName = 14
        EmptyConnectionString = 15
        UnhandledException = 16
        PasswordExpired = 17
        Canceled = 18
        PrimaryKeyViolation = 19
        AccessViolationException = 20
    End Enum

    ''' <summary>
    ''' Represents the type of an expression
    ''' </summary>
    Friend Enum DbExpressionType
        Unknown = 0
        IsNull = 1
        IsNotNull = 2
        Unary = 3
        Binary = 4
        Array = 5
        FormSelect = 6
    End Enum

    ''' <summary>
    ''' Represents the kind of a database object
    ''' </summary>
    Friend Enum DbObjectTypeKind
        Unknown = 0
        Table = 1
        View = 2
        Procedure = 3
        [Function] = 4
        Code = 5
        Http = 6
        Text = 7
        EntitySet = 8
        ActionImport = 9
        FunctionImport = 10
        Hidden = 11
        CustomCode = 12
        Query = 13
        Range = 14
        Values = 15
        MenuSeparator = 16
        Cmd = 17
        Macro = 18
        ShowSheets = 19
        HideSheets = 20
        SelectSheet = 21
        Refresh = 22
        Pdf = 23
        Report = 24
        OutlookAppointment = 25
        OutlookTask = 26
        OutlookEmail = 27
        Attribute = 28
    End Enum

    ''' <summary>
    ''' Represents the class of a data provider
    ''' </summary>
    Friend Enum DbProviderClassType
        NotInitialized = 0
        Unknown = 1
        Net = 2
        OleDb = 3
        Odbc = 4
        Dsn = 5
        Web = 6
        Text = 7
        NativeClient = 8
        OdbcNative = 9
    End Enum

    ''' <summary>
    ''' Represents a specific data provider
    ''' </summary>
    Friend Enum DbProviderType
        NotInitialized = 0
        Unknown = 1
        SqlServerNet = 2
        SqlServerNetCore = 3
        SqlServerMsOleDbSql = 4
        SqlServerOleDb = 5
        SqlServerOleDb11 = 6
        SqlServerOdbc = 7
        SqlServerOdbc11 = 8
        SqlServerOdbc13 = 9
        SqlServerOdbcDataDirect = 10
        OracleNet = 11
        OracleOleDb = 12
        OracleOleDbMS = 13
        OracleOdbc = 14
        OracleOdbcMS = 15
        OracleOdbcDataDirect = 16
        DB2Net = 17
        DB2OleDb = 18
        DB2OleDbMS = 19
        DB2Odbc = 20
        Db2OdbcDataDirect = 21
        MySqlNet = 22
        MySqlOleDb = 23
        MySqlOdbc = 24
        MySqlOdbcDataDirect = 25
        NuoDbNet = 26
        NuoDbOdbc = 27
        PostgreSqlNet = 28
        PostgreSqlOdbc = 29
        PostgreSqlOdbcDataDirect = 30
        SnowflakeNet = 31
        SnowflakeOdbc = 32
        SqlServerCeNet = 33
        SqlServerCeOleDb = 34
        SQLiteNet = 35
        SQLiteOleDb = 36
        SQLiteOdbc = 37
        VfpOleDb = 38
        DbfJetOleDb = 39
        DbfAceOleDb = 40
        DbfOdbc = 41
        ExcelJetOleDb = 42
        ExcelAceOleDb = 43
        ExcelOdbc = 44
        CsvJetOleDb = 45
        CsvAceOleDb = 46
        CsvOdbc = 47
        GaltarioText = 48
        GaltarioWeb = 49
    End Enum

    ''' <summary>
    ''' Represents a function that gets the value of a data reader column
    ''' </summary>
    Friend Delegate Function DbReaderValueFunction(value As Object, context As IDbReaderColumnContext) As Object

    ''' <summary>
    ''' Represents the type of a database server
    ''' </summary>
    Friend Enum DbServerType
        ''' <summary>
        ''' GetDbType maps SqlServer, SqlServerCE, MySQL, Oracle, DB2, NuoDB, SQLite and Snowflake.
        ''' Every other value, PostgreSQL included, gets varchar(255) for all types.
        ''' </summary>
        NotInitialized = 0
        Unknown = 1
        SqlServer = 2
        PostgreSQL = 3
        MySQL = 4
        Oracle = 5
        DB2 = 6
        NuoDB = 7
        Snowflake = 8
        SqlServerCE = 9
        SQLite = 10
        OData = 11
        DBGate = 12
        Text = 13
        DBF = 14
        FoxPro = 15
        Excel = 16
        CSV = 17
        Access = 18
    End Enum

    ''' <summary>
    ''' Represents an extended set of data types
    ''' </summary>
    Friend Enum DbTypeEx
        Untyped = 0
        AnsiString = 1
        AnsiStringFixedLength = 2
        Binary = 3
        BitArray = 4
        [Boolean] = 5
        [Byte] = 6
        Currency = 7
        [Date] = 8
        DateTime = 9
        DateTime2 = 10
        DateTimeOffset = 11
        [Decimal] = 12
        [Double] = 13
        Duration = 14
        Guid = 15
        Image = 16
        Int16 = 17
        Int32 = 18
        Int64 = 19
        Json = 20
        [Object] = 21
        RefCursor = 22
        [SByte] = 23
        [Single] = 24
        Stream = 25
        [String] = 26
        StringFixedLength = 27
        Time = 28
        UInt16 = 29
        UInt32 = 30
        UInt64 = 31
        VarNumeric = 32
        Xml = 33
        Geography = 34
        GeographyCollection = 35
        GeographyLineString = 36
        GeographyMultiLineString = 37
        GeographyMultiPoint = 38
        GeographyMultiPolygon = 39
        GeographyPoint = 40
        GeographyPolygon = 41
        Geometry = 42
        GeometryCollection = 43
        GeometryLineString = 44
        GeometryMultiLineString = 45
        GeometryMultiPoint = 46
        GeometryMultiPolygon = 47
        GeometryPoint = 48
        GeometryPolygon = 49
        NotSupported = 50
        Unknown = NotSupported
    End Enum

End Namespace

Namespace Converters.Output
    ''' <summary>
    ''' Represents an interface for an output application data reader converter
    ''' </summary>
    Friend Interface IDataReaderConverter
        ''' <summary>
        ''' Gets or sets the server type used to generate a sql statement
        ''' </summary>
        Property ServerType As Galtario.Data.DbCore.DbServerType

        ''' <summary>
        ''' Gets or sets the raw result as requested by the setup
        ''' </summary>
        Property Result As String

        ''' <summary>
        ''' Gets or sets whether date format can be detected in string sources
        ''' </summary>
        Property DetectDatesInStrings As Boolean

        ''' <summary>
        ''' Gets or sets a dictionary with the suggested data types (value) for a column (key)
        ''' </summary>
        Property ColumnTypes As IDictionary(Of String, Galtario.Data.DbCore.DbTypeEx)

        ''' <summary>
        ''' Sets the output columns
        ''' </summary>
        ''' <param name="columns">The names of the columns</param>
        ''' <param name="aliases">The aliases for the columns or Nothing if no aliases are provided</param>
        Sub SetOutputColumns(columns As IList(Of String), aliases As IList(Of String))

        ''' <summary>
        ''' Add a row of data to the current sheet. Columns that do not apply are ignored.
        ''' </summary>
        ''' <param name="values">A sequence of column name and value</param>
        Sub AddValues(values As IList(Of KeyValuePair(Of String, Object)))

        ''' <summary>
        ''' Converts the data reader to an output format, optimized
        ''' </summary>
        ''' <param name="reader">The data reader</param>
        ''' <remarks>Formats that support multiple data sets may treat each reader as a different sheet/table</remarks>
        Sub ConvertDataReader(reader As System.Data.Common.DbDataReader)


        ''' <summary>
        ''' Converts the array to an output format
        ''' </summary>
        ''' <param name="data">The array data</param>
        ''' <param name="transposed">Set to <c>True</c> to indicate that it is transposed</param>
        ''' <remarks>Adds the data to the current sheet/table</remarks>
        Sub ConvertArray(data As Object(,), transposed As Boolean)

    End Interface

End Namespace

Namespace DbCore
    ''' <summary>
    ''' Represents a context of a column of data inside a data reader
    ''' </summary>
    Friend Interface IDbReaderColumnContext

        ''' <summary>
        ''' Gets or sets the function delegate used by a command to get the corresponding dataset value
        ''' </summary>
        Property GetValue As DbReaderValueFunction

        ''' <summary>
        ''' Gets or sets whether the presence of date values has been checked
        ''' </summary>
        Property DateTimeChecked As Boolean

        ''' <summary>
        ''' Gets or sets whether the presence of time values has been checked
        ''' </summary>
        Property TimeSpanChecked As Boolean

        ''' <summary>
        ''' Gets or sets whether the presence of microseconds has been checked
        ''' </summary>
        Property HasMicroseconds As Boolean

        ''' <summary>
        ''' Gets or sets whether the presence of milliseconds has been checked
        ''' </summary>
        Property HasMilliseconds As Boolean

    End Interface

End Namespace
