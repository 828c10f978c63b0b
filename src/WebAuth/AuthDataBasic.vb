' Sends a user name and password as Basic credentials. CredentialUsed records whether the current
' password has already been sent. After a challenge, an unsent password is retried first, and only
' a rejected one leads to asking for new credentials when the call is interactive.
Namespace WebAuth
    Friend Class AuthDataBasic
        Inherits AuthDataBaseUserPassword

        Private CredentialUsed As Boolean

        Public Overrides ReadOnly Property DisplayName As String
            Get
                Return If(String.IsNullOrEmpty(UserName), MyBase.DisplayName, $"{MyBase.DisplayName} - {UserName}")
            End Get
        End Property

        Friend Sub New()
            MyBase.New(Helpers.HttpAuthenticationMethod.Basic)
        End Sub

        Friend Sub New(username As String, password As String)
            MyBase.New(Helpers.HttpAuthenticationMethod.Basic, username, password)
        End Sub

        Friend Overrides Function SetRequestAuth(request As Net.HttpWebRequest, ByRef message As String) As Boolean
            ' Without a password the request is left as it is and success is reported.
            If String.IsNullOrEmpty(Password) Then Return True
            CredentialUsed = True
            Return CoreAuthWindows.SetRequestAuth(request, UserName, Password, True)
        End Function

        Friend Overrides Function RenewAuth(url As String, location As String, authenticate As String, statusCode As Integer, interactive As Boolean, ByRef message As String) As Boolean
            ' A password that has not been sent yet gets a first try, so the caller is told to
            ' retry.
            If Not CredentialUsed AndAlso Not String.IsNullOrEmpty(Password) Then Return True
            If Not interactive Then Return False

            Dim user As String = String.Empty
            Dim pwd As String = String.Empty
            ' On success, the new values are stored and CredentialUsed is reset so that the next
            ' request sends them. The LastUpdate setter also marks the object as changed.
            If Not CoreAuthWindows.GetAuthData(url, user, pwd, True) Then Return False
            UserName = user
            Password = pwd
            CredentialUsed = False
            LastUpdate = DateTime.Now
            Return True
        End Function

    End Class
End Namespace
