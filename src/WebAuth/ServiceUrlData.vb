' Holds what is known about one service endpoint (address, HTTP status, authentication method and
' optional protocol versions) and formats it as a single line of text.
Imports Galtario.Helpers

Namespace WebAuth

  Friend Class ServiceUrlData
    Property ServiceUrl As String
    Property StatusCode As Integer
    Property AuthMethod As HttpAuthenticationMethod
    Property ODataVersion As Integer?
    Property DBGateVersion As Integer?

    Sub New()
      'mandatory by XML Serialisation
    End Sub
    ''' <summary>
    ''' StatusCode is not set here and stays 0 until it is assigned.
    ''' </summary>
    Sub New(serviceUrl As String, authMethod As HttpAuthenticationMethod, odataVersion As Integer, dbgateVersion As Integer)
      Me.ServiceUrl = serviceUrl
      Me.AuthMethod = authMethod
      Me.ODataVersion = odataVersion
      Me.DBGateVersion = dbgateVersion
    End Sub

    Public Overrides Function ToString() As String
      ' For example, ServiceUrl "u", StatusCode 200, ODataVersion 4 and no DBGateVersion give "u
      ' 200 {AuthMethod} OData V4", and a missing version adds nothing.
      Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}{3}{4}", ServiceUrl, StatusCode, AuthMethod.ToString, If(ODataVersion.HasValue, " OData V" & ODataVersion.ToString, ""), If(DBGateVersion.HasValue, " DBGate V" & DBGateVersion.ToString, ""))
    End Function
  End Class

End Namespace
