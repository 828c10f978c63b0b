Imports System.Data.Common
Imports Galtario.Helpers
Imports Galtario.Helpers.JsonValueFormatter

Namespace WebAuth

    Friend Class WebAuthSerialization
        Implements IWebAuthSerializer

#Region " Reading Instances "
        ''' <summary>
        ''' Reading goes through CreateFromString, which accepts all three formats the writers
        ''' produce: prefixed named JSON, plain JSON carrying an auth_method key, and connection
        ''' strings.
        ''' </summary>
        Friend Function ReadObject(ByVal data As String) As IAuthData Implements IWebAuthSerializer.ReadObject
            Return CreateFromString(data)
        End Function
#End Region

#Region " Saving Instances "
        Friend Function WriteObject(ByVal authData As IAuthData) As String Implements IWebAuthSerializer.WriteObject
            ' A null instance becomes Nothing. Otherwise SerializeAsNamedJson picks the format,
            ' and CreateFromString can read either one back.
            If authData Is Nothing Then
                Return Nothing
            ElseIf SerializeAsNamedJson Then
                Return WriteAuthObjectAsNamedJson(authData)
            Else
                Return WriteAuthObjectAsConnectionString(authData)
            End If
        End Function
#End Region

#Region " Instance Creation "
        Private Const AuthDataPrefix As String = "AuthData"
        ''' <summary>
        ''' Affects only WriteObject; the shared writers and readers ignore it.
        ''' </summary>
        Friend Property SerializeAsNamedJson As Boolean
        ''' <summary>
        ''' Filled lazily by LoadTypeNames on first use; the null check in LoadTypeNames stops it
        ''' being rebuilt.
        ''' </summary>
        Private Shared TypesByName As Dictionary(Of HttpAuthenticationMethod, Type)
        Private Shared Sub LoadTypeNames()
            If TypesByName IsNot Nothing Then Return
            TypesByName = New Dictionary(Of HttpAuthenticationMethod, Type)
            TypesByName(HttpAuthenticationMethod.Auto) = GetType(AuthDataAuto)
            TypesByName(HttpAuthenticationMethod.None) = GetType(AuthDataNone)
            TypesByName(HttpAuthenticationMethod.Windows) = GetType(AuthDataWindows)
            TypesByName(HttpAuthenticationMethod.Basic) = GetType(AuthDataBasic)
            TypesByName(HttpAuthenticationMethod.Forms) = GetType(AuthDataForms)
            TypesByName(HttpAuthenticationMethod.OAuth1) = GetType(AuthDataOAuth1)
            TypesByName(HttpAuthenticationMethod.OAuth2) = GetType(AuthDataOAuth2)
            TypesByName(HttpAuthenticationMethod.Custom) = GetType(AuthDataCustom)
        End Sub

        Friend Shared Function CreateAuthData(ByVal name As String) As IAuthData
            Dim authMethod As HttpAuthenticationMethod
            ' The match ignores case, so "basic" and "Basic" both resolve. A numeric string also
            ' parses, but CreateAuthData still returns Nothing unless that value is a key in
            ' TypesByName.
            If Not [Enum].TryParse(name, True, authMethod) Then
                Return Nothing
            End If
            Return CreateAuthData(authMethod)
        End Function

        Friend Shared Function CreateAuthData(ByVal authMethod As HttpAuthenticationMethod) As IAuthData
            LoadTypeNames()
            Dim authType As Type = Nothing
            If Not TypesByName.TryGetValue(authMethod, authType) Then
                Return Nothing
            End If
            ' Passing True lets Activator use a non-public parameterless constructor on the mapped
            ' type.
            Return DirectCast(Activator.CreateInstance(authType, True), IAuthData)
        End Function

        Friend Shared Function CreateFromConnectionString(ByVal connectionString As String) As IAuthData
            If String.IsNullOrEmpty(connectionString) Then Return Nothing
            Dim cb As New System.Data.Common.DbConnectionStringBuilder
            Try
                ' A malformed string leaves the builder without auth_method, so the check below
                ' returns Nothing instead of throwing.
                cb.ConnectionString = connectionString
            Catch e As ArgumentException
                ' ignore bad connection strings
            End Try
            If Not cb.ContainsKey("auth_method") Then Return Nothing

            ' An unknown method name yields Nothing, and SetConnectionString returns early on
            ' Nothing, so the result is Nothing.
            Dim authData As IAuthData = CreateAuthData(CStr(cb("auth_method")))
            SetConnectionString(authData, cb)
            Return authData
        End Function

        Friend Shared Function CreateFromString(ByVal data As String) As IAuthData
            If String.IsNullOrEmpty(data) Then Return Nothing
            data = data.Trim
            ' Anything no longer than the eight-character prefix returns Nothing, including short
            ' but valid connection strings.
            If data.Length <= AuthDataPrefix.Length Then Return Nothing
            Dim jsonIndex As Integer = -1
            ' Only text ending in a brace counts as JSON. A leading brace (index 0) means plain
            ' JSON, text starting with the prefix means named JSON, and anything else falls back
            ' to connection-string parsing.
            If data(data.Length - 1) = "}"c Then
                jsonIndex = data.IndexOf("{"c)
                If jsonIndex > 0 AndAlso Not data.StartsWith(AuthDataPrefix, StringComparison.OrdinalIgnoreCase) Then jsonIndex = -1
            End If
            If jsonIndex = -1 Then
                Return CreateFromConnectionString(data)
            End If
            ' For named JSON only the part from the brace is parsed, and the Replace moves an
            ' "Encrypted" key suffix into the value. For example, "PassEncrypted":"x" becomes
            ' "Pass":"UsrEncrypted@x".
            Dim args As IDictionary(Of String, Object) = TryCast(JsonHelper.ParseJson(If(jsonIndex = 0, data, data.Substring(jsonIndex).Replace("Encrypted"":""", """:""UsrEncrypted@"))), IDictionary(Of String, Object))
            Dim am As Object = Nothing
            If jsonIndex > 0 Then
                ' The method name sits between the prefix and the brace. For "AuthDataBasic{...}"
                ' the brace is at index 13, so Substring(8, 5) gives "Basic".
                am = data.Substring(AuthDataPrefix.Length, jsonIndex - AuthDataPrefix.Length)
            ElseIf args Is Nothing OrElse Not args.TryGetValue("auth_method", am) Then
                Return Nothing
            End If
            Dim authData As IAuthData = CreateAuthData(CStr(am))
            If authData Is Nothing Then Return Nothing
            authData.SetParams(args)
            Return authData
        End Function
#End Region

#Region " Instance Saving "
        Friend Shared Function WriteAuthObjectAsNamedJson(ByVal authData As IAuthData) As String
            If authData Is Nothing Then Return Nothing
            ' The method name is embedded instead of being stored as an auth_method key, which
            ' matches the prefixed branch of CreateFromString.
            Return AuthDataPrefix & authData.AuthMethod.ToString() & GetJson(authData.GetParams(True), False)
        End Function

        Friend Shared Function WriteAuthObjectAsJson(ByVal authData As IAuthData) As String
            If authData Is Nothing Then Return Nothing
            Dim args As IDictionary(Of String, Object) = authData.GetParams(True)
            ' Plain JSON carries the method as a key, because CreateFromString's leading-brace
            ' branch reads it from args.
            args("auth_method") = authData.AuthMethod
            Return GetJson(args, False)
        End Function

        Friend Shared Function WriteAuthObjectAsConnectionString(ByVal authData As IAuthData) As String
            ' Always asks GetParams for encrypted values.
            Return GetConnectionString(authData, True)
        End Function

        Friend Shared Function GetConnectionString(ByVal authData As IAuthData, ByVal encrypted As Boolean) As String
            If authData Is Nothing Then Return Nothing
            Dim cb As New DbConnectionStringBuilder
            AddParams(cb, authData, encrypted)
            Return cb.ConnectionString
        End Function

        Private Shared Sub AddParams(ByVal cb As DbConnectionStringBuilder, ByVal authData As IAuthData, ByVal encrypted As Boolean)
            If authData Is Nothing Then Return
            ' auth_method is written first, so a parameter with the same key in args would
            ' overwrite it.
            cb("auth_method") = authData.AuthMethod
            Dim args As IDictionary(Of String, Object) = authData.GetParams(encrypted)
            For Each kvp As KeyValuePair(Of String, Object) In args
                ' Null parameters are left out, so on reading they are absent rather than present
                ' with an empty value.
                If kvp.Value Is Nothing Then Continue For
                cb(kvp.Key) = kvp.Value
            Next
        End Sub

        Friend Shared Sub SetConnectionString(ByVal authData As IAuthData, ByVal connectionString As String)
            Dim cb As New System.Data.Common.DbConnectionStringBuilder
            ' Unlike CreateFromConnectionString, a malformed string is not caught here, and the
            ' builder's ArgumentException reaches the caller.
            cb.ConnectionString = connectionString
            SetConnectionString(authData, cb)
        End Sub

        Friend Shared Sub SetConnectionString(ByVal authData As IAuthData, ByVal cb As System.Data.Common.DbConnectionStringBuilder)
            If authData Is Nothing Then Return
            ' Keys are matched ignoring case, so SetParams finds a parameter however its key was
            ' cased in the connection string.
            Dim args As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            If cb IsNot Nothing Then
                For Each key As String In cb.Keys
                    args(key) = cb(key)
                Next
            End If
            authData.SetParams(args)
        End Sub
#End Region
    End Class
End Namespace
