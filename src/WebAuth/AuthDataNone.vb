' Represents no authentication: it keeps the base hooks, which change nothing and never renew.
Namespace WebAuth
    Friend Class AuthDataNone
        Inherits AuthDataBase

        Friend Sub New()
            MyBase.New(Helpers.HttpAuthenticationMethod.None)
        End Sub
    End Class
End Namespace
