' Reads and rewrites semicolon-separated key=value connection strings, matching keys without
' regard to case. Lookups use one of two primitives: GetTerm finds a key anywhere in the string
' and trims and unwraps its value, while ContainsTerm accepts a key only at the start or right
' after a semicolon and returns the raw text up to the next semicolon. The higher-level getters
' and Change functions choose which key to use by looking for markers in the string, such as
' Driver=, DSN= or a provider name, and they test these in a fixed order. Every member is Shared
' and keeps no state, and the Change and Remove functions return a new string rather than editing
' their input. The workbook-related helpers report their rewrite through a ByRef connection
' string.
Imports System.IO

Namespace DbCore

    Friend NotInheritable Class DbConnectionStrings

        ''' <summary>
        ''' The private constructor stops the class from being instantiated, since every member is
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Tries the keys in list order and returns the first non-empty value found by GetTerm, so
        ''' an earlier key that is present but empty does not block a later one. It returns Nothing
        ''' for an empty input or when no key has a value.
        ''' </summary>
        Friend Shared Function GetStringValue(connectionString As String, terms As IList(Of String)) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return Nothing
            End If
            Dim s As String
            For Each term As String In terms
                s = GetTerm(connectionString, term)
                If Not String.IsNullOrEmpty(s) Then
                    Return s
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Single-key form of the list overload, e.g. GetStringValue(s, "Data Source=").
        ''' </summary>
        Friend Shared Function GetStringValue(connectionString As String, term As String) As String
            Return GetStringValue(connectionString, New String() {term})
        End Function

        ''' <summary>
        ''' Single-key form of the list overload, e.g. GetNullableInteger(s, "Version=").
        ''' </summary>
        Friend Shared Function GetNullableInteger(connectionString As String, term As String) As Integer?
            Return GetNullableInteger(connectionString, New String() {term})
        End Function

        ''' <summary>
        ''' Converts the first non-empty value from the key list to an integer, and returns an empty
        ''' Integer? when the input is empty, no value is found or the text does not parse.
        ''' </summary>
        Friend Shared Function GetNullableInteger(connectionString As String, terms As IList(Of String)) As Integer?
            If String.IsNullOrEmpty(connectionString) Then
                Return New Integer?()
            End If
            Dim v As String = GetStringValue(connectionString, terms)
            If String.IsNullOrEmpty(v) Then
                Return New Integer?()
            End If
            Dim n As Integer
            ' AllowDecimalPoint without AllowLeadingSign means "12" and "12.0" give 12, while
            ' "12.5" and "-1" fail and come back empty. GetTerm has already trimmed any
            ' surrounding spaces.
            If Integer.TryParse(v, System.Globalization.NumberStyles.AllowDecimalPoint, System.Globalization.CultureInfo.InvariantCulture, n) Then
                Return New Integer?(n)
            End If
            Return New Integer?()
        End Function

        ''' <summary>
        ''' The first key with a non-empty value decides the result: TRUE or YES in any case gives
        ''' True, anything else gives False, and later keys are not checked. Unlike the single-value
        ''' overload, this one does not accept SSPI.
        ''' </summary>
        Friend Shared Function GetBooleanValue(connectionString As String, terms As IList(Of String)) As Boolean
            If String.IsNullOrEmpty(connectionString) Then
                Return False
            End If
            Dim s As String
            For Each term As String In terms
                s = GetTerm(connectionString, term)
                If Not String.IsNullOrEmpty(s) Then
                    Select Case UCase(s)
                        Case "TRUE", "YES"
                            Return True
                        Case Else
                            Return False
                    End Select
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Finds name anywhere in s, ignoring case, so it does not require the name to start the
        ''' string or follow a semicolon. It then takes the text after the name and unwraps it. For
        ''' example, Server= in "Server=abc;Database=x" gives "abc".
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough>
        Private Shared Function GetTerm(s As String, name As String) As String
            If String.IsNullOrEmpty(s) Then
                Return Nothing
            End If
            Dim i As Integer = s.IndexOf(name, StringComparison.OrdinalIgnoreCase)
            If i < 0 Then
                ' The name is missing, so this returns an empty string; Nothing is returned only
                ' for an empty input.
                Return String.Empty
            End If
            s = s.Substring(i + name.Length).Trim
            If String.IsNullOrEmpty(s) Then
                Return String.Empty
            End If
            ' With a quoted value the text runs to the next quote, so semicolons inside it are
            ' kept: Data Source="C:\a;b.mdb";x=1 gives C:\a;b.mdb. If there is no closing quote
            ' the result is empty.
            If s.Substring(0, 1) = """" Then
                If s.Length = 1 OrElse s.IndexOf(""""c, 1) < 0 Then
                    Return String.Empty
                End If
                s = s.Substring(1, s.IndexOf(""""c, 1) - 1).Trim
            ElseIf s.Substring(0, 1) = "{" Then
                If s.Length = 1 OrElse s.IndexOf("}"c, 1) < 0 Then
                    Return String.Empty
                End If
                s = s.Substring(1, s.IndexOf("}"c, 1) - 1).Trim
            ElseIf s.IndexOf(";"c) >= 0 Then
                s = s.Substring(0, s.IndexOf(";"c)).Trim
            End If
            ' A single trailing quote left on an unwrapped value is dropped, so abc" becomes abc.
            If s.EndsWith("""", StringComparison.Ordinal) Then
                s = s.Substring(0, s.Length - 1).Trim
            End If
            Return s
        End Function

        ''' <summary>
        ''' Returns Nothing for an empty input and an empty string when Data Source= does not
        ''' appear.
        ''' </summary>
        Friend Shared Function DataSource(connectionString As String) As String
            Return GetTerm(connectionString, "Data Source=")
        End Function

        ''' <summary>
        ''' Picks the host key from what kind of string it is. The branches are tested in order: the
        ''' DB2 ODBC driver uses Hostname=, any other Driver= or DSN= string uses Server=, the DB2
        ''' OLE DB provider uses Location=, and a descriptor string is assembled by OracleServer.
        ''' Any other string falls through to the plain Server=, Data Source=, Account= and Host=
        ''' keys.
        ''' </summary>
        Friend Shared Function Server(connectionString As String) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return Nothing
            End If
            Dim result As String = Nothing
            If connectionString.IndexOf("IBM DB2 ODBC", StringComparison.OrdinalIgnoreCase) > 0 AndAlso
               connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                result = GetTerm(connectionString, "Hostname=")
            ElseIf connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
                   connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                result = GetTerm(connectionString, "Server=")
            ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 AndAlso
                   ContainsTerm(connectionString, "Provider=") Then
                result = GetTerm(connectionString, "Location=")
            ElseIf connectionString.IndexOf("(DESCRIPTION=(ADDRESS_LIST=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                result = OracleServer(connectionString)
            ElseIf Not ContainsTerm(connectionString, "Server=", result) AndAlso
                   Not ContainsTerm(connectionString, "Data Source=", result) Then
                ' Reached only when neither Server= nor Data Source= begins a segment; otherwise
                ' ContainsTerm has already put that raw value into result.
                If ContainsTerm(connectionString, "Account=") Then
                    result = SnowflakeServer(connectionString)
                Else
                    Call ContainsTerm(connectionString, "Host=", result)
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' An explicit Host= value is used first. Without one, the Account= value is extended with
        ''' the default domain suffix unless it already ends with it, ignoring case.
        ''' </summary>
        Private Shared Function SnowflakeServer(connectionString As String) As String
            Dim value As String = GetTerm(connectionString, "Host=")
            If Not String.IsNullOrEmpty(value) Then
                Return value
            End If
            value = GetTerm(connectionString, "Account=")
            If String.IsNullOrEmpty(value) Then
                Return Nothing
            End If
            Dim defaultDomain As String = ".snowflakecomputing.com"
            If Not value.EndsWith(defaultDomain, StringComparison.OrdinalIgnoreCase) Then
                value &= defaultDomain
            End If
            Return value
        End Function

        ''' <summary>
        ''' Builds host/service from the HOST=, PORT= and SERVICE_NAME= entries inside a
        ''' parenthesised descriptor. For example, (HOST=h1)(PORT=1521)...(SERVICE_NAME=svc) gives
        ''' "h1/svc".
        ''' </summary>
        Private Shared Function OracleServer(connectionString As String) As String
            Dim host As String = GetOracleTerm(connectionString, "HOST=")
            Dim oraclePort As String = GetOracleTerm(connectionString, "PORT=")
            Dim service As String = GetOracleTerm(connectionString, "SERVICE_NAME=")
            ' Port 1521 is left out of the result, while any other port is kept, so PORT=1522
            ' gives "h1:1522/svc".
            If String.Equals(oraclePort, "1521") Then
                Return host & "/" & service
            Else
                Return host & ":" & oraclePort & "/" & service
            End If
        End Function

        ''' <summary>
        ''' GetTerm would return everything up to a semicolon, for example "h1)(PORT=1521)))...".
        ''' This function cuts that at the first closing parenthesis to leave "h1".
        ''' </summary>
        <System.Diagnostics.DebuggerStepThrough>
        Private Shared Function GetOracleTerm(s As String, name As String) As String
            Dim value As String = GetTerm(s, name)
            If value.IndexOf(")"c) >= 0 Then
                value = value.Substring(0, value.IndexOf(")"c))
            End If
            Return value
        End Function

        ''' <summary>
        ''' Uses the same marker order as Server: Driver= or DSN= reads Database=, the DB2 OLE DB
        ''' provider reads Data Source=, and any other string tries Database=, then Initial
        ''' Catalog=, then Db=. The last group returns raw, untrimmed values.
        ''' </summary>
        Friend Shared Function Database(connectionString As String) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return Nothing
            End If
            Dim result As String = Nothing
            If connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                result = GetTerm(connectionString, "Database=")
            ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 Then
                result = GetTerm(connectionString, "Data Source=")
            ElseIf Not ContainsTerm(connectionString, "Database=", result) AndAlso
                   Not ContainsTerm(connectionString, "Initial Catalog=", result) Then
                Call ContainsTerm(connectionString, "Db=", result)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Chooses which key to rewrite with the same marker tests as Database. Every branch passes
        ''' addNew=True, so the key is added when it is missing.
        ''' </summary>
        Friend Shared Function ChangeDatabase(connectionString As String, newDatabase As String) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return Nothing
            End If
            If connectionString.IndexOf("Driver=", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               connectionString.IndexOf("DSN=", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return ChangeTermValue(connectionString, "Database=", newDatabase, True)
            ElseIf connectionString.IndexOf("IBMDADB2", StringComparison.OrdinalIgnoreCase) > 0 Then
                Return ChangeTermValue(connectionString, "Data Source=", newDatabase, True)
            ElseIf ContainsTerm(connectionString, "Database=") Then
                Return ChangeTermValue(connectionString, "Database=", newDatabase, True)
            ElseIf ContainsTerm(connectionString, "db=") Then
                Return ChangeTermValue(connectionString, "db=", newDatabase, True)
            End If
            ' When no recognised database key is found, Initial Catalog= is rewritten, or appended
            ' if it is absent.
            Return ChangeTermValue(connectionString, "Initial Catalog=", newDatabase, True)
        End Function

        ''' <summary>
        ''' Convenience overload that lets the lookup choose the key and throws away the key it
        ''' picked.
        ''' </summary>
        Friend Shared Function FileName(connectionString As String) As String
            Return FileName(connectionString, Nothing)
        End Function

        ''' <summary>
        ''' If the caller passes fileNameTerm, only that key is read, and Nothing is returned when
        ''' it is absent. Otherwise a key is chosen from markers in the string, such as provider
        ''' names or wildcard file patterns, and the chosen key is written back to fileNameTerm.
        ''' </summary>
        Friend Shared Function FileName(connectionString As String, ByRef fileNameTerm As String) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return Nothing
            End If
            Dim file As String = Nothing
            If String.IsNullOrEmpty(fileNameTerm) Then
                If connectionString.IndexOf("Microsoft.Jet.OLEDB.4.0", StringComparison.OrdinalIgnoreCase) > 0 OrElse
                   connectionString.IndexOf("Microsoft.ACE.OLEDB", StringComparison.OrdinalIgnoreCase) > 0 OrElse
                   connectionString.IndexOf("VFPOLEDB", StringComparison.OrdinalIgnoreCase) > 0 Then
                    For Each term As String In {"Data Source="}
                        If ContainsTerm(connectionString, term, file) Then
                            fileNameTerm = term
                            Exit For
                        End If
                    Next
                ElseIf connectionString.IndexOf("*.dbf", StringComparison.OrdinalIgnoreCase) > 0 OrElse
                       connectionString.IndexOf("*.xls", StringComparison.OrdinalIgnoreCase) > 0 OrElse
                       connectionString.IndexOf("*.csv", StringComparison.OrdinalIgnoreCase) > 0 Then
                    For Each term As String In {"dbq="}
                        If ContainsTerm(connectionString, term, file) Then
                            fileNameTerm = term
                            Exit For
                        End If
                    Next
                Else
                    ' Initial File Name= is tried before AttachDbFileName=. If a key is present
                    ' but its value is empty, that empty string is returned at once with
                    ' fileNameTerm set, and the steps below are skipped.
                    For Each term As String In {"Initial File Name=", "AttachDbFileName="}
                        If ContainsTerm(connectionString, term, file) Then
                            fileNameTerm = term
                            If Not String.IsNullOrEmpty(file) Then
                                Exit For
                            End If
                            Return file
                        End If
                    Next
                    ' file is still Nothing only when neither key appeared, and only then is Data
                    ' Source= tried for strings that mention .sdf or .db.
                    If file Is Nothing Then
                        If connectionString.IndexOf(".sdf", StringComparison.OrdinalIgnoreCase) > 0 OrElse
                           connectionString.IndexOf(".db", StringComparison.OrdinalIgnoreCase) > 0 Then
                            For Each term As String In {"Data Source="}
                                If ContainsTerm(connectionString, term, file) Then
                                    fileNameTerm = term
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
            ElseIf Not ContainsTerm(connectionString, fileNameTerm, file) Then
                Return Nothing
            End If
            ' One matching pair of surrounding quotes or square brackets is removed, because
            ' ContainsTerm returns values unwrapped; for example "[C:\x.mdb]" gives C:\x.mdb.
            If Not String.IsNullOrEmpty(file) Then
                If file(0) = """"c AndAlso file(file.Length - 1) = """"c Then
                    file = file.Substring(1, file.Length - 2)
                ElseIf file(0) = "["c AndAlso file(file.Length - 1) = "]"c Then
                    file = file.Substring(1, file.Length - 2)
                End If
            End If
            Return file
        End Function

        ''' <summary>
        ''' Returns the raw value of the first user key that begins a segment, in the listed order,
        ''' or Nothing. Because ContainsTerm needs a semicolon before the key, USER= cannot match
        ''' inside USER ID=.
        ''' </summary>
        Friend Shared Function UserName(connectionString As String) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return Nothing
            End If
            Dim v As String = Nothing
            For Each term As String In {"UID=", "USER ID=", "USERID=", "USERNAME=", "USER=", "UIC="}
                If ContainsTerm(connectionString, term, v) Then
                    Return v
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Rewrites the first user key found, in the same order as UserName. addNew is False, so a
        ''' string with no user key is returned unchanged.
        ''' </summary>
        Friend Shared Function ChangeUserName(connectionString As String, newUserName As String) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return Nothing
            End If
            For Each term As String In {"UID=", "USER ID=", "USERID=", "USERNAME=", "USER=", "UIC="}
                If ContainsTerm(connectionString, term) Then
                    Return ChangeTermValue(connectionString, term, newUserName, False)
                End If
            Next
            Return connectionString
        End Function

        ''' <summary>
        ''' PWD= is checked before PASSWORD=, and the value is returned exactly as written, with no
        ''' trimming or unquoting.
        ''' </summary>
        Friend Shared Function Password(connectionString As String) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return Nothing
            End If
            Dim v As String = Nothing
            For Each term As String In {"PWD=", "PASSWORD="}
                If ContainsTerm(connectionString, term, v) Then
                    Return v
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Rewrites only an existing PWD= or PASSWORD= key and never adds one.
        ''' </summary>
        Friend Shared Function ChangePassword(connectionString As String, newPassword As String) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return Nothing
            End If
            For Each term As String In {"PWD=", "PASSWORD="}
                If ContainsTerm(connectionString, term) Then
                    Return ChangeTermValue(connectionString, term, newPassword, False)
                End If
            Next
            Return connectionString
        End Function

        ''' <summary>
        ''' True only when term begins the string or directly follows a semicolon, ignoring case, so
        ''' a space after the semicolon ("; Pwd=") stops the match.
        ''' </summary>
        Friend Shared Function ContainsTerm(connectionString As String, term As String) As Boolean
            Return Not String.IsNullOrEmpty(connectionString) AndAlso
           (connectionString.StartsWith(term, StringComparison.OrdinalIgnoreCase) OrElse
            connectionString.IndexOf(";" & term, StringComparison.OrdinalIgnoreCase) >= 0)
        End Function

        ''' <summary>
        ''' Sets value only on a match, so callers can chain several calls through the same ByRef
        ''' variable and keep the first hit. For example, PWD= in "a=1;Pwd=x;b=2" is found at 3, the
        ''' next semicolon is at 9, and value becomes "x".
        ''' </summary>
        Friend Shared Function ContainsTerm(connectionString As String, term As String, ByRef value As String) As Boolean
            If String.IsNullOrEmpty(connectionString) Then
                Return False
            End If
            Dim index As Integer = If(connectionString.StartsWith(term, StringComparison.OrdinalIgnoreCase), 0, connectionString.IndexOf(";" & term, StringComparison.OrdinalIgnoreCase))
            If index < 0 Then
                Return False
            End If
            ' The search for the ending semicolon starts inside the key text, so a semicolon
            ' within the key cannot end the value early.
            Dim n As Integer = connectionString.IndexOf(";"c, index + term.Length)
            If connectionString(index) = ";" Then
                index += 1
            End If
            index += term.Length
            If n < 0 Then
                value = connectionString.Substring(index)
            Else
                value = connectionString.Substring(index, n - index)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Replaces the value of term, or appends ";term=newValue" when the value is empty and
        ''' addNew is set. With an empty input it returns term &amp; newValue when addNew is set,
        ''' and Nothing otherwise.
        ''' </summary>
        Friend Shared Function ChangeTermValue(connectionString As String, term As String, newValue As String, addNew As Boolean) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return If(addNew, term & newValue, Nothing)
            ElseIf String.IsNullOrEmpty(term) Then
                Return connectionString
            End If
            Dim value As String = GetTerm(connectionString, term)
            If Not String.IsNullOrEmpty(value) Then
                ' GetTerm gives the unwrapped, trimmed value, so this literal search for term &
                ' value fails for quoted, braced or space-padded values, and the string is then
                ' returned unchanged.
                Dim index As Integer = connectionString.IndexOf(term & value, StringComparison.OrdinalIgnoreCase)
                If index < 0 Then
                    Return connectionString
                End If
                ' When the value runs to the end of the string, the new value is just appended
                ' after the key.
                If index + term.Length + value.Length = connectionString.Length Then
                    Return connectionString.Substring(0, index + term.Length) & newValue
                End If
                ' Example: "Server=a;Database=old;x=1" with Database= and "new" finds index 9,
                ' replaces the three characters at 18, and gives "Server=a;Database=new;x=1".
                Return connectionString.Remove(index + term.Length, value.Length).Insert(index + term.Length, newValue)
            ElseIf addNew Then
                Return connectionString & ";" & term & newValue
            End If
            Return connectionString
        End Function

        ''' <summary>
        ''' Removes the whole key=value segment for a key given without its "=". Removing B from
        ''' "B=2;C=3" gives "C=3", from "A=1;B=2" gives "A=1", and a string holding only that key
        ''' gives Nothing.
        ''' </summary>
        Friend Shared Function RemoveTerm(connectionString As String, term As String) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return Nothing
            End If
            ' The term is passed without its "="; both the match at the very start and the
            ' ";term=" search ignore case.
            Dim index As Integer = If(connectionString.StartsWith(term & "=", StringComparison.OrdinalIgnoreCase), 0, connectionString.IndexOf(";" & term & "=", StringComparison.OrdinalIgnoreCase))
            If index < 0 Then
                Return connectionString
            End If
            Dim n As Integer = connectionString.IndexOf(";"c, index + term.Length)
            If n < 0 Then
                If index = 0 Then
                    Return Nothing
                Else
                    Return connectionString.Substring(0, index)
                End If
            ElseIf index = 0 Then
                Return connectionString.Substring(n + 1)
            Else
                Return connectionString.Remove(index, n - index + 1)
            End If
        End Function

        ''' <summary>
        ''' An empty connection string counts as integrated security, while a non-empty string
        ''' without either key counts as not. The value goes through the single-value
        ''' GetBooleanValue, so "SSPI" gives True.
        ''' </summary>
        Friend Shared Function IntegratedSecurity(connectionString As String) As Boolean
            If String.IsNullOrEmpty(connectionString) Then
                Return True
            End If
            Dim v As String = Nothing
            For Each term As String In {"Integrated Security=", "Trusted_Connection="}
                If ContainsTerm(connectionString, term, v) Then
                    Return GetBooleanValue(v)
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Only an Encrypt= value of TRUE or YES, in any case, gives True; an absent key or an
        ''' empty input gives False.
        ''' </summary>
        Friend Shared Function Encrypt(connectionString As String) As Boolean
            If String.IsNullOrEmpty(connectionString) Then
                Return False
            End If
            Dim v As String = Nothing
            For Each term As String In {"Encrypt="}
                If ContainsTerm(connectionString, term, v) Then
                    Return GetBooleanValue(v)
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Reads TrustServerCertificate= the same way Encrypt reads Encrypt=.
        ''' </summary>
        Friend Shared Function Trust(connectionString As String) As Boolean
            If String.IsNullOrEmpty(connectionString) Then
                Return False
            End If
            Dim v As String = Nothing
            For Each term As String In {"TrustServerCertificate="}
                If ContainsTerm(connectionString, term, v) Then
                    Return GetBooleanValue(v)
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Compares the upper-cased value with TRUE, YES and SSPI. Surrounding spaces or quotes are
        ''' not removed, so " true" gives False.
        ''' </summary>
        Friend Shared Function GetBooleanValue(value As String) As Boolean
            If Not String.IsNullOrEmpty(value) Then
                Select Case UCase(value)
                    Case "TRUE", "YES", "SSPI"
                        Return True
                    Case Else
                        Return False
                End Select
            End If
            Return False
        End Function

        ''' <summary>
        ''' Uses GetTerm, so the result is Nothing for an empty input and an empty string when the
        ''' key is absent.
        ''' </summary>
        Friend Shared Function CodePage(connectionString As String) As String
            Return GetTerm(connectionString, "CodePage=")
        End Function

        Friend Shared Function Port(connectionString As String) As String
            Return GetTerm(connectionString, "Port=")
        End Function

        ''' <summary>
        ''' Puts the port after the host part and keeps any path or instance suffix. For example,
        ''' "host\inst", "1433", "," gives "host,1433\inst", and "host:1521/svc", "1522", ":" gives
        ''' "host:1522/svc".
        ''' </summary>
        Friend Shared Function AddPort(server As String, port As String, delimiter As String) As String
            If String.IsNullOrEmpty(server) Then
                Return delimiter & port
            End If
            Dim extension As String
            If server.IndexOf("/"c) > 0 Then
                extension = server.Substring(server.IndexOf("/"c))
                server = server.Substring(0, server.IndexOf("/"c))
            ElseIf server.IndexOf("\"c) > 0 Then
                extension = server.Substring(server.IndexOf("\"c))
                server = server.Substring(0, server.IndexOf("\"c))
            Else
                extension = String.Empty
            End If
            ' An existing port after the delimiter is dropped before the new one is added. An
            ' empty server gives just delimiter & port.
            If server.IndexOf(delimiter, StringComparison.Ordinal) > 0 Then
                server = server.Substring(0, server.IndexOf(delimiter, StringComparison.Ordinal))
            End If
            Return server & delimiter & port & extension
        End Function

        ''' <summary>
        ''' Replaces only the first %NAME% pair with the value of that environment variable. If
        ''' there is no closing %, or the variable is unset or empty, the input is returned
        ''' unchanged.
        ''' </summary>
        Friend Shared Function ExpandConnectionString(connectionString As String) As String
            If String.IsNullOrEmpty(connectionString) Then
                Return connectionString
            End If
            Dim index As Integer = connectionString.IndexOf("%"c)
            If index < 0 Then
                Return connectionString
            End If
            Dim n As Integer = connectionString.IndexOf("%"c, index + 1)
            If n < 0 Then
                Return connectionString
            End If
            ' Example: with DIR set to D:\data, "Data Source=%DIR%\a.db" becomes "Data
            ' Source=D:\data\a.db".
            Dim text As String = Environment.GetEnvironmentVariable(connectionString.Substring(index + 1, n - index - 1))
            If String.IsNullOrEmpty(text) Then
                Return connectionString
            End If
            Return connectionString.Remove(index, n - index + 1).Insert(index, text)
        End Function

        ''' <summary>
        ''' Rewrites the file key to a full path under workbookDirectory when the stored name is not
        ''' already an existing file with a directory part. An empty or "." name falls back to
        ''' workbookFileName. It returns True only when the combined path exists and the string was
        ''' rewritten.
        ''' </summary>
        Friend Shared Function IsExpandedFileConnectionString(term As String, ByRef connectionString As String, workbookDirectory As String, workbookFileName As String) As Boolean
            Dim s As String = FileName(connectionString, term)
            ' Any exception from the path calls, such as Path.Combine receiving a Nothing file
            ' name, is caught and reported as False, leaving connectionString unchanged.
            Try
                If Not String.IsNullOrEmpty(Path.GetDirectoryName(s)) AndAlso
                   s <> "." AndAlso File.Exists(s) Then
                    Return False
                End If
                Dim filePath As String = s
                If Not String.IsNullOrEmpty(workbookFileName) AndAlso (s = "." OrElse String.IsNullOrEmpty(s)) Then
                    filePath = workbookFileName
                End If
                ' A bare drive such as "D:" gets a backslash, because Path.Combine("D:", "x")
                ' would give the drive-relative "D:x".
                If Not String.IsNullOrEmpty(workbookDirectory) AndAlso workbookDirectory.Chars(workbookDirectory.Length - 1) = ":" Then
                    workbookDirectory &= "\"
                End If
                filePath = Path.Combine(workbookDirectory, filePath)
                If File.Exists(filePath) Then
                    connectionString = ChangeTermValue(connectionString, term, filePath, True)
                    Return True
                End If
            Catch ex As Exception
            End Try
            Return False
        End Function

        ''' <summary>
        ''' An empty or "." folder value is replaced with workbookDirectory plus a trailing
        ''' backslash, and the key is added if missing. This happens without checking that the
        ''' folder exists.
        ''' </summary>
        Friend Shared Function IsExpandedFolderConnectionString(term As String, ByRef connectionString As String, workbookDirectory As String) As Boolean
            Dim s As String = FileName(connectionString, term)
            If String.IsNullOrEmpty(s) OrElse s = "." Then
                s = workbookDirectory & "\"
                connectionString = ChangeTermValue(connectionString, term, s, True)
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Splits an optional "PREFIX;rest" form into a provider name and a connection string.
        ''' Provider= and Driver= strings pass through whole. OLEDB and ODBC prefixes, in any case,
        ''' map to the System.Data provider names, and any other prefix is kept as given.
        ''' </summary>
        Friend Shared Sub ParseExcelConnectionString(excelConnectionString As String, ByRef providerName As String, ByRef connectionString As String)
            If String.IsNullOrEmpty(excelConnectionString) Then
                Exit Sub
            End If
            If excelConnectionString.StartsWith("Provider=", StringComparison.OrdinalIgnoreCase) Then
                providerName = "System.Data.OleDb"
                connectionString = excelConnectionString
            ElseIf excelConnectionString.StartsWith("Driver=", StringComparison.OrdinalIgnoreCase) Then
                providerName = "System.Data.Odbc"
                connectionString = excelConnectionString
            Else
                ' With no semicolon, or one only at the very end, the ByRef outputs keep whatever
                ' values the caller passed in.
                Dim index As Integer = excelConnectionString.IndexOf(";"c)
                If index < 0 OrElse index = excelConnectionString.Length - 1 Then
                    Exit Sub
                End If
                providerName = excelConnectionString.Substring(0, index)
                connectionString = excelConnectionString.Substring(index + 1)
                Select Case providerName.ToUpperInvariant
                    Case "OLEDB"
                        providerName = "System.Data.OleDb"
                    Case "ODBC"
                        providerName = "System.Data.Odbc"
                End Select
            End If
        End Sub

    End Class

End Namespace
