''' <summary>
''' Builds the messages the screens send through BDSDeliveryManagement and reads the replies.
''' </summary>
Public Module modCommond

#Region "Message Building"
    ''' <summary>
    ''' Builds the ObjectMessage request. Each argument becomes an attribute of the root element,
    ''' in this order; the server answers in the same document, with its rows as ObjData children.
    ''' </summary>
    Public Function BuildXMLObjMsg(ByVal pv_strTXDATE As String, ByVal pv_strBRID As String, ByVal pv_strTXTIME As String, _
                                   ByVal pv_strTLID As String, ByVal pv_strLOCAL As String, ByVal pv_strMSGTYPE As String, _
                                   ByVal pv_strOBJNAME As String, ByVal pv_strACTFLAG As String, ByVal pv_strCMDINQUIRY As String, _
                                   ByVal pv_strCLAUSE As String, ByVal pv_strFUNCNAME As String, ByVal pv_strAUTOID As String, _
                                   ByVal pv_strREFERENCE As String, ByVal pv_strRESERVER As String, ByVal pv_strWSNAME As String, _
                                   ByVal pv_strIPADDRESS As String, ByVal pv_strCMDTYPE As String, ByVal pv_strPARENTOBJNAME As String, _
                                   ByVal pv_strPARENTCLAUSE As String, ByVal pv_strLANGUAGE As String) As String
        Dim v_xmlDocument As New XmlDocument
        Dim v_xmlRoot As XmlElement = v_xmlDocument.CreateElement("ObjectMessage")
        Dim v_arrName() As String = {"TXDATE", "BRID", "TXTIME", "TLID", "LOCAL", "MSGTYPE", "OBJNAME", "ACTFLAG", "CMDINQUIRY", "CLAUSE", _
                                     "FUNCNAME", "AUTOID", "REFERENCE", "RESERVER", "WSNAME", "IPADDRESS", "CMDTYPE", "PARENTOBJNAME", _
                                     "PARENTCLAUSE", "LANGUAGE"}
        Dim v_arrValue() As String = {pv_strTXDATE, pv_strBRID, pv_strTXTIME, pv_strTLID, pv_strLOCAL, pv_strMSGTYPE, pv_strOBJNAME, _
                                      pv_strACTFLAG, pv_strCMDINQUIRY, pv_strCLAUSE, pv_strFUNCNAME, pv_strAUTOID, pv_strREFERENCE, _
                                      pv_strRESERVER, pv_strWSNAME, pv_strIPADDRESS, pv_strCMDTYPE, pv_strPARENTOBJNAME, _
                                      pv_strPARENTCLAUSE, pv_strLANGUAGE}
        For i As Integer = 0 To v_arrName.Length - 1
            v_xmlRoot.SetAttribute(v_arrName(i), v_arrValue(i))
        Next
        v_xmlDocument.AppendChild(v_xmlRoot)
        Return v_xmlDocument.OuterXml
    End Function
#End Region

#Region "Reply Reading"
    ''' <summary>
    ''' Reads the error of a reply: ERRCODE (0 when the reply has none), ERRSOURCE, and the text in
    ''' the user's language (EN_ERRMSG for "EN", else ERRMSG).
    ''' </summary>
    Public Sub GetErrorFromMessage(ByVal pv_strMessage As String, ByRef pv_strErrorSource As String, ByRef pv_lngErrorCode As Long, _
                                   ByRef pv_strErrorMessage As String, ByVal pv_strLanguage As String)
        Dim v_xmlRoot As XmlElement = ReplyRoot(pv_strMessage)
        pv_strErrorSource = v_xmlRoot.GetAttribute("ERRSOURCE")
        pv_lngErrorCode = IIf(v_xmlRoot.GetAttribute("ERRCODE") = String.Empty, 0, CLng(Val(v_xmlRoot.GetAttribute("ERRCODE"))))
        pv_strErrorMessage = v_xmlRoot.GetAttribute(IIf(pv_strLanguage = "EN", "EN_ERRMSG", "ERRMSG"))
        If pv_strErrorMessage = String.Empty Then pv_strErrorMessage = v_xmlRoot.GetAttribute("ERRMSG")
    End Sub

    Friend Function ReplyRoot(ByVal pv_strMessage As String) As XmlElement
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strMessage)
        Return v_xmlDocument.DocumentElement
    End Function
#End Region

End Module
