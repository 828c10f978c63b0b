' Keeps one server's catalogue of column types and resolves a type name or an Excel value kind to
' its DbDataTypeProperties. Every registration overload except the one taking an existing object
' goes through GetAddedDataType. That method applies the case setting, stores the entry under its
' name and records the first entry seen for each DbExcelType. Name lookups fall back to
' server-specific patterns and then to an unregistered Object placeholder. The shared
' GetDataTypeProperties finally hands the result to the server's GetSpecificDataTypes.
Namespace DbCore
    Friend Class DbDataTypes

        ''' <summary>
        ''' Backing field shared by every instance, whichever server it belongs to.
        ''' </summary>
        Private Shared _IsExcelPlatform As Boolean

        Friend ReadOnly Server As DbServer

        Friend Shared Property IsExcelPlatform As Boolean
            Get
                Return DbDataTypes._IsExcelPlatform
            End Get
            Set(value As Boolean)
                DbDataTypes._IsExcelPlatform = value
            End Set
        End Property

        Friend Sub New(server As DbServer)
            Me.Server = server
        End Sub

        ''' <summary>
        ''' If both case flags are set, uppercase wins because it is checked first.
        ''' </summary>
        Friend Property IsDataTypeInUppercase As Boolean = False
        Friend Property IsDataTypeInLowercase As Boolean = False
        ''' <summary>
        ''' Maps each DbExcelType to the first type registered with it. Later registrations never
        ''' replace that entry, so registration order decides the default type for a value kind.
        ''' </summary>
        Private ReadOnly ValueDataTypeDictionary As New Dictionary(Of DbExcelType, DbDataTypeProperties)
        ''' <summary>
        ''' Keys compare ordinally and ignore case, so the case flags change the stored DataType
        ''' text but not which entry matches.
        ''' </summary>
        Private _DataTypeDictionary As New Dictionary(Of String, DbDataTypeProperties)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly Property DataTypeDictionary As Dictionary(Of String, DbDataTypeProperties)
            Get
                Return _DataTypeDictionary
            End Get
        End Property

        ''' <summary>
        ''' Registers under the System.Data.DbType name, such as "String". MaxSelectLength becomes 0
        ''' through Nothing, which turns off the long-value select switch.
        ''' </summary>
        Friend Function AddDataType(dataType As System.Data.DbType, excelType As DbExcelType, dbType As DbTypeEx,
                                    dataTypeNameFormat As String, selectFieldFormat As String,
                                    isWhereSuitable As Boolean, sqlValueFormat As String,
                                    toStringFormat As String) As DbDataTypeProperties
            Return GetAddedDataType(dataType.ToString, excelType, dbType,
                                    dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat,
                                    toStringFormat, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Also stores the same object under its DbTypeEx name, but only if that key is free. The
        ''' first type registered for a DbTypeEx therefore stays its alias.
        ''' </summary>
        Friend Function AddDataType(dataType As String, excelType As DbExcelType, dbType As DbTypeEx,
                                    dataTypeNameFormat As String, selectFieldFormat As String,
                                    isWhereSuitable As Boolean, sqlValueFormat As String,
                                    Optional toStringFormat As String = Nothing) As DbDataTypeProperties
            Dim dataTypeProperty = GetAddedDataType(dataType, excelType, dbType,
                                    dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat,
                                    toStringFormat, Nothing, Nothing)
            Dim key = dbType.ToString
            If Not DataTypeDictionary.ContainsKey(key) Then
                DataTypeDictionary(key) = dataTypeProperty
            End If
            Return dataTypeProperty
        End Function

        Friend Function AddDataType(dataType As String, excelType As DbExcelType, dbType As DbTypeEx,
                                    dataTypeNameFormat As String, selectFieldFormat As String,
                                    isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String,
                                    maxSelectLength As Integer, maxSelectFieldFormat As String) As DbDataTypeProperties
            Return GetAddedDataType(dataType, excelType, dbType,
                                    dataTypeNameFormat, selectFieldFormat, isWhereSuitable, sqlValueFormat,
                                    toStringFormat, maxSelectLength, maxSelectFieldFormat)
        End Function

        ''' <summary>
        ''' Stores an existing object under an extra name and overwrites any entry with that name.
        ''' It leaves the Excel-type map and the object's own DataType unchanged.
        ''' </summary>
        Friend Function AddDataType(dataType As String, dataTypeProperties As DbDataTypeProperties) As DbDataTypeProperties
            If IsDataTypeInUppercase Then
                dataType = dataType.ToUpperInvariant()
            ElseIf IsDataTypeInLowercase Then
                dataType = dataType.ToLowerInvariant()
            End If
            DataTypeDictionary(dataType) = dataTypeProperties
            Return dataTypeProperties
        End Function

        ''' <summary>
        ''' The name entry is always overwritten, so registering a name again replaces it, while the
        ''' Excel-type map keeps the first registration.
        ''' </summary>
        Friend Function GetAddedDataType(dataType As String, excelType As DbExcelType, dbType As DbTypeEx,
                                         dataTypeNameFormat As String, selectFieldFormat As String,
                                         isWhereSuitable As Boolean, sqlValueFormat As String, toStringFormat As String,
                                         maxSelectLength As Integer, maxSelectFieldFormat As String) As DbDataTypeProperties
            If IsDataTypeInUppercase Then
                dataType = dataType.ToUpperInvariant()
            ElseIf IsDataTypeInLowercase Then
                dataType = dataType.ToLowerInvariant()
            End If

            Dim dataTypeProperty As New DbDataTypeProperties(Me, dataType, excelType, dbType,
                                                             dataTypeNameFormat,
                                                             selectFieldFormat, isWhereSuitable, sqlValueFormat,
                                                             toStringFormat, maxSelectLength, maxSelectFieldFormat)
            DataTypeDictionary(dataType) = dataTypeProperty

            If Not ValueDataTypeDictionary.ContainsKey(excelType) Then
                ValueDataTypeDictionary(excelType) = dataTypeProperty
            End If

            Return dataTypeProperty
        End Function


        ''' <summary>
        ''' Resolution runs in order: exact name, then server patterns, then a placeholder. An empty
        ''' name is looked up as "variant", and this method never returns Nothing.
        ''' </summary>
        Private Function GetDataTypeProperties(dataType As String, maxLength As Long?, precision As Integer?,
                                               scale As Integer?) As DbDataTypeProperties
            If String.IsNullOrEmpty(dataType) Then dataType = "variant"
            Dim dataTypeProperties As DbDataTypeProperties = Nothing
            If Not DataTypeDictionary.TryGetValue(dataType, dataTypeProperties) Then
                ' This runs only for unknown names. On MySQL, "enum('a','b')" resolves to the
                ' shared "enum" entry and "set(...)" to the "set" entry. If that base entry is
                ' missing, the code falls through to the placeholder.
                Select Case Server.ServerType
                    Case DbServerType.MySQL
                        If dataType.StartsWith("enum(", StringComparison.Ordinal) Then
                            If Not DataTypeDictionary.TryGetValue("enum", dataTypeProperties) Then Exit Select
                            Return dataTypeProperties
                        End If
                        If dataType.StartsWith("set(", StringComparison.Ordinal) Then
                            If Not DataTypeDictionary.TryGetValue("set", dataTypeProperties) Then Exit Select
                            Return dataTypeProperties
                        End If

                    Case DbServerType.PostgreSQL
                        If dataType.StartsWith("enum(", StringComparison.Ordinal) Then
                            If Not DataTypeDictionary.TryGetValue("enum", dataTypeProperties) Then Exit Select
                            Return dataTypeProperties
                        End If


                    Case DbServerType.Oracle
                        ' A precise Oracle interval such as "INTERVAL DAY(2) TO SECOND(6)" gets a
                        ' clone of the generic entry. The clone is registered under the full name
                        ' so later lookups hit it directly. Its name format becomes that literal
                        ' text, so FormatDataType returns it unchanged.
                        If dataType.StartsWith("INTERVAL DAY(", StringComparison.Ordinal) _
                            AndAlso dataType.IndexOf(") TO SECOND(", StringComparison.Ordinal) > 0 Then
                            If Not DataTypeDictionary.TryGetValue("INTERVAL DAY TO SECOND", dataTypeProperties) Then _
                                Exit Select
                            ' Clone does not copy SafeDataType because the constructor has no
                            ' parameter for it, so it is saved here and restored on the clone.
                            Dim safeDataType = dataTypeProperties.SafeDataType
                            dataTypeProperties = AddDataType(dataType, dataTypeProperties.Clone)
                            dataTypeProperties.SafeDataType = safeDataType
                            dataTypeProperties.DataTypeNameFormat = dataType
                            Return dataTypeProperties
                        End If
                        If dataType.StartsWith("INTERVAL YEAR(", StringComparison.Ordinal) _
                            AndAlso dataType.EndsWith(") TO MONTH", StringComparison.Ordinal) _
                            AndAlso DataTypeDictionary.TryGetValue("INTERVAL YEAR TO MONTH", dataTypeProperties) Then
                            dataTypeProperties = AddDataType(dataType, dataTypeProperties.Clone)
                            dataTypeProperties.DataTypeNameFormat = dataType
                            Return dataTypeProperties
                        End If
                End Select

                ' An unknown type gets a new placeholder each call, with Object type, format "{0}"
                ' and MaxSelectLength -1. It is read-only because it has no SQL value format, and
                ' it is never cached.
                Return New DbDataTypeProperties(Me, dataType, DbExcelType.Unknown, DbTypeEx.Object, "{0}",
                                                Nothing, False, Nothing, Nothing, -1, Nothing)
            End If

            ' if dataType already contains the precision, scale or length, try get the
            ' actual definition
            Dim actualDataType = dataTypeProperties.FormatDataType(maxLength, precision, scale)
            ' For example, the entry "varchar" with "{0}({1})" and length 10 formats to
            ' "varchar(10)". That entry replaces the base one only if it is registered.
            If Not String.Equals(dataType, actualDataType, StringComparison.OrdinalIgnoreCase) Then
                Dim actualDataTypeProperties As DbDataTypeProperties = Nothing
                If DataTypeDictionary.TryGetValue(actualDataType, actualDataTypeProperties) Then
                    dataTypeProperties = actualDataTypeProperties
                End If
            End If
            ' When the length exceeds a positive MaxSelectLength, a clone takes the alternate
            ' select format, so the shared entry stays unchanged. For example, a limit of 4000
            ' with a length of 8000 switches formats, while a limit of 0 or -1 never does.
            If dataTypeProperties.MaxSelectLength > 0 AndAlso maxLength.HasValue AndAlso maxLength > dataTypeProperties.MaxSelectLength Then
                dataTypeProperties = dataTypeProperties.Clone
                dataTypeProperties.SelectFieldFormat = dataTypeProperties.MaxSelectFieldFormat
            End If

            Return dataTypeProperties
        End Function

        ''' <summary>
        ''' A missing provider gives Nothing. Otherwise the server's catalogue resolves the name,
        ''' and GetSpecificDataTypes receives that entry plus the raw column details. Its result is
        ''' what callers get.
        ''' </summary>
        Public Shared Function GetDataTypeProperties(provider As DbProvider, isExcel As Boolean, dataType As String, maxLength As Long?,
                                                     precision As Integer?, scale As Integer?,
                                                     columnDefault As String) As DbDataTypeProperties
            If provider Is Nothing Then Return Nothing
            Dim dataTypeProperties = provider.Server.DataTypes.GetDataTypeProperties(dataType, maxLength, precision,
                                                                                     scale)
            Return provider.Server.GetSpecificDataTypes(provider, isExcel, dataTypeProperties, dataType, maxLength, precision, scale, columnDefault)
        End Function

        ''' <summary>
        ''' This lookup has no server patterns and no length handling. It tries the exact name, then
        ''' the trimmed text before the first parenthesis, so "decimal(10,2)" resolves to "decimal".
        ''' An empty name returns Nothing and an unknown one returns a placeholder.
        ''' </summary>
        Public Function GetDataTypeProperties(dataType As String) As DbDataTypeProperties
            If String.IsNullOrEmpty(dataType) Then Return Nothing
            Dim dataTypeProperties As DbDataTypeProperties = Nothing
            If DataTypeDictionary.TryGetValue(dataType, dataTypeProperties) Then
                Return dataTypeProperties
            End If
            If dataType.IndexOf("("c) > 0 AndAlso
               DataTypeDictionary.TryGetValue(dataType.Substring(0, dataType.IndexOf("("c)).Trim, dataTypeProperties) Then
                Return dataTypeProperties
            End If
            Return New DbDataTypeProperties(Me, dataType, DbExcelType.Unknown, DbTypeEx.Object, "{0}", Nothing, False,
                                            Nothing, Nothing, -1, Nothing)
        End Function

        ''' <summary>
        ''' Returns the first type registered for the Excel kind. If there is none, Time and Date
        ''' fall back to DateTime and DateTimeOffset falls back to String. Guid maps to RAW(16) on
        ''' Oracle, CHARACTER(36) on DB2 and CHAR(36) on MySQL through the private name lookup.
        ''' </summary>
        Public Function GetDataTypeProperties(valueType As DbExcelType) As DbDataTypeProperties
            Dim dataTypeProperties As DbDataTypeProperties = Nothing
            If ValueDataTypeDictionary.TryGetValue(valueType, dataTypeProperties) Then
                Return dataTypeProperties
            End If
            Select Case valueType
                Case DbExcelType.Time, DbExcelType.Date

                    If ValueDataTypeDictionary.TryGetValue(DbExcelType.DateTime,
                                                                    dataTypeProperties) Then
                        Return dataTypeProperties
                    End If

                Case DbExcelType.DateTimeOffset
                    If ValueDataTypeDictionary.TryGetValue(DbExcelType.String,
                                                                    dataTypeProperties) Then
                        Return dataTypeProperties
                    End If

                Case DbExcelType.Guid
                    Select Case Me.Server.ServerType
                        Case DbServerType.Oracle
                            Return Me.GetDataTypeProperties("RAW", 16, Nothing, Nothing)
                        Case DbServerType.DB2
                            Return Me.GetDataTypeProperties("CHARACTER", 36, Nothing, Nothing)
                        Case DbServerType.MySQL
                            Return Me.GetDataTypeProperties("CHAR", 36, Nothing, Nothing)
                    End Select
            End Select
            ' TryGetValue leaves Nothing when it fails, so Nothing here means no fallback matched,
            ' and an unnamed Object placeholder is returned.
            If dataTypeProperties Is Nothing Then
                Return New DbDataTypeProperties(Me, "", DbExcelType.Unknown,
                                                DbTypeEx.Object, "{0}", Nothing, False,
                                                Nothing, Nothing, -1, Nothing)
            End If
            Return dataTypeProperties
        End Function
    End Class
End Namespace
