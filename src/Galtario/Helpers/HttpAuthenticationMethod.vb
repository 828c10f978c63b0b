Namespace Global.Galtario.Helpers

''' <summary>
''' The ways a web service can authenticate a request. Member names are stored and parsed as text
''' (the "auth_method" value), so renaming a member changes saved settings; the order is the sort
''' order of authentication data.
''' </summary>
Friend Enum HttpAuthenticationMethod
    ''' <summary>No authentication.</summary>
    None
    ''' <summary>The method is found out from the service's answers.</summary>
    Auto
    ''' <summary>Windows authentication (NTLM, Kerberos).</summary>
    Windows
    ''' <summary>HTTP Basic authentication.</summary>
    Basic
    ''' <summary>Forms authentication with a login service and a cookie.</summary>
    Forms
    ''' <summary>OAuth 1.0 signed requests.</summary>
    OAuth1
    ''' <summary>OAuth 2.0 bearer tokens.</summary>
    OAuth2
    ''' <summary>Authentication values given by the user, added to the URL or the headers.</summary>
    Custom
End Enum

End Namespace
