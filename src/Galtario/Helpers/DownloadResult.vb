Namespace Global.Galtario.Helpers

''' <summary>
''' What a download keeps from the response body.
''' </summary>
Friend Enum DownloadResult
    ''' <summary>Not chosen: a file name selects File, otherwise Contents.</summary>
    None
    ''' <summary>Chosen by the caller from the response.</summary>
    Auto
    ''' <summary>The body as text in Content.</summary>
    Contents
    ''' <summary>Only the status and headers, such as Set-Cookie; the body is not read.</summary>
    Cookie
    ''' <summary>The body as text in Content, to be parsed into Data.</summary>
    Data
    ''' <summary>The body written to FileName, or to standard output without one.</summary>
    File
End Enum

End Namespace
