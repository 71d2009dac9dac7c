' Saves the record shown on a master form by turning its inputs into an XML object message,
' sending it through a BDSDeliveryManagement object and acting on the returned error code. OnSave
' runs only when FlagLog is "NONE" and both VerifyRules and DoDataExchange(True) succeed. ExeFlag
' then chooses between an ADD message keyed on the key control's value and an EDIT message keyed
' on KeyFieldValue, which also carries mv_dsOldInput. For CA.CAMAST and CF.CFOTHERACC it first
' sends COUNT inquiries over the same delivery object and lets the user cancel on doubtful
' results. A successful add through the Apply button sets KeyFieldValue, ExeFlag and
' mv_dsOldInput, so the next save takes the EDIT branch.
Imports System.Resources
Imports System.Xml

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form
    'Environment Information
    'Local Information

    '-----------------------------------------------------------------------------------------------------
    Private Function ShowValMsg(ByVal pv_arrObjFldVal As CommonLibrary.CFieldVal, ByVal pv_strLanguage As String) As Object
        ' Picks the text by language: EN_ERRMSG only when pv_strLanguage is exactly "EN", and
        ' ERRMSG for any other value, including an empty one. CHKLEV sets both the dialog and the
        ' result: "2" shows a critical box and returns True, "1" asks OK/Cancel and returns True
        ' only on OK, and any other level shows an information box and returns False. The result
        ' is a Boolean held in an Object.
        If pv_strLanguage = "EN" Then
            If pv_arrObjFldVal.CHKLEV = "2" Then ' Error level
                MsgBox(pv_arrObjFldVal.EN_ERRMSG, MsgBoxStyle.Critical, "FlexCustodian")
                ShowValMsg = True
            ElseIf pv_arrObjFldVal.CHKLEV = "1" Then 'Warning Level
                ' vbOKCancel + vbCritical combines a button-set flag with an icon flag, so the
                ' warning shows the error icon but still lets the user choose.
                If MsgBox(pv_arrObjFldVal.EN_ERRMSG, vbOKCancel + vbCritical, "FlexCustodian") = vbOK Then
                    ShowValMsg = True
                Else
                    ShowValMsg = False
                End If

            Else
                'Information level
                MsgBox(pv_arrObjFldVal.EN_ERRMSG, vbInformation, "FlexCustodian")
                ' An information message returns False, the same as a cancelled warning, so the
                ' result alone cannot tell these two cases apart.
                ShowValMsg = False
            End If
        Else
            ' Same three-level logic as the English branch, but it reads ERRMSG. Keep both
            ' branches in step when a level changes.
            If pv_arrObjFldVal.CHKLEV = "2" Then ' Error level
                MsgBox(pv_arrObjFldVal.ERRMSG, MsgBoxStyle.Critical, "FlexCustodian")
                ShowValMsg = True
            ElseIf pv_arrObjFldVal.CHKLEV = "1" Then 'Warning Level
                If MsgBox(pv_arrObjFldVal.ERRMSG, vbOKCancel + vbCritical, "FlexCustodian") = vbOK Then
                    ShowValMsg = True
                Else
                    ShowValMsg = False
                End If
            Else
                'Information level
                MsgBox(pv_arrObjFldVal.ERRMSG, vbInformation, "FlexCustodian")
                ShowValMsg = False
            End If
        End If
    End Function
    '-----------------------------------------------------------------------------------------------------
    Private Shared Function FormatNumericKey(ByVal pv_value As Object) As String
        ' Turns a numeric key into a fixed-format literal for a SQL clause. NumberStyles.Number
        ' with InvariantCulture accepts surrounding spaces, a leading or trailing sign, '.' as the
        ' decimal point and ',' as the group separator. For example, " 1,234.50 " parses to
        ' 1234.50 and is returned as "1234.50". Input such as "12a", or the empty string that
        ' Convert.ToString gives for Nothing, makes TryParse fail.
        Dim decValue As Decimal
        If Not Decimal.TryParse(Convert.ToString(pv_value), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, decValue) Then
            ' Throwing instead of returning a default keeps a bad value out of the SQL text. In
            ' OnSave the exception reaches the general Catch and is shown as a message box.
            Throw New FormatException()
        End If
        ' Formatting with InvariantCulture keeps '.' as the decimal separator on any regional
        ' setting, so the clause text does not depend on the user's locale.
        Return decValue.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
    '-----------------------------------------------------------------------------------------------------

    Public Overridable Sub OnSave()
        ' ---------------------------------------------------------------------------------------------------------------------
        ' Purpose: Build the general save function processing 
        ' --------------------------------------------------------------------------------------------------------------------- 
        Dim strSQL As String
        ' Holds the error code from the final delivery of the save message. Zero means the server
        ' accepted the record.
        Dim lngErrorCode As Long = 0
        Dim strMsg As String
        Dim strErrMessage As String ' For error
        ' Module path passed to GetErrorFromMessage. For example, ObjectName "CA.CAMAST" gives
        ' "AppCore.frmMaster.CA.CAMAST.OnSave".
        Dim strModule As String = "AppCore.frmMaster." & ObjectName & ".OnSave"
        Dim strRefAutoId As String
        ' One delivery object carries both the check inquiries and the final save message. The
        ' Finally block drops the reference.
        Dim objBDSDelivery As New BDSDeliveryManagement
        Try
            ' Any FlagLog other than "NONE" blocks the save. Both buttons of this dialog lead to
            ' Exit Sub, so the choice only dismisses the message.
            If FlagLog <> "NONE" Then
                If MsgBox(mv_resourceManager.GetString("ERR_INVALID_STATUS_01"), MsgBoxStyle.OKCancel, "FlexCustodian") = MsgBoxResult.Cancel Then
                    Exit Sub
                Else
                    Exit Sub
                End If
            End If
            ' No message is built unless both checks pass. DoDataExchange(True) runs only after
            ' VerifyRules succeeds, because it sits inside the first If.
            If VerifyRules() Then
                If DoDataExchange(True) Then
                    ' ExeFlag 1 sends an ADD message and 2 sends an EDIT message. Any other value
                    ' does nothing after the checks above.
                    Select Case ExeFlag
                        Case 1
                            'Set Key Field
                            Select Case KeyFieldType
                                Case "C"
                                    strSQL = KeyFieldName & " = '" & Replace(GetControlValueByName(KeyFieldName, "V"), "'", "''") & "'"
                                Case "D"
                                    strSQL = KeyFieldName & " = TO_DATE('" & Replace(GetControlValueByName(KeyFieldName, "V"), "'", "''") & "', 'dd/MM/yyyy')"
                                Case "N"
                                    strSQL = KeyFieldName & " = " & FormatNumericKey(GetControlValueByName(KeyFieldName, "V"))
                            End Select

                            ' ObjAutoID is passed only in the ADD message. When AUTOID is the key,
                            ' its value is read back later from the reply's REFERENCE attribute.
                            strMsg = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, LocalObject, "O", ObjectName, "ADD", "", strSQL, "", ObjAutoID, "", "", "", "", "T", ParentObject, ParentClause, "VN")
                            ' Adds the form's input to strMsg in mode 1, with no old data set. The
                            ' checks below read field values from the ObjData nodes of strMsg, so
                            ' this call must run before them.
                            CommonLibrary.modCommond.BuildXMLObjData(mv_dsInput, strMsg, Nothing, 1)
                            ' Working variables for the object-specific checks. Because they are
                            ' declared inside this Case, each call to OnSave starts with them
                            ' empty and dblCount at zero.
                            Dim strInqMsg As String
                            Dim strQuery As String
                            Dim strCODEID As String
                            Dim strCATYPE As String
                            Dim strREPORTDATE As String
                            Dim strCAMASTID As String
                            Dim dblCount As Double
                            Dim docMessageObj As XmlDocument
                            Dim NodeMessageObj As XmlNodeList
                            Dim nodeObj As XmlNode
                            Dim intParentObjNode, intObjNode As Integer
                            Dim strFldName As String
                            Dim strFldValue As String

                            Dim nodeInqObj As XmlNode
                            Dim intParentObjInqNode, intInqObjNode As Integer

                            Dim strType As String
                            Dim strCFCUSTID As String
                            Dim strIDCODE As String
                            Dim strIDDATE As String
                            Dim strIDPLACE As String
                            Dim strCUSTID As String
                            Dim strACNIDCODE As String
                            Dim strACNIDDATE As String
                            Dim strBANKACC As String
                            'Check CAMAST
                            If ObjectName = "CA.CAMAST" Then
                                docMessageObj = New XmlDocument

                                ' When strMsg is empty the fields stay Nothing, and the query
                                ' below still runs with empty literals where those values would
                                ' go.
                                If strMsg.Length > 0 Then


                                    docMessageObj.LoadXml(strMsg)

                                    ' Each ObjData element has one child per field, named by its
                                    ' fldname attribute. A child without that attribute makes the
                                    ' CType(...).Value line throw, which ends the save in the
                                    ' Catch block.
                                    NodeMessageObj = docMessageObj.SelectNodes("/ObjectMessage/ObjData")
                                    For intParentObjNode = 0 To NodeMessageObj.Count - 1
                                        For intObjNode = 0 To NodeMessageObj.Item(intParentObjNode).ChildNodes.Count - 1
                                            nodeObj = NodeMessageObj.Item(intParentObjNode).ChildNodes(intObjNode)
                                            strFldValue = nodeObj.InnerText
                                            strFldName = CType(nodeObj.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                            ' Names are trimmed before matching but compared
                                            ' case-sensitively. A field that appears more than
                                            ' once keeps its last value.
                                            With Trim(strFldName)
                                                If .Equals("CODEID") Then
                                                    strCODEID = strFldValue
                                                ElseIf .Equals("REPORTDATE") Then
                                                    strREPORTDATE = strFldValue
                                                ElseIf .Equals("CATYPE") Then
                                                    strCATYPE = strFldValue
                                                ElseIf .Equals("CAMASTID") Then
                                                    strCAMASTID = strFldValue
                                                End If
                                            End With
                                            nodeObj = Nothing
                                        Next

                                    Next
                                End If
                                'CODEID, REPORTDATE, CATYPE 
                                strQuery = "SELECT COUNT(*) COUNT FROM CAMAST WHERE  DELTD ='N' AND CATYPE ='" & Replace(strCATYPE, "'", "''") & "' AND  REPORTDATE =TO_DATE('" & Replace(strREPORTDATE, "'", "''") & "','dd/MM/yyyy') AND CODEID ='" & Replace(strCODEID, "'", "''") & "' AND CAMASTID <> '" & Replace(strCAMASTID, "'", "''") & "'"
                                ' The inquiry is a separate message with action INQUIRY and the
                                ' SELECT text. It does not touch the pending ADD message in
                                ' strMsg.
                                strInqMsg = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", ObjectName, "INQUIRY", strQuery, "", "", "", "", "", "", "", "T", "", "", "VN")

                                ' The reply is read back from strInqMsg after this call; the
                                ' returned status is not used, so a failed inquiry only shows up
                                ' as a missing or unparsable COUNT.
                                objBDSDelivery.Message(strInqMsg)

                                ' The reply uses the same ObjData/fldname layout as the outgoing
                                ' message. If it holds no COUNT field, dblCount stays 0 and the
                                ' duplicate warning is skipped.
                                If strInqMsg.Length > 0 Then


                                    docMessageObj.LoadXml(strInqMsg)

                                    NodeMessageObj = docMessageObj.SelectNodes("/ObjectMessage/ObjData")
                                    For intParentObjInqNode = 0 To NodeMessageObj.Count - 1
                                        For intInqObjNode = 0 To NodeMessageObj.Item(intParentObjInqNode).ChildNodes.Count - 1
                                            nodeInqObj = NodeMessageObj.Item(intParentObjInqNode).ChildNodes(intInqObjNode)
                                            strFldValue = nodeInqObj.InnerText
                                            strFldName = CType(nodeInqObj.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                            With Trim(strFldName)
                                                If .Equals("COUNT") Then
                                                    ' CType from String to Double reads the number using
                                                    ' the current culture's format.
                                                    dblCount = CType(strFldValue, Double)
                                                End If
                                            End With
                                            nodeInqObj = Nothing
                                        Next

                                    Next
                                End If
                                ' Example: one other live record with the same type, date and code
                                ' gives COUNT 1, so the OK/Cancel box appears. OK continues the
                                ' save, and Cancel ends it before anything is sent.
                                If dblCount > 0 Then
                                    If MsgBox(mv_resourceManager.GetString("ERR_INVALID_STATUS_02"), MsgBoxStyle.OKCancel, "FlexCustodian") = MsgBoxResult.Cancel Then
                                        Exit Sub
                                    End If
                                End If
                            End If

                            'Check CFOTHERACC
                            If ObjectName = "CF.CFOTHERACC" Then
                                ' A fresh XmlDocument is created for this check. LoadXml replaces
                                ' its content, so the same document is reused for the inquiry
                                ' reply.
                                docMessageObj = New XmlDocument

                                If strMsg.Length > 0 Then


                                    docMessageObj.LoadXml(strMsg)

                                    NodeMessageObj = docMessageObj.SelectNodes("/ObjectMessage/ObjData")
                                    For intParentObjNode = 0 To NodeMessageObj.Count - 1
                                        For intObjNode = 0 To NodeMessageObj.Item(intParentObjNode).ChildNodes.Count - 1
                                            nodeObj = NodeMessageObj.Item(intParentObjNode).ChildNodes(intObjNode)
                                            strFldValue = nodeObj.InnerText
                                            strFldName = CType(nodeObj.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                            With Trim(strFldName)
                                                If .Equals("TYPE") Then
                                                    strType = strFldValue
                                                ElseIf .Equals("CFCUSTID") Then
                                                    strCFCUSTID = strFldValue
                                                ElseIf .Equals("IDCODE") Then
                                                    strIDCODE = strFldValue
                                                ElseIf .Equals("IDDATE") Then
                                                    strIDDATE = strFldValue
                                                ElseIf .Equals("IDPLACE") Then
                                                    strIDPLACE = strFldValue
                                                ElseIf .Equals("CUSTID") Then
                                                    strCUSTID = strFldValue
                                                ElseIf .Equals("ACNIDCODE") Then
                                                    strACNIDCODE = strFldValue
                                                ElseIf .Equals("ACNIDDATE") Then
                                                    strACNIDDATE = strFldValue
                                                ElseIf .Equals("ACNIDPLACE") Then
                                                    strIDPLACE = strFldValue
                                                ElseIf .Equals("BANKACC") Then
                                                    strBANKACC = strFldValue
                                                End If
                                            End With
                                            nodeObj = Nothing
                                        Next

                                    Next
                                End If
                                ' Each comparison ignores surrounding spaces and letter case, so
                                ' CFCUSTID " c01" and CUSTID "C01" count as equal. A difference in
                                ' any one of the three pairs raises the warning. Dates are
                                ' compared as text, so the same day written in two formats counts
                                ' as a difference.
                                If strType = "1" And (UCase(Trim(strCFCUSTID)) <> UCase(Trim(strCUSTID)) Or UCase(Trim(strIDCODE)) <> UCase(Trim(strACNIDCODE)) Or UCase(Trim(strIDDATE)) <> UCase(Trim(strACNIDDATE))) Then
                                    If MsgBox(mv_resourceManager.GetString("ERR_CFOTHERACC_DIFFERENCE_INFO"), vbOKCancel + vbCritical, "FlexCustodian") = vbCancel Then
                                        Exit Sub
                                    End If
                                End If

                                ' The bank account count is fetched whatever TYPE is, but only a
                                ' type "1" record acts on it. Only single quotes are doubled
                                ' before BANKACC is placed in the LIKE pattern.
                                strQuery = "SELECT COUNT(*) COUNT FROM VW_AFMAST_CUSTODYCD WHERE  BANKACCTNO like '" & Replace(strBANKACC, "'", "''") & "'"
                                strInqMsg = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", ObjectName, "INQUIRY", strQuery, "", "", "", "", "", "", "", "T", "", "", "VN")

                                objBDSDelivery.Message(strInqMsg)

                                ' If the inquiry leaves strInqMsg empty, parsing is skipped and
                                ' dblCount keeps its earlier value of 0.
                                If strInqMsg.Length > 0 Then


                                    docMessageObj.LoadXml(strInqMsg)

                                    NodeMessageObj = docMessageObj.SelectNodes("/ObjectMessage/ObjData")
                                    For intParentObjInqNode = 0 To NodeMessageObj.Count - 1
                                        For intInqObjNode = 0 To NodeMessageObj.Item(intParentObjInqNode).ChildNodes.Count - 1
                                            nodeInqObj = NodeMessageObj.Item(intParentObjInqNode).ChildNodes(intInqObjNode)
                                            strFldValue = nodeInqObj.InnerText
                                            strFldName = CType(nodeInqObj.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                            With Trim(strFldName)
                                                If .Equals("COUNT") Then
                                                    dblCount = CType(strFldValue, Double)
                                                End If
                                            End With
                                            nodeInqObj = Nothing
                                        Next

                                    Next
                                End If
                                ' Example: TYPE "1" with a BANKACC that matches no BANKACCTNO
                                ' gives COUNT 0, so the user is warned. A reply without a COUNT
                                ' field also leaves dblCount at 0 and brings up the same warning.
                                If strType = "1" And dblCount = 0 Then
                                    If MsgBox(mv_resourceManager.GetString("ERR_CFOTHERACC_BANKACC_NOT_LINK"), vbOKCancel + vbCritical, "FlexCustodian") = vbCancel Then
                                        Exit Sub
                                    End If
                                End If
                            End If


                            'Delivery Message to BDSDeliverSvr
                            lngErrorCode = objBDSDelivery.Message(strMsg)

                            ' A non-zero result means the server refused the record; the error
                            ' text for the user's language is put in strErrMessage.
                            CommonLibrary.modCommond.GetErrorFromMessage(strMsg, strModule, lngErrorCode, strErrMessage, UserLanguage)

                            ' On failure the form stays in add mode with the user's input, so
                            ' saving again sends a new ADD. The cursor is reset to the default
                            ' before the message box.
                            If lngErrorCode <> 0 Then 'Add not successful
                                Cursor.Current = Cursors.Default
                                MsgBox(strErrMessage, vbInformation + vbOKOnly, Me.Text)
                                Exit Sub
                            Else ''Add successful
                                ' The success text is the AddSuccess resource with each "@"
                                ' replaced by the form caption. For example, a resource "@ saved"
                                ' on a form titled "Deposit" shows "Deposit saved".
                                MsgBox(Replace(ResourceManager.GetString("AddSuccess"), "@", Me.Text), vbInformation + vbOKOnly, "FlexCustodian")
                                ' Apply keeps the form open and switches it to editing the new
                                ' record. OK closes the form with DialogResult.OK. Any other save
                                ' button type does nothing more.
                                Select Case attrSaveButtonType
                                    Case SaveButtonType.ApplyButton
                                        ' When the key is AUTOID and ObjAutoID is "Y", the key is
                                        ' taken from the REFERENCE attribute on the root of the
                                        ' reply now in strMsg, not from the control. If that
                                        ' attribute is missing, the key becomes empty.
                                        If KeyFieldName = "AUTOID" And ObjAutoID = "Y" Then
                                            'Get the autoID from message
                                            Dim xmlDoc As New CommonLibrary.XmlDocumentEx
                                            Dim xmlAttr As XmlAttributeCollection
                                            xmlDoc.LoadXml(strMsg)
                                            xmlAttr = xmlDoc.DocumentElement.Attributes
                                            If Not xmlAttr.GetNamedItem("REFERENCE") Is Nothing Then
                                                strRefAutoId = CType(xmlAttr.GetNamedItem("REFERENCE"), XmlAttribute).Value()
                                            Else
                                                strRefAutoId = String.Empty
                                            End If

                                            KeyFieldValue = strRefAutoId
                                        Else
                                            KeyFieldValue = GetControlValueByName(KeyFieldName, "V")
                                        End If

                                        ' ExeFlag becomes 2 before ShowScreenBasedOnActionFlag is
                                        ' called, so the screen refresh comes after the switch.
                                        ' The next OnSave then takes the EDIT branch keyed on
                                        ' KeyFieldValue.
                                        ExeFlag = 2
                                        ShowScreenBasedOnActionFlag()
                                        ' The saved input becomes the old input that the EDIT
                                        ' branch passes to BuildXMLObjData.
                                        mv_dsOldInput = mv_dsInput
                                    Case SaveButtonType.OKButton
                                        'back to search screen
                                        DialogResult = DialogResult.OK
                                        OnClose()
                                End Select
                            End If
                        Case 2
                            'Set Key Field
                            Select Case KeyFieldType
                                Case "C"
                                    strSQL = KeyFieldName & " = '" & Replace(KeyFieldValue, "'", "''") & "'"
                                Case "D"
                                    strSQL = KeyFieldName & " = TO_DATE('" & Replace(KeyFieldValue, "'", "''") & "', 'dd/MM/yyyy')"
                                Case "N"
                                    strSQL = KeyFieldName & " = " & FormatNumericKey(KeyFieldValue)
                            End Select
                            ' The EDIT message leaves empty the argument that carries ObjAutoID in
                            ' the ADD message.
                            strMsg = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, LocalObject, "O", ObjectName, "EDIT", "", strSQL, "", "", "", "", "", "", "T", ParentObject, ParentClause, "VN")
                            ' Mode 2 passes both the current input and mv_dsOldInput into the edit
                            ' message.
                            CommonLibrary.modCommond.BuildXMLObjData(mv_dsInput, strMsg, mv_dsOldInput, 2)
                            ' Same check variables as in the add branch. They are declared again
                            ' because the Case 1 declarations only exist inside that block.
                            Dim strInqMsg As String
                            Dim strQuery As String
                            Dim strCODEID As String
                            Dim strCATYPE As String
                            Dim strREPORTDATE As String
                            Dim strCAMASTID As String
                            Dim dblCount As Double
                            Dim docMessageObj As XmlDocument
                            Dim NodeMessageObj As XmlNodeList
                            Dim nodeObj As XmlNode
                            Dim intParentObjNode, intObjNode As Integer
                            Dim strFldName As String
                            Dim strFldValue As String

                            Dim nodeInqObj As XmlNode
                            Dim intParentObjInqNode, intInqObjNode As Integer

                            Dim strType As String
                            Dim strCFCUSTID As String
                            Dim strIDCODE As String
                            Dim strIDDATE As String
                            Dim strIDPLACE As String
                            Dim strCUSTID As String
                            Dim strACNIDCODE As String
                            Dim strACNIDDATE As String
                            Dim strBANKACC As String
                            'Check CAMAST
                            If ObjectName = "CA.CAMAST" Then
                                docMessageObj = New XmlDocument

                                If strMsg.Length > 0 Then


                                    docMessageObj.LoadXml(strMsg)

                                    NodeMessageObj = docMessageObj.SelectNodes("/ObjectMessage/ObjData")
                                    For intParentObjNode = 0 To NodeMessageObj.Count - 1
                                        For intObjNode = 0 To NodeMessageObj.Item(intParentObjNode).ChildNodes.Count - 1
                                            nodeObj = NodeMessageObj.Item(intParentObjNode).ChildNodes(intObjNode)
                                            strFldValue = nodeObj.InnerText
                                            strFldName = CType(nodeObj.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                            With Trim(strFldName)
                                                If .Equals("CODEID") Then
                                                    strCODEID = strFldValue
                                                ElseIf .Equals("REPORTDATE") Then
                                                    strREPORTDATE = strFldValue
                                                ElseIf .Equals("CATYPE") Then
                                                    strCATYPE = strFldValue
                                                ElseIf .Equals("CAMASTID") Then
                                                    strCAMASTID = strFldValue
                                                End If
                                            End With
                                            nodeObj = Nothing
                                        Next

                                    Next
                                End If
                                'CODEID, REPORTDATE, CATYPE 
                                strQuery = "SELECT COUNT(*) COUNT FROM CAMAST WHERE  DELTD ='N' AND CATYPE ='" & Replace(strCATYPE, "'", "''") & "' AND  REPORTDATE =TO_DATE('" & Replace(strREPORTDATE, "'", "''") & "','dd/MM/yyyy') AND CODEID ='" & Replace(strCODEID, "'", "''") & "' AND CAMASTID <> '" & Replace(strCAMASTID, "'", "''") & "'"
                                strInqMsg = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", ObjectName, "INQUIRY", strQuery, "", "", "", "", "", "", "", "T", "", "", "VN")

                                objBDSDelivery.Message(strInqMsg)

                                If strInqMsg.Length > 0 Then


                                    docMessageObj.LoadXml(strInqMsg)

                                    NodeMessageObj = docMessageObj.SelectNodes("/ObjectMessage/ObjData")
                                    For intParentObjInqNode = 0 To NodeMessageObj.Count - 1
                                        For intInqObjNode = 0 To NodeMessageObj.Item(intParentObjInqNode).ChildNodes.Count - 1
                                            nodeInqObj = NodeMessageObj.Item(intParentObjInqNode).ChildNodes(intInqObjNode)
                                            strFldValue = nodeInqObj.InnerText
                                            strFldName = CType(nodeInqObj.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                            With Trim(strFldName)
                                                If .Equals("COUNT") Then
                                                    dblCount = CType(strFldValue, Double)
                                                End If
                                            End With
                                            nodeInqObj = Nothing
                                        Next

                                    Next
                                End If
                                ' Cancel here ends the save before the EDIT message is sent.
                                If dblCount > 0 Then
                                    If MsgBox(mv_resourceManager.GetString("ERR_INVALID_STATUS_02"), MsgBoxStyle.OKCancel, "FlexCustodian") = MsgBoxResult.Cancel Then
                                        Exit Sub
                                    End If
                                End If
                            End If

                            'Check CFOTHERACC
                            If ObjectName = "CF.CFOTHERACC" Then
                                docMessageObj = New XmlDocument

                                If strMsg.Length > 0 Then


                                    docMessageObj.LoadXml(strMsg)

                                    NodeMessageObj = docMessageObj.SelectNodes("/ObjectMessage/ObjData")
                                    For intParentObjNode = 0 To NodeMessageObj.Count - 1
                                        For intObjNode = 0 To NodeMessageObj.Item(intParentObjNode).ChildNodes.Count - 1
                                            nodeObj = NodeMessageObj.Item(intParentObjNode).ChildNodes(intObjNode)
                                            strFldValue = nodeObj.InnerText
                                            strFldName = CType(nodeObj.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                            With Trim(strFldName)
                                                If .Equals("TYPE") Then
                                                    strType = strFldValue
                                                ElseIf .Equals("CFCUSTID") Then
                                                    strCFCUSTID = strFldValue
                                                ElseIf .Equals("IDCODE") Then
                                                    strIDCODE = strFldValue
                                                ElseIf .Equals("IDDATE") Then
                                                    strIDDATE = strFldValue
                                                ElseIf .Equals("IDPLACE") Then
                                                    strIDPLACE = strFldValue
                                                ElseIf .Equals("CUSTID") Then
                                                    strCUSTID = strFldValue
                                                ElseIf .Equals("ACNIDCODE") Then
                                                    strACNIDCODE = strFldValue
                                                ElseIf .Equals("ACNIDDATE") Then
                                                    strACNIDDATE = strFldValue
                                                ElseIf .Equals("ACNIDPLACE") Then
                                                    strIDPLACE = strFldValue
                                                ElseIf .Equals("BANKACC") Then
                                                    strBANKACC = strFldValue
                                                End If
                                            End With
                                            nodeObj = Nothing
                                        Next

                                    Next
                                End If
                                ' One mismatch is enough: matching ids and ID codes with
                                ' differently written ID dates still raise the warning.
                                If strType = "1" And (UCase(Trim(strCFCUSTID)) <> UCase(Trim(strCUSTID)) Or UCase(Trim(strIDCODE)) <> UCase(Trim(strACNIDCODE)) Or UCase(Trim(strIDDATE)) <> UCase(Trim(strACNIDDATE))) Then
                                    If MsgBox(mv_resourceManager.GetString("ERR_CFOTHERACC_DIFFERENCE_INFO"), vbOKCancel + vbCritical, "FlexCustodian") = vbCancel Then
                                        Exit Sub
                                    End If
                                End If

                                strQuery = "SELECT COUNT(*) COUNT FROM VW_AFMAST_CUSTODYCD WHERE  BANKACCTNO like '" & Replace(strBANKACC, "'", "''") & "'"
                                strInqMsg = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", ObjectName, "INQUIRY", strQuery, "", "", "", "", "", "", "", "T", "", "", "VN")

                                objBDSDelivery.Message(strInqMsg)

                                If strInqMsg.Length > 0 Then


                                    docMessageObj.LoadXml(strInqMsg)

                                    NodeMessageObj = docMessageObj.SelectNodes("/ObjectMessage/ObjData")
                                    For intParentObjInqNode = 0 To NodeMessageObj.Count - 1
                                        For intInqObjNode = 0 To NodeMessageObj.Item(intParentObjInqNode).ChildNodes.Count - 1
                                            nodeInqObj = NodeMessageObj.Item(intParentObjInqNode).ChildNodes(intInqObjNode)
                                            strFldValue = nodeInqObj.InnerText
                                            strFldName = CType(nodeInqObj.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                            With Trim(strFldName)
                                                If .Equals("COUNT") Then
                                                    dblCount = CType(strFldValue, Double)
                                                End If
                                            End With
                                            nodeInqObj = Nothing
                                        Next

                                    Next
                                End If
                                ' Choosing OK at this warning still sends the EDIT. Only Cancel
                                ' stops the save.
                                If strType = "1" And dblCount = 0 Then
                                    If MsgBox(mv_resourceManager.GetString("ERR_CFOTHERACC_BANKACC_NOT_LINK"), vbOKCancel + vbCritical, "FlexCustodian") = vbCancel Then
                                        Exit Sub
                                    End If
                                End If
                            End If


                            'Delivery Message to BDSDeliverSvr
                            lngErrorCode = objBDSDelivery.Message(strMsg)
                            ' The error text is resolved from the reply in the user's language
                            ' before the code is tested.
                            CommonLibrary.modCommond.GetErrorFromMessage(strMsg, strModule, lngErrorCode, strErrMessage, UserLanguage)
                            ' On failure the form stays in edit mode with the user's changes, so
                            ' the save can be tried again.
                            If lngErrorCode <> 0 Then 'Edit not successful
                                Cursor.Current = Cursors.Default
                                MsgBox(strErrMessage, vbInformation + vbOKOnly, Me.Text)
                                Exit Sub
                            Else 'Edit successful
                                ' EditSuccess uses the same "@" replacement with the form caption
                                ' as AddSuccess.
                                MsgBox(Replace(ResourceManager.GetString("EditSuccess"), "@", Me.Text), MsgBoxStyle.Information + vbOKOnly, "FlexCustodian")
                                ' Apply refreshes the screen and leaves ExeFlag at 2, so later
                                ' saves keep editing the same KeyFieldValue.
                                If attrSaveButtonType = SaveButtonType.ApplyButton Then 'Apply
                                    ShowScreenBasedOnActionFlag()
                                ElseIf attrSaveButtonType = SaveButtonType.OKButton Then 'OK
                                    'back to search screen
                                    OnClose()
                                End If
                            End If

                    End Select

                End If
            End If
        Catch ex As Exception
            ' Every exception from the steps above ends here and is shown as a critical message,
            ' and the save is dropped. This includes a FormatException from FormatNumericKey, XML
            ' load errors and failed COUNT conversions.
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        Finally
            ' Runs on every exit path, including each early Exit Sub, and releases the reference
            ' to the delivery object.
            objBDSDelivery = Nothing
        End Try

    End Sub
    '-----------------------------------------------------------------------------------------------------
    Public Overridable Sub OnReject()
        ' Reject and approve both go through OnDecide, passing the action name and the resource
        ' key of the success message.
        OnDecide("REJECT", "RejectSuccess")
    End Sub
    '-----------------------------------------------------------------------------------------------------
    Public Overridable Sub OnApprove()
        ' Same as OnReject, with the APPROVE action and the ApproveSuccess text key.
        OnDecide("APPROVE", "ApproveSuccess")
    End Sub
    '-----------------------------------------------------------------------------------------------------
    Public Overridable Sub OnNavigate()
    End Sub
    '-----------------------------------------------------------------------------------------------------
    Public Overridable Sub OnExternalField()
    End Sub
    '-----------------------------------------------------------------------------------------------------
End Class
