' Checks an activation code against a registration code by verifying an RSA PKCS#1 SHA-1 signature
' with an embedded public key. The first three digits of the registration code pick a product
' group, and the group decides whether the activation code must start with the major version
' number. An optional dotted prefix (version, release date) is checked, then joined to the front
' of the registration code, so the signature also covers it.
Option Explicit On
Option Strict On

Imports Galtario.Data
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.Galtario.RegisterProduct
''' <summary>
''' Provides method to verify registration code and activation code of gSQL.
''' 提供用于验证 gSQL 的激活码的方法。
''' </summary>
Friend NotInheritable Class ACode
    Private Sub New()
        ' void.
    End Sub

    ''' <summary>
    ''' Verifies the specified activation code.
    ''' 验证指定的激活码。
    ''' </summary>
    ''' <param name="regCode">Registration code </param>
    ''' <param name="actCode">Activation code </param>
    ''' <param name="majorVersion">Product major version (for example, 7, 5, 4, 2)</param>
    ''' <returns><c>true</c> if verify successfully; otherwise, <c>false</c>.</returns>
    Friend Shared Function Verify(regCode As String, actCode As String, majorVersion As Integer) As Boolean
        If String.IsNullOrEmpty(regCode) OrElse String.IsNullOrEmpty(actCode) Then
            Return False
        End If

        Dim pc As Byte
        ' Non-digit text or values above 255 return False here. A registration code shorter than
        ' three characters makes Substring throw, and that exception is not caught.
        If Not Byte.TryParse(regCode.Substring(0, 3), NumberStyles.Integer, CultureInfo.InvariantCulture, pc) Then
            Return False
        End If

        ' Product codes missing from every Case keep True, so they always need the
        ' "<majorVersion>." prefix. Listed groups need it only from their threshold up: code 120
        ' with major version 4 gives False, which makes the prefix optional.
        Dim expectedActCode As Boolean = True

        Select Case pc   ' Product Code
            Case 100, 101, 102
                expectedActCode = majorVersion >= 7

            Case 120, 121, 122, 124, 145, 146, 147, 149
                expectedActCode = majorVersion >= 5

            Case 151, 152, 153, 155, 156, 157
                expectedActCode = majorVersion >= 4

            Case 168, 169, 172, 174, 180, 181, 182
                expectedActCode = majorVersion >= 2

            Case 195, 196, 197, 200, 201, 202, 216, 217, 218, 223, 224
                expectedActCode = True
        End Select

        ' Text after the last dot is the Base64 signature. Everything up to and including that dot
        ' is the prefix.
        Dim dotIdx As Integer = actCode.LastIndexOf("."c)
        If dotIdx > 0 Then
            Dim actCodeHasMajorVersion As Boolean =
                actCode.StartsWith(String.Format(CultureInfo.InvariantCulture, "{0}.", majorVersion), StringComparison.Ordinal)

            If expectedActCode AndAlso Not actCodeHasMajorVersion Then
                Return False
            End If

            ' Layouts: three parts mean version.date.signature. Two parts mean date.signature when
            ' no prefix is expected, or version.signature (with no date) when it is.
            Dim parts As String() = actCode.Split("."c)
            If parts.Length > 3 Then
                Return False
            End If

            Dim productReleaseDate As String = Nothing
            If parts.Length = 3 Then
                productReleaseDate = parts(1)
            ElseIf Not expectedActCode Then
                productReleaseDate = parts(0)
            End If

            If Not String.IsNullOrEmpty(productReleaseDate) Then
                Dim actCodeReleasedate As Date
                If Not Date.TryParseExact(productReleaseDate, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, actCodeReleasedate) Then
                    Return False
                End If
                ' The parsed date is at midnight, and adding one day keeps the code valid through
                ' the end of that day by the local clock.
                If Date.Compare(Date.Now, actCodeReleasedate.AddDays(1)) > 0 Then
                    Return False
                End If
            End If

            ' The prefix, including its trailing dot, is put in front of the registration code.
            ' Changing the version or date therefore breaks the signature check.
            regCode = actCode.Substring(0, dotIdx + 1) + regCode
            actCode = actCode.Substring(dotIdx + 1)

        ElseIf expectedActCode Then
            ' A code with no dot, or with only a leading dot, is rejected when a version prefix is
            ' required.
            Return False
        End If

        Try
            Dim g_sPubKey As String = "<RSAKeyValue><Modulus>7o6uruuK/iBp1yv4PqXM6TgC6BwThrvW6mWrS73xcK4hmtRQiaKIPSyfDXc4blALHIyWivWSaLhfpxKLz281WJQpR0PJPZjEzOO0F8QHNhiHIo4te89Qi5egYowl5Y9rErKq/j28WBkjDw2VYt2s+mPYEI/tgN9NdpVyKZ9G1R8=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"
            ' The message is the ASCII bytes of the possibly prefixed registration code, hashed
            ' with SHA-1 to match the deformatter's hash setting.
            Dim data As Byte() = Encoding.ASCII.GetBytes(regCode)
            Dim hash As Byte() = Nothing
            Using hasher As SHA1 = SHA1.Create
                hash = hasher.ComputeHash(data)
            End Using

            Using RSA As RSACryptoServiceProvider = New RSACryptoServiceProvider()
                RSA.FromXmlString(g_sPubKey)

                Dim rsaDeformatter As RSAPKCS1SignatureDeformatter = New RSAPKCS1SignatureDeformatter(RSA)
                rsaDeformatter.SetHashAlgorithm("SHA1")

                ' Text that is not Base64 throws FormatException, which is caught below.
                Dim signature As Byte() = Convert.FromBase64String(actCode)
                Return rsaDeformatter.VerifySignature(hash, signature)
            End Using

        Catch ex As CryptographicException
            ' return false (do nothing)

        Catch ex As ArgumentException
            ' return false (do nothing)

        Catch ex As FormatException
            ' return false (do nothing)
        End Try

        ' Reached only after one of the three caught exceptions. Any other exception propagates to
        ' the caller.
        Return False
    End Function

End Class
End Namespace
