Imports System.Xml
Imports CommonLibrary

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

#Region "Refuse"
    ''' <summary>
    ''' Refuses the transaction shown, as Reject rejects it: only one waiting for approval (STATUS 4,
    ''' not deleted, a sign-off still open), and only with a reason; the server's RefuseMessage
    ''' leaves it refused (status 8).
    ''' </summary>
    Private Sub btnRefuse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRefuse.Click
        Try
            Dim v_xmlDocument As New XmlDocument
            Dim v_xmlAttr As XmlAttributeCollection
            Dim v_lngErr As Long
            Dim v_strOvrRqd, v_strDesc, v_strErrMsg, v_strOVRID, v_strMessage As String
            Dim v_execMsg As New BDSDeliveryManagement

            v_strMessage = BuildXMLObjMsg(Me.TxDate, Me.BranchId, "", Me.TellerId, "Y", "O", "SY.AUTH", "INQUIRY", "", "", "GetMessage", "", Me.TxNum, "", "", "", "T", "", "", "VN")
            v_execMsg.Message(v_strMessage)
            v_xmlDocument.LoadXml(v_strMessage)
            v_xmlAttr = v_xmlDocument.DocumentElement.Attributes
            v_strOvrRqd = v_xmlAttr.GetNamedItem("OVRRQD").Value
            If v_xmlAttr.GetNamedItem("STATUS").Value = "4" And Trim(v_xmlAttr.GetNamedItem("DELTD").Value) <> "Y" Then
                If (Len(Trim(Replace(v_strOvrRqd, "@00", vbNullString))) > 0 And Len(v_xmlAttr.GetNamedItem("CHKID").Value) = 0) _
                        Or (InStr(v_strOvrRqd, "@00") > 0 And Len(v_xmlAttr.GetNamedItem("OFFID").Value) = 0) Then
                    v_strDesc = InputBox(mv_ResourceManager.GetString("frmTransact.RefuseComment"), Me.Text, "")
                    If Len(Trim(v_strDesc)) > 0 Then
                        v_strMessage = BuildXMLObjMsg(Me.TxDate, Me.BranchId, "", Me.TellerId, "Y", "O", "SY.AUTH", "INQUIRY", "", "", "RefuseMessage", "", Me.TxNum, v_strDesc, "", "", "T", "", "", "VN")
                        v_lngErr = v_execMsg.Message(v_strMessage)
                        If v_lngErr <> 0 Then
                            Call GetErrorFromMessage(v_strMessage, v_strOVRID, v_lngErr, v_strErrMsg, Me.UserLanguage)
                            Cursor.Current = System.Windows.Forms.Cursors.Default
                            MsgBox(v_strErrMsg, vbInformation, Me.Text)
                        Else
                            MessageBox.Show(mv_ResourceManager.GetString("frmTransact.RefusedSuccessful"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Me.Close()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            LogError.Write("Error source: AppCore.frmTransact.btnRefuse_Click" & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
#End Region

End Class
