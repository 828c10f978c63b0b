Namespace Global.Galtario.Helpers

' Delegates rather than Func types, because the hooks return a message ByRef.

''' <summary>
''' Adds authentication to the URL before the request is made. False cancels the request as
''' unauthorized, with message as the reason.
''' </summary>
Friend Delegate Function SetUrlAuthHandler(ByRef url As String, ByRef message As String) As Boolean

''' <summary>
''' Adds authentication to the request once all its headers are set. False cancels the request as
''' unauthorized, with message as the reason.
''' </summary>
Friend Delegate Function SetRequestAuthHandler(request As System.Net.HttpWebRequest, ByRef message As String) As Boolean

''' <summary>
''' Receives the Set-Cookie value of a response to url. On False, a non-empty message replaces the
''' download message.
''' </summary>
Friend Delegate Function UpdateCookieHandler(url As String, cookie As String, ByRef message As String) As Boolean

''' <summary>
''' Called on 401 or on a redirect to a login page. True means the authentication was renewed and
''' the request is sent again; interactive tells whether the user may be asked.
''' </summary>
Friend Delegate Function RenewAuthHandler(url As String, location As String, authenticate As String, statusCode As Integer,
                                          interactive As Boolean, ByRef message As String) As Boolean

End Namespace
