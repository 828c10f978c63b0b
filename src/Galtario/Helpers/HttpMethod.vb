Namespace Global.Galtario.Helpers

''' <summary>
''' The HTTP method of a download. The *Action members send their verb even without a body, with
''' an explicit Content-Length of 0; see <see cref="DownloadParameters.RequestMethod"/> for the verb
''' each member sends.
''' </summary>
Friend Enum HttpMethod
    ''' <summary>GET, or POST when there is post data. The default.</summary>
    [GET]
    ''' <summary>HEAD, or POST when there is post data.</summary>
    HEAD
    ''' <summary>POST.</summary>
    POST
    ''' <summary>POST that may have no body.</summary>
    PostAction
    ''' <summary>PUT.</summary>
    PutAction
    ''' <summary>PATCH.</summary>
    PatchAction
    ''' <summary>MERGE (the OData update verb).</summary>
    MergeAction
End Enum

End Namespace
