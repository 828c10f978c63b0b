' Holds the data every authentication scheme shares: the method, metadata such as the URLs, name
' and timestamp, and a case-insensitive parameter dictionary used to save and restore state.
' GetParams writes the current property values into Parameters and returns a copy of it. SetParams
' replaces Parameters with the supplied values and reads the common properties back from them.
' Subclasses override the four auth hooks. By default the hooks change nothing and report success,
' except RenewAuth, which reports failure. Objects sort by method, then by display name.
Imports System.ComponentModel
Imports System.Net
Imports System.Globalization
Imports Galtario.Helpers

Namespace WebAuth
    Friend MustInherit Class AuthDataBase
        Implements IAuthData

        ''' <summary>
        ''' Set only in the constructor, through the backing field _AuthMethod.
        ''' </summary>
        Friend ReadOnly Property AuthMethod As HttpAuthenticationMethod Implements IAuthData.AuthMethod

        Public Overridable ReadOnly Property DisplayName As String Implements IAuthData.DisplayName
            Get
                Return _AuthMethod.ToString()
            End Get
        End Property

        Public Overridable ReadOnly Property ReadyToTest As Boolean Implements IAuthData.ReadyToTest
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Shared by GetParams and SetParams. Keys this class does not recognise are kept, so they
        ''' survive a load and save round trip. Keys compare without case, so "Name" and "name" are
        ''' the same entry.
        ''' </summary>
        Protected ReadOnly Parameters As IDictionary(Of String, Object)

        Public Property ServiceUrl As String Implements IAuthData.ServiceUrl
        Public Property TestedUrl As String Implements IAuthData.TestedUrl
        Public Property Name As String Implements IAuthData.Name
        Public Property ConnectionString As String Implements IAuthData.ConnectionString
        Public Property Cached As Boolean Implements IAuthData.Cached
        Public Property HasChanges As Boolean Implements IAuthData.HasChanges

        ''' <summary>
        ''' Assigning the property marks the object as changed and clears ConnectionString.
        ''' SetParams writes _LastUpdate directly so that loading does not count as a change.
        ''' </summary>
        Public Property LastUpdate As DateTime Implements IAuthData.LastUpdate
            Get
                Return _LastUpdate
            End Get

            Set(value As DateTime)
                _LastUpdate = value
                HasChanges = True
                ConnectionString = Nothing
            End Set
        End Property
        Private _LastUpdate As DateTime

        Public Overrides Function ToString() As String
            Return DisplayName
        End Function

#Region "Constructors"

        Protected Sub New(authMethod As HttpAuthenticationMethod)
            _AuthMethod = authMethod
            Parameters = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        End Sub

#End Region

#Region "Parameters"

        ''' <summary>
        ''' The encrypted flag is not used at this level; subclasses use it to pick which form of a
        ''' secret to return. An empty property removes its key instead of storing an empty value,
        ''' so a value loaded earlier cannot leak into the output.
        ''' </summary>
        Friend Overridable Function GetParams(encrypted As Boolean) As IDictionary(Of String, Object) Implements IAuthData.GetParams
            Parameters("auth_method") = _AuthMethod.ToString()

            If String.IsNullOrEmpty(ServiceUrl) Then
                Parameters.Remove("service_url")
            Else
                Parameters("service_url") = ServiceUrl
            End If

            If String.IsNullOrEmpty(TestedUrl) Then
                Parameters.Remove("tested_url")
            Else
                Parameters("tested_url") = TestedUrl
            End If

            If String.IsNullOrEmpty(Name) Then
                Parameters.Remove("name")
            Else
                Parameters("name") = Name
            End If

            If Cached Then
                Parameters("cached") = Cached
            Else
                Parameters.Remove("cached")
            End If

            ' An unset timestamp is DateTime.MinValue, which equals Nothing, and is left out.
            ' Other values are converted to UTC and written with milliseconds and a trailing Z.
            If LastUpdate <> Nothing Then
                Parameters("last_update") = LastUpdate.ToUniversalTime().ToString("yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffZ", CultureInfo.InvariantCulture)
            Else
                Parameters.Remove("last_update")
            End If

            ' Returns a copy, so callers can change the result without touching Parameters.
            Return New Dictionary(Of String, Object)(Parameters, StringComparer.OrdinalIgnoreCase)
        End Function

        Friend Overridable Sub SetParams(values As IDictionary(Of String, Object)) Implements IAuthData.SetParams
            ' Clearing first drops every key from an earlier load. auth_method is reset to this
            ' object's method, but an auth_method entry in values overwrites it in the loop below.
            Parameters.Clear()
            Parameters("auth_method") = _AuthMethod.ToString()

            ' When values is Nothing, the method returns here. ServiceUrl, TestedUrl, Name, the
            ' timestamp, Cached and HasChanges keep their previous values.
            If values Is Nothing Then Exit Sub

            For Each paire As KeyValuePair(Of String, Object) In values
                Parameters(paire.Key) = paire.Value
            Next

            Dim value As Object = Nothing

            ServiceUrl = If(Parameters.TryGetValue("service_url", value), value, Nothing)
            TestedUrl = If(Parameters.TryGetValue("tested_url", value), value, Nothing)
            Name = If(Parameters.TryGetValue("name", value), value, Nothing)

            _LastUpdate = Nothing
            ' Accepts either a Date or a string parsed with the invariant culture. If the string
            ' cannot be parsed, TryParse leaves MinValue. NoCurrentDateDefault makes a time-only
            ' string fall on the minimum date instead of today.
            If Parameters.TryGetValue("last_update", value) Then
                If TypeOf value Is Date Then
                    _LastUpdate = value
                ElseIf TypeOf value Is String Then
                    DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, _LastUpdate)
                End If
            End If

            Cached = False
            ' Accepts a Boolean, a string such as "True" or "false", or a boxed Integer 1.
            ' Boolean.TryParse writes Cached itself, so its branch needs no body. Any other value,
            ' including the string "1" or a Long 1, leaves Cached False.
            If Parameters.TryGetValue("cached", value) Then
                If TypeOf value Is Boolean Then
                    Cached = value
                ElseIf TypeOf value Is String AndAlso Boolean.TryParse(value, Cached) Then
                ElseIf 1.Equals(value) Then
                    Cached = True
                End If
            End If

            ' Freshly loaded state counts as unchanged.
            HasChanges = False
            ConnectionString = Nothing
        End Sub

#End Region

#Region " Auth dependent methods "

        Friend Overridable Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean Implements IAuthData.SetUrlAuth
            Return True
        End Function

        Friend Overridable Function SetRequestAuth(request As HttpWebRequest, ByRef message As String) As Boolean Implements IAuthData.SetRequestAuth
            Return True
        End Function

        Friend Overridable Function UpdateCookie(url As String, cookie As String, ByRef message As String) As Boolean Implements IAuthData.UpdateCookie
            Return True
        End Function

        Friend Overridable Function RenewAuth(url As String, location As String, authenticate As String, statusCode As Integer,
                                              interactive As Boolean, ByRef message As String) As Boolean Implements IAuthData.RenewAuth
            Return False
        End Function

#End Region

#Region " IComparer"
        ''' <summary>
        ''' Nothing sorts before any object. When x is set and y is Nothing, CompareTo returns 1.
        ''' </summary>
        Public Function Compare(x As IAuthData, y As IAuthData) As Integer Implements IComparer(Of IAuthData).Compare
            If x Is Nothing AndAlso y Is Nothing Then
                Return 0
            ElseIf x Is Nothing Then
                Return -1
            End If

            Return x.CompareTo(y)
        End Function
#End Region

#Region " IComparable "
        Public Function CompareTo(other As IAuthData) As Integer Implements IComparable(Of IAuthData).CompareTo
            If other Is Nothing Then Return 1

            ' Orders first by the enum value of the method. Ties are broken by DisplayName, using
            ' String.CompareTo, which compares by the current culture.
            Dim res As Integer = AuthMethod.CompareTo(other.AuthMethod)
            If res <> 0 Then Return res

            Return DisplayName.CompareTo(other.DisplayName)
        End Function

#End Region

    End Class
End Namespace
