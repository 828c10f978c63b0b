' Windows authentication that sends the stored user name and password through CoreAuthWindows. It
' asks the user for new credentials when a request is challenged again. CredentialUsed links the
' two steps: SetRequestAuth sets it, and RenewAuth uses it to choose between simply repeating the
' request and prompting.
#Region " Imports "

Imports System.Collections.Generic
Imports System.Net
Imports System.Web
Imports Galtario.Config
Imports Dictionary = System.Collections.Generic.Dictionary(Of String, Object)

Imports Helper = Galtario.Helpers.GaltarioHelper
Imports NetHelper = Galtario.Helpers.NetHelper

#End Region

Namespace WebAuth

	Friend Class AuthDataWindows
		Inherits AuthDataBaseUserPassword

		Friend Const AskUser As String = "AskUser"
		Friend Const AskPass As String = "AskPass"

		#Region " Constructors "

		Public Sub New()
			MyBase.New(Helpers.HttpAuthenticationMethod.Windows)
		End Sub

		Friend Sub New(ByVal username As String, ByVal password As String)
			MyBase.New(Helpers.HttpAuthenticationMethod.Windows, username, password)
		End Sub

		#End Region

		#Region " Properties "

		''' <summary>
		''' Cached in a shared field on the first non-empty result. While the lookup returns empty,
		''' it is retried on each read.
		''' </summary>
		Private Shared ReadOnly Property DomainUserName As String
			Get
				If String.IsNullOrEmpty(_DomainUserName) Then
					_DomainUserName = CoreAuthWindows.GetDomainUserName()
				End If
				Return _DomainUserName
			End Get
		End Property
		Private Shared _DomainUserName As String

		Public Overrides ReadOnly Property DisplayName As String
			Get
				If String.IsNullOrEmpty(Me.UserName) Then
					Return String.Concat(MyBase.DisplayName, " - ", DomainUserName)
				End If
				' The AskUser and AskPass markers are not real credentials, so no name is shown
				' for them.
				If String.Equals(Me.UserName, AskUser, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Me.Password, AskPass, StringComparison.OrdinalIgnoreCase) Then
					Return MyBase.DisplayName
				End If
				Return String.Concat(MyBase.DisplayName, " - ", Me.UserName)
			End Get
		End Property

		#End Region

		#Region " Applying Authentication "

		Friend Overrides Function SetRequestAuth(ByVal request As HttpWebRequest, ByRef message As String) As Boolean
			' Marked before the marker check, so the next RenewAuth treats this attempt as having
			' used the credentials, even when none were sent.
			Me.CredentialUsed = True
			If String.Equals(Me.UserName, AskUser, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(Me.Password, AskPass, StringComparison.OrdinalIgnoreCase) Then
				' Create response without authentication to force pre-authentication form
				Return True
			End If
			Return CoreAuthWindows.SetRequestAuth(request, Me.UserName, Me.Password, False)
		End Function

		#End Region

		#Region " Describing a form "

		Friend Overrides Function RenewAuth(ByVal url As String, ByVal location As String, ByVal authenticate As String, ByVal statusCode As Integer, ByVal interactive As Boolean, ByRef message As String) As Boolean
			If Me.CredentialUsed = False Then
				' Repeat to save new session cookie
				Return True
			End If

			' Credentials already failed once, so only an interactive call may prompt. A
			' non-interactive call stops here.
			If Not interactive Then Return False

			Dim username As String = String.Empty
			Dim password As String = String.Empty
			If Not CoreAuthWindows.GetAuthData(url, username, password, False) Then
				Return False
			End If

			Me.UserName = username
			Me.Password = password
			' Cleared so the next RenewAuth before another SetRequestAuth just repeats the request
			' with the new credentials. It does not prompt again.
			Me.CredentialUsed = False
			Me.LastUpdate = DateTime.Now
			Return True
		End Function

		#End Region

		Private CredentialUsed As Boolean

	End Class

End Namespace
