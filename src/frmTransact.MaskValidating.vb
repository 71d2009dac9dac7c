Imports CommonLibrary

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs when a data control loses focus. It checks the control's value against the field
    ''' settings that LoadScreen placed in mv_arrObjFields. The control's Tag is used as the index
    ''' into that array. The checks are the mandatory rule, the data type, the custody code format,
    ''' a lookup through either a search code or a lookup list, and an inventory fill. The field
    ''' rules run last, through ExecFldval. Setting e.Cancel keeps the focus on the control, and
    ''' each failing check does so after showing a message.
    ''' </summary>
    Public Overridable Sub mskData_Validating(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' The parsed server replies below all go into this one document, one after another, and
        ' the delivery object is shared by every request; the Finally block releases both.
        Dim xmlDoc As New Xml.XmlDocument
        Dim BDSDelivery As New BDSDeliveryManagement
        Try
            Dim strFieldName As String
            Dim intFieldCtlIndex As Integer
            Dim strCODE As String
            Dim BoolLookUp As Boolean
            Dim intI As Integer
            Dim strTemp As String

            Dim strBuf As String
            Dim strFields, strSearchSQL As String

            Dim strKeyField, strSeccode As String
            Dim strValueField1, strValue As String
            Dim strDataType, strDesc As String
            Dim strKeyName As String
            Dim strColumnName As String
            Dim k As Integer
            Dim xmlNodeList As Xml.XmlNodeList
            Dim strDisplay As String

            Dim ctlLabel As Control
            Dim lngResult As Integer
            Dim iArrayIndex As Integer
            Dim strMessage As String
            Dim strLookUpList As String

            ' The form is closing at the user's request (Cancel or Escape): no check runs on the way out.
            If CancelClick Then Exit Sub
            If Me.ActiveControl Is btnCANCEL Then
                ' CancelClick is form state; once it is True, this and every later Validating call
                ' leaves at the check above without validating anything.
                CancelClick = True
                ' The close waits until the click that moved the focus here is handled.
                BeginInvoke(New MethodInvoker(AddressOf OnClose))
                Exit Sub
            End If
            ' BoolLookUp becomes True only when the lookup-list path finds a row whose VALUE
            ' equals the entered value; the search-code path does not use it.
            BoolLookUp = False

            If InStr(CType(sender, Control).Name, PREFIXED_MSKDATA) > 0 Then
                intFieldCtlIndex = CInt(CType(sender, Control).Tag)
                If Not mv_arrObjFields(intFieldCtlIndex) Is Nothing Then
                    ' Text ("T") and masked ("M") controls give their Text; every other control
                    ' type is cast to ComboBoxEx and gives SelectedValue, so for lists the stored
                    ' value is checked, not the text the user sees.
                    If mv_arrObjFields(intFieldCtlIndex).ControlType = "T" Or mv_arrObjFields(intFieldCtlIndex).ControlType = "M" Then
                        strTemp = CType(sender, Control).Text
                    Else
                        strTemp = CStr(CType(sender, ComboBoxEx).SelectedValue)
                    End If
                    ' The field name is what follows the prefix in the control name, so a control
                    ' named with the prefix plus "03" gives "03".
                    strFieldName = Mid(CType(sender, Control).Name, Len(PREFIXED_MSKDATA) + 1)
                    ' An empty mandatory field is refused only when it is enabled and the focus is
                    ' moving to another data control; moving to a button or any other control lets
                    ' it pass here.
                    If mv_arrObjFields(intFieldCtlIndex).Mandatory And mv_arrObjFields(intFieldCtlIndex).Enabled And Len(strTemp) = 0 And InStr(Me.ActiveControl.Name, PREFIXED_MSKDATA) > 0 Then
                        MessageBox.Show(mv_ResourceManager.GetString("ERR_NULL_VALUE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        e.Cancel = True
                        Exit Sub
                    End If

                    ' Type checks run only on non-empty values, so an empty optional field skips
                    ' them.
                    If Len(strTemp) > 0 Then
                        strDataType = Trim(mv_arrObjFields(intFieldCtlIndex).DataType)
                        Select Case strDataType
                            Case "N"
                                If Not IsNumeric(strTemp) Then
                                    MessageBox.Show(mv_ResourceManager.GetString("ERR_NUMERIC_VALUE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    e.Cancel = True
                                    Exit Sub
                                End If
                                ' The numeric test and the 30-character limit both use strTemp,
                                ' which was read before FormatNumericTextbox reformats the
                                ' control; "12345" passes both with 5 characters.
                                FormatNumericTextbox(CType(sender, TextBox))
                                If Len(strTemp) > 30 Then
                                    MessageBox.Show(mv_ResourceManager.GetString("ERR_OVER_DBL_VALUE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    e.Cancel = True
                                    Exit Sub
                                End If
                            Case "D"
                                If Not IsDateValue(strTemp) Then
                                    MessageBox.Show(mv_ResourceManager.GetString("ERR_DATE_VALUE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                    e.Cancel = True
                                    Exit Sub
                                End If
                        End Select
                    End If
                    ' A CUSTODYCD value longer than four characters is split into its first four
                    ' characters and the rest, and the rest is left-padded with zeros to six
                    ' digits. For example "ABCD12" becomes "ABCD" + "0000" + "12" = "ABCD000012".
                    ' A value of four characters or fewer is refused as empty.
                    strColumnName = mv_arrObjFields(intFieldCtlIndex).ColumnName
                    If (String.Compare(strColumnName, "CUSTODYCD") = 0) Then

                        Dim strCustoycd As String = strTemp.Replace(".", String.Empty).ToUpper()
                        Dim txt As New TextBox
                        txt = CType(sender, TextBox)

                        If Trim(txt.Text).Length > "022C".Length Then
                            Dim sCustodycd, sAddNo, sTemp As String
                            sTemp = Trim(txt.Text)
                            sCustodycd = Mid(sTemp, 1, "022C".Length)
                            sAddNo = Mid(sTemp, 5)
                            ' Math.Max stops the padding from going negative: with seven or more
                            ' trailing characters nothing is added and the length test below
                            ' fails.
                            sTemp = sCustodycd & Mid("000000", 1, Math.Max(6 - sAddNo.Length, 0)) & sAddNo

                            strTemp = sTemp
                            CType(sender, Control).Text = sTemp.ToUpper()
                        Else
                            MessageBox.Show(mv_ResourceManager.GetString("ERR_NULL_VALUE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            e.Cancel = True
                            Exit Sub
                        End If


                        ' After padding the code must be exactly 10 characters, which means the
                        ' part after the first four must be at most six characters long.
                        If CType(sender, Control).Text.Length <> 10 Then
                            MessageBox.Show(mv_ResourceManager.GetString("ERR_CUSTODYCD_INVALID_LENGTH"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            e.Cancel = True
                            Exit Sub
                        End If

                        ' Codes starting with "001" must have C, P, F, E or M as the fourth
                        ' character; codes with any other prefix accept any fourth character.
                        If CType(sender, Control).Text.Substring(0, 3) = "001" Then
                            If CType(sender, Control).Text.Substring(3, 1) = "C" Or CType(sender, Control).Text.Substring(3, 1) = "P" Or CType(sender, Control).Text.Substring(3, 1) = "F" Or CType(sender, Control).Text.Substring(3, 1) = "E" Or CType(sender, Control).Text.Substring(3, 1) = "M" Then
                                strTemp = CType(sender, Control).Text.ToUpper()
                                CType(sender, Control).Text = strTemp
                            Else
                                MessageBox.Show(mv_ResourceManager.GetString("ERR_CUSTODYCD_INVALID_PCFLAG_PC"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                e.Cancel = True
                                Exit Sub
                            End If
                        Else
                            strTemp = CType(sender, Control).Text
                            CType(sender, Control).Text = strTemp

                        End If

                    End If
                    ' A field with a SearchCode is resolved through the SEARCH tables, and only
                    ' fields without one fall through to the LookUp = "Y" list check.
                    If Len(mv_arrObjFields(intFieldCtlIndex).SearchCode) > 0 Then
                        ' The lookup is skipped only for an optional field whose control, found
                        ' through ControlIndex, is blank; a mandatory field is always looked up.
                        If Not (Not mv_arrObjFields(intFieldCtlIndex).Mandatory And Me.pnTransDetail.Controls(Me.mv_arrObjFields(intFieldCtlIndex).ControlIndex).Text.Trim.Length = 0) Then
                            strSeccode = mv_arrObjFields(intFieldCtlIndex).SearchCode
                            If Len(strTemp) > 0 Then
                                ' Dots are removed and the text uppercased because the query below
                                ' also strips dots from the key column, so "ab.c1" is compared as
                                ' "ABC1".
                                strCODE = Replace(strTemp, ".", "").ToUpper
                            Else
                                strCODE = strTemp.ToUpper
                            End If
                            ' This first query returns the key column name and the base search SQL
                            ' for the search code; if several rows come back, the last row's
                            ' values are kept.
                            strBuf = "SELECT SEARCHFLD.FIELDCODE KEYNAME,SEARCH.SEARCHCMDSQL FROM SEARCHFLD,SEARCH " & vbCrLf & _
                                     " WHERE SEARCH.SEARCHCODE = SEARCHFLD.SEARCHCODE " & vbCrLf & _
                                     " AND SEARCHFLD.KEY ='Y' AND SEARCHFLD.SEARCHCODE ='" & Replace(strSeccode, "'", "''") & "'"
                            strMessage = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", strBuf, "", "", "", "", "", "", "", "T", "", "", "VN")
                            BDSDelivery.Message(strMessage)
                            xmlDoc.LoadXml(strMessage)
                            xmlNodeList = xmlDoc.SelectNodes("/ObjectMessage/ObjData")
                            If xmlNodeList.Count > 0 Then
                                For iArrayIndex = 0 To xmlNodeList.Count - 1
                                    For k = 0 To (xmlNodeList.Item(iArrayIndex).ChildNodes.Count - 1)
                                        With xmlNodeList.Item(iArrayIndex).ChildNodes.Item(k)
                                            strFields = CType(.Attributes.GetNamedItem("fldname"), Xml.XmlAttribute).Value
                                            strValue = Trim(.InnerText)
                                            Select Case strFields
                                                Case "KEYNAME"
                                                    strKeyName = Trim(strValue)
                                                Case "SEARCHCMDSQL"
                                                    strSearchSQL = Trim(strValue)
                                            End Select
                                        End With
                                    Next k
                                Next iArrayIndex
                                ' The base search SQL becomes a subquery filtered on its key
                                ' column with dots removed; the tokens are then replaced, and the
                                ' account, customer and key-value tokens become empty text.
                                strBuf = "SELECT *  FROM  (" & strSearchSQL & ") WHERE REPLACE(" & strKeyName & ",'.','')='" & Replace(strCODE, "'", "''") & "'"
                                strBuf = strBuf.Replace("<$BRID>", Me.BranchId)
                                strBuf = strBuf.Replace("<$HO_BRID>", "0001")

                                strBuf = strBuf.Replace("<$BUSDATE>", Me.BusDate)
                                strBuf = strBuf.Replace("<$TELLERID>", Me.TellerId)
                                strBuf = strBuf.Replace("<$TLTXCD>", Replace(Me.mskTransCode.Text.Trim(), "'", "''"))
                                strBuf = strBuf.Replace("<$AFACCTNO>", "")
                                strBuf = strBuf.Replace("<$CUSTID>", "")

                                strBuf = strBuf.Replace("<@KEYVALUE>", "")

                                strMessage = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "N", "O", "CF.CFMAST", "INQUIRY", strBuf, "", "", "", "", "", "", "", "T", "", "", "VN")
                                BDSDelivery.Message(strMessage)
                                ' The full matching row set is handed to FillLookupData together
                                ' with the key column name; whether any row came back is not
                                ' checked before this call.
                                FillLookupData(strFieldName, strTemp, strMessage, strKeyName)
                                ' SEARCHFLD is joined twice: one copy, SEFLD, supplies the columns
                                ' flagged REFVALUE = 'Y' and the other supplies the key column;
                                ' strValueField1 ends up as the last FIELDCODE returned.
                                strBuf = "SELECT SEARCHCMDSQL,SE.SEARCHCODE,SEFLD.FIELDCODE, SEARCHFLD.FIELDCODE KEYNAME" & _
                                " FROM SEARCH SE,SEARCHFLD SEFLD,SEARCHFLD WHERE SE.SEARCHCODE=SEFLD.SEARCHCODE" & vbCrLf & _
                                         "AND SE.SEARCHCODE=SEARCHFLD.SEARCHCODE AND SE.SEARCHCODE='" & Replace(strSeccode, "'", "''") & "' AND SEFLD.REFVALUE='Y' AND SEARCHFLD.KEY='Y'"
                                strBuf = strBuf.Replace("<$BRID>", Me.BranchId)
                                strBuf = strBuf.Replace("<$HO_BRID>", "0001")

                                strBuf = strBuf.Replace("<$BUSDATE>", Me.BusDate)
                                strBuf = strBuf.Replace("<$TLTXCD>", Replace(Me.mskTransCode.Text.Trim(), "'", "''"))
                                strBuf = strBuf.Replace("<$AFACCTNO>", "")
                                strBuf = strBuf.Replace("<$CUSTID>", "")
                                strBuf = strBuf.Replace("<@KEYVALUE>", "")
                                strMessage = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", strBuf, "", "", "", "", "", "", "", "T", "", "", "VN")
                                BDSDelivery.Message(strMessage)
                                xmlDoc.LoadXml(strMessage)
                                xmlNodeList = xmlDoc.SelectNodes("/ObjectMessage/ObjData")
                                If xmlNodeList.Count > 0 Then
                                    For intI = 0 To xmlNodeList.Count - 1
                                        For l = 0 To (xmlNodeList.Item(intI).ChildNodes.Count - 1)
                                            With xmlNodeList.Item(intI).ChildNodes.Item(l)
                                                strFields = CType(.Attributes.GetNamedItem("fldname"), Xml.XmlAttribute).Value
                                                strValue = Trim(.InnerText)
                                                Select Case strFields
                                                    Case "FIELDCODE"
                                                        strValueField1 = Trim(strValue)
                                                End Select
                                            End With
                                        Next l
                                    Next intI
                                    ' Only the reference column is selected from the same filtered
                                    ' search, and its value becomes the description. For example,
                                    ' if FIELDCODE is NAME, the query selects NAME for the
                                    ' matching key.
                                    strBuf = "SELECT " & strValueField1 & " FROM  (" & strSearchSQL & ") WHERE REPLACE(" & strKeyName & ",'.','')='" & Replace(strCODE, "'", "''") & "'"
                                    strBuf = strBuf.Replace("<$BRID>", Me.BranchId)
                                    strBuf = strBuf.Replace("<$HO_BRID>", "0001")

                                    strBuf = strBuf.Replace("<$BUSDATE>", Me.BusDate)
                                    strBuf = strBuf.Replace("<$TELLERID>", Me.TellerId)
                                    strBuf = strBuf.Replace("<$TLTXCD>", Replace(Me.mskTransCode.Text.Trim(), "'", "''"))
                                    strBuf = strBuf.Replace("<$AFACCTNO>", "")
                                    strBuf = strBuf.Replace("<$CUSTID>", "")
                                    strBuf = strBuf.Replace("<@KEYVALUE>", "")
                                    strMessage = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "N", "O", "CA.CAMAST", "INQUIRY", strBuf, "", "", "", "", "", "", "", "T", "", "", "VN")
                                    BDSDelivery.Message(strMessage)
                                    xmlDoc.LoadXml(strMessage)
                                    xmlNodeList = xmlDoc.SelectNodes("/ObjectMessage/ObjData")
                                    ' When no row matches, a mandatory field is refused with
                                    ' ERR_DATA_NOTFOUND and an optional field passes with its
                                    ' label unchanged; a matching row with an empty value also
                                    ' leaves the label unchanged.
                                    If xmlNodeList.Count > 0 Then
                                        For intI = 0 To xmlNodeList.Count - 1
                                            For l = 0 To (xmlNodeList.Item(intI).ChildNodes.Count - 1)
                                                With xmlNodeList.Item(intI).ChildNodes.Item(l)
                                                    strFields = CType(.Attributes.GetNamedItem("fldname"), Xml.XmlAttribute).Value
                                                    strValue = Trim(.InnerText)
                                                    Select Case strFields
                                                        Case strValueField1
                                                            strDesc = strValue
                                                    End Select
                                                End With
                                            Next l
                                        Next intI
                                        If Len(strDesc) > 0 Then
                                            ' The label is moved to the same Top as the control so
                                            ' the description shows on its row; the text is also
                                            ' kept in mv_strCustName.
                                            ctlLabel = Me.pnTransDetail.Controls(mv_arrObjFields(intFieldCtlIndex).LabelIndex)
                                            ctlLabel.Top = sender.Top
                                            ctlLabel.Text = strDesc
                                            ctlLabel.Visible = True
                                            mv_strCustName = strDesc
                                        End If
                                    Else
                                        If mv_arrObjFields(intFieldCtlIndex).Mandatory Then
                                            MessageBox.Show(mv_ResourceManager.GetString("ERR_DATA_NOTFOUND"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                            e.Cancel = True
                                            Exit Sub
                                        End If
                                    End If
                                End If
                            End If

                        End If
                    ElseIf mv_arrObjFields(intFieldCtlIndex).LookUp = "Y" Then
                        If Not (Not mv_arrObjFields(intFieldCtlIndex).Mandatory And Me.pnTransDetail.Controls(Me.mv_arrObjFields(intFieldCtlIndex).ControlIndex).Text.Trim.Length = 0) Then
                            ' LookupList already had the branch, teller and business-date tokens
                            ' replaced at load; the tokens replaced here cover the other names,
                            ' and the result is sent as the lookup query, whose rows are read for
                            ' VALUE and DISPLAY columns.
                            strLookUpList = mv_arrObjFields(intFieldCtlIndex).LookupList
                            strLookUpList = strLookUpList.Replace("<$BRID>", Me.BranchId)
                            strLookUpList = strLookUpList.Replace("<$HO_BRID>", "0001")

                            strLookUpList = strLookUpList.Replace("<$BUSDATE>", Me.BusDate)
                            strLookUpList = strLookUpList.Replace("<$TELLERID>", Me.TellerId)
                            strLookUpList = strLookUpList.Replace("<$TLTXCD>", Replace(Me.mskTransCode.Text.Trim(), "'", "''"))
                            strLookUpList = strLookUpList.Replace("<$AFACCTNO>", "")
                            strLookUpList = strLookUpList.Replace("<$CUSTID>", "")
                            strLookUpList = strLookUpList.Replace("<@KEYVALUE>", "")
                            strMessage = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", strLookUpList, "", "", "", "", "", "", "", "T", "", "", "VN")
                            BDSDelivery.Message(strMessage)
                            ' strBuf keeps this reply so it can be passed to FillLookupData after
                            ' the document has been parsed.
                            strBuf = strMessage
                            xmlDoc.LoadXml(strMessage)
                            xmlNodeList = xmlDoc.SelectNodes("/ObjectMessage/ObjData")
                            For intI = 0 To xmlNodeList.Count - 1
                                For l = 0 To (xmlNodeList.Item(intI).ChildNodes.Count - 1)
                                    With xmlNodeList.Item(intI).ChildNodes.Item(l)
                                        If CType(.Attributes.GetNamedItem("fldname"), Xml.XmlAttribute).Value = "VALUE" Then
                                            strValue = Trim(.InnerText)
                                            ' The match is exact and case-sensitive, comparing the
                                            ' trimmed VALUE with the untrimmed entry. Exit For
                                            ' ends only the column loop, so a later row with the
                                            ' same VALUE sets the label again.
                                            If strTemp = strValue Then
                                                For p = 0 To (xmlNodeList.Item(intI).ChildNodes.Count - 1)
                                                    With xmlNodeList.Item(intI).ChildNodes.Item(p)
                                                        Select Case CType(.Attributes.GetNamedItem("fldname"), Xml.XmlAttribute).Value
                                                            Case "DISPLAY"
                                                                strDisplay = Trim(.InnerText)
                                                        End Select
                                                    End With
                                                Next p
                                                ctlLabel = Me.pnTransDetail.Controls(mv_arrObjFields(intFieldCtlIndex).LabelIndex)
                                                ctlLabel.Top = sender.Top
                                                ctlLabel.Text = strDisplay
                                                ctlLabel.Visible = True
                                                BoolLookUp = True
                                                Exit For
                                            End If
                                        End If
                                    End With
                                Next l
                            Next intI
                            ' A value missing from the list is refused, so for a lookup field only
                            ' listed values can leave the control.
                            If BoolLookUp Then
                                FillLookupData(strFieldName, strTemp, strBuf, "VALUE")
                            Else
                                MessageBox.Show(mv_ResourceManager.GetString("ERR_LOOKUP_VALUE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                                e.Cancel = True
                                Exit Sub
                            End If
                        End If
                    End If
                End If

                'Tim xem truong field nay co can load GTCB
                If Len(mv_arrObjFields(intFieldCtlIndex).InvName) > 0 Then
                    ' When the field names an inventory, the data control named by FldDesc is
                    ' looked for among the FlexMaskEditBox controls; GetInventory runs only if
                    ' that control is still empty, and only the first match is used.
                    strFields = mv_arrObjFields(intFieldCtlIndex).FldSource
                    strKeyField = mv_arrObjFields(intFieldCtlIndex).FldDesc
                    For Each ctl As Control In pnTransDetail.Controls
                        If TypeOf (ctl) Is FlexMaskEditBox Then
                            With CType(ctl, FlexMaskEditBox)
                                strFieldName = Mid(.Name, Len(PREFIXED_MSKDATA) + 1)
                                If Trim(strKeyField) = Trim(strFieldName) AndAlso Len(.Text) = 0 Then
                                    GetInventory(strFields, strKeyField, mv_arrObjFields(intFieldCtlIndex).InvName, mv_arrObjFields(intFieldCtlIndex).InvFormat)
                                    Exit For
                                End If
                            End With
                        End If
                    Next ctl
                End If
            End If



            ' The field rules run after all the checks above, for every control that reaches this
            ' point, each time with a new document.
            Dim xmlDocExecfld As New Xml.XmlDocument
            'Loc du lieu truoc khi nhap
            '-lay danh sach fld can loc du lieu
            lngResult = 0
            iArrayIndex = 0
            iArrayIndex = intFieldCtlIndex
            ' On -1 the rule at mv_arrObjFldVals(iArrayIndex) supplies the message. iArrayIndex
            ' starts as the field index, and whatever ExecFldval leaves in it decides which rule
            ' is shown.
            lngResult = ExecFldval(xmlDocExecfld, iArrayIndex)
            If lngResult = -1 Then
                ' If ShowValMsg returns False, the control gets the focus back and the change is
                ' cancelled; if it returns True, the focus is allowed to leave.
                If Not ShowValMsg(mv_arrObjFldVals(iArrayIndex), UserLanguage) Then
                    CType(sender, Control).Focus()
                    e.Cancel = True
                End If
                Exit Sub
            End If

        Catch ex As Exception
            ' Any exception is logged with its stack trace and shown, but e.Cancel is not set
            ' here, so the focus can leave a control whose checks did not finish.
            LogError.Write(ex.Message + vbCrLf + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
            Exit Sub
        Finally
            'Release resource
            xmlDoc = Nothing
            ' The Finally block runs on every exit, including each early Exit Sub after a refused
            ' value.
            BDSDelivery = Nothing
        End Try
    End Sub
End Class
