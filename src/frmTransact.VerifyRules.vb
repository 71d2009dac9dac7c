Imports CommonLibrary
Imports CommonLibrary.ControlEx
Imports System.Xml
Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

    'Check Rules before send message to Teller
    Private Function VerifyRules(ByRef v_strTxMsg As String, ByRef v_strTLTXCD As String) As Boolean
        ' The meaning of k changes between passes. In the first and last control loops it is a
        ' field index read from a control's Tag, while in the rule loop it is the panel control
        ' index taken from ControlIndex. j always indexes mv_arrObjFields and i indexes
        ' mv_arrObjFldVals.
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer
        Dim m As Integer
        Dim objTxAttribute As System.Xml.XmlAttribute
        Dim objTxFld As System.Xml.XmlAttribute
        Dim objTxDefName As System.Xml.XmlAttribute
        Dim blnFlag As Boolean
        Dim objControl As Control
        Dim objElement As XmlElement
        Dim datValExp As Date
        Dim datTemp As Date
        Dim datFieldDate As Date
        Dim objentry As XmlNode
        Dim intFldCnt As Integer
        ' One Evaluator instance serves every Eval call in the rule loop.
        Dim objEvaluate As CommonLibrary.Evaluator
        Dim strDefName As String
        Dim strDataType As String
        Dim strFieldValue As String
        Dim strCompareOperator As String
        Dim strValExp As String
        Dim strValExp2 As String
        Dim strFldName As String
        Dim strRound As String
        Dim xTXMSG As XmlDocument
        Dim IntResult As Integer
        Dim xmlnodList As XmlNodeList
        Dim xmlnodList1 As XmlNodeList
        Dim xmlnodList2 As XmlNodeList
        Dim strSelectFieldSQL As String
        Dim strOBJMSG As String
        ' Each of these three BDSDeliveryManagement objects sends one inquiry message: the care-by
        ' group check, the posting-date holiday check and the working-date check.
        Dim objTLGRPUSERS As BDSDeliveryManagement
        Dim xmlDoc As XmlDocument
        Dim strSelectHOLIDAYSSQL As String
        Dim strHOLIDAYSSOBJMSG As String
        Dim objHOLIDAYS As BDSDeliveryManagement
        Dim xmlHOLIDAYS As XmlDocument
        Dim strSBCLDRSSQL As String
        Dim strSBCLDRSSOBJMSG As String
        Dim objSBCLDR As BDSDeliveryManagement
        Dim xmlSBCLDR As XmlDocument
        Dim strGroupId As String
        Dim objDataEx As ComboBoxEx
        Dim objDataBusDate As Control
        Dim strDataBusDate As String

        ' VerifyRules makes three passes over the form before the transaction is sent. It first
        ' rejects empty mandatory inputs, then builds the transaction XML header plus any posting,
        ' VAT and fee maps and applies each configured field rule, which either computes a value
        ' into a control or validates it. Finally it turns every data control into an entry
        ' element under a fields node. On success v_strTxMsg receives the finished XML and True is
        ' returned; any rejection shows a message, usually focuses the offending control and
        ' returns False. It also changes form state: computed control texts, field DefaultValue,
        ' mv_strTxBusDate, the fee tab and the clipboard.
        Try
            ' The document stays empty until the header string is loaded below, so the BuildAMTEXP
            ' call inside the header arguments works against an empty document.
            xTXMSG = New XmlDocument()

            objEvaluate = New Evaluator()

            ' First pass: only controls whose name contains PREFIXED_MSKDATA are treated as data
            ' fields. Definition slots left as Nothing are skipped.
            For Each objControl In pnTransDetail.Controls
                If InStr(objControl.Name, PREFIXED_MSKDATA) > 0 Then
                    ' The Tag is converted to Integer and used as an index into mv_arrObjFields,
                    ' so each data control must carry its field index there.
                    k = CType(objControl.Tag, Integer)
                    If Not ((mv_arrObjFields(k)) Is Nothing) Then
                        If TypeOf objControl Is ComboBoxEx Or TypeOf objControl Is ComboBox Then
                            strFieldValue = CType(objControl, ComboBoxEx).SelectedValue
                        Else
                            strFieldValue = objControl.Text
                        End If

                        strDefName = Mid(objControl.Name, Len(PREFIXED_MSKDATA) + 1)
                        ' A mandatory field blocks only while it is both visible and enabled, so
                        ' hidden or disabled mandatory fields may stay empty. Len of a Nothing
                        ' SelectedValue is 0, so an unselected combo also counts as empty here.
                        If mv_arrObjFields(k).Mandatory And mv_arrObjFields(k).Visible And mv_arrObjFields(k).Enabled And Len(strFieldValue) = 0 Then
                            MessageBox.Show(mv_ResourceManager.GetString("ERR_NULL_VALUE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            objControl.Focus()
                            Return False
                        End If
                        ' This check ignores Mandatory: any visible ComboBoxEx whose SelectedIndex
                        ' is below zero stops the transaction, whether or not the field is
                        ' required.
                        If (TypeOf objControl Is ComboBoxEx) AndAlso CType(objControl, ComboBoxEx).SelectedIndex < 0 AndAlso mv_arrObjFields(k).Visible Then
                            MessageBox.Show(mv_ResourceManager.GetString("ERR_NULL_COMBOEX"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            objControl.Focus()
                            Return False
                        End If
                    End If
                End If
            Next

            ' The header is built from the trimmed transaction code, branch, teller, IP address
            ' and workstation name. For the amount-expression argument, currency code ## is sent
            ' as 00. Because IIf is an ordinary function, BuildAMTEXP(xTXMSG, mv_strCCYCD) is
            ' evaluated in both cases, against the still-empty document.
            v_strTxMsg = CommonLibrary.modCommond.BuildXMLTxMsg("T", "Y", Trim(Me.mskTransCode.Text), BranchId, Me.TellerId, _
                IpAddress, WsName, "", "", "0", "N", "", "", "", "", "", "", _
                "", "", "", "", "", "", "", IIf(Me.mv_strCCYCD = "##", "00", BuildAMTEXP(xTXMSG, Me.mv_strCCYCD)), "N", "0", "0", "Y", "Y", "", "DAY")

            ' From here on xTXMSG holds the header, so the map builders and BuildAMTEXP calls
            ' below work on the real message root.
            xTXMSG.LoadXml(v_strTxMsg)
            ' The fields element is created now, but it is only filled and attached to the root in
            ' the last pass.
            objElement = xTXMSG.CreateElement(1, "fields", "")
            ' Transaction codes 9904 and 9905 have their posting map generated by
            ' AutoCreatePostmap before CreatePostmap writes it into the message, independently of
            ' the account-entry check below.
            If Trim(Me.mskTransCode.Text) = "9904" Or Trim(Me.mskTransCode.Text) = "9905" Then
                AutoCreatePostmap()
                CreatePostmap(xTXMSG)
            End If
            ' When account entries are required, at least one of the account-entry or VAT-voucher
            ' tabs must hold controls. Otherwise the user is told the posting map is empty and
            ' False is returned before any rule runs.
            If mv_blnAcctEntry Then
                If Me.tabAccountEntry.Controls.Count > 0 Or Me.tabVATVoucher.Controls.Count > 0 Then
                    CreatePostmap(xTXMSG)
                    CreateVATVoucher(xTXMSG)
                Else
                    MessageBox.Show(mv_ResourceManager.GetString("frmTransact.PostMapEmpty"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return False
                End If
            End If
            ' The fee and VAT maps are written before the rule loop, so rules that read the
            ' message root (FF and VV below) see whatever these steps added to it. Without fee
            ' entries the fee details tab is removed from the form.
            If Me.mv_lngFeeEntry > 0 Then
                Me.CreateFeemap(xTXMSG)
                Me.ShowFEEDetails(Me.mskTransCode.Text)
            Else
                Me.tabTransact.TabPages.Remove(Me.TabFEEDetails)
            End If
            ' Second pass: rules in mv_arrObjFldVals run in array order. Because they read and
            ' write the panel controls, a value computed by one rule is visible to every rule
            ' after it. Empty slots are skipped.
            intFldCnt = mv_arrObjFldVals.GetLength(0)
            If intFldCnt > 0 Then
                For i = 0 To intFldCnt - 1
                    If Not ((mv_arrObjFldVals(i)) Is Nothing) Then
                        ' IDXFLD points at the field definition, and that definition's
                        ' ControlIndex points at the control in pnTransDetail.Controls. Here k is
                        ' therefore a control index, not a Tag value.
                        j = mv_arrObjFldVals(i).IDXFLD
                        k = mv_arrObjFields(j).ControlIndex
                        ' TAGVALUE is a literal when it starts with @. Trim("@") strips @ from
                        ' both ends, so @Y becomes Y. Otherwise it names a field whose current
                        ' value is looked up.
                        If mv_arrObjFldVals(i).TAGVALUE.StartsWith("@") Then
                            strValExp = mv_arrObjFldVals(i).TAGVALUE.Trim("@")
                        Else
                            strValExp = Me.GetFieldValueByName(mv_arrObjFldVals(i).TAGVALUE)
                        End If

                        ' A rule with a blank TAGFIELD always applies; otherwise it applies only
                        ' when the named control's value equals the tag value exactly, case
                        ' included. For example, a rule with TAGFIELD 05 and TAGVALUE @Y runs only
                        ' while control 05 holds Y.
                        If String.Compare(Me.GetControlValueByName(mv_arrObjFldVals(i).TAGFIELD), strValExp) = 0 Or Trim(mv_arrObjFldVals(i).TAGFIELD) = "" Then

                            ' VALTYPE E rules compute a value into the target control. They show
                            ' no validation message of their own.
                            If mv_arrObjFldVals(i).VALTYPE = "E" Then

                                ' For non-date fields the operator decides how VALEXP and VALEXP2
                                ' become the new control text.
                                If mv_arrObjFields(j).DataType <> "D" Then
                                    Select Case mv_arrObjFldVals(i).OPERATOR
                                        Case "MA"
                                            strValExp = mv_arrObjFldVals(i).VALEXP
                                            strValExp2 = mv_arrObjFldVals(i).VALEXP2

                                            ' An operand starting with @ is used as literal text
                                            ' after the @, and any other operand goes through
                                            ' BuildAMTEXP. An empty VALEXP makes Substring throw,
                                            ' which ends in the outer Catch with a False result.
                                            If String.Compare(strValExp.Substring(0, 1), "@") = 0 Then

                                                strValExp = strValExp.Substring(1)
                                            Else
                                                strValExp = BuildAMTEXP(xTXMSG, strValExp)
                                            End If
                                            If String.Compare(strValExp2.Substring(0, 1), "@") = 0 Then

                                                strValExp2 = strValExp2.Substring(1)
                                            Else
                                                strValExp2 = BuildAMTEXP(xTXMSG, strValExp2)
                                            End If
                                            ' Example: VALEXP @100 and VALEXP2 @250 give operands
                                            ' 100 and 250, and GetMax of their evaluations sets
                                            ' the text to 250.
                                            Me.pnTransDetail.Controls.Item(k).Text = CommonLibrary.modCommond.GetMax(objEvaluate.Eval(strValExp), objEvaluate.Eval(strValExp2)).ToString()

                                        ' Operands are handled as for MA, but GetMin chooses, so
                                        ' @100 and @250 set the text to 100.
                                        Case "MI"
                                            strValExp = mv_arrObjFldVals(i).VALEXP
                                            strValExp2 = mv_arrObjFldVals(i).VALEXP2
                                            If String.Compare(strValExp.Substring(0, 1), "@") = 0 Then

                                                strValExp = strValExp.Substring(1)
                                            Else
                                                strValExp = BuildAMTEXP(xTXMSG, strValExp)
                                            End If

                                            If String.Compare(strValExp2.Substring(0, 1), "@") = 0 Then

                                                strValExp2 = strValExp2.Substring(1)
                                            Else
                                                strValExp2 = BuildAMTEXP(xTXMSG, strValExp2)
                                            End If
                                            Me.pnTransDetail.Controls.Item(k).Text = CommonLibrary.modCommond.GetMin(objEvaluate.Eval(strValExp), objEvaluate.Eval(strValExp2)).ToString()

                                        ' VALEXP goes straight to BuildCONCAT, and its result is
                                        ' written as text without being evaluated.
                                        Case "&&"
                                            strValExp = BuildCONCAT(mv_arrObjFldVals(i).VALEXP)
                                            Me.pnTransDetail.Controls.Item(k).Text = strValExp

                                        ' EX evaluates a single expression. Numeric fields get
                                        ' FRound(..., 0) before the general FldRound step below;
                                        ' other types get the raw Eval result.
                                        Case "EX"
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If mv_arrObjFields(j).DataType = "N" Then
                                                Me.pnTransDetail.Controls.Item(k).Text = CommonLibrary.modCommond.FRound(objEvaluate.Eval(strValExp), 0)
                                            Else
                                                Me.pnTransDetail.Controls.Item(k).Text = objEvaluate.Eval(strValExp)
                                            End If

                                        ' IP only acts on numeric fields and leaves other controls
                                        ' unchanged. Neither operand gets the @ literal handling
                                        ' here.
                                        Case "IP"
                                            If mv_arrObjFields(j).DataType = "N" Then
                                                strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                                strValExp2 = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP2)
                                                ' GetMinPositive receives both evaluated operands,
                                                ' and its result is written as text.
                                                Me.pnTransDetail.Controls.Item(k).Text = CommonLibrary.modCommond.GetMinPositive(objEvaluate.Eval(strValExp), objEvaluate.Eval(strValExp2)).ToString()
                                            End If

                                        Case "IF"
                                            ' VALEXP is read as a two-character field name, a
                                            ' two-character comparison and the remaining text, so
                                            ' it needs more than four characters; shorter text
                                            ' leaves the control unchanged. For example, 05==@Y
                                            ' compares field 05 with the literal Y.
                                            If mv_arrObjFldVals(i).VALEXP.Length > 4 Then
                                                blnFlag = False
                                                strValExp = mv_arrObjFldVals(i).VALEXP.Substring(0, 2)

                                                ' m ends at the last definition whose FieldName
                                                ' matches. That field's DataType, not the target
                                                ' field's, decides how the comparison is made.
                                                For l = 0 To mv_arrObjFields.GetLength(0) - 1
                                                    If Not (mv_arrObjFields(l) Is Nothing) AndAlso String.Compare(mv_arrObjFields(l).FieldName, strValExp) = 0 Then
                                                        m = l
                                                    End If
                                                Next
                                                ' The two-character name is then passed through
                                                ' BuildAMTEXP, as other non-literal operands are.
                                                strValExp = BuildAMTEXP(xTXMSG, strValExp)

                                                ' The next two characters are the comparison, and
                                                ' the rest is the right-hand operand, which follows
                                                ' the @ literal rule.
                                                strCompareOperator = mv_arrObjFldVals(i).VALEXP.Substring(2, 2)
                                                strValExp2 = mv_arrObjFldVals(i).VALEXP.Substring(4)
                                                If String.Compare(strValExp2.Substring(0, 1), "@") = 0 Then

                                                    strValExp2 = strValExp2.Substring(1)
                                                Else
                                                    strValExp2 = BuildAMTEXP(xTXMSG, strValExp2)
                                                End If

                                                ' Only == is handled; any other comparison leaves
                                                ' blnFlag False and the control unchanged. Numbers
                                                ' compare by evaluated value, characters by exact
                                                ' string and dates after DDMMYYYY_SystemDate
                                                ' conversion; any other data type never matches.
                                                Select Case strCompareOperator
                                                    Case "=="
                                                        If mv_arrObjFields(m).DataType = "N" Then
                                                            If objEvaluate.Eval(strValExp) = objEvaluate.Eval(strValExp2) Then
                                                                blnFlag = True
                                                            End If
                                                        ElseIf mv_arrObjFields(m).DataType = "C" Then
                                                            If String.Compare(strValExp, strValExp2) = 0 Then
                                                                blnFlag = True
                                                            End If
                                                        ElseIf mv_arrObjFields(m).DataType = "D" Then
                                                            If DDMMYYYY_SystemDate(strValExp) = DDMMYYYY_SystemDate(strValExp2) Then
                                                                blnFlag = True
                                                            End If
                                                        End If
                                                End Select

                                                If blnFlag Then
                                                    ' When the condition holds, VALEXP2 is the value
                                                    ' expression. It always goes through BuildAMTEXP and
                                                    ' Eval, with no @ literal form, and numeric targets
                                                    ' are rounded with FRound(..., 0).
                                                    strValExp2 = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP2)
                                                    If mv_arrObjFields(j).DataType = "N" Then
                                                        Me.pnTransDetail.Controls.Item(k).Text = CommonLibrary.modCommond.FRound(objEvaluate.Eval(strValExp2), 0)
                                                    Else
                                                        Me.pnTransDetail.Controls.Item(k).Text = objEvaluate.Eval(strValExp2)
                                                    End If
                                                End If
                                            End If

                                        Case "FF"
                                            ' FF and VV copy the FEEAMT or VATAMT attribute of the
                                            ' message root when it exists, and leave the control
                                            ' alone otherwise.
                                            If Not xTXMSG.DocumentElement.Attributes("FEEAMT") Is Nothing Then
                                                Me.pnTransDetail.Controls.Item(k).Text = xTXMSG.DocumentElement.Attributes("FEEAMT").InnerXml
                                            End If

                                        Case "VV"
                                            If Not xTXMSG.DocumentElement.Attributes("VATAMT") Is Nothing Then
                                                Me.pnTransDetail.Controls.Item(k).Text = xTXMSG.DocumentElement.Attributes("VATAMT").InnerXml
                                            End If

                                        ' FX calls the database function named by VALEXP with
                                        ' parameters that BuildFUNCPARA builds from VALEXP2. A
                                        ' ComboBoxEx receives the result as SelectedValue and any
                                        ' other control as Text, reformatted as a number for
                                        ' numeric fields.
                                        Case "FX"
                                            strValExp = mv_arrObjFldVals(i).VALEXP
                                            strValExp2 = BuildFUNCPARA(mv_arrObjFldVals(i).VALEXP2)
                                            If TypeOf Me.pnTransDetail.Controls.Item(k) Is ComboBoxEx Then
                                                CType(Me.pnTransDetail.Controls.Item(k), ComboBoxEx).SelectedValue = GetDBFunction(strValExp, strValExp2).ToString()
                                            Else
                                                Me.pnTransDetail.Controls.Item(k).Text = GetDBFunction(strValExp, strValExp2).ToString()
                                                If mv_arrObjFields(j).DataType = "N" Then
                                                    FormatNumericTextbox(CType(Me.pnTransDetail.Controls.Item(k), TextBox))
                                                End If
                                            End If
                                    End Select
                                    ' After any non-date operator, numeric fields are rounded with
                                    ' their FldRound, but only when both the text and FldRound are
                                    ' numeric. With FldRound 2, for example, the text is passed to
                                    ' gf_RoundNumber with 2.
                                    If mv_arrObjFields(j).DataType = "N" And IsNumeric(Me.pnTransDetail.Controls.Item(k).Text) And IsNumeric(mv_arrObjFields(j).FldRound) Then
                                        Me.pnTransDetail.Controls.Item(k).Text = CommonLibrary.modCommond.gf_RoundNumber(Me.pnTransDetail.Controls.Item(k).Text, mv_arrObjFields(j).FldRound)
                                    End If
                                ElseIf mv_arrObjFields(j).DataType = "D" Then
                                    ' Date fields support only MA, MI and FX here. Both operands
                                    ' pass through BuildAMTEXP and then DDMMYYYY_SystemDate, with
                                    ' no @ literal form.
                                    Select Case mv_arrObjFldVals(i).OPERATOR
                                        Case "MA"
                                            datValExp = DDMMYYYY_SystemDate(BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP))
                                            datTemp = DDMMYYYY_SystemDate(BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP2))
                                            ' MA writes the later of the two dates and MI the
                                            ' earlier; when the dates are equal, both write that
                                            ' same date.
                                            If datValExp > datTemp Then
                                                Me.pnTransDetail.Controls.Item(k).Text = datValExp
                                            Else
                                                Me.pnTransDetail.Controls.Item(k).Text = datTemp
                                            End If
                                        Case "MI"
                                            datValExp = DDMMYYYY_SystemDate(BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP))
                                            datTemp = DDMMYYYY_SystemDate(BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP2))
                                            If datValExp > datTemp Then
                                                Me.pnTransDetail.Controls.Item(k).Text = datTemp
                                            Else
                                                Me.pnTransDetail.Controls.Item(k).Text = datValExp
                                            End If
                                        ' This behaves the same as the FX branch for non-date
                                        ' fields.
                                        Case "FX"
                                            strValExp = mv_arrObjFldVals(i).VALEXP
                                            strValExp2 = BuildFUNCPARA(mv_arrObjFldVals(i).VALEXP2)
                                            If TypeOf Me.pnTransDetail.Controls.Item(k) Is ComboBoxEx Then
                                                CType(Me.pnTransDetail.Controls.Item(k), ComboBoxEx).SelectedValue = GetDBFunction(strValExp, strValExp2).ToString()
                                            Else
                                                Me.pnTransDetail.Controls.Item(k).Text = GetDBFunction(strValExp, strValExp2).ToString()
                                                If mv_arrObjFields(j).DataType = "N" Then
                                                    FormatNumericTextbox(CType(Me.pnTransDetail.Controls.Item(k), TextBox))
                                                End If
                                            End If
                                    End Select
                                End If
                            ElseIf mv_arrObjFldVals(i).VALTYPE = "I" Then
                                If mv_arrObjFields(j).FieldName = mv_arrObjFldVals(i).FLDNAME Then
                                    Select Case mv_arrObjFldVals(i).OPERATOR
                                        Case "FX"
                                            strValExp = mv_arrObjFldVals(i).VALEXP
                                            strValExp2 = BuildFUNCPARA(mv_arrObjFldVals(i).VALEXP2)
                                            IntResult = 0
                                            ' Any nonzero integer result from the database
                                            ' function fails the rule. A result that CInt cannot
                                            ' convert throws into the outer Catch, so the method
                                            ' returns False.
                                            IntResult = CInt(GetDBFunction(strValExp, strValExp2).ToString())
                                            If IntResult <> 0 Then
                                                ' ShowValMsg decides whether a failed rule blocks.
                                                ' When it returns True validation continues; when it
                                                ' returns False the control is focused and the
                                                ' method returns False. The same pattern follows
                                                ' every failed rule below.
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                    End Select
                                End If

                            ElseIf mv_arrObjFldVals(i).VALTYPE = "V" Then
                                ' VALTYPE V rules validate the current value: SelectedValue for a
                                ' ComboBoxEx, Text for any other control.
                                If TypeOf Me.pnTransDetail.Controls.Item(k) Is ComboBoxEx Then
                                    strFieldValue = CType(Me.pnTransDetail.Controls.Item(k), ComboBoxEx).SelectedValue
                                Else
                                    strFieldValue = Me.pnTransDetail.Controls.Item(k).Text
                                End If
                                '******Number********
                                If mv_arrObjFields(j).DataType = "N" Then
                                    ' Numeric fields must pass gf_Numberic first, and this failure
                                    ' cannot be overridden through ShowValMsg. The value is then
                                    ' normalized through CDbl, so 007.50 becomes 7.5 before any
                                    ' comparison.
                                    If Not gf_Numberic(strFieldValue) Then
                                        MessageBox.Show(mv_ResourceManager.GetString("ERR_INVALID_NUMERIC_NUMBER"))
                                        Me.pnTransDetail.Controls.Item(k).Focus()
                                        Return False
                                    Else
                                        strFieldValue = CDbl(strFieldValue).ToString()
                                    End If
                                    ' Each comparison evaluates VALEXP through BuildAMTEXP and
                                    ' Eval and checks the field against it as a Double. Example:
                                    ' value 50 with operator >> and a VALEXP that evaluates to 100
                                    ' fails and goes to ShowValMsg.
                                    Select Case mv_arrObjFldVals(i).OPERATOR
                                        Case ">>"
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (CDbl(strFieldValue) > objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        Case ">="
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (CDbl(strFieldValue) >= objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        Case "<<"
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (CDbl(strFieldValue) < objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        Case "<="
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (CDbl(strFieldValue) <= objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        Case "=="
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (CDbl(strFieldValue) = objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        Case "<>"
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (CDbl(strFieldValue) <> objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        ' IN and NI perform no check for numeric fields.
                                        Case "IN"
                                        Case "NI"
                                    End Select

                                ElseIf mv_arrObjFields(j).DataType = "C" Or mv_arrObjFields(j).DataType = "P" Then
                                    ' C and P fields compare the field text against Eval's result
                                    ' using Visual Basic's comparison rules for the two operand
                                    ' types.
                                    Select Case mv_arrObjFldVals(i).OPERATOR
                                        Case ">>"
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (strFieldValue > objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        Case ">="
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (strFieldValue >= objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        Case "<<"
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (strFieldValue < objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        Case "<="
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (strFieldValue <= objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        Case "=="
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            ' If the expression text is numeric, it is evaluated
                                            ' first. Otherwise the field must equal the expression
                                            ' text exactly, so a VALEXP that resolves to ABC
                                            ' accepts only ABC.
                                            If IsNumeric(strValExp) Then
                                                If Not (strFieldValue = objEvaluate.Eval(strValExp)) Then
                                                    If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                        Me.pnTransDetail.Controls.Item(k).Focus()
                                                        Return False
                                                    End If
                                                End If
                                            Else
                                                If (strFieldValue <> strValExp) Then
                                                    If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                        Me.pnTransDetail.Controls.Item(k).Focus()
                                                        Return False
                                                    End If
                                                End If
                                            End If
                                        Case "<>"
                                            strValExp = BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP)
                                            If Not (strFieldValue <> objEvaluate.Eval(strValExp)) Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        ' CB checks the group id typed in the field against the
                                        ' teller's group membership. An empty field passes, and
                                        ' teller 0001 at branch 0001 (as carried in the message
                                        ' header) is not checked.
                                        Case "CB"
                                            objTLGRPUSERS = New BDSDeliveryManagement()
                                            xmlDoc = New XmlDocument()
                                            strGroupId = Me.pnTransDetail.Controls.Item(k).Text
                                            If strGroupId.Trim.Length > 0 Then
                                                ' BRID and TLID are both read from the header with
                                                ' And, so both attributes must exist on the root for
                                                ' this line to run.
                                                If Not (String.Compare(xTXMSG.DocumentElement.Attributes("BRID").Value, "0001") = 0 And String.Compare(xTXMSG.DocumentElement.Attributes("TLID").Value, "0001") = 0) Then
                                                    ' Quotes in the group id are doubled before it goes
                                                    ' into the SQL text; BRID and TLID are taken from
                                                    ' the header attributes.
                                                    strSelectFieldSQL = "SELECT COUNT(*) CAREBY FROM TLGRPUSERS WHERE GRPID = '" & Replace(strGroupId, "'", "''") & "' AND BRID = '" & xTXMSG.DocumentElement.Attributes("BRID").Value & "' AND TLID = '" & xTXMSG.DocumentElement.Attributes("TLID").Value & "' "
                                                    strOBJMSG = CommonLibrary.modCommond.BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", "SA.FLDVAL", "INQUIRY", strSelectFieldSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
                                                    ' The query result is read back out of strOBJMSG
                                                    ' after Message returns, so this code relies on
                                                    ' Message writing the reply into the string it was
                                                    ' given.
                                                    objTLGRPUSERS.Message(strOBJMSG)
                                                    xmlDoc.LoadXml(strOBJMSG)
                                                    xmlnodList = xmlDoc.SelectNodes("/ObjectMessage/ObjData")
                                                    If xmlnodList.Count > 0 Then
                                                        ' The first column of the first ObjData row holds
                                                        ' the COUNT(*) result. Zero means the teller is not
                                                        ' in the group, and the rule fails.
                                                        If CInt(xmlnodList.Item(0).ChildNodes(0).InnerText) <= 0 Then
                                                            If Not ShowValMsg(mv_arrObjFldVals(i), UserLanguage) Then
                                                                Me.pnTransDetail.Controls.Item(k).Focus()
                                                                Return False
                                                            End If
                                                        End If
                                                    Else
                                                        ' An empty ObjData result is treated the same as a
                                                        ' zero count.
                                                        If Not ShowValMsg(mv_arrObjFldVals(i), UserLanguage) Then
                                                            Me.pnTransDetail.Controls.Item(k).Focus()
                                                            Return False
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        ' IN passes when the value occurs anywhere inside VALEXP
                                        ' as a substring. Against VALEXP A,B,C, a value of B
                                        ' passes and D fails, but a fragment such as ,B also
                                        ' passes. InStr finds an empty value at position 1, so an
                                        ' empty value always passes IN.
                                        Case "IN"
                                            If InStr(1, mv_arrObjFldVals(i).VALEXP, strFieldValue) <= 0 Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        ' NI is the reverse: the value must not occur inside
                                        ' VALEXP, so an empty value always fails NI.
                                        Case "NI"
                                            If InStr(1, mv_arrObjFldVals(i).VALEXP, strFieldValue) > 0 Then
                                                If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                                    Return False
                                                End If
                                            End If
                                        ' MR performs no check.
                                        Case "MR"
                                    End Select

                                ElseIf mv_arrObjFields(j).DataType = "D" Then
                                    ' An unparseable date is rejected outright, without ShowValMsg
                                    ' and without moving focus.
                                    If Not CommonLibrary.modCommond.IsDateValue(strFieldValue) Then
                                        MessageBox.Show(mv_ResourceManager.GetString("ERR_DATE_VALUE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                        Return False
                                    Else
                                        ' Each comparison converts the field with
                                        ' DDMMYYYY_SystemDate and compares it with VALEXP,
                                        ' converted the same way after BuildAMTEXP.
                                        datFieldDate = CommonLibrary.modCommond.DDMMYYYY_SystemDate(strFieldValue)
                                        Select Case mv_arrObjFldVals(i).OPERATOR
                                            Case ">>"
                                                datTemp = CommonLibrary.modCommond.DDMMYYYY_SystemDate(BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP))
                                                If Not (datFieldDate > datTemp) Then
                                                    If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                        Me.pnTransDetail.Controls.Item(k).Focus()
                                                        Return False
                                                    End If
                                                End If
                                            Case ">="
                                                datTemp = CommonLibrary.modCommond.DDMMYYYY_SystemDate(BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP))
                                                If Not (datFieldDate >= datTemp) Then
                                                    If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                        Me.pnTransDetail.Controls.Item(k).Focus()
                                                        Return False
                                                    End If
                                                End If
                                            Case "<<"
                                                datTemp = CommonLibrary.modCommond.DDMMYYYY_SystemDate(BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP))
                                                If Not (datFieldDate < datTemp) Then
                                                    If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                        Me.pnTransDetail.Controls.Item(k).Focus()
                                                        Return False
                                                    End If
                                                End If
                                            Case "<="
                                                datTemp = CommonLibrary.modCommond.DDMMYYYY_SystemDate(BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP))
                                                If Not (datFieldDate <= datTemp) Then
                                                    If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                        Me.pnTransDetail.Controls.Item(k).Focus()
                                                        Return False
                                                    End If
                                                End If
                                            Case "=="
                                                ' The token <$WORKDATE> does not compare dates at
                                                ' all. It queries the SBCLDR calendar of type 000
                                                ' and fails the rule when the field date is flagged
                                                ' as a holiday.
                                                If mv_arrObjFldVals(i).VALEXP.Trim = "<$WORKDATE>" Then
                                                    objSBCLDR = New BDSDeliveryManagement()
                                                    xmlSBCLDR = New XmlDocument

                                                    ' The date is formatted as dd/MM/yyyy with the
                                                    ' invariant culture, so the text matches the TO_DATE
                                                    ' mask regardless of the user's regional settings.
                                                    strSBCLDRSSQL = "SELECT COUNT(HOLIDAY) FROM SBCLDR WHERE CLDRTYPE ='000' and SBDATE = TO_DATE('" & datFieldDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') AND HOLIDAY ='Y' "
                                                    strSBCLDRSSOBJMSG = CommonLibrary.modCommond.BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "N", "O", "SA.FLDVAL", "INQUIRY", strSBCLDRSSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
                                                    objSBCLDR.Message(strSBCLDRSSOBJMSG)
                                                    xmlSBCLDR.LoadXml(strSBCLDRSSOBJMSG)
                                                    xmlnodList2 = xmlSBCLDR.SelectNodes("/ObjectMessage/ObjData")
                                                    ' A missing result row lets the date pass; only a
                                                    ' positive holiday count fails the rule.
                                                    If xmlnodList2.Count >= 1 Then
                                                        If CInt(xmlnodList2.Item(0).ChildNodes(0).InnerText) > 0 Then
                                                            If Not ShowValMsg(mv_arrObjFldVals(i), UserLanguage) Then
                                                                Me.pnTransDetail.Controls.Item(k).Focus()
                                                                Return False
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    ' Any other VALEXP requires the two dates to be
                                                    ' equal.
                                                    datTemp = CommonLibrary.modCommond.DDMMYYYY_SystemDate(BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP))
                                                    If Not (datFieldDate = datTemp) Then
                                                        If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                            Me.pnTransDetail.Controls.Item(k).Focus()
                                                            Return False
                                                        End If
                                                    End If
                                                End If
                                            Case "<>"
                                                datTemp = CommonLibrary.modCommond.DDMMYYYY_SystemDate(BuildAMTEXP(xTXMSG, mv_arrObjFldVals(i).VALEXP))
                                                If Not (datFieldDate <> datTemp) Then
                                                    If Not (ShowValMsg(mv_arrObjFldVals(i), UserLanguage)) Then
                                                        Me.pnTransDetail.Controls.Item(k).Focus()
                                                        Return False
                                                    End If
                                                End If
                                            ' IN and NI perform no check for date fields.
                                            Case "IN"
                                            Case "NI"
                                        End Select

                                    End If

                                End If
                            End If

                        End If
                    End If

                Next

            End If

            ' Third pass: every data control becomes an entry element. The business date control
            ' is matched by its exact name and validated instead of being added as an entry.
            For Each objControl In pnTransDetail.Controls
                If objControl.Name = "mskDataBUSDATE" Then
                    ' The text is stored in mv_strTxBusDate before it is checked, so the form
                    ' field keeps it even when validation fails below.
                    mv_strTxBusDate = objControl.Text
                    Try
                        ' This call only tests that the text converts. A failure is caught here
                        ' and reported as an invalid business date rather than reaching the outer
                        ' Catch.
                        CommonLibrary.modCommond.DDMMYYYY_SystemDate(mv_strTxBusDate)
                    Catch ex As Exception
                        MessageBox.Show(mv_ResourceManager.GetString("BUSDATE_NOT_VALID"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return False
                    End Try

                    ' The posting date may equal the session BusDate but may not be later than it.
                    If CommonLibrary.modCommond.DDMMYYYY_SystemDate(mv_strTxBusDate) > DDMMYYYY_SystemDate(Me.BusDate) Then
                        MessageBox.Show(mv_ResourceManager.GetString("BUSDATE_AFTER_CURRDATE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return False
                    End If

                    objHOLIDAYS = New BDSDeliveryManagement()
                    xmlHOLIDAYS = New XmlDocument

                    ' Any row returned from SBCLDR for that date with HOLIDAY = Y marks it as a
                    ' holiday. The date text goes into the SQL as typed, with quotes doubled, so
                    ' it must already be in dd/MM/yyyy form for TO_DATE.
                    strSelectHOLIDAYSSQL = "SELECT * FROM SBCLDR WHERE CLDRTYPE ='000' and SBDATE = TO_DATE('" & Replace(mv_strTxBusDate, "'", "''") & "','dd/MM/yyyy') AND HOLIDAY ='Y' "
                    strHOLIDAYSSOBJMSG = CommonLibrary.modCommond.BuildXMLObjMsg("", Me.BranchId, Me.TellerId, "", "N", "O", "SA.FLDVAL", "INQUIRY", strSelectHOLIDAYSSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
                    objHOLIDAYS.Message(strHOLIDAYSSOBJMSG)
                    xmlHOLIDAYS.LoadXml(strHOLIDAYSSOBJMSG)
                    xmlnodList1 = xmlHOLIDAYS.SelectNodes("/ObjectMessage/ObjData")
                    ' Here the row count alone decides, whereas the <$WORKDATE> check reads the
                    ' value of a COUNT.
                    If xmlnodList1.Count >= 1 Then
                        MessageBox.Show(mv_ResourceManager.GetString("ERR_POSTING_DATE_MUST_BE_WORK_DATE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Me.pnTransDetail.Controls.Item("mskDataBUSDATE").Focus()
                        Return False
                    End If

                    ' For transaction codes 2241 and 2246, the date in the control mskData07 must
                    ' not be later than the posting date.
                    If v_strTLTXCD = "2241" Or v_strTLTXCD = "2246" Then
                        For Each objDataBusDate In pnTransDetail.Controls
                            If objDataBusDate.Name = "mskData07" Then
                                strDataBusDate = objDataBusDate.Text
                            End If
                        Next

                        ' Example: if mskData07 holds a date one day after the posting date, the
                        ' transaction is refused.
                        If DDMMYYYY_SystemDate(strDataBusDate) > DDMMYYYY_SystemDate(mv_strTxBusDate) Then
                            MessageBox.Show(mv_ResourceManager.GetString("ERR_INVALID_POSTING_DATE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Me.pnTransDetail.Controls.Item(k).Focus()
                            Return False
                        End If
                    End If
                    ' The validated business date replaces the BUSDATE attribute of the header.
                    xTXMSG.DocumentElement.Attributes("BUSDATE").InnerXml = mv_strTxBusDate

                Else
                    ' Here k is again the field index read from the control's Tag.
                    If InStr(objControl.Name, PREFIXED_MSKDATA) > 0 Then
                        k = CInt(objControl.Tag)
                        strFldName = mv_arrObjFields(k).FieldName
                        strDataType = mv_arrObjFields(k).DataType
                        strDefName = mv_arrObjFields(k).ColumnName
                        strRound = mv_arrObjFields(k).FldRound
                        If TypeOf objControl Is ComboBoxEx Then
                            objDataEx = CType(objControl, ComboBoxEx)
                            Dim strDisplayText As String = objDataEx.Text
                            ' A combo whose value is empty but whose text is filled is
                            ' resynchronized by searching for the exact display text from the
                            ' first item. If no item matches, FindStringExact returns -1 and the
                            ' selection is cleared.
                            If objDataEx.SelectedValue = "" Then
                                objDataEx.SelectedIndex = objDataEx.FindStringExact(strDisplayText, -1)
                            End If
                            ' The value sent for a combo is its SelectedValue, not its displayed
                            ' text.
                            strFieldValue = objDataEx.SelectedValue

                        Else
                            If mv_arrObjFields(k).DataType = "N" Then
                                ' An invalid number shows the field caption, a colon and the
                                ' resource message, then stops the transaction.
                                If Not gf_Numberic(objControl.Text) Then
                                    strFieldValue = mv_arrObjFields(k).Caption & ":" & mv_ResourceManager.GetString("ERR_NUMERIC_VALUE")
                                    MessageBox.Show(strFieldValue, "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                                    Me.pnTransDetail.Controls.Item(k).Focus()
                                    If objControl.Visible And objControl.Enabled Then
                                        objControl.Focus()
                                    End If
                                    Return False
                                Else
                                    ' A numeric FldRound sets the rounding: with FldRound 2 the
                                    ' value goes to gf_RoundNumber with 2. A blank or non-numeric
                                    ' FldRound sends the plain gf_Cdbl value as text.
                                    If strRound.Trim.Length > 0 Then
                                        If IsNumeric(strRound) Then
                                            strFieldValue = CommonLibrary.modCommond.gf_RoundNumber(CommonLibrary.modCommond.gf_Cdbl(objControl.Text), CLng(strRound))
                                        Else
                                            strFieldValue = CommonLibrary.modCommond.gf_Cdbl(objControl.Text).ToString()
                                        End If
                                    Else
                                        strFieldValue = CommonLibrary.modCommond.gf_Cdbl(objControl.Text).ToString()
                                    End If

                                End If
                            Else
                                ' Other text has its single quotes doubled, so A'B is sent as
                                ' A''B.
                                strFieldValue = Replace(objControl.Text, "'", "''")
                            End If
                        End If

                        ' DefaultValue is overwritten with the value being sent, so the definition
                        ' carries what was submitted.
                        mv_arrObjFields(k).DefaultValue = strFieldValue
                        ' Each entry carries fldname, fldtype and defname attributes, with the
                        ' value as its inner text.
                        objentry = xTXMSG.CreateNode(XmlNodeType.Element, "entry", "")
                        objTxFld = xTXMSG.CreateAttribute("fldname")
                        objTxFld.Value = strFldName
                        objentry.Attributes.Append(objTxFld)

                        objTxAttribute = xTXMSG.CreateAttribute("fldtype")
                        objTxAttribute.Value = strDataType
                        objentry.Attributes.Append(objTxAttribute)

                        objTxDefName = xTXMSG.CreateAttribute("defname")
                        objTxDefName.Value = strDefName
                        objentry.Attributes.Append(objTxDefName)
                        objentry.InnerText = strFieldValue

                        objElement.AppendChild(objentry)
                        ' When the trimmed transaction code has 71 as its third and fourth
                        ' characters, field 04's value replaces v_strTLTXCD, which the caller
                        ' receives through ByRef. For a code such as 1171, the value of field 04
                        ' becomes the returned code.
                        If Mid(Trim(mskTransCode.Text), 3, 2) = "71" Then
                            If UCase(strFldName) = "04" Then
                                v_strTLTXCD = strFieldValue
                            End If
                        End If
                        ' The value copied to the clipboard is field 03 by default, or the field
                        ' named by mv_strMsgAccount when that is set.
                        If mv_strMsgAccount Is Nothing OrElse mv_strMsgAccount.Length = 0 Then
                            If UCase(strFldName) = "03" Then
                                Clipboard.SetDataObject(strFieldValue)
                            End If
                        Else
                            If UCase(strFldName) = mv_strMsgAccount Then
                                Clipboard.SetDataObject(strFieldValue)
                            End If
                        End If
                    End If
                    ' This runs for each non-date control, but AppendChild on a node already in
                    ' the tree moves it, so the root ends with a single fields element.
                    xTXMSG.DocumentElement.AppendChild(objElement)
                End If
            Next

            ' The caller's v_strTxMsg is replaced with the complete document, including header,
            ' maps and field entries.
            v_strTxMsg = xTXMSG.InnerXml
            Return True
        Catch Exp As Exception
            'Write Log Error
            LogError.Write(Exp.Message & vbNewLine & Exp.StackTrace, EventLogEntryType.Error)
            'Display Error Message
            MsgBox(Exp.Message, MsgBoxStyle.Critical, "FlexCustodian")
            ' Exit Try leaves without a Return, so after the error is logged and shown the
            ' function ends with its default value, False.
            Exit Try
        End Try

    End Function
End Class
