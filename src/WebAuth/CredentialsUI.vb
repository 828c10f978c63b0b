' Shows the standard Windows credential dialog through the native credui library and returns the
' entered user name and password to the caller. PromptForPassword fills a CREDUI_INFO block and
' fixed-size text buffers, calls the P/Invoke declaration in NativeMethods, and maps the native
' return code onto a MsgBoxResult.
Imports System.Runtime.InteropServices
Imports System.Text
Imports Microsoft.VisualBasic.Constants

Namespace WebAuth

  Friend NotInheritable Class CredentialsUI
    Private Sub New()
      'no need
    End Sub
    ''' <summary>
    ''' These are native return codes. Only NO_ERROR and ERROR_CANCELLED are tested by name, and
    ''' every other value counts as failure.
    ''' </summary>
    Private Enum CredUIReturnCodes As Integer
      NO_ERROR = 0
      ERROR_CANCELLED = 1223
      ERROR_NO_SUCH_LOGON_SESSION = 1312
      ERROR_NOT_FOUND = 1168
      ERROR_INVALID_ACCOUNT_NAME = 1315
      ERROR_INSUFFICIENT_BUFFER = 122
      ERROR_INVALID_PARAMETER = 87
      ERROR_INVALID_FLAGS = 1004
    End Enum

    ''' <summary>
    ''' Sequential layout keeps the field order matching the native structure, and cbSize must hold
    ''' its marshalled size before the call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure CREDUI_INFO
      Friend cbSize As Int32
      Friend hwndParent As IntPtr
      Friend pszMessageText As String
      Friend pszCaptionText As String
      Friend hbmBanner As IntPtr
    End Structure

    <Flags>
    Private Enum CREDUI_FLAGS
      INCORRECT_PASSWORD = &H1
      DO_NOT_PERSIST = &H2
      REQUEST_ADMINISTRATOR = &H4
      EXCLUDE_CERTIFICATES = &H8
      REQUIRE_CERTIFICATE = &H10
      SHOW_SAVE_CHECK_BOX = &H40
      ALWAYS_SHOW_UI = &H80
      REQUIRE_SMARTCARD = &H100
      PASSWORD_ONLY_OK = &H200
      VALIDATE_USERNAME = &H400
      COMPLETE_USERNAME = &H800
      PERSIST = &H1000
      SERVER_CREDENTIAL = &H4000
      EXPECT_CONFIRMATION = &H20000
      GENERIC_CREDENTIALS = &H40000
      USERNAME_TARGET_CREDENTIALS = &H80000
      KEEP_USERNAME = &H100000
    End Enum

    Private NotInheritable Class NativeMethods
      Private Sub New()
        ' no need
      End Sub
      ''' <summary>
      ''' The Unicode charset makes the strings and StringBuilder buffers marshal as wide
      ''' characters.
      ''' </summary>
      <DllImport("credui", CharSet:=CharSet.Unicode, EntryPoint:="CredUIPromptForCredentials")>
      Friend Shared Function CredUIPromptForCredentials(ByRef creditUR As CREDUI_INFO, targetName As String, reserved1 As IntPtr, iError As Int32, userName As StringBuilder, maxUserName As Int32, password As StringBuilder, maxPassword As Int32, <MarshalAs(UnmanagedType.Bool)> ByRef pfSave As Boolean, flags As CREDUI_FLAGS) As CredUIReturnCodes
      End Function
    End Class

    Public Shared Function PromptForPassword(ByVal targetName As String, ByRef user As String, ByRef password As String) As MsgBoxResult
      'prompt for user/password
      'target: E.g.: MicrosoftAccount:user={user name}
      'user: returned user name
      'password: returned password
      'return: MsgBoxResult.Cancel, MsgBoxResult.Yes, MsgBoxResult.No
      Dim userLen As New StringBuilder(user)
      ' The incoming user and password prefill the dialog. Setting Length to 200 pads short text
      ' with null characters or truncates longer text, and the same 200 is passed as each buffer's
      ' maximum.
      Dim passwordLen As New StringBuilder(password)
      userLen.Length = 200
      passwordLen.Length = 200

      Dim credui As New CREDUI_INFO
      credui.cbSize = Marshal.SizeOf(credui)
      credui.hwndParent = FindParentFormHandle()

      Dim save As Boolean = False
      ' GENERIC_CREDENTIALS asks for a plain user and password pair, and ALWAYS_SHOW_UI shows the
      ' dialog every time. save is passed but never read afterwards.
      Dim flags As CREDUI_FLAGS = CREDUI_FLAGS.GENERIC_CREDENTIALS Or CREDUI_FLAGS.ALWAYS_SHOW_UI

      ' On cancel or any error the ByRef user and password are left as they came in.
      Select Case NativeMethods.CredUIPromptForCredentials(credui, targetName, IntPtr.Zero, 0, userLen, 200, passwordLen, 200, save, flags)
        Case CredUIReturnCodes.NO_ERROR
          user = userLen.ToString()
          password = passwordLen.ToString()
          Return MsgBoxResult.Yes
        Case CredUIReturnCodes.ERROR_CANCELLED
          Return MsgBoxResult.Cancel
        Case Else
          Return MsgBoxResult.No
      End Select
    End Function

    ''' <summary>
    ''' Returns a zero handle, so the dialog has no owner window.
    ''' </summary>
    Private Shared Function FindParentFormHandle() As IntPtr
      Return IntPtr.Zero
    End Function

  End Class
End Namespace
