Namespace Global.Galtario.Helpers

''' <summary>
''' Statuses set without a request. StatusCode also holds HTTP statuses and WebExceptionStatus
''' values, which are all zero or above, so these are negative.
''' </summary>
Friend Enum DownloadCode
    ''' <summary>No URL was given.</summary>
    UrlEmpty = -1
End Enum

End Namespace
