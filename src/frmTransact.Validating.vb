Option Explicit On 

Imports System.Xml
Imports CommonLibrary
Imports System.Resources

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

#Region "Field validation"
    ''' <summary>
    ''' Validates a transaction data field when it loses focus. In order, it checks that a mandatory
    ''' field has a value, refreshes lookup data, and resolves a search-code value to a reference
    ''' value that is shown in the field's label. It then runs the field-value rules through
    ''' ExecFldval. Setting e.Cancel keeps focus on the field.
    ''' </summary>
    Public Overridable Sub v_cboData_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' When CancelClick is set, the handler returns before any check, so e.Cancel stays False
        ' and focus is free to leave.
        If CancelClick Then Exit Sub
        Dim strFldname As String
        Dim iIndex As Integer
        Dim xmlDocSearch As New Xml.XmlDocument
        Dim xmlNLObj As XmlNodeList = Nothing


        Dim strKeyField As String
        Dim strKeyValue As String
        Dim strQuerySearchFldList As String
        Dim objBDS As New BDSDeliveryManagement
        Dim strOutMapRecSrcFldList As String
        Dim strInSearchFldValueList As String
        Dim strOutMapRecSrcValueList As String
        Dim strOutMapRecSrcValue As String
        Dim strMessage As String
        Dim xmlDocFldval As New XmlDocument
        Dim iCount As Integer
        Dim iChild As Integer
        Dim xmlLookup As XmlNode
        Dim strVal As String
        Dim strValue As String
        Dim strAttrName As String

        Try
            ' Only controls whose names contain PREFIXED_MSKDATA are field controls. Their Tag
            ' holds the index into mv_arrObjFields, and the same index is later used for
            ' mv_arrObjFldVals.
            If InStr(CType(sender, Control).Name, PREFIXED_MSKDATA) > 0 Then
                iIndex = CType(CType(sender, Control).Tag, Integer)
                If Not (mv_arrObjFields(iIndex) Is Nothing) Then
                    'if ComboBox, then set object property
                    If mv_arrObjFields(iIndex).ControlType = "C" Then
                        ' For a combo box (ControlType "C") the stored code is SelectedValue, not
                        ' the displayed Text. CStr turns a missing selection into an empty string,
                        ' which the mandatory check below then rejects.
                        strValue = CStr(CType(sender, ComboBoxEx).SelectedValue)
                    Else
                        strValue = CType(sender, Control).Text
                    End If


                    'Kick-off Mandatory handling
                    'Check Mandatory

                    strFldname = Mid(CType(sender, Control).Name, Len(PREFIXED_MSKDATA) + 1)
                    ' The empty-value check runs only while the active control is itself a field
                    ' control, so moving focus to any other kind of control skips it. The
                    ' "{FIELDNAME}" token in the resource text is replaced by the field caption.
                    If mv_arrObjFields(iIndex).Mandatory And Len(strValue) = 0 And (InStr(Me.ActiveControl.Name, PREFIXED_MSKDATA) > 0) Then

                        MessageBox.Show(mv_ResourceManager.GetString("ERR_NULL_COMBO").Replace("{FIELDNAME}", mv_arrObjFields(iIndex).Caption), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        e.Cancel = True
                        Exit Sub
                    End If
                    ' For lookup fields, LookupList is sent as the query text of an SA.LOOKUP
                    ' inquiry. The same string variable is then handed to FillLookupData as the
                    ' reply, keyed by "VALUE".
                    If mv_arrObjFields(iIndex).LookUp = "Y" Then
                        strQuerySearchFldList = mv_arrObjFields(iIndex).LookupList
                        strMessage = modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", strQuerySearchFldList, "", "", "", "", "", "", "", "T", "", "", "VN")
                        objBDS.Message(strMessage)
                        Me.FillLookupData(strFldname, strValue, strMessage, "VALUE")
                    End If


                    ' Reference resolution is driven by the field's SearchCode. It is skipped only
                    ' when the field is optional and the control at ControlIndex is blank.
                    If Len(mv_arrObjFields(iIndex).SearchCode) > 0 Then
                        Dim v_ctl As Control = pnTransDetail.Controls(mv_arrObjFields(iIndex).ControlIndex)
                        ' The condition is the negation of "optional and blank". A mandatory field
                        ' is always resolved, and an optional field is resolved once it has text.
                        If Not ((mv_arrObjFields(iIndex).Mandatory = False) And (v_ctl.Text.Trim.Length = 0)) Then
                            ' Single quotes are doubled because both values are pasted into SQL
                            ' literals. Dots are also removed from the key value so it can be
                            ' compared with the dot-free key column built below. For example,
                            ' "12.345" becomes "12345" and "O'N" becomes "O''N".
                            Dim strCode As String = Replace(mv_arrObjFields(iIndex).SearchCode, "'", "''")
                            strKeyValue = Replace(Replace(strValue, ".", ""), "'", "''")

                            ' The first metadata query returns the key column name (KEYNAME) and
                            ' the search's SQL text (SEARCHCMDSQL) for this search code.
                            strQuerySearchFldList = "SELECT SEARCHFLD.FIELDCODE KEYNAME,SEARCH.SEARCHCMDSQL FROM SEARCHFLD,SEARCH " + vbCrLf +
                                                     " WHERE SEARCH.SEARCHCODE = SEARCHFLD.SEARCHCODE " + vbCrLf +
                                                     " AND SEARCHFLD.KEY ='Y' AND SEARCHFLD.SEARCHCODE ='" & strCode & "'"


                            strInSearchFldValueList = modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", strQuerySearchFldList, "", "", "", "", "", "", "", "T", "", "", "VN")

                            ' After Message returns, the same variable is parsed as the XML reply.
                            objBDS.Message(strInSearchFldValueList)

                            xmlDocSearch.LoadXml(strInSearchFldValueList)

                            ' Each ObjData node is one row, and each child node is a column
                            ' identified by its fldname attribute. If several rows come back, the
                            ' values from the last row overwrite the earlier ones.
                            xmlNLObj = xmlDocSearch.SelectNodes("/ObjectMessage/ObjData")
                            If xmlNLObj.Count > 0 Then
                                For iCount = 0 To xmlNLObj.Count - 1
                                    For iChild = 0 To xmlNLObj.Item(iCount).ChildNodes.Count - 1
                                        xmlLookup = xmlNLObj.Item(iCount).ChildNodes.Item(iChild)
                                        strAttrName = xmlLookup.Attributes.GetNamedItem("fldname").Value
                                        strVal = Trim(xmlLookup.InnerText)
                                        Select Case strAttrName
                                            Case "KEYNAME"
                                                strKeyField = Trim(strVal)
                                            Case "SEARCHCMDSQL"
                                                strOutMapRecSrcFldList = Trim(strVal)
                                        End Select
                                        xmlLookup = Nothing
                                    Next
                                Next
                                ' The search SQL is wrapped as a subquery and filtered on the key
                                ' column with its dots removed. A stored key "12.345" therefore
                                ' matches a typed "12345" or "12.345".
                                strQuerySearchFldList = "SELECT *  FROM  (" & strOutMapRecSrcFldList & ") WHERE REPLACE(" & strKeyField & ",'.','')='" & strKeyValue & "'"
                                ' The placeholders in the stored search SQL are filled from the
                                ' form's branch, business date and teller. Account, customer and
                                ' key-value placeholders become empty, and the head-office branch
                                ' is a fixed literal.
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$BRID>", Me.BranchId)
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$HO_BRID>", "0001")
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$BUSDATE>", BusDate)
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$TELLERID>", TellerId)
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$AFACCTNO>", "")
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$CUSTID>", "")
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<@KEYVALUE>", "")

                                ' The filtered search is sent as a CF.CFMAST inquiry. Its reply
                                ' goes to FillLookupData, keyed by the key column name.
                                strInSearchFldValueList = modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "CF.CFMAST", "INQUIRY", strQuerySearchFldList, "", "", "", "", "", "", "", "T", "", "", "VN")

                                objBDS.Message(strInSearchFldValueList)
                                FillLookupData(strFldname, strValue, strInSearchFldValueList, strKeyField)

                                ' The second metadata query finds the FIELDCODE of the search
                                ' field marked REFVALUE='Y'. That field supplies the text shown
                                ' next to the input.
                                strQuerySearchFldList = "SELECT SEARCHCMDSQL,SE.SEARCHCODE,SEFLD.FIELDCODE, SEARCHFLD.FIELDCODE KEYNAME FROM SEARCH SE,SEARCHFLD SEFLD,SEARCHFLD WHERE SE.SEARCHCODE=SEFLD.SEARCHCODE" & vbCrLf &
                                "AND SE.SEARCHCODE=SEARCHFLD.SEARCHCODE AND SE.SEARCHCODE='" & strCode & "' AND SEFLD.REFVALUE='Y' AND SEARCHFLD.KEY='Y'"

                                ' This set of replacements has no <$TELLERID> entry, so that token
                                ' is not replaced in this query.
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$BRID>", Me.BranchId)
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$HO_BRID>", "0001")
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$BUSDATE>", BusDate)
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$BUSDATE>", BusDate)
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$AFACCTNO>", "")
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<$CUSTID>", "")
                                strQuerySearchFldList = strQuerySearchFldList.Replace("<@KEYVALUE>", "")

                                strInSearchFldValueList = modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", strQuerySearchFldList, "", "", "", "", "", "", "", "T", "", "", "VN")

                                objBDS.Message(strInSearchFldValueList)

                                xmlDocSearch.LoadXml(strInSearchFldValueList)

                                xmlNLObj = xmlDocSearch.SelectNodes("/ObjectMessage/ObjData")

                                ' If this query returns no rows, no reference text is looked up
                                ' and the label is left as it was.
                                If xmlNLObj.Count > 0 Then

                                    For iCount = 0 To xmlNLObj.Count - 1

                                        For iChild = 0 To xmlNLObj.Item(iCount).ChildNodes.Count - 1

                                            xmlLookup = xmlNLObj.Item(iCount).ChildNodes.Item(iChild)

                                            strAttrName = xmlLookup.Attributes.GetNamedItem("fldname").Value

                                            strVal = Trim(xmlLookup.InnerText)

                                            ' Only the FIELDCODE column is read. With several
                                            ' rows, the last one decides which column is
                                            ' displayed.
                                            Select Case strAttrName
                                                Case "FIELDCODE"
                                                    strOutMapRecSrcValueList = Trim(strVal)
                                            End Select
                                            xmlLookup = Nothing
                                        Next
                                    Next


                                    ' This query selects just the reference column from the same
                                    ' filtered search, using the same dot-free key match as
                                    ' before.
                                    strQuerySearchFldList = "SELECT " & strOutMapRecSrcValueList & " FROM  (" & strOutMapRecSrcFldList & ") WHERE REPLACE(" & strKeyField & ",'.','')='" & strKeyValue & "'"

                                    strQuerySearchFldList = strQuerySearchFldList.Replace("<$BRID>", Me.BranchId)
                                    strQuerySearchFldList = strQuerySearchFldList.Replace("<$HO_BRID>", "0001")
                                    strQuerySearchFldList = strQuerySearchFldList.Replace("<$BUSDATE>", BusDate)
                                    strQuerySearchFldList = strQuerySearchFldList.Replace("<$TELLERID>", TellerId)
                                    strQuerySearchFldList = strQuerySearchFldList.Replace("<$AFACCTNO>", "")
                                    strQuerySearchFldList = strQuerySearchFldList.Replace("<$CUSTID>", "")
                                    strQuerySearchFldList = strQuerySearchFldList.Replace("<@KEYVALUE>", "")

                                    ' The reference-value query is sent as a CA.CAMAST inquiry and
                                    ' its reply is parsed below.
                                    strInSearchFldValueList = modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "CA.CAMAST", "INQUIRY", strQuerySearchFldList, "", "", "", "", "", "", "", "T", "", "", "VN")

                                    objBDS.Message(strInSearchFldValueList)

                                    xmlDocSearch.LoadXml(strInSearchFldValueList)

                                    xmlNLObj = xmlDocSearch.SelectNodes("/ObjectMessage/ObjData")

                                    If xmlNLObj.Count > 0 Then

                                        For iCount = 0 To xmlNLObj.Count - 1

                                            For iChild = 0 To xmlNLObj.Item(iCount).ChildNodes.Count - 1

                                                xmlLookup = xmlNLObj.Item(iCount).ChildNodes.Item(iChild)

                                                strAttrName = xmlLookup.Attributes.GetNamedItem("fldname").Value

                                                strVal = Trim(xmlLookup.InnerText)

                                                Select Case strAttrName
                                                    ' The case value is the column name found above, so
                                                    ' only the child whose fldname equals that column is
                                                    ' captured.
                                                    Case strOutMapRecSrcValueList
                                                        strOutMapRecSrcValue = strVal
                                                End Select
                                                xmlLookup = Nothing
                                            Next
                                        Next
                                        ' A blank result leaves the label and mv_strCustName
                                        ' unchanged. That includes a value carried over from an
                                        ' earlier validation in this call, although the variable
                                        ' starts empty on each call.
                                        If Len(strOutMapRecSrcValue) > 0 Then

                                            ' The label sits at LabelIndex in pnTransDetail. It is
                                            ' moved to the sender's Top so the reference text
                                            ' lines up with the field, then made visible.
                                            Dim objCtrl As Control = pnTransDetail.Controls(mv_arrObjFields(iIndex).LabelIndex)
                                            objCtrl.Top = sender.Top
                                            objCtrl.Text = strOutMapRecSrcValue
                                            objCtrl.Visible = True
                                            ' The shown text is also kept in mv_strCustName for
                                            ' use elsewhere on the form.
                                            mv_strCustName = strOutMapRecSrcValue

                                        End If
                                    End If

                                End If

                            End If
                        End If
                    End If

                    ' If this field is the one the mv_ret fields were filled for, all of them are
                    ' cleared, because the revalidated value may no longer match the stored
                    ' customer details.
                    If mv_retREFFIELD = mv_arrObjFields(iIndex).FieldName Then
                        mv_retREFFIELD = String.Empty
                        mv_retROLETYPE = String.Empty
                        mv_retCUSTID = String.Empty
                        mv_retCUSTNAME = String.Empty
                        mv_retIDNUMBER = String.Empty
                        mv_retIDDATE = String.Empty
                        mv_retIDPLACE = String.Empty
                        mv_retADDRESS = String.Empty
                    End If

                End If
            End If

            Dim lngResult As Integer = 0

            ' ExecFldval runs the configured value rules for the field and returns -1 on failure.
            ' The fields are then checked by ShowValMsg in UserLanguage.
            lngResult = ExecFldval(xmlDocFldval, iIndex)
            If lngResult = -1 Then
                ' When ShowValMsg returns False, focus is kept and the event is cancelled. When it
                ' returns True, the handler ends and focus may leave.
                If Not ShowValMsg(mv_arrObjFldVals(iIndex), UserLanguage) Then
                    CType(sender, Control).Focus()  'validate fail then keep the focus on the field
                    e.Cancel = True
                Else
                    Exit Sub

                End If
            End If

            Exit Sub
        Catch oExp As Exception
            LogError.Write(oExp.Message & ControlChars.NewLine & oExp.StackTrace, EventLogEntryType.Error)
            MsgBox(oExp.Message, MsgBoxStyle.Critical, "FlexCustodian")
        Finally
            ' The local XML documents and the service object are released whether or not an
            ' exception occurred.
            xmlDocSearch = Nothing
            objBDS = Nothing
            xmlDocFldval = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Rejects a posting date that falls on a holiday. It queries SBCLDR for a row of calendar type
    ''' '000' flagged HOLIDAY='Y' on the entered date, which TO_DATE reads in dd/MM/yyyy form.
    ''' </summary>
    Private Sub v_ctl_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        If CancelClick Then Exit Sub

        Dim strDate As String
        Dim objwsBDSCommon As New BDSDeliveryManagement
        Dim xmlDoc As New Xml.XmlDocument
        Dim xmlNLData As XmlNodeList = Nothing
        Dim strOutXML As String
        Dim strSQL As String

        Try
            ' The control text is used as the date. Quotes are doubled before it is placed in the
            ' SQL literal.
            strDate = CStr(sender.Text)
            strSQL = "SELECT * FROM SBCLDR WHERE CLDRTYPE ='000' and SBDATE = TO_DATE('" & Replace(strDate, "'", "''") & "','dd/MM/yyyy') AND HOLIDAY ='Y' "
            strOutXML = modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.FLDVAL", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            objwsBDSCommon.Message(strOutXML)
            xmlDoc.LoadXml(strOutXML)
            xmlNLData = xmlDoc.SelectNodes("/ObjectMessage/ObjData")

            ' Any returned row means the date is a holiday. An empty result lets validation pass.
            If xmlNLData.Count >= 1 Then
                MessageBox.Show(mv_ResourceManager.GetString("ERR_POSTING_DATE_MUST_BE_WORK_DATE"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' Focus goes to the control at index 1 of pnTransDetail, not necessarily the
                ' sender, and the event is cancelled.
                pnTransDetail.Controls(1).Focus()
                e.Cancel = True
                Exit Sub
            End If
        Catch oExp As Exception
            LogError.Write(oExp.Message & ControlChars.NewLine & oExp.StackTrace, EventLogEntryType.Error)
            MsgBox(oExp.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

    ''' <summary>
    ''' After a field passes validation, its text is added to mv_strListOfTXFeeCode when its column
    ''' name contains PREFIXED_FLDNAME_FEECODE.
    ''' </summary>
    Private Sub mskData_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            If InStr(CType(sender, Control).Name, PREFIXED_MSKDATA) > 0 Then
                Dim iIndex As Integer = CType(CType(sender, Control).Tag, Integer)
                Dim strColumnNm As String = mv_arrObjFields(iIndex).ColumnName
                ' IndexOf matches PREFIXED_FLDNAME_FEECODE anywhere in the column name, not only
                ' at the start.
                Dim iPos As Integer = strColumnNm.IndexOf(PREFIXED_FLDNAME_FEECODE)
                If iPos <> -1 Then
                    Dim strFeeCd As String = CType(sender, Control).Text.Trim
                    Dim strFeeCdQuot As String
                    If strFeeCd.Length > 0 Then 'contain something
                        ' Each code is kept quoted with inner quotes doubled, and codes are joined
                        ' by commas.
                        strFeeCdQuot = "'" & Replace(strFeeCd, "'", "''") & "'"
                        ' Duplicates are detected by substring search on the quoted form, so a
                        ' code already in the list is not added again.
                        If mv_strListOfTXFeeCode.IndexOf(strFeeCdQuot) >= 0 Then
                            'do nothing
                        Else
                            If mv_strListOfTXFeeCode.Length = 0 Then
                                mv_strListOfTXFeeCode = strFeeCdQuot
                            Else
                                ' New codes are placed at the front. For example, with "'F1'"
                                ' stored, entering F2 gives "'F2','F1'", and entering F1 again
                                ' leaves the list unchanged.
                                mv_strListOfTXFeeCode = strFeeCdQuot + "," + mv_strListOfTXFeeCode
                            End If
                        End If
                    End If
                End If
            End If

        Catch oExp As Exception
            ' A failure here is logged and shown, and the fee-code list keeps its previous
            ' contents.
            LogError.Write(oExp.Message & ControlChars.NewLine & oExp.StackTrace, EventLogEntryType.Error)
            MsgBox(oExp.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
#End Region

End Class
