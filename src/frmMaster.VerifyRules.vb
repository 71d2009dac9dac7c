' Checks the values entered on the master form before they are accepted. At the first failure it
' returns False and moves focus to the control at fault. VerifyRules makes two passes: it first
' walks the field definitions in mv_arrObjFields to enforce mandatory text, memo and date fields
' and numeric content. It then applies the per-field rules in mv_arrObjFldVals, each checked
' against an evaluated expression, a date expression, a regular expression or a database function.
' Rule failures go through ShowValMsg, and only a False reply from it stops validation. Any
' exception is logged and shown, and the function then returns False.
Imports System.Windows.Forms
Imports System.Diagnostics
Imports CommonLibrary
Imports vb = Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports System.Xml
Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

#Region "Class member variables declaration"
    ''' <summary>
    ''' Per-field rules read by the second pass of VerifyRules. Each entry supplies the field
    ''' (FLDNAME), an optional condition (TAGFIELD, TAGVALUE), the kind of check (VALTYPE), the
    ''' comparison (OPERATOR) and its expression (VALEXP, with VALEXP2 for function parameters). A
    ''' Nothing array skips that pass, and Nothing entries are ignored.
    ''' </summary>
    Private mv_arrObjFldVals() As CFieldVal
#End Region

    ''' <summary>
    ''' Returns True only when every definition check and every applicable rule passes. The first
    ''' pass reads each control's trimmed Text, while the second reads values through
    ''' GetControlValueByName with "V".
    ''' </summary>
    Private Function VerifyRules() As Boolean
        ' Method path written into the error log by the Catch block, so the logged source includes
        ' this form's ObjectName.
        Dim v_strMethod As String = "AppCore.frmMaster." & ObjectName & ".VerifyRules"
        Dim ctrlField, ctrlMaster As Control
        Dim v_strStatus, v_strTemp, v_strFuncString As String
        Dim v_intLoop1, v_intLoopLen, v_intloop As Integer
        Dim v_evaluator As Evaluator
        Dim v_intArrayLen As Integer
        Dim v_strFuncValue As String
        Dim v_ValueNode As XmlNodeList
        Dim v_strMsg As String
        Dim v_strQuery As String
        Dim v_Boservice As BDSDeliveryManagement
        Dim v_objXML As XmlDocument
        Dim v_patten As String
        Dim r As System.Text.RegularExpressions.Regex
        Dim v_strFuncParams As String

        Dim v_lngErrCode As Long = 0

        Try
            ' The loop runs from 0 to UBound - 1, so the element at UBound of mv_arrObjFields is
            ' not visited; Nothing slots are skipped.
            For v_intLoop1 = 0 To UBound(mv_arrObjFields) - 1

                If mv_arrObjFields(v_intLoop1) Is Nothing = False Then
                    ' The control is found by the definition's FieldName, and the checks below use
                    ' its Text, Visible and Enabled state.
                    ctrlField = GetControlByName(mv_arrObjFields(v_intLoop1).FieldName)
                    ' The mandatory check for "T" and "M" fields applies only when the definition
                    ' is both Mandatory and Enabled.
                    If ((mv_arrObjFields(v_intLoop1).FieldType = "T" Or mv_arrObjFields(v_intLoop1).FieldType = "M") And mv_arrObjFields(v_intLoop1).Mandatory = True And mv_arrObjFields(v_intLoop1).Enabled = True) Then
                        ' A field whose SubField is "Y" is checked only while its control is
                        ' visible; every other field is checked even when hidden.
                        If ctrlField.Visible = True Or mv_arrObjFields(v_intLoop1).SubField <> "Y" Then
                            v_strTemp = ctrlField.Text.Trim
                            ' Whitespace-only input counts as empty because of the Trim above, but
                            ' an empty control that is disabled is not reported.
                            If v_strTemp.Length <= 0 And ctrlField.Enabled = True Then
                                If UserLanguage = "EN" Then
                                    ' Every "@" in the ERR_MANDATORY_FIELD resource text is
                                    ' replaced by the field's English caption, so a caption of
                                    ' Amount appears wherever the text has "@".
                                    MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(v_intLoop1).EnCaption), MsgBoxStyle.Information, "FlexCustodian")
                                Else
                                    MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(v_intLoop1).Caption), MsgBoxStyle.Information, "FlexCustodian")
                                End If
                                ' Focus goes to the empty control before returning, and no later
                                ' field is checked.
                                ctrlField.Focus()
                                VerifyRules = False
                                Exit Function
                            End If
                        End If
                    ElseIf (mv_arrObjFields(v_intLoop1).FieldType = "D" And mv_arrObjFields(v_intLoop1).Mandatory = True) Then
                        If ctrlField.Visible = True Or mv_arrObjFields(v_intLoop1).SubField <> "Y" Then
                            v_strTemp = ctrlField.Text.Trim
                            ' Because And binds tighter than Or, this reads as: empty Or (value is
                            ' "01/01/1753" And control enabled). An empty date therefore fails
                            ' even on a disabled control, while the literal 01/01/1753 counts as
                            ' empty only when the control is enabled.
                            If v_strTemp.Length <= 0 Or v_strTemp.Trim = "01/01/1753" And ctrlField.Enabled = True Then
                                If UserLanguage = "EN" Then
                                    MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(v_intLoop1).EnCaption), MsgBoxStyle.Information, "FlexCustodian")
                                Else
                                    MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(v_intLoop1).Caption), MsgBoxStyle.Information, "FlexCustodian")
                                End If
                                ctrlField.Focus()
                                VerifyRules = False
                                Exit Function
                            End If
                        End If
                    End If
                    'Verify all N data type fields: if the value is not numeric, show a message
                    If ((mv_arrObjFields(v_intLoop1).FieldType = "T" Or mv_arrObjFields(v_intLoop1).FieldType = "M") And mv_arrObjFields(v_intLoop1).DataType = "N") Then
                        If ctrlField.Visible = True Or mv_arrObjFields(v_intLoop1).SubField <> "Y" Then
                            v_strTemp = ctrlField.Text.Trim
                            ' Empty values pass here because presence is enforced only by the
                            ' mandatory check. IsNumeric decides what counts as a number, so "12a"
                            ' fails while "125" passes.
                            If v_strTemp.Length > 0 AndAlso Not IsNumeric(v_strTemp) Then
                                If UserLanguage = "EN" Then
                                    MsgBox(Replace(ResourceManager.GetString("ERR_NUMERIC_VALUE"), "@", mv_arrObjFields(v_intLoop1).EnCaption), MsgBoxStyle.Information, "FlexCustodian")
                                Else
                                    MsgBox(Replace(ResourceManager.GetString("ERR_NUMERIC_VALUE"), "@", mv_arrObjFields(v_intLoop1).Caption), MsgBoxStyle.Information, "FlexCustodian")
                                End If
                                ctrlField.Focus()
                                VerifyRules = False
                                Exit Function
                            End If
                        End If
                    End If
                End If
            Next v_intLoop1
            ' Second pass: rules are applied in array order, and the first rule that fails without
            ' ShowValMsg letting it through ends the method.
            If Not mv_arrObjFldVals Is Nothing Then
                v_intArrayLen = mv_arrObjFldVals.GetLength(0)
                ' One Evaluator instance is shared by every numeric rule and the text "<>" rule in
                ' this pass.
                v_evaluator = New Evaluator
                If v_intArrayLen > 0 Then
                    For v_intLoop1 = 0 To v_intArrayLen - 1
                        If mv_arrObjFldVals(v_intLoop1) Is Nothing = False Then
                            With mv_arrObjFldVals(v_intLoop1)
                                ctrlField = GetControlByName(.FLDNAME)
                                ' A rule applies only when its TAGFIELD is blank or that field's
                                ' value equals TAGVALUE with surrounding '@' characters trimmed.
                                ' For example, a TAGVALUE of "@Y@" matches a tag field value of
                                ' "Y". Because Or does not short-circuit, GetControlValueByName is
                                ' called even when TAGFIELD is blank.
                                If GetControlValueByName(.TAGFIELD, "V") = .TAGVALUE.Trim("@"c) Or Trim(.TAGFIELD) = "" Then
                                    'Hidden fields are not validated
                                    If ctrlField.Visible = True Then
                                        ' The type from GetFieldDataType selects the branch: "N"
                                        ' compares numbers, "D" compares dates and "C" uses text
                                        ' and pattern checks. Any other type gets no rule checks.
                                        Select Case GetFieldDataType(.FLDNAME)
                                            Case "N"
                                                ' Rules with VALTYPE "E" are accepted here without
                                                ' any check; only "V" rules are evaluated.
                                                If .VALTYPE = "E" Then
                                                ElseIf .VALTYPE = "V" Then
                                                    ' The value comes from GetControlValueByName with
                                                    ' "V" rather than from the control's Text.
                                                    v_strTemp = GetControlValueByName(.FLDNAME, "V")
                                                    ' An empty value skips every numeric rule, so these
                                                    ' rules never force a value to be entered.
                                                    If v_strTemp.Length > 0 Then
                                                        Select Case .OPERATOR
                                                            Case ">>"
                                                                ' BuildAMTEXP turns VALEXP into an expression that
                                                                ' the Evaluator computes, and the rule holds when
                                                                ' value > result. For example, "150" against a
                                                                ' result of 100 passes, while "100" fails because
                                                                ' ">>" is strict. CDbl throws on non-numeric text,
                                                                ' which ends in the Catch block.
                                                                v_strFuncString = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(v_strTemp) > v_evaluator.Eval(v_strFuncString) Then
                                                                    ' ShowValMsg reports the failed rule. Only a False
                                                                    ' reply focuses the field and stops; a True reply
                                                                    ' lets the loop go on to the next rule.
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' Inclusive form: a value equal to the evaluated
                                                            ' result passes.
                                                            Case ">="
                                                                v_strFuncString = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(v_strTemp) >= v_evaluator.Eval(v_strFuncString) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' Strict less-than: a value of 100 against a result
                                                            ' of 100 fails.
                                                            Case "<<"
                                                                v_strFuncString = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(v_strTemp) < v_evaluator.Eval(v_strFuncString) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' Fails only when the value is greater than the
                                                            ' evaluated result.
                                                            Case "<="
                                                                v_strFuncString = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(v_strTemp) <= v_evaluator.Eval(v_strFuncString) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' Exact Double equality between CDbl(value) and the
                                                            ' result; "10" and "10.0" are equal, but results
                                                            ' that differ in the last binary digit are not.
                                                            Case "=="
                                                                v_strFuncString = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(v_strTemp) = v_evaluator.Eval(v_strFuncString) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' Fails only when the value equals the evaluated
                                                            ' result.
                                                            Case "<>"
                                                                v_strFuncString = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(v_strTemp) <> v_evaluator.Eval(v_strFuncString) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' "FV" calls the database function named by VALEXP
                                                            ' with parameters built from VALEXP2. The rule
                                                            ' passes only when the result, as text, equals
                                                            ' "TRUE" in any letter case.
                                                            Case "FV"
                                                                v_strFuncString = .VALEXP
                                                                v_strFuncParams = String.Empty
                                                                v_strFuncParams = BuildFUNCPARA(.VALEXP2, ctrlMaster)
                                                                v_strStatus = "False"
                                                                ' When BuildFUNCPARA returns an empty string the
                                                                ' rule is skipped rather than failed.
                                                                If v_strFuncParams = String.Empty Then
                                                                Else
                                                                    v_strStatus = GetDBFunction(v_strFuncString, v_strFuncParams).ToString
                                                                    If v_strStatus.ToUpper <> "TRUE" Then
                                                                        If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                            SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                            VerifyRules = False
                                                                            Exit Function
                                                                        End If
                                                                    End If
                                                                End If
                                                        End Select
                                                    End If
                                                End If
                                            ' Date rules compare DDMMYYYY_SystemDate of the
                                            ' entered text with BuildDATEEXP of VALEXP. Each
                                            ' condition below is the negation of its operator.
                                            Case "D"
                                                If .VALTYPE = "E" Then
                                                ElseIf .VALTYPE = "V" Then
                                                    ' As for numeric fields, an empty value skips every
                                                    ' date rule.
                                                    v_strTemp = GetControlValueByName(.FLDNAME, "V")
                                                    If v_strTemp.Length > 0 Then
                                                        Select Case .OPERATOR
                                                            Case ">>"
                                                                ' ">>" fails when the entered date is on or before
                                                                ' the expression date, so entering the same day
                                                                ' fails here but passes ">=".
                                                                If DDMMYYYY_SystemDate(v_strTemp) <= (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case ">="
                                                                ' ">=" fails only when the entered date is strictly
                                                                ' earlier.
                                                                If DDMMYYYY_SystemDate(v_strTemp) < (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "<<"
                                                                ' "<<" fails on the expression date or later.
                                                                If DDMMYYYY_SystemDate(v_strTemp) >= (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "<="
                                                                ' "<=" fails only when the entered date is later.
                                                                If DDMMYYYY_SystemDate(v_strTemp) > (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "=="
                                                                ' With the expression "<$WORKDATE>", "==" does not
                                                                ' compare against a date. Instead it looks up the
                                                                ' entered date in SBCLDR (CLDRTYPE '000'), and the
                                                                ' rule fails when that day has HOLIDAY = 'Y'.
                                                                If .VALEXP.Trim = "<$WORKDATE>" Then
                                                                    v_Boservice = New BDSDeliveryManagement()
                                                                    v_objXML = New XmlDocument()
                                                                    ' The converted date is placed in the query text and
                                                                    ' parsed back with 'dd/MM/yyyy', so
                                                                    ' DDMMYYYY_SystemDate has to produce that layout
                                                                    ' here.
                                                                    v_strQuery = "SELECT COUNT(HOLIDAY) FROM SBCLDR WHERE CLDRTYPE='000' and SBDATE = TO_DATE('" & DDMMYYYY_SystemDate(v_strTemp) & "','dd/MM/yyyy') AND HOLIDAY ='Y' "
                                                                    ' The query is wrapped in an object message for
                                                                    ' "SA.FLDVAL" with action "INQUIRY", tagged with the
                                                                    ' current BranchId and TellerId.
                                                                    v_strMsg = BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.FLDVAL", "INQUIRY", v_strQuery, "", "", "", "", "", "", "", "T", "", "", "VN")
                                                                    v_Boservice.Message(v_strMsg)
                                                                    ' After Message runs, v_strMsg is loaded as XML and
                                                                    ' its ObjData nodes are read, so the reply is taken
                                                                    ' from that same string.
                                                                    v_objXML.LoadXml(v_strMsg)
                                                                    v_ValueNode = v_objXML.SelectNodes("/ObjectMessage/ObjData")
                                                                    ' If there is no ObjData node, the holiday check is
                                                                    ' skipped and the date passes.
                                                                    If v_ValueNode.Count >= 1 Then
                                                                        ' The first child of the first ObjData node holds
                                                                        ' the count, and AndAlso calls ShowValMsg only when
                                                                        ' that count is above zero. A non-numeric count
                                                                        ' makes CInt throw, and the method returns False
                                                                        ' through the Catch block.
                                                                        If CInt(v_ValueNode.Item(0).ChildNodes(0).InnerText.ToString()) > 0 AndAlso Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                            SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                            VerifyRules = False
                                                                            Exit Function
                                                                        End If
                                                                    End If
                                                                ElseIf DDMMYYYY_SystemDate(v_strTemp) <> (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "<>"
                                                                ' "<>" fails when the entered date equals the
                                                                ' expression date.
                                                                If DDMMYYYY_SystemDate(v_strTemp) = (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' Same database-function check as for numeric
                                                            ' fields: an empty parameter string skips the rule,
                                                            ' and any result other than "TRUE" fails it.
                                                            Case "FV"
                                                                v_strFuncString = .VALEXP
                                                                v_strFuncParams = String.Empty
                                                                v_strFuncParams = BuildFUNCPARA(.VALEXP2, ctrlMaster)
                                                                v_strStatus = "False"
                                                                If v_strFuncParams = String.Empty Then
                                                                Else
                                                                    v_strStatus = GetDBFunction(v_strFuncString, v_strFuncParams).ToString
                                                                    If v_strStatus.ToUpper <> "TRUE" Then
                                                                        If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                            SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                            VerifyRules = False
                                                                            Exit Function
                                                                        End If
                                                                    End If
                                                                End If
                                                        End Select
                                                    End If
                                                End If
                                            Case "C"
                                                ' For "C" fields, VALTYPE "F" builds a regular
                                                ' expression from VALEXP and tests the value with
                                                ' it.
                                                If .VALTYPE = "F" Then
                                                    v_strTemp = GetControlValueByName(.FLDNAME, "V")
                                                    If v_strTemp.Length > 0 Then
                                                        v_strFuncString = BuildAMTEXP(.VALEXP)
                                                        ' An invalid pattern makes the Regex constructor
                                                        ' throw, which ends in the Catch block. IsMatch
                                                        ' finds the pattern anywhere in the value unless the
                                                        ' pattern has its own anchors, so "[0-9]" matches
                                                        ' "AB1".
                                                        r = New Regex(v_strFuncString)
                                                        Select Case .OPERATOR
                                                            Case "IN" 'Error when the value does not match the pattern
                                                                If Not r.IsMatch(v_strTemp) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "NI" 'Error when the value matches the pattern
                                                                If r.IsMatch(v_strTemp) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                        End Select
                                                    End If
                                                ' VALTYPE "V" on "C" fields supports three
                                                ' operators: "<>" compares text, "FX" fills the
                                                ' field, and "FV" validates through a database
                                                ' function.
                                                ElseIf .VALTYPE = "V" Then
                                                    v_strTemp = GetControlValueByName(.FLDNAME, "V")
                                                    If v_strTemp.Length > 0 Then
                                                        Select Case .OPERATOR
                                                            Case "<>"
                                                                v_strFuncString = BuildAMTEXP(.VALEXP)
                                                                ' The rule fails when the field's value equals the
                                                                ' evaluated expression.
                                                                If Not v_strTemp <> v_evaluator.Eval(v_strFuncString) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' "FX" never fails validation. It calls the database
                                                            ' function and writes the result back into the
                                                            ' field, so later rules on the same field see the
                                                            ' new value.
                                                            Case "FX"
                                                                v_strFuncString = .VALEXP
                                                                v_strFuncParams = String.Empty
                                                                v_strFuncParams = BuildFUNCPARA(.VALEXP2, ctrlMaster)
                                                                ' With an empty parameter string nothing is written
                                                                ' and the field keeps its value.
                                                                If v_strFuncParams = String.Empty Then
                                                                ElseIf TypeOf ctrlField Is ComboBoxEx Then
                                                                    ' Combo boxes receive the result as SelectedValue;
                                                                    ' other controls receive it as Text.
                                                                    CType(ctrlField, ComboBoxEx).SelectedValue = GetDBFunction(v_strFuncString, v_strFuncParams).ToString
                                                                Else
                                                                    ctrlField.Text = GetDBFunction(v_strFuncString, v_strFuncParams).ToString
                                                                    ' IDXFLD indexes mv_arrObjFields to find this
                                                                    ' field's definition. When that definition is
                                                                    ' numeric, the text box is reformatted with
                                                                    ' FormatNumericTextbox after the write.
                                                                    If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                                                        FormatNumericTextbox(CType(ctrlField, TextBox))
                                                                    End If
                                                                End If
                                                            ' Same database-function check as for numeric and
                                                            ' date fields.
                                                            Case "FV"
                                                                v_strFuncString = .VALEXP
                                                                v_strFuncParams = String.Empty
                                                                v_strFuncParams = BuildFUNCPARA(.VALEXP2, ctrlMaster)
                                                                v_strStatus = "False"
                                                                If v_strFuncParams = String.Empty Then
                                                                Else
                                                                    v_strStatus = GetDBFunction(v_strFuncString, v_strFuncParams).ToString
                                                                    If v_strStatus.ToUpper <> "TRUE" Then
                                                                        If Not ShowValMsg(mv_arrObjFldVals(v_intLoop1), UserLanguage) Then
                                                                            SetControlFocusByName(mv_arrObjFldVals(v_intLoop1).FLDNAME)
                                                                            VerifyRules = False
                                                                            Exit Function
                                                                        End If
                                                                    End If
                                                                End If
                                                        End Select
                                                    End If
                                                End If
                                        End Select
                                    End If
                                End If
                            End With
                        End If
                    Next v_intLoop1
                End If
            End If
            ' Reached only when both passes finish without a stopping failure. The result is set
            ' only here and on the failure paths, so an exception leaves the function's default
            ' False.
            VerifyRules = True

        Catch ex As Exception
            ' The log entry joins the method path from v_strMethod with the exception message, and
            ' the same message is then shown to the user in a critical box.
            LogError.Write("Error source: " & v_strMethod & ControlChars.NewLine & "Error code: System error!" & ControlChars.NewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, vb.MsgBoxStyle.Critical + vb.MsgBoxStyle.OkOnly, "FlexCustodian")
        End Try

    End Function
End Class
