Imports System.IO

''' <summary>
''' Writes the screens' error reports to AppCore.log in the temporary folder.
''' </summary>
Public Class LogError
    Public Shared Sub Write(ByVal pv_strMessage As String, ByVal pv_EventType As EventLogEntryType)
        Try
            File.AppendAllText(Path.Combine(Path.GetTempPath(), "AppCore.log"), _
                               Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & pv_EventType.ToString() & vbNewLine & pv_strMessage & vbNewLine)
        Catch ex As Exception
            Trace.WriteLine(pv_strMessage)
        End Try
    End Sub
End Class
