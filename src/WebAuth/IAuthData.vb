Namespace WebAuth

  ''' <summary>
  ''' Authentication settings of one web service and the hooks that apply them to requests.
  ''' Instances sort by method, then by display name.
  ''' </summary>
  Friend Interface IAuthData
    Inherits IComparer(Of IAuthData), IComparable(Of IAuthData)

    ReadOnly Property AuthMethod As Helpers.HttpAuthenticationMethod

    ReadOnly Property DisplayName As String

    ''' <summary>Whether enough is set to try a request.</summary>
    ReadOnly Property ReadyToTest As Boolean

    Property ServiceUrl As String
    Property TestedUrl As String
    Property Name As String

    ''' <summary>The saved form of the settings; Nothing once they change.</summary>
    Property ConnectionString As String

    Property Cached As Boolean
    Property HasChanges As Boolean
    Property LastUpdate As DateTime

    ''' <summary>A copy of the settings by name; encrypted protects the secrets in it.</summary>
    Function GetParams(encrypted As Boolean) As IDictionary(Of String, Object)

    ''' <summary>Replaces the settings with values.</summary>
    Sub SetParams(values As IDictionary(Of String, Object))

    Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean

    Function SetRequestAuth(request As System.Net.HttpWebRequest, ByRef message As String) As Boolean

    Function UpdateCookie(url As String, cookie As String, ByRef message As String) As Boolean

    Function RenewAuth(url As String, location As String, authenticate As String, statusCode As Integer,
                       interactive As Boolean, ByRef message As String) As Boolean

  End Interface

End Namespace
