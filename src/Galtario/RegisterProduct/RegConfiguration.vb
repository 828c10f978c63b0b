' Works out which edition of the product is registered and builds the labels, activation requests
' and browser pages that depend on it. RegConfiguration holds the edition codes and the trial
' code, and at construction writes the company key and registry root into RegRegistry's shared
' settings. Every later check reads codes back from RegRegistry and caches the resolved edition
' until IsCodeOk clears the cache. Online auto-activation posts packed registration data through
' Download and stores the returned activation code. Offline activation reads key=value files from
' an Activations folder beside the assembly, validates them with RegistrationValues and copies
' them into RegRegistry. RegFunctions lazily creates one shared configuration, chosen by the
' running assembly's major version.
Imports Galtario.Data
Imports System.Net
Imports System.Globalization
Imports Microsoft.Win32
Imports System.Diagnostics

Namespace Global.Galtario.RegisterProduct
Friend Class RegConfiguration
    Friend ReadOnly Property ProductName As String
    Friend ReadOnly Property Website As String
    Friend ReadOnly Property FreeCode() As Byte
    Friend ReadOnly Property ExpressCode() As Byte
    Friend ReadOnly Property PersonalCode() As Byte
    Friend ReadOnly Property StandardCode() As Byte
    Friend ReadOnly Property EnterpriseCode() As Byte
    Friend ReadOnly Property TrialVersionCode() As String
    ''' <summary>
    ''' Holds only the nonzero edition codes. A zero code marks an unused edition slot, so it never
    ''' counts as a registered product.
    ''' </summary>
    Private ReadOnly ProductCodes As New HashSet(Of Byte)

    Friend Sub New(productName As String, companyKey As String, registryRoot As String, website As String, freeCode As Byte, expressCode As Byte, personalCode As Byte, standardCode As Byte,
        enterpriseCode As Byte, trialVersionCode As String)
        Me.New(productName, companyKey, registryRoot, website, freeCode, expressCode, personalCode, standardCode, enterpriseCode, trialVersionCode, True)
    End Sub

    ''' <summary>
    ''' The company key and registry root are assigned on RegRegistry itself, not on an instance.
    ''' The most recently constructed configuration therefore decides where every RegRegistry read
    ''' and write goes.
    ''' </summary>
    Friend Sub New(productName As String, companyKey As String, registryRoot As String, website As String, freeCode As Byte, expressCode As Byte, personalCode As Byte, standardCode As Byte,
        enterpriseCode As Byte, trialVersionCode As String, selectRegistry As Boolean)
        Me.ProductName = productName
        Me.Website = website

        Me.FreeCode = freeCode
        Me.ExpressCode = expressCode
        Me.PersonalCode = personalCode
        Me.StandardCode = standardCode
        Me.EnterpriseCode = enterpriseCode

        Me.TrialVersionCode = trialVersionCode

        ' Skipping zero codes keeps unused slots, such as an express code of 0, from matching a
        ' product code that decodes to 0.
        For Each code As Byte In {Me.FreeCode, Me.ExpressCode, Me.PersonalCode, Me.StandardCode, Me.EnterpriseCode}
            If code <> 0 Then Me.ProductCodes.Add(code)
        Next

        RegRegistry.RegCompanyKey = companyKey
        RegRegistry.ProductAndVersion = registryRoot

        ' Registry selection runs only after RegCompanyKey and ProductAndVersion are set, because
        ' it depends on both.
        If selectRegistry Then
            RegRegistry.SelectRegistryByRegisteredProduct()
        End If
    End Sub

    ''' <summary>
    ''' The cache uses 0 for "not yet computed" and 1 for "unregistered". Any other value is one of
    ''' the configured edition codes.
    ''' </summary>
    Private _RegisteredProduct As Byte
    Friend ReadOnly Property RegisteredProduct As Byte
        Get
            If Me._RegisteredProduct = 0 Then
                If Not RegRegistry.IsCodeOK() Then
                    Me._RegisteredProduct = 1
                Else
                    Me._RegisteredProduct = New PCode(RegRegistry.ProductCode).Product
                    ' A code can pass RegRegistry's check and still decode to an edition this
                    ' configuration does not list. Both that case and a decoded 0 fall back to the
                    ' unregistered value 1.
                    If Me._RegisteredProduct = 0 OrElse Not Me.ProductCodes.Contains(Me._RegisteredProduct) Then
                        Me._RegisteredProduct = 1
                    End If
                End If
            End If

            Return Me._RegisteredProduct
        End Get
    End Property

    Friend Function IsCodeOk() As Boolean
        ' Clearing the cache forces RegisteredProduct to re-read the registry. Callers use this
        ' after writing new codes so the result reflects the change.
        Me._RegisteredProduct = 0
        Return RegisteredProduct > 1
    End Function

    Friend Function IsPaidEdition() As Boolean
        Dim subscription As Byte = RegisteredProduct
        ' Only personal, standard and enterprise editions count as paid. Free and express
        ' registrations return False even though they are registered.
        Return subscription > 1 AndAlso (subscription = Me.EnterpriseCode OrElse subscription = Me.StandardCode OrElse subscription = Me.PersonalCode)
    End Function

    Friend Function SubscriptionExpirationDate() As Date
        ' A configuration with no product name behaves as a never-expiring license.
        If String.IsNullOrEmpty(Me.ProductName) Then Return Date.MaxValue

        Return RegRegistry.SubscriptionExpirationDate()
    End Function

    Friend Function IsTrialCode() As Boolean
        Return String.Equals(RegRegistry.ProductCode, Me.TrialVersionCode, StringComparison.OrdinalIgnoreCase)
    End Function

    Friend Function IsTrialAvaliable() As Boolean
        ' A trial is offered only when a trial code is configured and no activation code has been
        ' stored yet.
        If String.IsNullOrEmpty(Me.TrialVersionCode) OrElse Not String.IsNullOrEmpty(RegRegistry.ActivationCode) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Returns True only when a new activation code was fetched and then validated. Each guard
    ''' below returns False without any network traffic.
    ''' </summary>
    Friend Function AutoActivate() As Boolean
        If Not RegRegistry.AutoActivation Then Return False

        If String.IsNullOrEmpty(RegRegistry.ActivationCode) Then Return False
        If String.IsNullOrEmpty(RegRegistry.ProductCode) Then Return False

        If String.Equals(RegRegistry.ProductCode, Me.TrialVersionCode, StringComparison.OrdinalIgnoreCase) Then Return False

        Dim productCode = New PCode(RegRegistry.ProductCode)
        Dim productCodeIndex As Byte = productCode.Product
        ' Free and express editions are never renewed online.
        If productCodeIndex = Me.FreeCode OrElse productCodeIndex = Me.ExpressCode Then Return False

        Dim isRegistered As Boolean = Me.IsCodeOK()
        Dim subscriptionDate As Date = RegRegistry.SubscriptionExpirationDate()

        ' A registration that still has more than three days left needs no renewal. For example,
        ' an expiry 10 days away is skipped, while one 2 days away goes on to the throttle checks.
        If isRegistered AndAlso Date.Now.AddDays(3) < subscriptionDate Then Return False

        Dim lastResult As Integer = RegRegistry.AutoActivationLastResult
        Dim lastDate As Date = RegRegistry.AutoActivationLastDate

        ' Throttles attempts: a try recorded 10 hours ago blocks another, and one recorded 17
        ' hours ago allows it.
        If lastDate.AddHours(16) > Date.Now Then Return False

        ' A perpetual license that the server last answered with 403 Forbidden is not retried. For
        ' expiring licenses, attempts stop once the last try came more than three days after
        ' expiry, or when no try was ever made and expiry is over seven days past.
        If subscriptionDate = Date.MaxValue AndAlso lastResult = HttpStatusCode.Forbidden Then Return False
        If subscriptionDate < Date.MaxValue AndAlso subscriptionDate.AddDays(3) < lastDate Then Return False
        If subscriptionDate < Date.MaxValue AndAlso lastDate = Date.MinValue AndAlso subscriptionDate.AddDays(7) < Date.Now Then Return False

        Dim registrationCode As String = RegRegistry.GetRegistrationCode()
        Dim regData As String = RegRegistry.PackRegData(Me.GetAssemblyVersion(), registrationCode, True)

        Dim responseData As String = Nothing
        ' RegisterOnline fills responseData with the response body, or with the error body when
        ' the server returns an HTTP error.
        Dim responseCode As Integer = RegisterOnline(regData, responseData)

        If responseCode = CInt(HttpStatusCode.OK) Then
            ' When the server returns the codes already stored, nothing changes. Only the attempt
            ' time and result are recorded, so the 16-hour throttle applies next time.
            If String.Equals(RegRegistry.ActivationCode, responseData, StringComparison.Ordinal) AndAlso String.Equals(RegRegistry.RegistrationCode, registrationCode, StringComparison.Ordinal) Then
                RegRegistry.AutoActivationLastDate = Date.Now
                RegRegistry.AutoActivationLastResult = responseCode
                Return False
            End If

            RegRegistry.ActivationCode = responseData
            RegRegistry.RegistrationCode = registrationCode

            ' New codes clear the last-attempt record, and IsCodeOK then re-evaluates the
            ' registration from the freshly written values.
            RegRegistry.CleanLastAutoActivation()

            Return Me.IsCodeOK()
        End If

        ' Any non-200 result is recorded so the throttle and Forbidden rules above can act on it.
        RegRegistry.AutoActivationLastDate = Date.Now
        RegRegistry.AutoActivationLastResult = responseCode

        Return False
    End Function


    Friend Shared Function RegisterOnline(postData As String, ByRef data As String) As Integer
        Return Download(New Uri("https://www.vendor.example/reg/reg3.php"), postData, data)
    End Function


    ''' <summary>
    ''' Posts form-encoded UTF-8 data and returns 200 with the body in data when the call succeeds.
    ''' An HTTP error returns its status code and error body. A failure with no HTTP response
    ''' returns the WebExceptionStatus value as an integer and leaves data unchanged.
    ''' </summary>
    Friend Shared Function Download(url As Uri, postData As String, ByRef data As String) As Integer
        Try
            Using client As New WebClient()
                client.Headers(HttpRequestHeader.UserAgent) = GetUserAgent()
                client.Headers(HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                client.Encoding = System.Text.Encoding.UTF8
                data = client.UploadString(url, postData)
            End Using

            Return HttpStatusCode.OK
        Catch ex As System.Net.WebException
            Dim response As HttpWebResponse = TryCast(ex.Response, HttpWebResponse)
            If response IsNot Nothing Then
                Using reader As New IO.StreamReader(response.GetResponseStream())
                    data = reader.ReadToEnd()
                End Using

                Return response.StatusCode
            End If

            Return ex.Status
        End Try
    End Function


    Friend Shared Function GetUserAgent() As String
        Dim name = System.Reflection.Assembly.GetExecutingAssembly().GetName()
        Dim version = name.Version
        Return String.Format(CultureInfo.InvariantCulture, "{0} {1}", name.Name, version.ToString(If(version.Build <= 0, 2, 3)))
    End Function


    Friend Sub SetInstallDate(allUsers As Boolean)
        If String.IsNullOrEmpty(Me.ProductName) Then Return
        RegRegistry.SetInstallDate(allUsers)
    End Sub

    Friend Sub SetInstallVersion()
        If String.IsNullOrEmpty(Me.ProductName) Then Return

        ' Sets the install date only when none is recorded, while the install version is
        ' overwritten on every call.
        If RegRegistry.InstallDate = Date.MinValue Then
            RegRegistry.InstallDate = Date.Now
        End If

        RegRegistry.InstallVersion = Me.GetAssemblyVersion()
    End Sub

    Friend Shared Sub OpenPage(url As String)
        If String.IsNullOrEmpty(url) Then Return

        Try
            ' Shell execution opens the URL in the system's default handler. Any failure to launch
            ' is swallowed.
            Dim psi = New ProcessStartInfo() With {.UseShellExecute = True, .FileName = url}
            Process.Start(psi)
        Catch ex As System.Exception
        End Try
    End Sub

    Friend Sub OpenPageAfterInstall(productLanguage As String, userSid As String)
        Dim productVersion = Me.GetAssemblyVersion()
        Me.OpenPageAfterInstall(productLanguage, userSid, productVersion)
    End Sub

    Friend Sub OpenPageAfterInstall(productLanguage As String, userSid As String, productVersion As String)
        OpenPageAfterInstall(False, productLanguage, Me.Website, Me.ProductName, Me.FreeCode, Me.ExpressCode, Me.PersonalCode, Me.StandardCode, Me.EnterpriseCode, Me.TrialVersionCode, productVersion, userSid)
        ' InstallVersion is written only after the page URL has been built, because
        ' GetPageAfterInstall compares the previously recorded version against productVersion to
        ' choose update, downgrade or reinstall.
        If Not String.IsNullOrEmpty(productVersion) Then RegRegistry.InstallVersion = productVersion
    End Sub

    Friend Sub OpenPageAfterUninstall(productLanguage As String, userSid As String)
        Dim productVersion = Me.GetAssemblyVersion()
        Me.OpenPageAfterUninstall(productLanguage, userSid, productVersion)
    End Sub

    Friend Sub OpenPageAfterUninstall(productLanguage As String, userSid As String, productVersion As String)
        OpenPageAfterInstall(True, productLanguage, Me.Website, Me.ProductName, Me.FreeCode, Me.ExpressCode, Me.PersonalCode, Me.StandardCode, Me.EnterpriseCode, Me.TrialVersionCode, productVersion, userSid)
    End Sub

    Friend Shared Sub OpenPageAfterInstall(isUninstall As Boolean, productLanguage As String, website As String, productName As String, freeCode As Byte, expressCode As Byte, personalCode As Byte, standardCode As Byte,
                                    enterpriseCode As Byte, trialVersionCode As String, productVersion As String, userSid As String)
        ' Language codes starting with "ru", or the Windows locale ID 1049, switch to an alternate
        ' website domain, but only when the express code is 100.
        If Not String.IsNullOrEmpty(productLanguage) AndAlso (String.Equals(productLanguage.Substring(0, 2), "ru", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(productLanguage, "1049", StringComparison.Ordinal)) AndAlso expressCode = 100 Then
            website = website.Replace("vendor.example", "vendor-ru.example")
        End If

        Dim url As String
        Try
            ' Any exception while building the URL means no page is opened.
            url = GetPageAfterInstall(isUninstall, website, productName, freeCode, expressCode, personalCode, standardCode, enterpriseCode, trialVersionCode, productVersion, userSid)
        Catch ex As Exception
            Return
        End Try

        OpenPage(url)
    End Sub

    Private Shared Function GetPageAfterInstall(isUninstall As Boolean, website As String, productName As String, freeCode As Byte, expressCode As Byte, personalCode As Byte, standardCode As Byte,
                                          enterpriseCode As Byte, trialVersionCode As String, productVersion As String, userSid As String) As String
        ' With a user SID, registry lookups are redirected from HKEY_CURRENT_USER to that user's
        ' hive under HKEY_USERS, so this user's codes are read.
        If Not String.IsNullOrEmpty(userSid) Then
            Try
                RegRegistry.UserKeyName = RegRegistry.UserKeyName.Replace("HKEY_CURRENT_USER", "HKEY_USERS\" & userSid)
                RegRegistry.GetKeyName = RegRegistry.UserKeyName.Replace("HKEY_CURRENT_USER", "HKEY_USERS\" & userSid)
            Catch ex As Exception
            End Try
        End If

        Dim productCode As String = RegRegistry.ProductCode
        Dim regCode As String = RegRegistry.RegistrationCode
        Dim isTrial As Boolean = String.Equals(productCode, trialVersionCode, StringComparison.OrdinalIgnoreCase)

        Dim editionName As String = String.Empty

        ' The first matching Case wins. The enterprise code combined with the trial product code
        ' reports "trial", and an unregistered installation reports "new".
        If RegRegistry.IsCodeOK(productVersion) Then
            Dim code As PCode = New PCode(productCode)
            Select Case code.Product
                Case freeCode
                    editionName = "free"
                Case expressCode
                    editionName = "express"
                Case personalCode
                    editionName = "personal"
                Case standardCode
                    editionName = "standard"
                Case enterpriseCode
                    editionName = "enterprise"
                    If isTrial Then editionName = "trial"
            End Select
        Else
            editionName = "new"
        End If

        Dim installVersion As String = RegRegistry.InstallVersion

        Dim campaign As String = "install"

        Dim utmAction As String
        If isUninstall Then
            utmAction = "uninstall"
            campaign = "uninstall"
        ElseIf String.IsNullOrEmpty(installVersion) Then
            If Not String.IsNullOrEmpty(productCode) Then
                utmAction = "update"
            ElseIf RegRegistry.HasPreviousRegisteredVersions() Then
                utmAction = "upgrade"
            Else
                utmAction = "install"
            End If
        Else
            ' Compares the recorded and current versions. For example, "5.1" against "6.0" gives
            ' update, and "6.0" against "5.1" gives downgrade. Equal versions, or a version string
            ' that cannot be parsed, give reinstall.
            Try
                Dim oldVersion As New Version(installVersion)
                Dim newVersion As New Version(productVersion)
                If oldVersion.CompareTo(newVersion) < 0 Then
                    utmAction = "update"
                ElseIf oldVersion.CompareTo(newVersion) > 0 Then
                    utmAction = "downgrade"
                Else
                    utmAction = "reinstall"
                End If
            Catch ex As Exception
                utmAction = "reinstall"
            End Try
        End If

        ' The path segment strips spaces and dots and lowercases, so "My App 2.0" becomes
        ' "myapp20". The campaign and term values below strip only spaces.
        Dim product As String = productName.Replace(" ", "").Replace(".", "").ToLowerInvariant()
        Dim url As New System.Text.StringBuilder()
        url.Append(website)
        url.Append("tips/")
        url.Append(utmAction)
        url.Append("-"c)
        url.Append(product)

        ' Plain installs carry no edition suffix. Other actions append it, giving paths such as
        ' tips/update-myapp-standard.
        If utmAction <> "install" Then
            url.Append("-"c)
            url.Append(editionName)
        End If

        url.Append("?utm_source=")
        url.Append(campaign)

        url.Append("&utm_campaign=")
        url.Append(productName.Replace(" ", "").ToLowerInvariant())
        url.Append("_"c)
        ' Only the first character of the version goes into the campaign, so "6.1" gives
        ' "myapp_6".
        url.Append(productVersion.Substring(0, 1))

        url.Append("&utm_medium=apps&utm_term=")
        url.Append(utmAction)
        url.Append("+"c)
        url.Append(productName.Replace(" ", "").ToLowerInvariant())
        url.Append("+"c)
        url.Append(productVersion)
        url.Append("+"c)
        url.Append(editionName)

        ' The registration code is added as utm_content only when one is stored.
        If Not String.IsNullOrEmpty(regCode) Then
            url.Append("&utm_content=")
            url.Append(RegRegistry.RegistrationCode)
        End If

        url.Append("&utm_nooverride=1")

        Return url.ToString()
    End Function

    ''' <summary>
    ''' Returns its results through ByRef arguments. When the product is not registered,
    ''' expirationDate, isTrial and the licensee fields are left as the caller passed them.
    ''' </summary>
    Friend Sub GetAboutProductLabels(ByRef productName As String, ByRef productLabel As String, ByRef licenseeName As String,
        ByRef licenseeCompany As String, ByRef expirationDate As Date, ByRef isTrial As Boolean)
        productName = Me.ProductName
        productLabel = productName

        If Me.IsCodeOK() Then
            expirationDate = RegRegistry.SubscriptionExpirationDate()

            isTrial = String.Equals(RegRegistry.ProductCode, Me.TrialVersionCode, StringComparison.OrdinalIgnoreCase)
            If Not isTrial Then
                Dim code As New PCode(RegRegistry.ProductCode)

                Select Case code.Product
                    Case Me.FreeCode
                        productLabel &= " Free"
                    Case Me.ExpressCode
                        productLabel &= " Express"
                    Case Me.PersonalCode
                        productLabel &= " Personal"
                    Case Me.StandardCode
                        productLabel &= " Standard"
                    Case Me.EnterpriseCode
                        productLabel &= " Enterprise"
                    Case Else
                End Select
            End If

            ' Licensee name and company are filled in only for non-expiring registrations.
            If expirationDate = Date.MaxValue Then
                licenseeName = RegRegistry.FullName
                licenseeCompany = RegRegistry.Company
            End If
        Else
            productLabel &= " Unregistered"
        End If

        Dim asmVersion = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        ' The version suffix drops the build number only when it is exactly 0, for example "...
        ' Standard 6.1" for version 6.1.0.0.
        productLabel &= " " & asmVersion.ToString(If(asmVersion.Build = 0, 2, 3))
    End Sub

    Friend Function GetProductLabel() As String
        Return Me.ProductName & " " & Me.GetVersionEditionLabel()
    End Function

    Friend Function GetVersionEditionLabel() As String
        Return GetVersionLabel() & " " & Me.GetEditionLabel()
    End Function

    Friend Shared Function GetVersionLabel() As String
        Dim asmVersion = Reflection.Assembly.GetExecutingAssembly().GetName().Version
        Return asmVersion.ToString(If(asmVersion.Build = 0, 2, 3))
    End Function

    Friend Function GetEditionLabel() As String
        If Not Me.IsCodeOK() Then Return "Unregistered"

        Dim expirationDate = RegRegistry.SubscriptionExpirationDate()
        If String.Equals(RegRegistry.ProductCode, Me.TrialVersionCode, StringComparison.OrdinalIgnoreCase) Then
            ' CInt rounds the fractional days, so 4.6 days left shows "Trial (5 days left)".
            Dim daysLeint As Integer = CInt((expirationDate - Date.Now).TotalDays)
            Return "Trial (" & daysLeint.ToString("G", CultureInfo.InvariantCulture) & " days left)"
        End If

        Dim code As New PCode(RegRegistry.ProductCode)
        Dim productStr As String
        Select Case code.Product
            Case Me.FreeCode
                productStr = "Free"
            Case Me.ExpressCode
                productStr = "Express"
            Case Me.PersonalCode
                productStr = "Personal"
            Case Me.StandardCode
                productStr = "Standard"
            Case Me.EnterpriseCode
                productStr = "Enterprise"
            Case Else
                productStr = ""
        End Select

        ' Expiring subscriptions append the expiry date in the current culture's short date
        ' format. An edition code that matches no case leaves the text empty before this suffix.
        If expirationDate < Date.MaxValue Then
            productStr &= " Subscription (expires at " & expirationDate.ToShortDateString() & ")"
        End If

        Return productStr
    End Function

    Friend Function FindActivations() As Boolean
        ' Looks for activation files in an Activations folder next to the executing assembly.
        Dim path = IO.Path.Combine(IO.Path.GetDirectoryName(New System.Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath), "Activations")
        If Not IO.Directory.Exists(path) Then Return False

        For Each activationFile As String In IO.Directory.GetFiles(path)
            Dim values As IDictionary(Of String, String) = RegConfiguration.ReadRegistrationValues(activationFile)
            If RegConfiguration.IsRegistrationOk(values) Then
                ' ApplyRegistration writes the codes to the registry before IsCodeOK runs. A file
                ' that validates here but fails the configuration check leaves its codes stored
                ' while the loop moves to the next file, and the first file that passes both
                ' checks ends the search.
                If RegConfiguration.ApplyRegistration(values) AndAlso Me.IsCodeOK() Then Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' Copies validated values into the registry. It returns False only when the values fail to
    ''' load, and then nothing is written.
    ''' </summary>
    Private Shared Function ApplyRegistration(values As IDictionary(Of String, String)) As Boolean
        Dim content As New RegistrationValues
        If Not content.Load(values) Then Return False

        RegRegistry.ProductCode = content.ProductCode
        RegRegistry.RegistrationCode = content.RegistrationCode
        RegRegistry.ActivationCode = content.ActivationCode
        RegRegistry.FirstName = content.FirstName
        RegRegistry.LastName = content.LastName
        RegRegistry.Company = content.Company

        Return True
    End Function

    Friend Shared Function IsRegistrationOk(values As IDictionary(Of String, String)) As Boolean
        Dim content As New RegistrationValues
        If Not content.Load(values) Then Return False
        Return content.IsCodeOk()
    End Function

    ''' <summary>
    ''' Reads lines of the form key=value into a dictionary with case-insensitive keys. A missing or
    ''' unreadable file gives an empty dictionary, and a later duplicate key overwrites an earlier
    ''' one.
    ''' </summary>
    Friend Shared Function ReadRegistrationValues(fileName As String) As IDictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        If Not IO.File.Exists(fileName) Then Return result

        Dim lines As String()
        Try
            lines = IO.File.ReadAllLines(fileName)
        Catch ex As Exception
            Return result
        End Try

        For Each line As String In lines
            ' The split happens only at the first '='. Empty parts are dropped, so a line such as
            ' "Company=" yields one part and is ignored.
            Dim parts As String() = line.Split({"="c}, 2, StringSplitOptions.RemoveEmptyEntries)
            If parts.Length = 2 Then
                ' A part that starts with a quote loses its first and last characters, so a line
                ' such as "ProductCode"="X1" stores key ProductCode with value X1.
                If parts(0).StartsWith("""", StringComparison.Ordinal) Then parts(0) = parts(0).Substring(1, parts(0).Length - 2)
                If parts(1).StartsWith("""", StringComparison.Ordinal) Then parts(1) = parts(1).Substring(1, parts(1).Length - 2)
                result(parts(0)) = parts(1)
            End If
        Next
        Return result
    End Function


    Friend Shared Function GetExecutable() As String
        Return New System.Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath
    End Function


    Friend Shared Function GetAssemblyVersion() As String
        Return GetAssemblyVersion(GetExecutable())
    End Function


    Friend Shared Function GetAssemblyVersion(asmName As String, defaultVersion As String) As String
        Dim version As String = GetAssemblyVersion(asmName)
        If String.IsNullOrEmpty(version) Then Return defaultVersion
        Return version
    End Function

    ''' <summary>
    ''' When the given path does not exist, the same file name is tried next to the executing
    ''' assembly. Returns major.minor, such as "6.1", or Nothing on any failure.
    ''' </summary>
    Friend Shared Function GetAssemblyVersion(asmName As String) As String
        Try
            If String.IsNullOrEmpty(asmName) OrElse Not IO.File.Exists(asmName) Then
                asmName = IO.Path.Combine(IO.Path.GetDirectoryName(GetExecutable()), IO.Path.GetFileName(asmName))
                If Not IO.File.Exists(asmName) Then Return Nothing
            End If

            Return System.Reflection.AssemblyName.GetAssemblyName(asmName).Version.ToString(2)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Private Class RegistrationValues
        Friend ProductCode As String
        Friend RegistrationCode As String
        Friend ActivationCode As String
        Friend InstallVersion As String
        Friend FirstName As String
        Friend LastName As String
        Friend Company As String

        Friend Licensee As String
        Friend MajorVersion As Integer

        ''' <summary>
        ''' Both checks must pass: the activation code against the registration code and major
        ''' version, and the registration code against the product code and licensee text.
        ''' </summary>
        Friend Function IsCodeOk() As Boolean
            Return ACode.Verify(Me.RegistrationCode, Me.ActivationCode, Me.MajorVersion) AndAlso RCode.Verify(Me.ProductCode, Me.RegistrationCode, Me.Licensee)
        End Function

        Friend Function Load(values As IDictionary(Of String, String)) As Boolean
            ' All seven keys must be present. ActivationCode and InstallVersion must also be
            ' non-empty, while the name, company and code values may be empty strings.
            If values Is Nothing OrElse values.Count < 7 Then Return False

            If Not values.TryGetValue("ActivationCode", Me.ActivationCode) OrElse String.IsNullOrEmpty(Me.ActivationCode) OrElse
                Not values.TryGetValue("RegistrationCode", Me.RegistrationCode) OrElse
                Not values.TryGetValue("ProductCode", Me.ProductCode) OrElse Not values.TryGetValue("InstallVersion", Me.InstallVersion) OrElse
                Not values.TryGetValue("FirstName", Me.FirstName) OrElse
                Not values.TryGetValue("LastName", Me.LastName) OrElse Not values.TryGetValue("Company", Me.Company) OrElse
                String.IsNullOrEmpty(Me.InstallVersion) Then
                Return False
            End If

            ' Only the major part of the install version is kept, so "6.2.1" becomes 6 for
            ' MajorVersion.
            If InstallVersion.IndexOf("."c) >= 0 Then InstallVersion = InstallVersion.Substring(0, InstallVersion.IndexOf("."c))

            If Not Integer.TryParse(InstallVersion, NumberStyles.Integer, CultureInfo.InvariantCulture, MajorVersion) Then Return False

            ' The licensee text joins first name, last name and company with single spaces, so
            ' empty values still leave their separators.
            Licensee = Me.FirstName & " " & Me.LastName & " " & Me.Company
            Return True
        End Function
    End Class
End Class

''' <summary>
''' Holds shared, lazily created values. The private constructor prevents instances.
''' </summary>
Friend NotInheritable Class RegFunctions

    Private Sub New()

    End Sub

    Private Shared _Version As System.Version
    Friend Shared ReadOnly Property Version As System.Version
        Get
            If _Version Is Nothing Then
                _Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            End If
            Return _Version
        End Get
    End Property

    Private Shared _Configuration As RegConfiguration
    Friend Shared ReadOnly Property Configuration As RegConfiguration
        Get
            If _Configuration Is Nothing Then
                ' Picks the edition codes, registry root and trial code by the running major
                ' version. Below 5, the express and standard slots are 0 and therefore disabled.
                ' Version 5 adds a standard code, and 6 and above use a different standard code.
                If Version.Major < 5 Then
                    _Configuration = New RegConfiguration("gsqlcmd", "Galtario\", "gsqlcmd\4.0", "https://www.vendor.example/", &H97, 0, &H99, 0, &H98, "<TRIAL_PRODUCT_CODE_4>")
                ElseIf Version.Major < 6 Then
                    _Configuration = New RegConfiguration("gsqlcmd", "Galtario\", "gsqlcmd\5.0", "https://www.vendor.example/", &H97, 0, &H99, &H96, &H98, "<TRIAL_PRODUCT_CODE_5>")
                Else
                    _Configuration = New RegConfiguration("gsqlcmd", "Galtario\", "gsqlcmd\6.0", "https://www.vendor.example/", &H97, 0, &H99, &H9F, &H98, "<TRIAL_PRODUCT_CODE_6>")
                End If
            End If
            Return _Configuration
        End Get
    End Property

End Class

End Namespace
