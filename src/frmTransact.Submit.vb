' Handles the submit path of the transaction screen and the dialogs that path opens. OnSubmit
' picks one of three modes from the screen state. With no detail controls, it loads the screen for
' a four-character code. While the code box is enabled, it checks the input, sends an
' authorization message and then the transaction through BDSDeliveryManagement, and sends the
' reply to an inquiry, history or confirm step. Otherwise it sends the MessageData stored by the
' confirm step. ShowInquiry may hand back a new code and new XML by reference, and GetInventory
' builds a numbered field value from other fields and a counter from the server.
Imports System.Xml
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Runtime.InteropServices
Imports CommonLibrary
Imports System.Text

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

#Region " Public GetInventory "
    ''' <summary>
    ''' Fills the field named by v_strFldDesc with a prefix and a zero-padded number from the
    ''' server. v_strFldSource is a two-character code followed by field names, each ending in "@".
    ''' v_strInvFormat is a list of two-character codes that build the prefix. v_strInvName names
    ''' the counter sent in the request. Nothing happens when mv_arrObjFields is Nothing or when a
    ''' listed source field is empty. Errors go back to the caller instead of being shown here.
    ''' </summary>
    Public Sub GetInventory(ByVal v_strFldSource As String, _
                            ByVal v_strFldDesc As String, _
                            ByVal v_strInvName As String, _
                            ByVal v_strInvFormat As String)
        Try
            Dim v_objEditBox As FlexMaskEditBox
            Dim v_obj As Control
            Dim v_strFldTrim As String
            Dim v_strValueCombo As String
            Dim v_strObjectName As String
            Dim v_strClause As String
            Dim v_strXmlInventoryMsg As String
            'Lay dong dau tien: dau tien = 01BC,02CP,03BP0009
            Dim v_strTLTX As String = Mid(v_strFldSource, 1, 2)
            ' Drops the two-character code so that only the "@"-separated field list is searched.
            v_strFldSource = Mid(v_strFldSource, 3)
            Dim i As Integer
            If Not mv_arrObjFields Is Nothing Then
                For Each v_obj In pnTransDetail.Controls
                    If TypeOf v_obj Is FlexMaskEditBox Then
                        v_objEditBox = CType(v_obj, FlexMaskEditBox)
                        v_strFldTrim = Mid(v_objEditBox.Name, Len(PREFIXED_MSKDATA) + 1)
                        ' Appending "@" means the field name must appear in the list followed by
                        ' its separator.
                        If InStr(v_strFldSource, v_strFldTrim & "@") > 0 Then
                            If Len(v_objEditBox.Text) > 0 Then
                                v_strClause = v_strClause & (v_objEditBox.Text)
                            Else
                                ' An empty listed field leaves the target unchanged, and no
                                ' request is sent.
                                Exit Sub
                            End If
                        End If
                    End If
                Next
                If Len(v_strInvName) > 0 Then
                    ' The clause sent in the request is the two-character code, then the branch,
                    ' then the inventory name.
                    v_strClause = v_strTLTX & BranchId & v_strInvName
                    Dim v_xmlDocument As New XmlDocument
                    Dim v_execMsg As New BDSDeliveryManagement
                    Dim v_xmlAttributeCollection As XmlAttributeCollection
                    v_strXmlInventoryMsg = BuildXMLObjMsg("", _
                                                            BranchId, _
                                                            "", _
                                                            TellerId, _
                                                            "Y", "O", _
                                                            "SY.AUTH", _
                                                            "INQUIRY", _
                                                            "", _
                                                            v_strClause, _
                                                            "GetInventory", _
                                                            "", _
                                                            "", _
                                                            "", "", "", _
                                                            "T", _
                                                            "", _
                                                            "", _
                                                            "VN")
                    ' The next lines parse v_strXmlInventoryMsg again and read CLAUSE from its
                    ' root element, so the counter value is whatever this call leaves in that
                    ' string.
                    v_execMsg.Message(v_strXmlInventoryMsg)
                    v_xmlDocument.LoadXml(v_strXmlInventoryMsg)
                    v_xmlAttributeCollection = v_xmlDocument.DocumentElement.Attributes
                    v_strClause = v_xmlAttributeCollection.GetNamedItem("CLAUSE").Value
                    i = 1
                    v_strFldTrim = String.Empty
                    ' Reads two-character codes starting at positions 1, 3, 5 and so on, while the
                    ' start is below the length. A format of odd length never reads its last
                    ' single character.
                    Do While i < Len(v_strInvFormat)
                        v_strObjectName = Mid(v_strInvFormat, i, 2)
                        ' The token "BR" stands for the branch id and is not looked up among the
                        ' controls.
                        If v_strObjectName = "BR" Then
                            v_strFldTrim = v_strFldTrim & BranchId
                            i += 2
                            Continue Do
                        End If
                        For Each v_obj In pnTransDetail.Controls
                            If TypeOf v_obj Is FlexMaskEditBox Then
                                v_objEditBox = CType(v_obj, FlexMaskEditBox)
                                v_strFldSource = Mid(v_objEditBox.Name, Len(PREFIXED_MSKDATA) + 1)
                                ' Names are compared after trimming. A code that matches no mask
                                ' box adds nothing to the prefix.
                                If Trim(v_strObjectName) = Trim(v_strFldSource) Then
                                    v_strFldTrim = v_strFldTrim & v_objEditBox.Text
                                    Exit For
                                End If
                            End If
                        Next
                        i += 2
                    Loop
                    For Each v_obj In pnTransDetail.Controls
                        If TypeOf v_obj Is FlexMaskEditBox Then
                            v_objEditBox = CType(v_obj, FlexMaskEditBox)
                            v_strFldSource = Mid(v_objEditBox.Name, Len(PREFIXED_MSKDATA) + 1)
                            If Trim(v_strFldDesc) = Trim(v_strFldSource) Then
                                ' The counter is left-padded with zeros to fill whatever MaxLength
                                ' leaves after the prefix. Example: MaxLength 10, prefix "0001AB"
                                ' (6 characters) and CLAUSE "25" give Right("00000025", 4) =
                                ' "0025", so the field becomes "0001AB0025".
                                v_strValueCombo = Strings.Right("000000" & v_strClause, v_objEditBox.MaxLength - Len(v_strFldTrim))
                                v_objEditBox.Text = v_strFldTrim & v_strValueCombo
                                Exit For
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
#End Region

#Region " Public OnSubmit "
    ''' <summary>
    ''' The same button drives all three steps, and the step is chosen by what the screen currently
    ''' holds. A first submit while the code box is enabled sends new data. A submit after the
    ''' confirm step sends the stored MessageData. A submit on an empty panel only loads the screen.
    ''' </summary>
    Public Overridable Sub OnSubmit()
        Try
            Dim v_xmlDocument As XmlDocument = New XmlDocument
            Dim v_xmlAttributeCollection As XmlAttributeCollection
            Dim v_lngErrorCode As Long
            Dim v_strMessageData As String
            Dim v_strTLTXCD As String = String.Empty
            Dim v_intNOSUBMIT As Integer
            Dim v_strLATE As String
            Dim objError As New BDSDeliveryManagement
            Dim v_nodes As XmlNodeList
            Dim v_xmlChildNode As XmlNode
            Dim v_strFldValue As String
            Dim v_xmlDocPending As XmlDocument
            Dim m As Integer
            ' An empty detail panel means no transaction screen is loaded yet. Only a trimmed code
            ' of exactly four characters triggers loading.
            If pnTransDetail.Controls.Count = 0 Then
                If Len(Trim(mskTransCode.Text)) = 4 Then
                    ' Clears inquiry data left over from an earlier transaction before the new
                    ' screen is built.
                    mv_xmlDocumentInquiryData.RemoveAll()
                    LoadScreen(Trim(mskTransCode.Text), False, False, Nothing)
                    Exit Sub
                End If
            ElseIf mskTransCode.Enabled Then
                MessageData = Nothing
                v_strTLTXCD = Trim(mskTransCode.Text)
                ' A False result stops the submit. On success, v_strMessageData holds the
                ' transaction request that is sent further down.
                If Not Me.VerifyRules(v_strMessageData, v_strTLTXCD) Then
                    Exit Sub
                End If
                ' Kept at form level so that ShowHistory can pass the original request to the
                ' history form.
                mv_strOrgRequestMessage = v_strMessageData
                Dim v_strOrgObject, v_strOrgMessageData As String
                ' The CDATA wrapper lets the request's own XML markup travel as text inside the
                ' authorization message.
                v_strOrgObject = "<![CDATA[" & mv_strOrgRequestMessage & "]]>"
                v_strOrgMessageData = BuildXMLObjMsg(TxDate, _
                                                             BranchId, _
                                                             "", _
                                                             TellerId, _
                                                             "Y", "O", _
                                                             "SY.AUTH", _
                                                             "INQUIRY", _
                                                             "", "", _
                                                             "BankHoldDirect", _
                                                             "", _
                                                             "", _
                                                             v_strOrgObject, _
                                                             WsName, _
                                                             IpAddress, _
                                                             "T", _
                                                             "", _
                                                             "", _
                                                             "VN")
                ' The authorization check runs first. A non-zero code shows the error and stops
                ' before the transaction itself is sent.
                v_lngErrorCode = objError.Message(v_strOrgMessageData)
                If v_lngErrorCode <> 0 Then
                    Dim v_strDesErrorCode As String
                    Dim v_strErrorMessage As String
                    GetErrorFromMessage(v_strOrgMessageData, v_strDesErrorCode, v_lngErrorCode, v_strErrorMessage, UserLanguage)
                    System.Windows.Forms.Cursor.Current = Cursors.Default
                    System.Windows.Forms.MessageBox.Show(v_strErrorMessage, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
                ' This sends the transaction. The error code is held back until the warnings in
                ' the reply have been shown.
                v_lngErrorCode = objError.Message(v_strMessageData)
                Dim v_strWarning As String
                Dim v_strErrorMessage1 As String
                'Displaying the warningmessage.
                GetWarningFromMessage(v_strMessageData, v_strWarning, v_strErrorMessage1)
                System.Windows.Forms.Cursor.Current = Cursors.Default
                If v_strErrorMessage1 <> String.Empty Then
                    MsgBox(v_strErrorMessage1, MsgBoxStyle.Exclamation, Me.Text)
                End If
                If v_strWarning <> String.Empty Then
                    If MsgBox(v_strWarning, MsgBoxStyle.Exclamation + MsgBoxStyle.OkCancel, Me.Text) = MsgBoxResult.Cancel Then
                        Exit Sub
                    End If
                End If
                If v_lngErrorCode <> 0 Then
                    Dim v_strErrorMessage As String
                    Dim v_strDesErrorCode As String
                    GetErrorFromMessage(v_strMessageData, v_strDesErrorCode, v_lngErrorCode, v_strErrorMessage, UserLanguage)
                    System.Windows.Forms.Cursor.Current = Cursors.Default
                    ' Only these two codes let processing go on. Their reason text is shown unless
                    ' AutoSubmitWhenExecute is set, and then the reply is used as if it had
                    ' succeeded. Any other non-zero code shows its message and stops.
                    If v_lngErrorCode <> -100010 And v_lngErrorCode <> -100011 Then
                        MsgBox(v_strErrorMessage, MsgBoxStyle.Information, Me.Text)
                        Exit Sub
                    Else
                        GetReasonFromMessage(v_strMessageData, v_strErrorMessage, "VN")

                        If Not AutoSubmitWhenExecute Then
                            MsgBox(v_strErrorMessage, MsgBoxStyle.Information, Me.Text)
                        End If
                    End If
                End If
                ' The parsed reply supplies NOSUBMIT, LATE, TXNUM and TXDATE to the branches
                ' below.
                v_xmlDocument.LoadXml(v_strMessageData)
                v_xmlAttributeCollection = v_xmlDocument.DocumentElement.Attributes
                ' Routing uses the trimmed code. If its third and fourth characters are "71", as
                ' in "1171", the code is treated as an inquiry.
                If Mid(Trim(mskTransCode.Text), 3, 2) = "71" Then
                    ' ShowInquiry may replace v_strTLTXCD with a follow-up transaction code, or
                    ' clear it when the user picks nothing.
                    If Len(v_strTLTXCD) = 0 Or v_strTLTXCD = "0071" Then
                        v_strTLTXCD = Trim(mskTransCode.Text)
                        ShowInquiry(v_strTLTXCD, v_strMessageData)
                    End If
                    If Len(v_strTLTXCD) > 0 Then

                        Dim v_strCHAIN As String = ""
                        Dim v_strSQL, v_strFldName As String
                        ' The query returns a row only when the code is marked as not direct and
                        ' not chained. Single quotes are doubled so that the code stays inside the
                        ' string literal.
                        v_strSQL = "SELECT TLTXCD FROM TLTX WHERE TLTX.TLTXCD='" & Replace(v_strTLTXCD, "'", "''") & "' AND TLTX.DIRECT='N' AND CHAIN='N'"
                        v_strOrgMessageData = BuildXMLObjMsg("", _
                                                                BranchId, _
                                                                "", _
                                                                TellerId, _
                                                                "Y", "O", _
                                                                "SY.SEARCHFLD", _
                                                                "INQUIRY", _
                                                                v_strSQL, _
                                                                "", _
                                                                "", _
                                                                "", _
                                                                "", _
                                                                "", "", "", _
                                                                "T", _
                                                                "", _
                                                                "", _
                                                                "VN")
                        objError.Message(v_strOrgMessageData)
                        v_xmlDocPending = New XmlDocument
                        v_xmlDocPending.LoadXml(v_strOrgMessageData)
                        ' Looks through the reply rows for a TLTXCD entry. Exit For leaves only
                        ' the inner loop, so later rows are still scanned.
                        v_nodes = v_xmlDocPending.SelectNodes("/ObjectMessage/ObjData")
                        Dim n_node As Integer
                        For n_node = 0 To v_nodes.Count - 1
                            For m = 0 To v_nodes.Item(n_node).ChildNodes.Count - 1
                                v_xmlChildNode = v_nodes.Item(n_node).ChildNodes(m)
                                v_strFldName = CType(v_xmlChildNode.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                v_strFldValue = v_xmlChildNode.InnerText
                                Select Case Trim(v_strFldName)
                                    Case Is = "TLTXCD"
                                        v_strCHAIN = Trim(v_strFldValue)
                                        Exit For
                                End Select
                                v_xmlChildNode = Nothing
                            Next
                        Next
                        ' An empty v_strCHAIN means the query found no row, so the follow-up
                        ' screen is loaded with the inquiry data. If a row was found, a resource
                        ' message says the transaction cannot be executed.
                        If Len(v_strCHAIN) = 0 Then
                            LoadScreen(v_strTLTXCD, True, False, v_strMessageData)
                            ' Focus goes back to the code box first, so the queued move below has
                            ' a defined starting point when no BUSDATE field exists.
                            Me.ActiveControl = mskTransCode
                            ' The move to the next control is only queued. It runs after this
                            ' method finishes, so it acts on whichever control has focus then,
                            ' which is BUSDATE when that field exists.
                            Me.BeginInvoke(New MethodInvoker(Sub() Me.SelectNextControl(Me.ActiveControl, True, True, True, True)))
                            If Not pnTransDetail.Controls("mskDataBUSDATE") Is Nothing Then
                                Me.ActiveControl = pnTransDetail.Controls("mskDataBUSDATE")
                            End If
                        Else
                            MessageBox.Show(Me.mv_ResourceManager.GetString("CANNOTEXCUTETRANSACT"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    Else
                        ' An empty code after the inquiry means nothing was chosen, so the screen
                        ' is cleared.
                        ResetScreen(True)
                    End If
                ElseIf Trim(mskTransCode.Text) = "8873" Then
                    v_strTLTXCD = Trim(mskTransCode.Text)
                    ShowInquiry(v_strTLTXCD, v_strMessageData)
                    If Len(v_strTLTXCD) > 0 Then
                        LoadScreen(v_strTLTXCD, True, False, v_strMessageData)
                    Else
                        ResetScreen(True)
                    End If
                ElseIf Mid(Trim(mskTransCode.Text), 3, 2) = "72" Or Trim(mskTransCode.Text) = "1175" Or Trim(mskTransCode.Text) = "1177" Then
                    ShowHistory(Trim(mskTransCode.Text), v_strMessageData)
                    ResetScreen(True)
                ElseIf Trim(mskTransCode.Text) = "8899" Then
                    ShowHistory(Trim(mskTransCode.Text), v_strMessageData)
                    ResetScreen(True)
                ElseIf Trim(mskTransCode.Text) = "2282" Then
                    ShowHistory(Trim(mskTransCode.Text), v_strMessageData)
                    ResetScreen(True)
                Else
                    ' v_intNOSUBMIT holds NOSUBMIT and v_strLATE holds LATE. Only NOSUBMIT = 2
                    ' with LATE = "0" keeps the screen open for confirmation. The reply is stored
                    ' in MessageData, which is what the final Else branch sends as it stands.
                    v_intNOSUBMIT = CInt(v_xmlAttributeCollection.GetNamedItem("NOSUBMIT").Value)
                    v_strLATE = v_xmlAttributeCollection.GetNamedItem("LATE").Value
                    ' String.Compare makes this an exact match on "0". With any other pair of
                    ' values, the transaction is treated as done, and the form is closed or reset.
                    If v_intNOSUBMIT = 2 And String.Compare(v_strLATE, "0") = 0 Then
                        DisplayConfirm(v_xmlDocument)
                        MessageData = (v_xmlDocument.InnerXml)
                        DisplayButton()
                    Else
                        ' AutoClosedWhenOK decides whether a completed transaction closes the form
                        ' or clears it for the next entry.
                        If AutoClosedWhenOK Then
                            OnClose()
                        Else
                            ResetScreen(True)
                        End If
                    End If
                End If
                ' Every branch of the first-submit path reaches this point, including after
                ' OnClose. A reply without TXNUM or TXDATE makes GetNamedItem return Nothing, and
                ' reading Value then throws into the Catch block.
                TxNum = v_xmlAttributeCollection.GetNamedItem("TXNUM").Value
                TxDate = v_xmlAttributeCollection.GetNamedItem("TXDATE").Value
            Else
                ' This is the second submit after the confirm step: the stored reply is sent again
                ' as the request.
                v_strMessageData = MessageData
                v_lngErrorCode = objError.Message(v_strMessageData)
                If v_lngErrorCode <> 0 Then
                    Dim v_strDesErrorCode As String
                    Dim v_strErrorMessage As String
                    ' For code 0033, the text of a p_err_message entry is shown when one exists.
                    ' Otherwise the message falls back to the general error lookup.
                    If mskTransCode.Text = "0033" Then
                        '20130107: Bo sung cho phong nen:
                        Dim v_xmlDoc As New XmlDocumentEx
                        v_xmlDoc.LoadXml(v_strMessageData)
                        Dim objNode = v_xmlDoc.SelectSingleNode("ObjectMessage/ObjData/Entry[@fldname='p_err_message']")
                        If Not objNode Is Nothing Then
                            v_strErrorMessage = objNode.InnerText
                            Cursor.Current = Cursors.Default
                            MsgBox(v_strErrorMessage, MsgBoxStyle.Information, Me.Text)
                            Exit Sub
                        End If
                    End If

                    GetErrorFromMessage(v_strMessageData, v_strDesErrorCode, v_lngErrorCode, v_strErrorMessage, UserLanguage)
                    Cursor.Current = Cursors.Default
                    MsgBox(v_strErrorMessage, MsgBoxStyle.Information, Me.Text)
                    Exit Sub
                End If
                If AutoClosedWhenOK Then
                    OnClose()
                Else
                    ResetScreen(True)
                End If
            End If
        Catch ex As Exception
            ' Exceptions are logged with their stack trace and shown to the user. None are passed
            ' on to the caller.
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
#End Region

#Region " Public ShowInquiry "
    ''' <summary>
    ''' Both parameters are ByRef outputs. The caller reads v_strTLTXCD as the next transaction to
    ''' load, and an empty value makes OnSubmit reset the screen. For 8873, v_strXmlData comes back
    ''' as a new transaction message built from the chosen schedule row. For other codes it is
    ''' cleared when frmInquiry returns no code.
    ''' </summary>
    Public Overridable Sub ShowInquiry(ByRef v_strTLTXCD As String, _
                                       ByRef v_strXmlData As String)
        Try
            If Trim(mskTransCode.Text) = "8873" Then
                Dim o_frm As New frmClearingSchedule(UserLanguage)
                Dim v_xmlDocument As XmlDocument = New XmlDocument
                Dim v_xmlDocData As XmlDocument
                Dim v_xmlAttributeOldValue As XmlAttribute
                Dim v_xmlAttributeFldName As XmlAttribute
                Dim v_xmlAttributeFldType As XmlAttribute
                Dim v_xmlElement As XmlElement
                Dim v_xmlChildNodeEntry As XmlNode
                Dim v_xmlNodeEntry As XmlNode
                Dim i As Integer
                Dim j As Integer
                Dim v_strMessageData As String
                Dim xmlNodes As XmlNodeList
                Dim v_strFldValue As String
                Dim v_strFldName As String
                Dim v_strAutoID As String = String.Empty
                Dim v_strnewTLTXCD As String

                ' The dialog gets the same session values as the other dialogs, plus the inquiry
                ' reply as its data.
                o_frm.ObjectName = v_strTLTXCD
                o_frm.ModuleCode = ModuleCode
                o_frm.LocalObject = "N"
                o_frm.BranchId = BranchId
                o_frm.TellerId = TellerId
                o_frm.IpAddress = IpAddress
                o_frm.WsName = WsName
                o_frm.XmlObjData = v_strXmlData

                o_frm.ShowDialog()
                ' RefValue holds the AUTOID of the row the user picked. An empty value means
                ' nothing was picked, and v_strTLTXCD is set to Nothing below.
                If Len(o_frm.RefValue) > 0 Then
                    v_xmlDocData = New XmlDocument
                    v_xmlDocData.LoadXml(v_strXmlData)
                    xmlNodes = v_xmlDocData.SelectNodes("/TransactMessage/ObjData")
                    For i = 0 To xmlNodes.Count - 1
                        ' Reset for each row so that a row without AUTOID cannot match using an
                        ' earlier row's id.
                        v_strAutoID = String.Empty
                        For j = 0 To xmlNodes.Item(i).ChildNodes.Count - 1
                            v_xmlChildNodeEntry = xmlNodes.Item(i).ChildNodes(j)
                            v_strFldValue = Trim(v_xmlChildNodeEntry.InnerText)
                            v_strFldName = CType(v_xmlChildNodeEntry.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                            If v_strFldName = "AUTOID" Then
                                v_strAutoID = v_strFldValue
                            ElseIf v_strFldName = "DUETYPE" Then
                                ' DUETYPE chooses the follow-up code. Any other value leaves the
                                ' code set by an earlier row, or Nothing if none was set.
                                Select Case v_strFldValue
                                    Case "RM"
                                        v_strnewTLTXCD = "8822"
                                    Case "SM"
                                        v_strnewTLTXCD = "8821"
                                    Case "RS"
                                        v_strnewTLTXCD = "8824"
                                    Case "SS"
                                        v_strnewTLTXCD = "8823"
                                End Select
                            End If
                            v_xmlChildNodeEntry = Nothing
                        Next         'j
                        If o_frm.RefValue = v_strAutoID Then

                            v_strTLTXCD = v_strnewTLTXCD
                            ' Builds a fresh transaction header for the mapped code. The picked
                            ' row's entries are then added to it as a new ObjData element.
                            v_strMessageData = BuildXMLTxMsg("T", _
                                                            "Y", _
                                                            v_strTLTXCD, _
                                                            BranchId, _
                                                            TellerId, IpAddress, _
                                                            WsName, "", "", _
                                                            "0", "N", "", _
                                                            "", "", "", "", "", _
                                                            "", "", "", "", "", "", "", _
                                                            "00", "N", "0", "0", _
                                                            "Y", "Y", "", "DAY")
                            v_xmlDocument.LoadXml(v_strMessageData)
                            v_xmlElement = v_xmlDocument.CreateElement(1, "ObjData", "")
                            ' Copies each entry's fldname, fldtype and oldval attributes and its
                            ' text. A source entry missing one of these attributes throws when
                            ' Value is read.
                            For j = 0 To xmlNodes.Item(i).ChildNodes.Count - 1
                                v_xmlChildNodeEntry = xmlNodes.Item(i).ChildNodes(j)
                                v_xmlNodeEntry = v_xmlDocument.CreateNode(XmlNodeType.Element, "Entry", "")
                                v_xmlAttributeFldName = v_xmlDocument.CreateAttribute("fldname")
                                v_xmlAttributeFldName.Value = CType _
                                        (v_xmlChildNodeEntry.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                v_xmlNodeEntry.Attributes.Append(v_xmlAttributeFldName)

                                v_xmlAttributeFldType = v_xmlDocument.CreateAttribute("fldtype")
                                v_xmlAttributeFldType.Value = CType _
                                        (v_xmlChildNodeEntry.Attributes.GetNamedItem("fldtype"), XmlAttribute).Value
                                v_xmlNodeEntry.Attributes.Append(v_xmlAttributeFldType)

                                v_xmlAttributeOldValue = v_xmlDocument.CreateAttribute("oldval")
                                v_xmlAttributeOldValue.Value = CType _
                                        (v_xmlChildNodeEntry.Attributes.GetNamedItem("oldval"), XmlAttribute).Value
                                v_xmlNodeEntry.Attributes.Append(v_xmlAttributeOldValue)

                                v_xmlNodeEntry.InnerText = v_xmlChildNodeEntry.InnerText

                                v_xmlChildNodeEntry = Nothing
                                v_xmlElement.AppendChild(v_xmlNodeEntry)
                            Next             'j
                            v_xmlElement.AppendChild(v_xmlNodeEntry)
                            v_xmlDocument.DocumentElement.AppendChild(v_xmlElement)
                            ' The rebuilt message replaces the caller's XML, so LoadScreen
                            ' receives the new transaction data.
                            v_strXmlData = v_xmlDocument.InnerXml
                            ' Stops at the first row whose AUTOID equals the selection.
                            Exit For
                        End If   'end if o_frm.refvalue:20061218
                    Next      'i
                Else
                    v_strTLTXCD = Nothing
                End If
                ' Disposed only after RefValue has been read, since the results come from the
                ' form's properties.
                o_frm.Dispose()
            Else
                Dim o_frm As frmInquiry
                o_frm = New frmInquiry(UserLanguage)
                o_frm.ObjectName = v_strTLTXCD
                o_frm.ModuleCode = ModuleCode
                o_frm.LocalObject = "N"
                o_frm.BranchId = BranchId
                o_frm.TellerId = TellerId
                o_frm.IpAddress = IpAddress
                o_frm.WsName = WsName
                o_frm.XmlObjData = v_strXmlData

                o_frm.ShowDialog()
                ' The inquiry form's TLTXCD becomes the next transaction code. When it is empty,
                ' the data is cleared so that no screen is loaded with it.
                v_strTLTXCD = o_frm.TLTXCD
                If Len(v_strTLTXCD) <= 0 Then   'don't has next form
                    v_strXmlData = Nothing
                End If
                o_frm.Dispose()
            End If
        Catch ex As Exception
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
#End Region

#Region " Public ShowHistory "
    ''' <summary>
    ''' Shows history data in a modal form. It passes the session values, the reply, and the
    ''' original request saved in OnSubmit as HISTRORYCOMMAND. Both parameters are ByVal, so nothing
    ''' is returned to the caller.
    ''' </summary>
    Public Overridable Sub ShowHistory(ByVal v_strTLTXCD As String, _
                                       ByVal v_strXmlData As String)
        Try
            Dim o_frm As New frmHistory(UserLanguage)
            o_frm.ObjectName = v_strTLTXCD
            o_frm.ModuleCode = ModuleCode
            o_frm.LocalObject = "N"
            o_frm.BranchId = BranchId
            o_frm.TellerId = TellerId
            o_frm.IpAddress = IpAddress
            o_frm.WsName = WsName
            o_frm.BusDate = BusDate
            o_frm.XmlObjData = v_strXmlData
            o_frm.HISTRORYCOMMAND = mv_strOrgRequestMessage
            o_frm.ShowDialog()
            o_frm.Dispose()
        Catch ex As Exception
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
#End Region

#Region " OnClose "
    ''' <summary>
    ''' Overridable close hook. OnSubmit calls it after a successful transaction when
    ''' AutoClosedWhenOK is set.
    ''' </summary>
    Public Overridable Sub OnClose()
        Me.Close()
    End Sub
#End Region

#Region " Private cboData_SelectedIndexChanged "
    ''' <summary>
    ''' Refreshes lookup data when a data combo's selection changes. It is skipped while
    ''' mv_blnOnDisplayScreen is set, so filling the screen does not send requests. The combo's Tag
    ''' holds its index into mv_arrObjFields.
    ''' </summary>
    Private Sub cboData_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim objError As New BDSDeliveryManagement
        Dim v_strMessageData As String
        Dim v_iFmtCodeindex As Integer
        Try
            If mv_blnOnDisplayScreen Then Exit Sub
            Dim v_strFldName As String
            Dim v_strFldValue As String
            Dim v_strListValue As String = ""
            Dim v_strLook As String
            Dim v_xmlDocumentData As New XmlDocument
            'Validate lookupvalue
            If InStr(CType(sender, Control).Name, PREFIXED_MSKDATA) > 0 And TypeOf sender Is ComboBoxEx And Not mv_blnOnDisplayScreen Then
                v_iFmtCodeindex = CInt(CType(sender, Control).Tag)
                If Not mv_arrObjFields(v_iFmtCodeindex) Is Nothing Then
                    v_strFldValue = CType(sender, ComboBoxEx).SelectedValue
                    v_strFldName = Mid(CType(sender, Control).Name, Len(PREFIXED_MSKDATA) + 1)
                    ' A request is sent only for fields marked LookUp "Y", and only while the
                    ' active control is a data control. Changes made while focus is elsewhere do
                    ' not send a request.
                    If mv_arrObjFields(v_iFmtCodeindex).LookUp = "Y" And InStr(Me.ActiveControl.Name, PREFIXED_MSKDATA) > 0 Then
                        v_strLook = mv_arrObjFields(v_iFmtCodeindex).LookupList

                        ' The field's LookupList is sent as an SA.LOOKUP inquiry. The reply and
                        ' the selected value are passed to FillLookupData with the "VALUE" mode.
                        v_strMessageData = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", v_strLook, "", "", "", "", "", "", "", "T", "", "", "VN")
                        objError.Message(v_strMessageData)
                        FillLookupData(v_strFldName, v_strFldValue, v_strMessageData, "VALUE")
                    End If
                End If
            End If
        Catch ex As Exception
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        Finally
            ' Drops the reference on every path, including after an error.
            objError = Nothing
        End Try
    End Sub
#End Region

#Region " mskData_GotFocus "
    ''' <summary>
    ''' Sets the selection when a data field gets focus. The control's Tag must hold an integer
    ''' index into mv_arrObjFields, and a non-numeric Tag throws into the Catch block.
    ''' </summary>
    Public Overridable Sub mskData_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim v_iFmtCodeindex As Integer = 0
            v_iFmtCodeindex = CInt(CType(sender, Control).Tag)
            If TypeOf sender Is FlexMaskEditBox Then
                Dim myMaskEdit As FlexMaskEditBox = CType(sender, FlexMaskEditBox)
                ' Only the length of "022C", which is 4, is used. A mask box holding at least 4
                ' characters gets everything selected; a shorter one gets the caret at its end.
                If mv_arrObjFields(v_iFmtCodeindex).ColumnName = "CUSTODYCD" Then
                    ' Validate Adding the Custody Code ( Code + Suf ) or Only Code. 
                    If (Len(myMaskEdit.Text) >= "022C".Length) Then
                        myMaskEdit.SelectionStart = 0
                        myMaskEdit.SelectionLength = Len(myMaskEdit.Text)
                    Else
                        myMaskEdit.SelectionStart = "022C".Length
                        ' In this branch the text is shorter than four characters, so Math.Max
                        ' returns 0 and nothing is selected.
                        myMaskEdit.SelectionLength = Math.Max(Len(myMaskEdit.Text) - "022C".Length, 0)
                    End If
                Else
                    myMaskEdit.SelectionStart = 0
                    myMaskEdit.SelectionLength = Len(myMaskEdit.Text)
                End If
            ElseIf TypeOf sender Is TextBox Then
                ' For a plain TextBox the CUSTODYCD rule works the other way round. Example: text
                ' of 10 characters gets SelectionStart 4 and SelectionLength 6, selecting
                ' everything after the first four characters. Text shorter than four characters is
                ' selected in full.
                Dim myMaskEdit As TextBox = CType(sender, TextBox)
                If mv_arrObjFields(v_iFmtCodeindex).ColumnName = "CUSTODYCD" Then
                    ' Validate Adding the Custody Code ( Code + Suf ) or Only Code. 
                    If (Len(myMaskEdit.Text) >= "022C".Length) Then
                        myMaskEdit.SelectionStart = "022C".Length
                        myMaskEdit.SelectionLength = Len(myMaskEdit.Text) - "022C".Length
                    Else
                        myMaskEdit.SelectionStart = 0
                        myMaskEdit.SelectionLength = Len(myMaskEdit.Text)
                    End If
                Else
                    myMaskEdit.SelectionStart = 0
                    myMaskEdit.SelectionLength = Len(myMaskEdit.Text)
                End If
            End If
        Catch ex As Exception
            ' Errors in the focus handler are logged and shown rather than passed on to the focus
            ' event.
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
#End Region


#Region " v_cboData_Validating "

    Private Sub v_cboData_Validating(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            Dim v_blnVerify As Boolean = False
        Catch ex As Exception
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
#End Region

End Class
