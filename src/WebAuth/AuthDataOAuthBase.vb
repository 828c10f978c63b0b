' Implements OAuth 1 and OAuth 2 authentication on top of AuthDataBase, with the variant fixed at
' construction in IsOAuth1. SetParams leaves plain secrets in Parameters. It keeps the client
' secret as received, and it keeps token values after passing them through GetUserProtectedValue.
' GetParams writes those kept values back when asked for encrypted output. Token refresh and
' acquisition go through CoreOAuth1 or CoreOAuth2. After a successful refresh or renewal, the
' token JSON is written to JsonTokenFileName if that name is set.
#Region " Imports "

Imports System.Collections.Generic
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web

Imports Helper = Galtario.Helpers.GaltarioHelper
Imports NetHelper = Galtario.Helpers.NetHelper

#End Region

Namespace WebAuth

	Friend MustInherit Class AuthDataOAuthBase
		Inherits AuthDataBase

		#Region " Constructors "

		Private Protected Sub New(ByVal authMethod As Helpers.HttpAuthenticationMethod)
			MyBase.New(authMethod)
			' Set in this constructor, which the parameter constructor calls before SetParams.
			' SetParams branches on IsOAuth1, so it must be set first.
			Me.IsOAuth1 = (authMethod = Helpers.HttpAuthenticationMethod.OAuth1)
		End Sub

		Private Protected Sub New(ByVal authMethod As Helpers.HttpAuthenticationMethod, ByVal parameters As IDictionary(Of String, Object))
			Me.New(authMethod)
			Me.SetParams(parameters)
		End Sub

		#End Region

		#Region " Properties "

		Public Overrides ReadOnly Property DisplayName As String
			Get
				If String.IsNullOrEmpty(Me.Name) Then
					Return MyBase.DisplayName
				End If
				Return String.Concat(MyBase.DisplayName, " - ", Me.Name)
			End Get
		End Property

		Public Overrides ReadOnly Property ReadyToTest As Boolean
			Get
				' Only the presence of the keys is checked; they may still hold Nothing. OAuth 2
				' accepts either a token URL or a token URL format.
				If Me.IsOAuth1 Then
					If Not (AuthParams.ContainsKey(Parameters, CoreOAuth1.Field.consumer_secret) AndAlso AuthParams.ContainsKey(Parameters, CoreOAuth1.Field.access_token_url)) Then
						Return False
					End If
				Else
					If Not (AuthParams.ContainsKey(Parameters, CoreOAuth2.Field.client_id) _
						AndAlso AuthParams.ContainsKey(Parameters, CoreOAuth2.Field.client_secret) _
						AndAlso (AuthParams.ContainsKey(Parameters, CoreOAuth2.Field.get_token_url) OrElse AuthParams.ContainsKey(Parameters, CoreOAuth2.Field.get_token_url_format))) Then
						Return False
					End If
				End If

				Return MyBase.ReadyToTest
			End Get
		End Property

		#End Region

		#Region " GetParams and SetParam "

		Friend Overrides Function GetParams(ByVal encrypted As Boolean) As IDictionary(Of String, Object)
			Dim result As IDictionary(Of String, Object) = MyBase.GetParams(encrypted)
			If Me.IsOAuth1 Then
				' ClientSecret holds the value exactly as passed to SetParams. The encrypted form
				' is that value run through GetAppProtectedValue.
				AuthParams.SetValue(result, CoreOAuth1.Field.consumer_secret, If(encrypted, AuthSecurity.GetAppProtectedValue(Me.ClientSecret), Me.ClientSecret))
				' Tokens are replaced with their protected copies only for encrypted output and
				' only when the base result holds a non-Nothing token.
				If encrypted AndAlso AuthParams.HasNonEmptyValue(result, CoreOAuth1.Field.oauth_token_secret) Then
					AuthParams.SetValue(result, CoreOAuth1.Field.oauth_token_secret, Me.AccessTokenEncrypted)
				End If
			Else
				AuthParams.SetValue(result, CoreOAuth2.Field.client_secret, If(encrypted, AuthSecurity.GetAppProtectedValue(Me.ClientSecret), Me.ClientSecret))
				If encrypted Then
					If AuthParams.HasNonEmptyValue(result, CoreOAuth2.Field.access_token) Then
						AuthParams.SetValue(result, CoreOAuth2.Field.access_token, Me.AccessTokenEncrypted)
					End If
					If AuthParams.HasNonEmptyValue(result, CoreOAuth2.Field.refresh_token) Then
						AuthParams.SetValue(result, CoreOAuth2.Field.refresh_token, Me.RefreshTokenEncrypted)
					End If
				End If
			End If

			Return result
		End Function

		Friend Overrides Sub SetParams(ByVal values As IDictionary(Of String, Object))
			MyBase.SetParams(values)
			Dim value As Object = Nothing
			' Clears the kept secrets so values from an earlier call cannot survive when the new
			' parameters lack them.
			Me.ClientSecret = Nothing
			Me.AccessTokenEncrypted = Nothing
			Me.RefreshTokenEncrypted = Nothing

			If Me.IsOAuth1 Then
				' Reads from Parameters after the base call. Each secret is kept in its field, and
				' the Parameters entry is replaced with the GetUnprotectedValue result.
				If AuthParams.TryGetValue(Parameters, CoreOAuth1.Field.consumer_secret, value) AndAlso value IsNot Nothing Then
					Me.ClientSecret = CStr(value)
					AuthParams.SetValue(Parameters, CoreOAuth1.Field.consumer_secret, AuthSecurity.GetUnprotectedValue(CStr(value)))
				End If
				If AuthParams.TryGetValue(Parameters, CoreOAuth1.Field.oauth_token_secret, value) AndAlso value IsNot Nothing Then
					Me.AccessTokenEncrypted = AuthSecurity.GetUserProtectedValue(CStr(value))
					AuthParams.SetValue(Parameters, CoreOAuth1.Field.oauth_token_secret, AuthSecurity.GetUnprotectedValue(CStr(value)))
				End If
			Else
				If AuthParams.TryGetValue(Parameters, CoreOAuth2.Field.client_secret, value) AndAlso value IsNot Nothing Then
					Me.ClientSecret = CStr(value)
					AuthParams.SetValue(Parameters, CoreOAuth2.Field.client_secret, AuthSecurity.GetUnprotectedValue(CStr(value)))
				End If
				If AuthParams.TryGetValue(Parameters, CoreOAuth2.Field.access_token, value) AndAlso value IsNot Nothing Then
					Me.AccessTokenEncrypted = AuthSecurity.GetUserProtectedValue(CStr(value))
					AuthParams.SetValue(Parameters, CoreOAuth2.Field.access_token, AuthSecurity.GetUnprotectedValue(CStr(value)))
				End If
				If AuthParams.TryGetValue(Parameters, CoreOAuth2.Field.refresh_token, value) AndAlso value IsNot Nothing Then
					Me.RefreshTokenEncrypted = AuthSecurity.GetUserProtectedValue(value.ToString())
					AuthParams.SetValue(Parameters, CoreOAuth2.Field.refresh_token, AuthSecurity.GetUnprotectedValue(CStr(value)))
				End If
			End If

		End Sub

		#End Region

		#Region " Applying Authentication "

		''' <summary>
		''' Refreshes the token in place in Parameters. It returns True whether or not the refresh
		''' succeeded, and url is never changed. Only a successful refresh updates the protected
		''' token copies, saves the token JSON and stamps LastUpdate.
		''' </summary>
		Friend Overrides Function SetUrlAuth(ByRef url As String, ByRef message As String) As Boolean
			If Me.IsOAuth1 Then
				If Not CoreOAuth1.RefreshToken(Me.Parameters, True, message) Then Return True
			Else
				If Not CoreOAuth2.RefreshToken(Me.Parameters, True, message) Then Return True
			End If
			Me.UpdateProtectedTokens()
			SaveJsonToken()
			Me.LastUpdate = DateTime.Now
			Return True
		End Function

		''' <summary>
		''' Recomputes the protected token copies after a refresh has changed the plain tokens in
		''' Parameters. The client secret is left as it is.
		''' </summary>
		Private Sub UpdateProtectedTokens()
			Dim value As Object = Nothing
			If Me.IsOAuth1 Then
				If AuthParams.TryGetValue(Parameters, CoreOAuth1.Field.oauth_token_secret, value) AndAlso value IsNot Nothing Then Me.AccessTokenEncrypted = AuthSecurity.GetUserProtectedValue(CStr(value))
			Else
				If AuthParams.TryGetValue(Parameters, CoreOAuth2.Field.access_token, value) AndAlso value IsNot Nothing Then Me.AccessTokenEncrypted = AuthSecurity.GetUserProtectedValue(CStr(value))
				If AuthParams.TryGetValue(Parameters, CoreOAuth2.Field.refresh_token, value) AndAlso value IsNot Nothing Then Me.RefreshTokenEncrypted = AuthSecurity.GetUserProtectedValue(CStr(value))
			End If
		End Sub

		Friend Overrides Function SetRequestAuth(ByVal request As HttpWebRequest, ByRef message As String) As Boolean
			If Me.IsOAuth1 Then
				CoreOAuth1.SetRequestAuth(request, Me.Parameters)
			Else
				CoreOAuth2.SetRequestAuth(request, Me.Parameters)
			End If
			Return True
		End Function

		#End Region

		#Region " Describing a form "

		Friend Overrides Function RenewAuth(ByVal url As String, ByVal location As String, ByVal authenticate As String, ByVal statusCode As Integer, ByVal interactive As Boolean, ByRef message As String) As Boolean
			' Returns False within 60 seconds of the last successful update. A token refreshed at
			' 10:00:00 is not renewed again before 10:01:00.
			If Me.LastUpdate.AddSeconds(60) > DateTime.Now Then
				' During the last minute, this authentication was validated, so...
				Return False
			End If

			' Works on a case-insensitive copy, so Parameters stays unchanged if refresh and token
			' acquisition both fail.
			Dim values As New Dictionary(Of String, Object)(Me.Parameters, StringComparer.OrdinalIgnoreCase)
			If Me.IsOAuth1 Then
				' A non-interactive call gives up when the refresh fails. Only an interactive call
				' falls back to GetToken.
				If Not CoreOAuth1.RefreshToken(values, False, message) Then
					If Not interactive Then Return False
					If Not CoreOAuth1.GetToken(values, message) Then Return False
				End If
				If String.IsNullOrEmpty(JsonTokenFileName) Then
					' If the token json file is not defined, we must not save token fields on the authorization string
					AuthParams.RemoveValue(values, CoreOAuth1.Field.token_fields)
				End If
			Else
				If Not CoreOAuth2.RefreshToken(values, False, message) Then
					If Not interactive Then Return False
					If Not CoreOAuth2.GetToken(values, message) Then Return False
				End If
				If String.IsNullOrEmpty(JsonTokenFileName) Then
					' If the token json file is not defined, we must not save authorization or token fields on the authorization string
					AuthParams.RemoveValue(values, CoreOAuth2.Field.authorization_fields)
					AuthParams.RemoveValue(values, CoreOAuth2.Field.token_fields)
				End If
			End If

			' SetParams runs before SaveJsonToken so that the saved JSON is built from the new
			' Parameters, and so the protected token copies match the new tokens.
			Me.SetParams(values)
			Me.LastUpdate = DateTime.Now
			SaveJsonToken()
			Return True
		End Function

		#End Region

		#Region " OAuth native properties "

		Private ReadOnly IsOAuth1 As Boolean
		Private ClientSecret As String
		Private AccessTokenEncrypted As String
		Private RefreshTokenEncrypted As String

		#End Region

		#Region " Json Token Storage "

		''' <summary>
		''' When empty, token JSON is not written, and RenewAuth strips token fields from the stored
		''' parameters.
		''' </summary>
		Friend Property JsonTokenFileName As String

		Private Sub SaveJsonToken()
			If String.IsNullOrEmpty(Me.JsonTokenFileName) Then Return
			Dim json As String
			If Me.IsOAuth1 Then
				json = CoreOAuth1.GetTokenJson(Me.Parameters)
			Else
				json = CoreOAuth2.GetTokenJson(Me.Parameters)
			End If
			Try
				' Written as UTF-8 without a byte order mark. Any write error is swallowed, so a
				' failed save never fails authentication.
				IO.File.WriteAllText(Me.JsonTokenFileName, json, New UTF8Encoding(False))
			Catch ex As Exception
			End Try
		End Sub
		#End Region

	End Class

End Namespace
