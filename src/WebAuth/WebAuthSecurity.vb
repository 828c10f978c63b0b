Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

Namespace WebAuth
    Friend NotInheritable Class WebAuthSecurity

        Private Shared ReadOnly Entropy As Byte() = {0, 0, 0, 0, 0, 0, 0, 0} ' entropy to harden the DPAPI encryption
        Private Shared _DataComplete As Boolean = True
        Private Shared _Salt As SecureString
        Private Shared _Iterations As Integer
        Private Shared _IV As SecureString
        Private Shared _Password As SecureString

        Shared Sub New()
            Salt = StringToSecureString("SALT_PLACEHOLDER")
            Iterations = 1013
            IV = StringToSecureString("IV_PLACEHOLDER")
            Password = StringToSecureString("PASSWORD_PLACEHOLDER")
        End Sub

        Private Sub New() ' do not let it be created
        End Sub

#Region " Ciphering "
#Disable Warning BC42105 ' Function doesn't return a value on all code paths
#Disable Warning BC42106 ' Function doesn't return a value on all code paths
#Disable Warning BC42353 ' Function doesn't return a value on all code paths
        ''' <param name="value">Value to be converted to a <see cref="SecureString"/>.</param>
        ''' <returns>An instance of <see cref="SecureString"/> holding the character values in <paramref name="value"/>.</returns>
        <DebuggerStepThrough()>
        Public Shared Function StringToSecureString(ByVal value As String) As SecureString
            If String.IsNullOrEmpty(value) Then Return Nothing
            Dim ss As SecureString = Nothing
            Try
                ss = New SecureString
                For Each c As Char In value
                    ss.AppendChar(c)
                Next
                Return ss
            Catch ex As Exception
                If ss IsNot Nothing Then ss.Dispose()
                Throw
            End Try
        End Function

        ''' <param name="value">Value to be converted to a clear text string.</param>
        ''' <returns>A <see cref="String"/> holding the character values in <paramref name="value"/>.</returns>
        <DebuggerStepThrough()>
        Public Shared Function SecureStringToString(ByVal value As SecureString) As String
            If value Is Nothing Then Return Nothing
            Dim p As IntPtr = Marshal.SecureStringToBSTR(value)
            Dim s As String = Marshal.PtrToStringBSTR(p)
            Marshal.ZeroFreeBSTR(p)
            Return s
        End Function
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
#Enable Warning BC42106 ' Function doesn't return a value on all code paths
#Enable Warning BC42353 ' Function doesn't return a value on all code paths
#End Region

#Region " Protect "
        ''' <summary>
        ''' Ciphers the value of a <see cref="SecureString"/> with the data protection of the current user.
        ''' </summary>
        <DebuggerStepThrough()>
        Friend Shared Function Protect(ByVal value As SecureString) As String
            If value Is Nothing OrElse value.Length = 0 Then Return Nothing
            Return Protect(SecureStringToString(value))
        End Function

        ''' <summary>
        '''  Complements <see cref="Unprotect"/>
        ''' </summary>
        ''' <param name="value">The string to be protected.</param>
        ''' <returns> Returns a ciphered string or <c>Nothing</c> if the string was either <c>Nothing</c> or empty.</returns>
        <DebuggerStepThrough()>
        Friend Shared Function Protect(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then Return Nothing
            Try
                If OperatingSystem.IsWindows() Then
                    Return Convert.ToBase64String(System.Security.Cryptography.ProtectedData.Protect(Encoding.UTF8.GetBytes(value), Entropy, DataProtectionScope.CurrentUser))
                Else
                    Return Nothing
                End If
            Catch e As FormatException
                Return Nothing
            Catch e As CryptographicException
                Return Nothing
            Catch e As ArgumentException
                Return Nothing
            Catch e As NotSupportedException
                Return Nothing
            Catch e As OutOfMemoryException
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Convert the string <paramref name="edata"/> to a deciphered <see cref="SecureString"/> 
        ''' </summary>
        ''' <param name="edata">The string to be deciphered. Should have been the result of a previous call to <see cref="Protect"/></param>
        ''' <param name="data">The deciphered value in an instance of <see cref="SecureString"/></param>
        ''' <returns>Returns <c>True</c> unless there was a failure in the deciphering process.</returns>
        <DebuggerStepThrough()>
        Friend Shared Function Unprotect(ByVal edata As String, ByRef data As SecureString) As Boolean
            If String.IsNullOrEmpty(edata) Then Return True
            Dim sdata As String = Nothing
            If Not Unprotect(edata, sdata) Then Return False
            data = StringToSecureString(sdata)
            Return True
        End Function

        ''' <summary>
        ''' Convert the string <paramref name="edata"/> to a deciphered string 
        ''' </summary>
        ''' <param name="edata">The string to be deciphered. Should have been the result of a previous call to <see cref="Protect"/></param>
        ''' <param name="data">The deciphered value.</param>
        ''' <returns>Returns <c>True</c> unless there was a failure in the deciphering process.</returns>
        <DebuggerStepThrough()>
        Friend Shared Function Unprotect(ByVal edata As String, ByRef data As String) As Boolean
            If String.IsNullOrEmpty(edata) Then Return True
            Try
                If OperatingSystem.IsWindows() Then
                    Dim b As Byte() = System.Security.Cryptography.ProtectedData.Unprotect(Convert.FromBase64String(edata), Entropy, DataProtectionScope.CurrentUser)
                    data = Encoding.UTF8.GetString(b)
                Else
                    Return False
                End If
                Return True
            Catch e As FormatException
                Return False
            Catch e As CryptographicException
                Return False
            Catch e As ArgumentException
                Return False
            Catch e As NotSupportedException
                Return False
            Catch e As OutOfMemoryException
                Return False
            End Try
        End Function
#End Region

#Region " Cipher "
        Friend Shared Property DataComplete As Boolean
            Get
                Return _DataComplete
            End Get
            Set(value As Boolean)
                _DataComplete = value
            End Set
        End Property

        Friend Shared Property Salt As SecureString
            Get
                Return _Salt
            End Get
            Set(value As SecureString)
                _Salt = value
            End Set
        End Property

        Friend Shared Property Iterations As Integer
            Get
                Return _Iterations
            End Get
            Set(value As Integer)
                _Iterations = value
            End Set
        End Property

        Friend Shared Property IV As SecureString
            Get
                Return _IV
            End Get
            Set(value As SecureString)
                _IV = value
            End Set
        End Property

        Friend Shared Property Password As SecureString
            Get
                Return _Password
            End Get
            Set(value As SecureString)
                _Password = value
            End Set
        End Property

        ''' <summary>
        ''' Converts a string into a TripleDES ciphered string that will be decryptable with the application password.
        ''' </summary>
        ''' <param name="value">The value to be ciphered.</param>
        ''' <returns>Ciphered string</returns>
        <DebuggerStepThrough()>
        Friend Shared Function Encrypt(ByVal value As SecureString) As String
            If value Is Nothing OrElse value.Length = 0 Then Return Nothing
            Return Encrypt(SecureStringToString(value))
        End Function

        ''' <summary>
        ''' Converts a string into a TripleDES ciphered string that will be decryptable with the application password.
        ''' </summary>
        ''' <param name="value">The value to be ciphered.</param>
        ''' <returns>Ciphered string</returns>
        <DebuggerStepThrough()>
        Friend Shared Function Encrypt(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then Return Nothing
            Dim rdfb As Rfc2898DeriveBytes = Nothing
            Dim tdes As TripleDES = Nothing
            Dim ms As MemoryStream = Nothing
            Try
                rdfb = New Rfc2898DeriveBytes(SecureStringToString(Password), Convert.FromBase64String(SecureStringToString(Salt)), Iterations)
                tdes = TripleDES.Create()
                Dim encryptor As ICryptoTransform = tdes.CreateEncryptor(rdfb.GetBytes(16), Convert.FromBase64String(SecureStringToString(IV)))
                ms = New MemoryStream()
                Dim cs As CryptoStream = New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                Dim data As Byte() = Encoding.UTF8.GetBytes(value)
                cs.Write(data, 0, data.Length)
                cs.FlushFinalBlock()
                rdfb.Reset()
                Dim ba As Byte() = ms.ToArray()
                ms.Close()
                ms = Nothing
                Return Convert.ToBase64String(ba)
            Catch e As FormatException
                Return Nothing
            Catch e As CryptographicException
                Return Nothing
            Catch e As ArgumentException
                Return Nothing
            Catch e As NotSupportedException
                Return Nothing
            Finally
                If rdfb IsNot Nothing Then rdfb.Dispose()
                If tdes IsNot Nothing Then tdes.Dispose()
                If ms IsNot Nothing Then ms.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Converts a TripleDES ciphered string into a deciphered string using the application password.
        ''' </summary>
        ''' <param name="edata">The encrypted value</param>
        ''' <returns>Deciphered string</returns>
        <DebuggerStepThrough()>
        Friend Shared Function Decrypt(ByVal edata As String, ByRef data As SecureString) As Boolean
            Dim sdata As String = Nothing
            If Not Decrypt(edata, sdata) Then Return False
            data = StringToSecureString(sdata)
            Return True
        End Function

        ''' <summary>
        ''' Converts a TripleDES ciphered string into a deciphered string using the application password.
        ''' </summary>
        ''' <param name="edata">The encrypted value</param>
        ''' <returns>Deciphered string</returns>
        <DebuggerStepThrough()>
        Friend Shared Function Decrypt(ByVal edata As String, ByRef data As String) As Boolean
            If String.IsNullOrEmpty(edata) Then
                data = Nothing
                Return True
            End If
            Dim rdfb As Rfc2898DeriveBytes = Nothing
            Dim tdes As TripleDES = Nothing
            Dim ms As MemoryStream = Nothing
            Try
                rdfb = New Rfc2898DeriveBytes(SecureStringToString(Password), Convert.FromBase64String(SecureStringToString(Salt)), Iterations)
                tdes = TripleDES.Create()
                Dim encryptor As ICryptoTransform = tdes.CreateDecryptor(rdfb.GetBytes(16), Convert.FromBase64String(SecureStringToString(IV)))
                ms = New MemoryStream()
                Dim cs As CryptoStream = New CryptoStream(ms, encryptor, CryptoStreamMode.Write)
                Dim data1 As Byte() = Convert.FromBase64String(edata)
                cs.Write(data1, 0, data1.Length)
                cs.FlushFinalBlock()
                rdfb.Reset()
                data = Encoding.UTF8.GetString(ms.ToArray())
                ms.Close()
                ms = Nothing
                Return True
            Catch e As FormatException
                data = Nothing
                Return False
            Catch e As CryptographicException
                data = Nothing
                Return False
            Catch e As ArgumentException
                data = Nothing
                Return False
            Catch e As NotSupportedException
                data = Nothing
                Return False
            Finally
                If rdfb IsNot Nothing Then rdfb.Dispose()
                If tdes IsNot Nothing Then tdes.Dispose()
                If ms IsNot Nothing Then ms.Dispose()
            End Try
        End Function
#End Region

#Region " Application Security and Protected Strings "
        Private Const AppEncryptedPrefix As String = "AppEncrypted@"
        Private Const UserEncryptedPrefix As String = "UsrEncrypted@"
        Private Const EncryptedPrefixLength As Integer = 13

        Friend Shared Function GetAppProtectedValue(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return Nothing
            ElseIf value.StartsWith(AppEncryptedPrefix, StringComparison.OrdinalIgnoreCase) Then
                ' Avoid double encryption
                Return value
            End If
            Return AppEncryptedPrefix & Encrypt(value)
        End Function

        Friend Shared Function GetUserProtectedValue(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return Nothing
            ElseIf value.StartsWith(UserEncryptedPrefix, StringComparison.OrdinalIgnoreCase) Then
                ' Avoid double encryption
                Return value
            End If
            Return UserEncryptedPrefix & Protect(value)
        End Function

        Friend Shared Function GetUnprotectedValue(ByVal value As String) As String
            If String.IsNullOrEmpty(value) Then
                Return Nothing
#Disable Warning BC42016 ' Conversion from 'Char' to 'String' disallowed
            ElseIf value.Length < EncryptedPrefixLength OrElse value(EncryptedPrefixLength - 1) <> "@" Then
#Enable Warning BC42016 ' Conversion from 'Char' to 'String' disallowed
                'Not encrypted
                Return value
            End If
            If value.StartsWith(AppEncryptedPrefix, StringComparison.OrdinalIgnoreCase) Then
                'Encrypted by app secret
                Dim sdata As String = Nothing
                If Decrypt(value.Substring(EncryptedPrefixLength), sdata) Then
                    Return sdata
                End If
                Return Nothing
            ElseIf value.StartsWith(UserEncryptedPrefix, StringComparison.OrdinalIgnoreCase) Then
                ' UserEncrypted so use local user cipher
                Dim sdata As String = Nothing
                If Unprotect(value.Substring(EncryptedPrefixLength), sdata) Then
                    Return sdata
                End If
                Return Nothing
            End If
            Return value
        End Function

        Friend Shared Sub SetWebAuthSecurity()
            AuthSecurity.Protect = AddressOf Protect
            AuthSecurity.Unprotect = AddressOf Unprotect
            AuthSecurity.GetAppProtectedValue = AddressOf GetAppProtectedValue
            AuthSecurity.GetUserProtectedValue = AddressOf GetUserProtectedValue
            AuthSecurity.GetUnprotectedValue = AddressOf GetUnprotectedValue

            Salt.Clear()
            IV.Clear()
            Password.Clear()
            DataComplete = False

            Salt.AppendChar("4"c)
            IV.AppendChar("K"c)
            Password.AppendChar("8"c)
            Salt.AppendChar("n"c)
            IV.AppendChar("B"c)
            Password.AppendChar("h"c)
            Salt.AppendChar("C"c)
            IV.AppendChar("7"c)
            Password.AppendChar("C"c)
            Salt.AppendChar("T"c)
            IV.AppendChar("M"c)
            Password.AppendChar("T"c)
            Salt.AppendChar("N"c)
            IV.AppendChar("/"c)
            Password.AppendChar("/"c)
            Salt.AppendChar("I"c)
            IV.AppendChar("7"c)
            Password.AppendChar("7"c)
            Salt.AppendChar("G"c)
            IV.AppendChar("A"c)
            Password.AppendChar("A"c)
            Salt.AppendChar("f"c)
            IV.AppendChar("m"c)
            Password.AppendChar("f"c)
            Iterations += 21
            Salt.AppendChar("r"c)
            IV.AppendChar("r"c)
            Password.AppendChar("Y"c)
            Iterations += -17
            Salt.AppendChar("f"c)
            IV.AppendChar("3"c)
            Password.AppendChar("="c)
            Iterations += 3
            Salt.AppendChar("Y"c)
            IV.AppendChar("A"c)
            Salt.AppendChar("A"c)
            IV.AppendChar("="c)
            DataComplete = True
        End Sub
#End Region

    End Class
End Namespace
