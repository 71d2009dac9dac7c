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
    ''' Rule definitions checked in the second pass. Entries may be Nothing and are skipped; a
    ''' Nothing array skips the whole pass.
    ''' </summary>
    Private mv_arrObjFldVals() As CFieldVal
#End Region

    ''' <summary>
    ''' Checks the form before saving and returns True only when every field check and every
    ''' applicable rule passes. It stops at the first failure, warns the user and focuses that
    ''' field. Any exception is logged and shown, and the function then returns False, because the
    ''' result is only set to True at the end.
    ''' </summary>
    Private Function VerifyRules() As Boolean
        Dim pv_strMethod As String = "AppCore.frmMaster." & ObjectName & ".VerifyRules"
        Dim ctrlField, ctrlMaster As Control
        Dim pv_strstatus, pv_strTemp, pv_strfuncstring As String
        Dim pv_intLoop1, pv_intLoopLen, pv_intloop As Integer
        Dim pv_evaluator As Evaluator
        Dim pv_intArrayLen As Integer
        Dim pv_strFuncValue As String
        Dim pv_ValueNode As XmlNodeList
        Dim pv_str As String
        Dim pv_strQuery As String
        Dim pv_Boservice As BDSDeliveryManagement
        Dim pv_objXML As XmlDocument
        Dim pv_patten As String
        Dim r As System.Text.RegularExpressions.Regex
        Dim pv_str3 As String

        Dim pv_lngErrCode As Long = 0

        Try
            For pv_intLoop1 = 0 To UBound(mv_arrObjFields) - 1

                If mv_arrObjFields(pv_intLoop1) Is Nothing = False Then
                    ctrlField = GetControlByName(mv_arrObjFields(pv_intLoop1).FieldName)
                    ' Blank checks for text and masked fields apply only when the definition is
                    ' both Mandatory and Enabled. The control's own Enabled state is checked
                    ' below.
                    If ((mv_arrObjFields(pv_intLoop1).FieldType = "T" Or mv_arrObjFields(pv_intLoop1).FieldType = "M") And mv_arrObjFields(pv_intLoop1).Mandatory = True And mv_arrObjFields(pv_intLoop1).Enabled = True) Then
                        ' A field not marked as a subfield ("Y") is checked even when hidden. A
                        ' subfield is checked only while its control is visible.
                        If ctrlField.Visible = True Or mv_arrObjFields(pv_intLoop1).SubField <> "Y" Then
                            pv_strTemp = ctrlField.Text.Trim
                            ' Whitespace-only text counts as blank. A disabled control is never
                            ' reported here, even when its field is mandatory.
                            If pv_strTemp.Length <= 0 And ctrlField.Enabled = True Then
                                If UserLanguage = "EN" Then
                                    ' The "@" in the resource text is replaced by the caption.
                                    ' English users see EnCaption and everyone else sees Caption.
                                    MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(pv_intLoop1).EnCaption), MsgBoxStyle.Information, "FlexCustodian")
                                Else
                                    MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(pv_intLoop1).Caption), MsgBoxStyle.Information, "FlexCustodian")
                                End If
                                ctrlField.Focus()
                                VerifyRules = False
                                Exit Function
                            End If
                        End If
                    ElseIf (mv_arrObjFields(pv_intLoop1).FieldType = "D" And mv_arrObjFields(pv_intLoop1).Mandatory = True) Then
                        If ctrlField.Visible = True Or mv_arrObjFields(pv_intLoop1).SubField <> "Y" Then
                            pv_strTemp = ctrlField.Text.Trim
                            ' In VB, And binds tighter than Or. Empty text fails even on a
                            ' disabled control, but the placeholder date text fails only when the
                            ' control is enabled. Date fields do not look at the definition's
                            ' Enabled flag.
                            If pv_strTemp.Length <= 0 Or pv_strTemp.Trim = "01/01/1753" And ctrlField.Enabled = True Then
                                If UserLanguage = "EN" Then
                                    MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(pv_intLoop1).EnCaption), MsgBoxStyle.Information, "FlexCustodian")
                                Else
                                    MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(pv_intLoop1).Caption), MsgBoxStyle.Information, "FlexCustodian")
                                End If
                                ctrlField.Focus()
                                VerifyRules = False
                                Exit Function
                            End If
                        End If
                    End If
                    'Verify all N data type fields: if the value is not numeric, show a message
                    If ((mv_arrObjFields(pv_intLoop1).FieldType = "T" Or mv_arrObjFields(pv_intLoop1).FieldType = "M") And mv_arrObjFields(pv_intLoop1).DataType = "N") Then
                        If ctrlField.Visible = True Or mv_arrObjFields(pv_intLoop1).SubField <> "Y" Then
                            pv_strTemp = ctrlField.Text.Trim
                            If pv_strTemp.Length > 0 AndAlso Not IsNumeric(pv_strTemp) Then
                                If UserLanguage = "EN" Then
                                    MsgBox(Replace(ResourceManager.GetString("ERR_NUMERIC_VALUE"), "@", mv_arrObjFields(pv_intLoop1).EnCaption), MsgBoxStyle.Information, "FlexCustodian")
                                Else
                                    MsgBox(Replace(ResourceManager.GetString("ERR_NUMERIC_VALUE"), "@", mv_arrObjFields(pv_intLoop1).Caption), MsgBoxStyle.Information, "FlexCustodian")
                                End If
                                ctrlField.Focus()
                                VerifyRules = False
                                Exit Function
                            End If
                        End If
                    End If
                End If
            Next pv_intLoop1
            ' Rules run only after every field-level check has passed, so a rule never reports on
            ' a field that is still blank or non-numeric.
            If Not mv_arrObjFldVals Is Nothing Then
                pv_intArrayLen = mv_arrObjFldVals.GetLength(0)
                pv_evaluator = New Evaluator
                If pv_intArrayLen > 0 Then
                    For pv_intLoop1 = 0 To pv_intArrayLen - 1
                        If mv_arrObjFldVals(pv_intLoop1) Is Nothing = False Then
                            With mv_arrObjFldVals(pv_intLoop1)
                                ctrlField = GetControlByName(.FLDNAME)
                                ' A rule applies when TAGFIELD is blank, or when that field's
                                ' value equals TAGVALUE with any leading and trailing '@' removed.
                                ' For example, TAGVALUE "@B@" matches a value of "B". Or is not
                                ' short-circuiting, so GetControlValueByName is called even when
                                ' TAGFIELD is blank.
                                If GetControlValueByName(.TAGFIELD, "V") = .TAGVALUE.Trim("@"c) Or Trim(.TAGFIELD) = "" Then
                                    'Hidden fields are not validated
                                    If ctrlField.Visible = True Then
                                        ' The rule branch is chosen by the data type of the field
                                        ' the rule targets, not by the rule itself.
                                        Select Case GetFieldDataType(.FLDNAME)
                                            Case "N"
                                                ' VALTYPE "E" rules are accepted without any check
                                                ' in this method.
                                                If .VALTYPE = "E" Then
                                                ElseIf .VALTYPE = "V" Then
                                                    pv_strTemp = GetControlValueByName(.FLDNAME, "V")
                                                    ' An empty value skips every comparison, so an
                                                    ' optional field left blank always passes its rules.
                                                    If pv_strTemp.Length > 0 Then
                                                        ' Each operator names the condition that must hold:
                                                        ' ">>" strictly greater, "<<" strictly less, "=="
                                                        ' equal. When it does not hold, ShowValMsg decides
                                                        ' the outcome. Only a False result stops validation;
                                                        ' True lets the remaining rules run.
                                                        Select Case .OPERATOR
                                                            Case ">>"
                                                                pv_strfuncstring = BuildAMTEXP(.VALEXP)
                                                                ' CDbl throws if the value cannot be converted. The
                                                                ' Catch block then reports the error and the
                                                                ' function returns False.
                                                                If Not CDbl(pv_strTemp) > pv_evaluator.Eval(pv_strfuncstring) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case ">="
                                                                pv_strfuncstring = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(pv_strTemp) >= pv_evaluator.Eval(pv_strfuncstring) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "<<"
                                                                pv_strfuncstring = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(pv_strTemp) < pv_evaluator.Eval(pv_strfuncstring) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "<="
                                                                pv_strfuncstring = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(pv_strTemp) <= pv_evaluator.Eval(pv_strfuncstring) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "=="
                                                                pv_strfuncstring = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(pv_strTemp) = pv_evaluator.Eval(pv_strfuncstring) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "<>"
                                                                pv_strfuncstring = BuildAMTEXP(.VALEXP)
                                                                If Not CDbl(pv_strTemp) <> pv_evaluator.Eval(pv_strfuncstring) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' An empty parameter string from BuildFUNCPARA skips
                                                            ' the database check entirely. Otherwise the
                                                            ' function result must read "TRUE" in any letter
                                                            ' case, so "True" and "true" both pass.
                                                            Case "FV"
                                                                pv_strfuncstring = .VALEXP
                                                                pv_str3 = String.Empty
                                                                pv_str3 = BuildFUNCPARA(.VALEXP2, ctrlMaster)
                                                                pv_strstatus = "False"
                                                                If pv_str3 = String.Empty Then
                                                                Else
                                                                    pv_strstatus = GetDBFunction(pv_strfuncstring, pv_str3).ToString
                                                                    If pv_strstatus.ToUpper <> "TRUE" Then
                                                                        If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                            SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                            VerifyRules = False
                                                                            Exit Function
                                                                        End If
                                                                    End If
                                                                End If
                                                        End Select
                                                    End If
                                                End If
                                            Case "D"
                                                If .VALTYPE = "E" Then
                                                ElseIf .VALTYPE = "V" Then
                                                    pv_strTemp = GetControlValueByName(.FLDNAME, "V")
                                                    If pv_strTemp.Length > 0 Then
                                                        Select Case .OPERATOR
                                                            Case ">>"
                                                                ' Date rules test the opposite of the operator to
                                                                ' detect failure. For example, ">>" fails when the
                                                                ' entered date is on or before the bound.
                                                                If DDMMYYYY_SystemDate(pv_strTemp) <= (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case ">="
                                                                If DDMMYYYY_SystemDate(pv_strTemp) < (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "<<"
                                                                If DDMMYYYY_SystemDate(pv_strTemp) >= (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "<="
                                                                If DDMMYYYY_SystemDate(pv_strTemp) > (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "=="
                                                                ' With <$WORKDATE> as the expression, "==" is not an
                                                                ' equality test. It fails when the entered date is a
                                                                ' holiday in calendar type '000'. Any other
                                                                ' expression falls through to the plain date
                                                                ' comparison below.
                                                                If .VALEXP.Trim = "<$WORKDATE>" Then
                                                                    pv_Boservice = New BDSDeliveryManagement()
                                                                    pv_objXML = New XmlDocument()
                                                                    pv_strQuery = "SELECT COUNT(HOLIDAY) FROM SBCLDR WHERE CLDRTYPE='000' and SBDATE = TO_DATE('" & DDMMYYYY_SystemDate(pv_strTemp) & "','dd/MM/yyyy') AND HOLIDAY ='Y' "
                                                                    pv_str = BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.FLDVAL", "INQUIRY", pv_strQuery, "", "", "", "", "", "", "", "T", "", "", "VN")
                                                                    pv_Boservice.Message(pv_str)
                                                                    pv_objXML.LoadXml(pv_str)
                                                                    pv_ValueNode = pv_objXML.SelectNodes("/ObjectMessage/ObjData")
                                                                    ' A reply with no ObjData node is treated as "not a
                                                                    ' holiday" and passes.
                                                                    If pv_ValueNode.Count >= 1 Then
                                                                        ' The first child of the first ObjData node holds
                                                                        ' the holiday count. AndAlso ensures the message
                                                                        ' appears only when the count is above zero. Text
                                                                        ' that is not an integer makes CInt throw, which
                                                                        ' ends in the Catch block.
                                                                        If CInt(pv_ValueNode.Item(0).ChildNodes(0).InnerText.ToString()) > 0 AndAlso Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                            SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                            VerifyRules = False
                                                                            Exit Function
                                                                        End If
                                                                    End If
                                                                ElseIf DDMMYYYY_SystemDate(pv_strTemp) <> (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "<>"
                                                                If DDMMYYYY_SystemDate(pv_strTemp) = (BuildDATEEXP(.VALEXP)) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' Same database check as for numeric fields: an
                                                            ' empty parameter string skips it, and anything
                                                            ' other than "TRUE" fails.
                                                            Case "FV"
                                                                pv_strfuncstring = .VALEXP
                                                                pv_str3 = String.Empty
                                                                pv_str3 = BuildFUNCPARA(.VALEXP2, ctrlMaster)
                                                                pv_strstatus = "False"
                                                                If pv_str3 = String.Empty Then
                                                                Else
                                                                    pv_strstatus = GetDBFunction(pv_strfuncstring, pv_str3).ToString
                                                                    If pv_strstatus.ToUpper <> "TRUE" Then
                                                                        If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                            SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                            VerifyRules = False
                                                                            Exit Function
                                                                        End If
                                                                    End If
                                                                End If
                                                        End Select
                                                    End If
                                                End If
                                            ' For character fields, VALTYPE "F" treats the built
                                            ' expression as a regular expression. An invalid
                                            ' pattern makes the Regex constructor throw, which
                                            ' ends in the Catch block.
                                            Case "C"
                                                If .VALTYPE = "F" Then
                                                    pv_strTemp = GetControlValueByName(.FLDNAME, "V")
                                                    If pv_strTemp.Length > 0 Then
                                                        pv_strfuncstring = BuildAMTEXP(.VALEXP)
                                                        ' Regex.IsMatch succeeds on a match anywhere in the
                                                        ' text unless the pattern is anchored with ^ and $.
                                                        ' For example, "[0-9]" matches "AB1".
                                                        r = New Regex(pv_strfuncstring)
                                                        Select Case .OPERATOR
                                                            ' With "IN", the value must match. With "NI", it
                                                            ' must not match. Any other operator on an "F" rule
                                                            ' is ignored.
                                                            Case "IN" 'Error when the value does not match the pattern
                                                                If Not r.IsMatch(pv_strTemp) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            Case "NI" 'Error when the value matches the pattern
                                                                If r.IsMatch(pv_strTemp) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                        End Select
                                                    End If
                                                ElseIf .VALTYPE = "V" Then
                                                    pv_strTemp = GetControlValueByName(.FLDNAME, "V")
                                                    If pv_strTemp.Length > 0 Then
                                                        Select Case .OPERATOR
                                                            Case "<>"
                                                                pv_strfuncstring = BuildAMTEXP(.VALEXP)
                                                                ' Fails when the field text equals the evaluated
                                                                ' expression. Only "<>", "FX" and "FV" are handled
                                                                ' for character fields.
                                                                If Not pv_strTemp <> pv_evaluator.Eval(pv_strfuncstring) Then
                                                                    If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                        SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
                                                                        VerifyRules = False
                                                                        Exit Function
                                                                    End If
                                                                End If
                                                            ' "FX" never fails validation. It overwrites the
                                                            ' field with the database function result, and any
                                                            ' later rule reads the updated value, so rule order
                                                            ' matters here.
                                                            Case "FX"
                                                                pv_strfuncstring = .VALEXP
                                                                pv_str3 = String.Empty
                                                                pv_str3 = BuildFUNCPARA(.VALEXP2, ctrlMaster)
                                                                If pv_str3 = String.Empty Then
                                                                ElseIf TypeOf ctrlField Is ComboBoxEx Then
                                                                    CType(ctrlField, ComboBoxEx).SelectedValue = GetDBFunction(pv_strfuncstring, pv_str3).ToString
                                                                Else
                                                                    ctrlField.Text = GetDBFunction(pv_strfuncstring, pv_str3).ToString
                                                                    ' IDXFLD indexes mv_arrObjFields, not the rule
                                                                    ' array. A numeric field's control must be a TextBox
                                                                    ' here, or CType throws and the Catch block returns
                                                                    ' False.
                                                                    If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                                                        FormatNumericTextbox(CType(ctrlField, TextBox))
                                                                    End If
                                                                End If
                                                            Case "FV"
                                                                pv_strfuncstring = .VALEXP
                                                                pv_str3 = String.Empty
                                                                pv_str3 = BuildFUNCPARA(.VALEXP2, ctrlMaster)
                                                                pv_strstatus = "False"
                                                                If pv_str3 = String.Empty Then
                                                                Else
                                                                    pv_strstatus = GetDBFunction(pv_strfuncstring, pv_str3).ToString
                                                                    If pv_strstatus.ToUpper <> "TRUE" Then
                                                                        If Not ShowValMsg(mv_arrObjFldVals(pv_intLoop1), UserLanguage) Then
                                                                            SetControlFocusByName(mv_arrObjFldVals(pv_intLoop1).FLDNAME)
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
                    Next pv_intLoop1
                End If
            End If
            ' Reached only when no check stopped early, or when every ShowValMsg call returned
            ' True.
            VerifyRules = True

        Catch ex As Exception
            ' Once logged and shown, the exception is not rethrown. The caller sees only a False
            ' result.
            LogError.Write("Error source: " & pv_strMethod & ControlChars.NewLine & "Error code: System error!" & ControlChars.NewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, vb.MsgBoxStyle.Critical + vb.MsgBoxStyle.OkOnly, "FlexCustodian")
        End Try

    End Function
End Class
