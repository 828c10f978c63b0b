' Sets the OAuth2 method on AuthDataOAuthBase. The second constructor passes a parameter
' dictionary through to the base constructor together with that method.
Namespace WebAuth
    Friend Class AuthDataOAuth2
        Inherits AuthDataOAuthBase

#Region "Constructors"

        Friend Sub New()
            MyBase.New(Helpers.HttpAuthenticationMethod.OAuth2)
        End Sub

        Public Sub New(parameters As IDictionary(Of String, Object))
            MyBase.New(Helpers.HttpAuthenticationMethod.OAuth2, parameters)
        End Sub

#End Region

    End Class
End Namespace
