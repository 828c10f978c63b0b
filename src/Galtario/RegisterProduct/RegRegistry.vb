Option Explicit On
Option Strict On

Namespace Global.Galtario.RegisterProduct
''' <summary>
''' The registration store of one product version: its codes, licensee, install data and online
''' activation state, kept in the Windows registry. The registry is read only
''' <c>If OperatingSystem.IsWindows</c>, as in RCode; elsewhere nothing is read or written, so the
''' copy reads as unregistered.
''' </summary>
Friend NotInheritable Class RegRegistry
    Private Sub New()
        ' void.
    End Sub

    Private Const UserRoot As String = "HKEY_CURRENT_USER\Software\"
    Private Const MachineRoot As String = "HKEY_LOCAL_MACHINE\Software\"
    Private Const RegistrationKey As String = "\Registration"

    Private Shared _RegCompanyKey As String
    ''' <summary>
    ''' The company key under Software, with its trailing backslash, for example "Company\".
    ''' Setting it points the key names at the new location.
    ''' </summary>
    Friend Shared Property RegCompanyKey As String
        Get
            Return _RegCompanyKey
        End Get
        Set(value As String)
            _RegCompanyKey = value
            ResetKeyNames()
        End Set
    End Property

    Private Shared _ProductAndVersion As String
    ''' <summary>
    ''' The product and version root under the company key, for example "product\6.0". Setting it
    ''' points the key names at the new location.
    ''' </summary>
    Friend Shared Property ProductAndVersion As String
        Get
            Return _ProductAndVersion
        End Get
        Set(value As String)
            _ProductAndVersion = value
            ResetKeyNames()
        End Set
    End Property

    Private Shared _UserKeyName As String
    ''' <summary>
    ''' The full name of the current user's registration key, such as
    ''' HKEY_CURRENT_USER\Software\Company\product\6.0\Registration. An installer running under
    ''' another account assigns the HKEY_USERS form for that user.
    ''' </summary>
    Friend Shared Property UserKeyName As String
        Get
            If _UserKeyName Is Nothing Then _UserKeyName = BuildKeyName(UserRoot)
            Return _UserKeyName
        End Get
        Set(value As String)
            _UserKeyName = value
        End Set
    End Property

    ''' <summary>
    ''' The registration key of an installation for all users.
    ''' </summary>
    Private Shared ReadOnly Property MachineKeyName As String
        Get
            Return BuildKeyName(MachineRoot)
        End Get
    End Property

    Private Shared _GetKeyName As String
    ''' <summary>
    ''' The key the registration values are read from and written to: the user's key unless
    ''' SelectRegistryByRegisteredProduct chose the all-users key, or a caller assigned another.
    ''' </summary>
    Friend Shared Property GetKeyName As String
        Get
            If _GetKeyName Is Nothing Then Return UserKeyName
            Return _GetKeyName
        End Get
        Set(value As String)
            _GetKeyName = value
        End Set
    End Property

    Private Shared Function BuildKeyName(root As String) As String
        Return root & RegCompanyKey & ProductAndVersion & RegistrationKey
    End Function

    Private Shared Sub ResetKeyNames()
        _UserKeyName = Nothing
        _GetKeyName = Nothing
    End Sub

#Region " Stored values "

    Friend Shared Property ProductCode As String
        Get
            Return GetString(GetKeyName, "ProductCode")
        End Get
        Set(value As String)
            SetString(GetKeyName, "ProductCode", value)
        End Set
    End Property

    Friend Shared Property RegistrationCode As String
        Get
            Return GetString(GetKeyName, "RegistrationCode")
        End Get
        Set(value As String)
            SetString(GetKeyName, "RegistrationCode", value)
        End Set
    End Property

    Friend Shared Property ActivationCode As String
        Get
            Return GetString(GetKeyName, "ActivationCode")
        End Get
        Set(value As String)
            SetString(GetKeyName, "ActivationCode", value)
        End Set
    End Property

    ''' <summary>
    ''' The "major.minor" version that was last installed or run.
    ''' </summary>
    Friend Shared Property InstallVersion As String
        Get
            Return GetString(GetKeyName, "InstallVersion")
        End Get
        Set(value As String)
            SetString(GetKeyName, "InstallVersion", value)
        End Set
    End Property

    Friend Shared Property FirstName As String
        Get
            Return GetString(GetKeyName, "FirstName")
        End Get
        Set(value As String)
            SetString(GetKeyName, "FirstName", value)
        End Set
    End Property

    Friend Shared Property LastName As String
        Get
            Return GetString(GetKeyName, "LastName")
        End Get
        Set(value As String)
            SetString(GetKeyName, "LastName", value)
        End Set
    End Property

    Friend Shared Property Company As String
        Get
            Return GetString(GetKeyName, "Company")
        End Get
        Set(value As String)
            SetString(GetKeyName, "Company", value)
        End Set
    End Property

    ''' <summary>
    ''' First and last name joined by a space, without surrounding spaces when one is missing.
    ''' </summary>
    Friend Shared ReadOnly Property FullName As String
        Get
            Return (FirstName & " " & LastName).Trim()
        End Get
    End Property

    ''' <summary>
    ''' The licensee text the registration code is built from. The order and the single spaces
    ''' must match RegConfiguration's activation files.
    ''' </summary>
    Private Shared ReadOnly Property Licensee As String
        Get
            Return FirstName & " " & LastName & " " & Company
        End Get
    End Property

    ''' <summary>
    ''' The install date is stored with an install id made from it and the processor, so a date
    ''' copied from another machine or edited by hand reads as Date.MinValue.
    ''' </summary>
    Friend Shared Property InstallDate As Date
        Get
            Return GetInstallDate(GetKeyName)
        End Get
        Set(value As Date)
            SetInstallDate(GetKeyName, value)
        End Set
    End Property

    ''' <summary>
    ''' Whether the user allowed the activation code to be renewed online. Off when not stored.
    ''' </summary>
    Friend Shared Property AutoActivation As Boolean
        Get
            Return GetInteger(GetKeyName, "AutoActivation", 0) <> 0
        End Get
        Set(value As Boolean)
            SetInteger(GetKeyName, "AutoActivation", If(value, 1, 0))
        End Set
    End Property

    ''' <summary>
    ''' The time of the last failed or unchanged online activation; Date.MinValue when none.
    ''' </summary>
    Friend Shared Property AutoActivationLastDate As Date
        Get
            Return GetDate(GetKeyName, "AutoActivationLastDate")
        End Get
        Set(value As Date)
            SetDate(GetKeyName, "AutoActivationLastDate", value)
        End Set
    End Property

    ''' <summary>
    ''' The HTTP status or network error code of that attempt; 0 when none.
    ''' </summary>
    Friend Shared Property AutoActivationLastResult As Integer
        Get
            Return GetInteger(GetKeyName, "AutoActivationLastResult", 0)
        End Get
        Set(value As Integer)
            SetInteger(GetKeyName, "AutoActivationLastResult", value)
        End Set
    End Property

#End Region

#Region " Registration checks "

    ''' <summary>
    ''' Checks the stored codes against the major version of the running assembly.
    ''' </summary>
    Friend Shared Function IsCodeOK() As Boolean
        Return IsCodeOK(RegFunctions.Version.Major.ToString(Globalization.CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Checks the stored codes: the activation code must be signed for the registration code and
    ''' the version, and the registration code must fit the product code, the licensee and this
    ''' machine.
    ''' </summary>
    ''' <param name="productVersion">A version such as "6.0"; only its major number counts.</param>
    Friend Shared Function IsCodeOK(productVersion As String) As Boolean
        If String.IsNullOrEmpty(productVersion) Then Return False

        Dim dot As Integer = productVersion.IndexOf("."c)
        Dim majorText As String = If(dot >= 0, productVersion.Substring(0, dot), productVersion)
        Dim majorVersion As Integer
        If Not Integer.TryParse(majorText, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, majorVersion) Then Return False

        Dim regCode As String = RegistrationCode
        Try
            Return ACode.Verify(regCode, ActivationCode, majorVersion) AndAlso RCode.Verify(ProductCode, regCode, Licensee)
        Catch ex As ArgumentException
            ' ACode.Verify cuts the first three characters before its own guard, so a stored code
            ' shorter than that throws; such a store is simply not registered.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The last day the stored activation code is accepted: the date part of a
    ''' "version.date.signature" or "date.signature" code. A code without a date never expires and
    ''' gives Date.MaxValue.
    ''' </summary>
    Friend Shared Function SubscriptionExpirationDate() As Date
        Dim actCode As String = ActivationCode
        If String.IsNullOrEmpty(actCode) Then Return Date.MaxValue

        ' The same parts ACode.Verify reads; a version prefix alone does not parse as a date.
        Dim parts As String() = actCode.Split("."c)
        Dim dateText As String = Nothing
        If parts.Length = 3 Then
            dateText = parts(1)
        ElseIf parts.Length = 2 Then
            dateText = parts(0)
        End If

        Dim expirationDate As Date
        If dateText IsNot Nothing AndAlso Date.TryParseExact(dateText, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, expirationDate) Then
            Return expirationDate
        End If

        Return Date.MaxValue
    End Function

    ''' <summary>
    ''' Chooses the key to read: the user's key when it holds a valid registration, else the
    ''' all-users key when that one does, else the user's key.
    ''' </summary>
    Friend Shared Sub SelectRegistryByRegisteredProduct()
        _GetKeyName = Nothing
        If Not OperatingSystem.IsWindows Then Return
        If IsCodeOK() Then Return

        _GetKeyName = MachineKeyName
        If IsCodeOK() Then Return

        _GetKeyName = Nothing
    End Sub

    ''' <summary>
    ''' Whether another version of the product under the same company key holds a product code,
    ''' for the current user or for all users.
    ''' </summary>
    Friend Shared Function HasPreviousRegisteredVersions() As Boolean
        If Not OperatingSystem.IsWindows Then Return False
        If String.IsNullOrEmpty(ProductAndVersion) Then Return False

        ' "product\6.0" gives the product key "product" and the current version "6.0".
        Dim pos As Integer = ProductAndVersion.LastIndexOf("\"c)
        If pos <= 0 Then Return False
        Dim productKey As String = "Software\" & RegCompanyKey & ProductAndVersion.Substring(0, pos)
        Dim currentVersion As String = ProductAndVersion.Substring(pos + 1)

        For Each root As Microsoft.Win32.RegistryKey In {Microsoft.Win32.Registry.CurrentUser, Microsoft.Win32.Registry.LocalMachine}
            Try
                Using product As Microsoft.Win32.RegistryKey = root.OpenSubKey(productKey)
                    If product Is Nothing Then Continue For
                    For Each version As String In product.GetSubKeyNames()
                        If String.Equals(version, currentVersion, StringComparison.OrdinalIgnoreCase) Then Continue For
                        Using registration As Microsoft.Win32.RegistryKey = product.OpenSubKey(version & RegistrationKey)
                            If registration IsNot Nothing AndAlso Not String.IsNullOrEmpty(CStr(registration.GetValue("ProductCode"))) Then Return True
                        End Using
                    Next
                End Using
            Catch ex As Security.SecurityException
                ' A key the user may not read counts as holding nothing.
            End Try
        Next

        Return False
    End Function

#End Region

#Region " Online activation "

    ''' <summary>
    ''' Clears the record of the last online attempt, so the next one is not held back.
    ''' </summary>
    Friend Shared Sub CleanLastAutoActivation()
        DeleteValue(GetKeyName, "AutoActivationLastDate")
        DeleteValue(GetKeyName, "AutoActivationLastResult")
    End Sub

    ''' <summary>
    ''' The registration code of the stored product code for the stored licensee on this machine,
    ''' as RCode builds it; it is what the activation server signs.
    ''' </summary>
    Friend Shared Function GetRegistrationCode() As String
        Return RCode.Code(ProductCode, Licensee)
    End Function

    ''' <summary>
    ''' The form data of an online activation request: the stored codes and licensee, the given
    ''' version and registration code, and whether the request was made without the user.
    ''' </summary>
    ''' <param name="version">The "major.minor" version of the running program.</param>
    ''' <param name="registrationCode">The registration code to be signed.</param>
    ''' <param name="autoActivation">True for an automatic renewal.</param>
    Friend Shared Function PackRegData(version As String, registrationCode As String, autoActivation As Boolean) As String
        Dim values As New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)("ProductCode", ProductCode),
            New KeyValuePair(Of String, String)("RegistrationCode", registrationCode),
            New KeyValuePair(Of String, String)("ActivationCode", ActivationCode),
            New KeyValuePair(Of String, String)("Version", version),
            New KeyValuePair(Of String, String)("FirstName", FirstName),
            New KeyValuePair(Of String, String)("LastName", LastName),
            New KeyValuePair(Of String, String)("Company", Company),
            New KeyValuePair(Of String, String)("AutoActivation", If(autoActivation, "1", "0"))
        }

        Dim sb As New Text.StringBuilder()
        For Each kvp As KeyValuePair(Of String, String) In values
            If sb.Length > 0 Then sb.Append("&"c)
            sb.Append(kvp.Key)
            sb.Append("="c)
            sb.Append(Uri.EscapeDataString(If(kvp.Value, String.Empty)))
        Next
        Return sb.ToString()
    End Function

#End Region

#Region " Install date "

    ''' <summary>
    ''' Stores the current time as the install date, in the all-users key or the user's key.
    ''' </summary>
    Friend Shared Sub SetInstallDate(allUsers As Boolean)
        SetInstallDate(If(allUsers, MachineKeyName, UserKeyName), Date.Now)
    End Sub

    Private Shared Function GetInstallDate(keyName As String) As Date
        Dim value As Date = GetDate(keyName, "InstallDate")
        If value = Date.MinValue Then Return value
        If Not RCode.VerifyInstallId(value, GetInteger(keyName, "InstallId", -1)) Then Return Date.MinValue
        Return value
    End Function

    Private Shared Sub SetInstallDate(keyName As String, value As Date)
        SetDate(keyName, "InstallDate", value)
        SetInteger(keyName, "InstallId", RCode.GetInstallId(value))
    End Sub

#End Region

#Region " Registry access "

    Private Shared Function GetValue(keyName As String, valueName As String) As Object
        If OperatingSystem.IsWindows Then
            Return Microsoft.Win32.Registry.GetValue(keyName, valueName, Nothing)
        End If

        Return Nothing
    End Function

    Private Shared Function GetString(keyName As String, valueName As String) As String
        Dim value As Object = GetValue(keyName, valueName)
        If value Is Nothing Then Return Nothing
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function GetInteger(keyName As String, valueName As String, defaultValue As Integer) As Integer
        Dim value As Object = GetValue(keyName, valueName)
        If TypeOf value Is Integer Then Return CInt(value)

        Dim result As Integer
        If TypeOf value Is String AndAlso Integer.TryParse(CStr(value), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, result) Then Return result
        Return defaultValue
    End Function

    ''' <summary>
    ''' Dates are kept in the round-trip format, so their Kind, which the install id covers, comes
    ''' back unchanged. A missing or unreadable value gives Date.MinValue.
    ''' </summary>
    Friend Shared Function GetDate(keyName As String, valueName As String) As Date
        Dim text As String = GetString(keyName, valueName)
        Dim result As Date
        If Not String.IsNullOrEmpty(text) AndAlso Date.TryParseExact(text, "o", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.RoundtripKind, result) Then Return result
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Writing Nothing removes the value.
    ''' </summary>
    Private Shared Sub SetString(keyName As String, valueName As String, value As String)
        If value Is Nothing Then
            DeleteValue(keyName, valueName)
        Else
            SetValue(keyName, valueName, value, Microsoft.Win32.RegistryValueKind.String)
        End If
    End Sub

    Private Shared Sub SetInteger(keyName As String, valueName As String, value As Integer)
        SetValue(keyName, valueName, value, Microsoft.Win32.RegistryValueKind.DWord)
    End Sub

    Friend Shared Sub SetDate(keyName As String, valueName As String, value As Date)
        SetValue(keyName, valueName, value.ToString("o", Globalization.CultureInfo.InvariantCulture), Microsoft.Win32.RegistryValueKind.String)
    End Sub

    Private Shared Sub SetValue(keyName As String, valueName As String, value As Object, kind As Microsoft.Win32.RegistryValueKind)
        If Not OperatingSystem.IsWindows Then Return

        Try
            Microsoft.Win32.Registry.SetValue(keyName, valueName, value, kind)
        Catch ex As UnauthorizedAccessException
            ' The all-users key needs administrator rights; without them the value stays as it was.
        Catch ex As Security.SecurityException
        End Try
    End Sub

    Private Shared Sub DeleteValue(keyName As String, valueName As String)
        If Not OperatingSystem.IsWindows Then Return

        Try
            Using key As Microsoft.Win32.RegistryKey = OpenKey(keyName)
                key?.DeleteValue(valueName, False)
            End Using
        Catch ex As UnauthorizedAccessException
        Catch ex As Security.SecurityException
        End Try
    End Sub

    ''' <summary>
    ''' Opens a key given by its full name for writing; Nothing when it does not exist.
    ''' </summary>
    Private Shared Function OpenKey(keyName As String) As Microsoft.Win32.RegistryKey
        If Not OperatingSystem.IsWindows Then Return Nothing

        Dim pos As Integer = keyName.IndexOf("\"c)
        If pos < 0 Then Return Nothing

        Dim root As Microsoft.Win32.RegistryKey
        Select Case keyName.Substring(0, pos).ToUpperInvariant()
            Case "HKEY_CURRENT_USER"
                root = Microsoft.Win32.Registry.CurrentUser
            Case "HKEY_LOCAL_MACHINE"
                root = Microsoft.Win32.Registry.LocalMachine
            Case "HKEY_USERS"
                root = Microsoft.Win32.Registry.Users
            Case Else
                Return Nothing
        End Select

        Return root.OpenSubKey(keyName.Substring(pos + 1), True)
    End Function

#End Region

End Class
End Namespace
