' Adds a user name and a password to the base data. The password is kept in two forms, plain for
' use and protected for storage, and GetParams returns one or the other depending on its encrypted
' flag.
Namespace WebAuth
    Friend MustInherit Class AuthDataBaseUserPassword
        Inherits AuthDataBase

        Friend Property UserName As String
        Friend Property Password As String
            Get
                Return _Password
            End Get

            Set(value As String)
                ' Accepts either form of the password. If unprotecting returns the input
                ' unchanged, the input is treated as plain text and protected for storage.
                ' Otherwise the input itself is kept as the protected form.
                _Password = AuthSecurity.GetUnprotectedValue.Invoke(value)
                _PasswordEncrypted = If(_Password = value, AuthSecurity.GetUserProtectedValue.Invoke(value), value)
            End Set
        End Property
        Private _Password As String
        Private _PasswordEncrypted As String

        Private Protected Sub New(authMethod As Helpers.HttpAuthenticationMethod)
            MyBase.New(authMethod)
        End Sub

        Friend Sub New(authMethod As Helpers.HttpAuthenticationMethod, username As String, password As String)
            MyBase.New(authMethod)

            Me.UserName = username
            Me.Password = password
        End Sub


        Friend Overrides Function GetParams(encrypted As Boolean) As IDictionary(Of String, Object)
            ' These are written before the base call so they appear in the returned copy. The
            ' password is then swapped only in the copy, so Parameters keeps the plain text.
            Parameters("username") = UserName
            Parameters("password") = Password

            Dim res = MyBase.GetParams(encrypted)
            res("password") = If(encrypted, _PasswordEncrypted, _Password)

            Return res
        End Function

        Friend Overrides Sub SetParams(values As IDictionary(Of String, Object))
            MyBase.SetParams(values)

            Dim value As Object = Nothing

            ' Reads from values rather than Parameters. If values is Nothing, the null-conditional
            ' call yields Nothing, so both properties become Nothing.
            UserName = If(values?.TryGetValue("username", value), value, Nothing)
            Password = If(values?.TryGetValue("password", value), value, Nothing)
        End Sub

    End Class
End Namespace
