Imports System.Configuration
Imports System.Net
Imports System.Text

''' <summary>
''' Carries a message to the application server at the setting AppServerUrl. The reply replaces
''' the request in the argument; the result is the error code that the reply carries.
''' </summary>
Public Class BDSDeliveryManagement
    Public Function Message(ByRef pv_strMessage As String) As Long
        Using v_webClient As New WebClient()
            v_webClient.Encoding = Encoding.UTF8
            v_webClient.Headers(HttpRequestHeader.ContentType) = "text/xml; charset=utf-8"
            pv_strMessage = v_webClient.UploadString(ConfigurationManager.AppSettings("AppServerUrl"), pv_strMessage)
        End Using
        Dim v_strErrorCode As String = ReplyRoot(pv_strMessage).GetAttribute("ERRCODE")
        Return IIf(v_strErrorCode = String.Empty, 0, CLng(Val(v_strErrorCode)))
    End Function
End Class
