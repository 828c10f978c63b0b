Namespace WebAuth

  ''' <summary>
  ''' Turns authentication data into text and back.
  ''' </summary>
  Friend Interface IWebAuthSerializer

    ''' <summary>Nothing for empty text or text that names no method.</summary>
    Function ReadObject(data As String) As IAuthData

    Function WriteObject(authData As IAuthData) As String

  End Interface

End Namespace
