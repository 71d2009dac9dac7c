' Handles the transaction screen's keyboard shortcuts and buttons, driving the lookup,
' customer-info and posting dialogs and the server's approve and reject calls. Field controls in
' pnTransDetail carry their index into mv_arrObjFields in Tag. Each metadata entry points back to
' its input and label controls through ControlIndex and LabelIndex, so lookups can write the
' control and, for F9, the entry's DefaultValue. Approve and Reject first send a GetMessage
' request built by BuildXMLObjMsg through BDSDeliveryManagement and read the status attributes of
' the reply. They send the action request only when the status, the deleted flag and the override
' fields permit it. Adjust and Entries rebuild or update the screen from the same field and
' posting arrays.
Imports CommonLibrary
Imports System.Xml
Imports System.Xml.XPath
Imports Microsoft.Win32
Imports System.ServiceModel

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' F5 and F9 act on Me.ActiveControl, so the result depends on which control had focus when the
    ''' key was released. Any exception in either path is shown in a message box, and whatever was
    ''' already written into the controls stays in place.
    ''' </summary>
    Private Sub frmTransact_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        Try
            Select Case e.KeyCode
                Case Keys.Escape
                    ' Sets CancelClick before OnClose, the same pair btnCANCEL_Click uses when it
                    ' closes the form instead of resetting it.
                    Me.CancelClick = True
                    Me.OnClose()
                Case Keys.F5
                    ' F5 does nothing on the business-date box.
                    If Me.ActiveControl.Name = "mskDataBUSDATE" Then Return
                    If Me.ActiveControl.Name = "mskTransCode" Then
                        Dim l_arrCtl As Control
                        Dim l_frmLookup As New frmLookUp(Me.UserLanguage)
                        ' Only codes with at least one FLDMASTER row appear, because of the join
                        ' on trimmed TLTXCD and OBJNAME. CHAIN must be 'N' and DIRECT 'Y' after
                        ' trimming, and LIKE '%' on MODCODE passes any non-null module code.
                        l_frmLookup.SQLCMD = "SELECT DISTINCT TLTX.TLTXCD VALUE, TLTX.TXDESC DISPLAY, TLTX.EN_TXDESC EN_DISPLAY FROM TLTX, FLDMASTER " & _
                                                " WHERE TRIM(TLTX.CHAIN)='N' AND TRIM(TLTX.DIRECT)='Y' AND TRIM(TLTX.TLTXCD) = TRIM(FLDMASTER.OBJNAME) AND TRIM(FLDMASTER.MODCODE) LIKE '%' ORDER BY TLTXCD"

                        l_frmLookup.ShowDialog()
                        Dim l_iTabPos As Short
                        ' RETURNDATA holds the code, a tab, then the rest of the row. For "1100" &
                        ' tab & "Cash" the tab is at 5, so Mid(..., 1, 4) gives "1100". When the
                        ' dialog closes without a choice, InStr finds no tab and returns 0, so the
                        ' box keeps its text.
                        l_iTabPos = InStr(l_frmLookup.RETURNDATA, Chr(9))
                        If l_iTabPos > 0 Then
                            Me.ActiveControl.Text = Mid(l_frmLookup.RETURNDATA, 1, l_iTabPos - 1)
                            ' The code box's Enter runs, so the chosen code is handled as if the user
                            ' had typed and confirmed it.
                            frmTransact_KeyDown(Me, New KeyEventArgs(Keys.Enter))
                            e.Handled = True
                        End If

                        ' The dialog is disposed whether or not a code was chosen.
                        l_frmLookup.Dispose()
                        l_frmLookup = Nothing
                    ElseIf InStr(Me.ActiveControl.Name, PREFIXED_MSKDATA) > 0 Then
                        Dim l_iFLDMSK As Integer
                        l_iFLDMSK = CInt(Me.ActiveControl.Tag)
                        ' A field with a SearchCode uses the search screen, and only a field
                        ' without one tries the LookUp list. Combo-box fields (ControlType "C")
                        ' are left out of both paths, so F5 on them does nothing.
                        If Len(mv_arrObjFields(l_iFLDMSK).SearchCode) > 0 And mv_arrObjFields(l_iFLDMSK).ControlType <> "C" Then
                            Dim l_arrCtl As Control
                            Dim l_strRefValue As String
                            Dim arrITEM As Object
                            Dim objSRCtl As Control
                            Dim l_strFldName As String
                            Dim l_iLabel As Integer
                            Dim blnContractInfoOK As Boolean = True

                            ' SetLookUpDataForm is called before mv_frmSearchScreen is configured
                            ' here, and before each contract dialog under F9.
                            SetLookUpDataForm()
                            ' The search table comes from the field's SearchCode and the module
                            ' from SrModCode, while branch and teller come from this form. The
                            ' remaining flags are the same for every F5 search.
                            mv_frmSearchScreen.TableName = mv_arrObjFields(l_iFLDMSK).SearchCode
                            mv_frmSearchScreen.ModuleCode = mv_arrObjFields(l_iFLDMSK).SrModCode
                            mv_frmSearchScreen.AuthCode = "NNNNYYNNNN"
                            mv_frmSearchScreen.AuthString = "NNNNNNNNNN"
                            mv_frmSearchScreen.IsLocalSearch = "N"
                            mv_frmSearchScreen.IsLookup = "Y"
                            mv_frmSearchScreen.SearchOnInit = False
                            mv_frmSearchScreen.BranchId = Me.BranchId
                            mv_frmSearchScreen.TellerId = Me.TellerId
                            mv_frmSearchScreen.SearchByTransact = True
                            mv_frmSearchScreen.ShowDialog()
                            ' Nothing is written unless the search returned a value. The chosen
                            ' value goes into the field box and, when a reference text came back,
                            ' into the field's label.
                            If mv_frmSearchScreen.ReturnValue Is Nothing = False Then
                                Me.ActiveControl.Text = mv_frmSearchScreen.ReturnValue
                                If Len(mv_frmSearchScreen.RefValue) > 0 Then
                                    ' The label is found through LabelIndex and moved to the
                                    ' field's Top so it sits on the same row, then it is filled
                                    ' and shown.
                                    l_arrCtl = pnTransDetail.Controls(mv_arrObjFields(l_iFLDMSK).LabelIndex)
                                    l_arrCtl.Top = Me.ActiveControl.Top
                                    If mv_arrObjFields(l_iFLDMSK).ControlType = "T" Or mv_arrObjFields(l_iFLDMSK).ControlType = "M" Then
                                        l_arrCtl.Text = mv_frmSearchScreen.RefValue
                                    ElseIf mv_arrObjFields(l_iFLDMSK).ControlType = "C" Then
                                        CType(l_arrCtl, ComboBoxEx).SelectedValue = mv_frmSearchScreen.RefValue
                                    End If
                                    l_arrCtl.Visible = True
                                End If
                                ' The field name is the control name after the prefix: Mid starts
                                ' one past the prefix length, so a control named PREFIXED_MSKDATA
                                ' & "03" gives "03".
                                l_strFldName = Mid(Me.ActiveControl.Name, Len(PREFIXED_MSKDATA) + 1)
                                ' FillLookupData receives the field name, the chosen value, the
                                ' full returned data and the key column the search screen reports.
                                ' The list path below passes the fixed column name "VALUE"
                                ' instead.
                                FillLookupData(l_strFldName, mv_frmSearchScreen.ReturnValue, mv_frmSearchScreen.FULLDATA, mv_frmSearchScreen.KeyColumn)
                                mv_frmSearchScreen.Dispose()
                            End If
                        Else
                            ' List lookups search locally within the dialog. Where the list comes
                            ' from depends on the transaction code in mskTransCode.
                            If mv_arrObjFields(l_iFLDMSK).LookUp = "Y" And mv_arrObjFields(l_iFLDMSK).ControlType <> "C" Then
                                Dim l_arrCtl As Control
                                Dim l_frmLookup As New frmLookUp(Me.UserLanguage)
                                l_frmLookup.IsLocalSearch = "Y"
                                Dim i As Integer

                                ' For 0051 the list is built from the XML reply of a GetAFtypes
                                ' request rather than from SQL. The reply is read back from
                                ' l_xmlstrIn after Message, so AFtypeData gets whatever Message
                                ' leaves in that string.
                                If Trim(mskTransCode.Text) = "0051" Then

                                    Dim l_xmlstrIn As String
                                    Dim l_execmsg As BDSDeliveryManagement
                                    Dim l_Doc As XmlDocument

                                    l_xmlstrIn = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "N", "O", "CF.AFMAST", "ADHOC", "", Me.GroupCareBy, "GetAFtypes", "", "", "", "", "", "T", "", "", "VN")

                                    l_execmsg = New BDSDeliveryManagement
                                    l_execmsg.Message(l_xmlstrIn)
                                    l_Doc = New Xml.XmlDocument
                                    l_Doc.LoadXml(l_xmlstrIn)

                                    l_frmLookup.AFtypeData = l_xmlstrIn

                                ElseIf Trim(mskTransCode.Text) = "0003" _
                                Or Trim(mskTransCode.Text) = "0002" Then

                                    ' For 0002 and 0003 the events are filtered by the module code
                                    ' selected in field "01", which must be a ComboBoxEx. If its
                                    ' SelectedValue is Nothing, ToString throws into the Catch. If
                                    ' no field "01" exists, the code stays empty.
                                    Dim l_strContactCode As String
                                    l_strContactCode = ""
                                    For i = 0 To mv_arrObjFields.Length - 1
                                        If mv_arrObjFields(i).FieldName = "01" Then
                                            l_arrCtl = pnTransDetail.Controls(mv_arrObjFields(i).ControlIndex)
                                            l_strContactCode = CType(l_arrCtl, ComboBoxEx).SelectedValue.ToString()
                                            Exit For
                                        End If

                                    Next i

                                    ' Single quotes in the module code are doubled so the value
                                    ' stays inside the SQL literal; O'K becomes O''K.
                                    l_frmLookup.SQLCMD = "SELECT EVENTCODE VALUECD, EVENTCODE VALUE, EVENTNAME DISPLAY,EVENTNAME DESCRIPTION FROM APPEVENTS " & _
                                                                           "WHERE MODCODE = '" & l_strContactCode.Replace("'", "''") & _
                                                                           "' ORDER BY EVENTCODE"

                                Else
                                    ' Any other code uses the field's own LookupList SQL. Every
                                    ' <$TLTXCD> placeholder in it is replaced by the trimmed
                                    ' transaction code, with quotes doubled the same way.
                                    l_frmLookup.SQLCMD = mv_arrObjFields(l_iFLDMSK).LookupList
                                    l_frmLookup.SQLCMD = l_frmLookup.SQLCMD.Replace("<$TLTXCD>", mskTransCode.Text.Trim.Replace("'", "''"))


                                End If

                                l_frmLookup.ShowDialog()

                                If Not (l_frmLookup.RETURNDATA Is Nothing) Then
                                    Dim l_iTabPos As Short
                                    l_iTabPos = InStr(l_frmLookup.RETURNDATA, vbTab)
                                    ' The text before the first tab becomes the field value and
                                    ' the text after it becomes the label. For "AB" & tab & "Name"
                                    ' the tab is at 3, so the box gets "AB" and the label gets
                                    ' "Name".
                                    If l_iTabPos > 0 Then
                                        Me.ActiveControl.Text = Mid(l_frmLookup.RETURNDATA, 1, l_iTabPos - 1)
                                        l_arrCtl = pnTransDetail.Controls(mv_arrObjFields(l_iFLDMSK).LabelIndex)
                                        l_arrCtl.Top = Me.ActiveControl.Top
                                        l_arrCtl.Text = Mid(l_frmLookup.RETURNDATA, l_iTabPos + 1)
                                        l_arrCtl.Visible = True
                                        Dim l_strFldName As String
                                        l_strFldName = Mid(Me.ActiveControl.Name, Len(PREFIXED_MSKDATA) + 1)
                                        FillLookupData(l_strFldName, Mid(l_frmLookup.RETURNDATA, 1, l_iTabPos - 1), l_frmLookup.FULLDATA, "VALUE")
                                    End If
                                End If
                                l_frmLookup.Dispose()
                                l_frmLookup = Nothing
                            End If
                        End If
                    End If

                ' F9 has two modes. When TxDate and TxNum are set and the code box is disabled, it
                ' only views contract information for the first field marked LookupCheck "Y",
                ' using that field's DefaultValue as the account. Otherwise it works on the
                ' focused field and copies the chosen customer back into the screen.
                Case Keys.F9
                    If Me.TxDate.Length > 0 And Me.TxNum.Length > 0 And Me.mskTransCode.Enabled = False Then
                        For i As Integer = 0 To mv_arrObjFields.Length - 1
                            ' Entries that are Nothing are skipped, and the loop exits after the
                            ' first matching field, so later LookupCheck fields are not shown.
                            If Not mv_arrObjFields(i) Is Nothing AndAlso mv_arrObjFields(i).LookupCheck = "Y" Then
                                Dim blnContractInfoOK As Boolean = True

                                SetLookUpDataForm()
                                Dim l_frmContractInfo As New frmContractInfo(Me.UserLanguage)
                                l_frmContractInfo.AFACCTNO = mv_arrObjFields(i).DefaultValue
                                l_frmContractInfo.BranchId = Me.BranchId
                                l_frmContractInfo.TellerId = Me.TellerId

                                l_frmContractInfo.v_frmCFAUTH = mv_frmCFAUTH
                                l_frmContractInfo.v_frmCFMAST = mv_frmCFMAST
                                l_frmContractInfo.v_frmCFRELATION = mv_frmCFRELATION
                                l_frmContractInfo.BusDate = Me.BusDate
                                l_frmContractInfo.TLTXCD = mv_strObjectName
                                ' In this viewing mode nothing the dialog returns is read back
                                ' before it is disposed.
                                l_frmContractInfo.ShowDialog()
                                l_frmContractInfo.Dispose()
                                Exit For
                            End If
                        Next
                    Else
                        If InStr(Me.ActiveControl.Name, PREFIXED_MSKDATA) > 0 Then
                            Dim l_iFLDMSK As Integer
                            l_iFLDMSK = CInt(Me.ActiveControl.Tag)
                            ' Only fields marked LookupCheck "Y" open the dialog; other fields
                            ' ignore F9.
                            If mv_arrObjFields(l_iFLDMSK).LookupCheck = "Y" Then
                                SetLookUpDataForm()
                                Dim l_frmContractInfo As New frmContractInfo(Me.UserLanguage)
                                ' A combo box supplies its SelectedValue as the account, and any
                                ' other control supplies its trimmed text.
                                If TypeOf (Me.ActiveControl) Is ComboBoxEx = False Then
                                    l_frmContractInfo.AFACCTNO = Me.ActiveControl.Text.Trim
                                Else
                                    l_frmContractInfo.AFACCTNO = CType(Me.ActiveControl, ComboBoxEx).SelectedValue
                                End If
                                l_frmContractInfo.BranchId = Me.BranchId
                                l_frmContractInfo.TellerId = Me.TellerId
                                l_frmContractInfo.v_frmCFAUTH = mv_frmCFAUTH
                                l_frmContractInfo.v_frmCFMAST = mv_frmCFMAST
                                l_frmContractInfo.v_frmCFRELATION = mv_frmCFRELATION
                                l_frmContractInfo.TLTXCD = mv_strObjectName
                                l_frmContractInfo.ShowDialog()
                                ' A non-Nothing mv_retCUSTID means a customer was chosen. Its
                                ' details go into the form's mv_ret* fields, and mv_retREFFIELD
                                ' names the field they came from. If no customer was chosen, all
                                ' of them are cleared to empty so no earlier customer stays
                                ' attached.
                                If l_frmContractInfo.mv_retCUSTID Is Nothing = False Then
                                    mv_retREFFIELD = mv_arrObjFields(l_iFLDMSK).FieldName
                                    mv_retROLETYPE = l_frmContractInfo.mv_retROLETYPE
                                    mv_retCUSTID = l_frmContractInfo.mv_retCUSTID
                                    mv_retCUSTNAME = l_frmContractInfo.mv_retCUSTNAME
                                    mv_retIDNUMBER = l_frmContractInfo.mv_retIDNUMBER
                                    mv_retIDDATE = l_frmContractInfo.mv_retIDDATE
                                    mv_retIDPLACE = l_frmContractInfo.mv_retIDPLACE
                                    mv_retADDRESS = l_frmContractInfo.mv_retADDRESS
                                    Dim l_strFldName As String
                                    ' Linked fields are those whose trimmed LookupName starts with
                                    ' this field's FieldName. The first two characters are
                                    ' compared, so only two-character field names can match, and
                                    ' the rest of the name selects the customer detail. With
                                    ' FieldName "05", a field whose LookupName is "05FULLNAME"
                                    ' gets the customer name. Length > 2 requires a suffix, and
                                    ' suffixes not listed below are ignored.
                                    For i As Integer = 0 To mv_arrObjFields.Length - 1
                                        'Show others Group Customer
                                        If Not mv_arrObjFields(i) Is Nothing _
                                            AndAlso mv_arrObjFields(i).LookupName.Trim.Length > 2 _
                                            AndAlso Mid(Trim(mv_arrObjFields(i).LookupName), 1, 2) = mv_arrObjFields(l_iFLDMSK).FieldName Then
                                            l_strFldName = Mid(Trim(mv_arrObjFields(i).LookupName), 3)
                                            If Not pnTransDetail.Controls(mv_arrObjFields(i).ControlIndex) Is Nothing Then
                                                Dim l_arrCtl As Control
                                                l_arrCtl = pnTransDetail.Controls(mv_arrObjFields(i).ControlIndex)
                                                l_strFldName = Mid(Trim(mv_arrObjFields(i).LookupName), 3)
                                                ' Both the control text and DefaultValue are set;
                                                ' DefaultValue is what btnAdjust_Click copies when
                                                ' it rebuilds the screen.
                                                Select Case l_strFldName
                                                    Case "FULLNAME"
                                                        l_arrCtl.Text = l_frmContractInfo.mv_retCUSTNAME
                                                        mv_arrObjFields(i).DefaultValue = l_frmContractInfo.mv_retCUSTNAME
                                                    Case "ADDRESS"
                                                        l_arrCtl.Text = l_frmContractInfo.mv_retADDRESS
                                                        mv_arrObjFields(i).DefaultValue = l_frmContractInfo.mv_retADDRESS
                                                    Case "LICENSE"
                                                        l_arrCtl.Text = l_frmContractInfo.mv_retIDNUMBER
                                                        mv_arrObjFields(i).DefaultValue = l_frmContractInfo.mv_retIDNUMBER
                                                    Case "IDDATE"
                                                        l_arrCtl.Text = l_frmContractInfo.mv_retIDDATE
                                                        mv_arrObjFields(i).DefaultValue = l_frmContractInfo.mv_retIDDATE
                                                    Case "IDPLACE"
                                                        l_arrCtl.Text = l_frmContractInfo.mv_retIDPLACE
                                                        mv_arrObjFields(i).DefaultValue = l_frmContractInfo.mv_retIDPLACE
                                                    Case "CUSTID"
                                                        l_arrCtl.Text = l_frmContractInfo.mv_retCUSTID
                                                        mv_arrObjFields(i).DefaultValue = l_frmContractInfo.mv_retCUSTID
                                                End Select
                                            End If
                                        End If
                                    Next
                                Else
                                    mv_retREFFIELD = System.String.Empty
                                    mv_retROLETYPE = System.String.Empty
                                    mv_retCUSTID = System.String.Empty
                                    mv_retCUSTNAME = System.String.Empty
                                    mv_retIDNUMBER = System.String.Empty
                                    mv_retIDDATE = System.String.Empty
                                    mv_retIDPLACE = System.String.Empty
                                    mv_retADDRESS = System.String.Empty
                                End If
                                l_frmContractInfo.Dispose()
                            End If
                        End If
                    End If
            End Select
        Catch l_excError As Exception
            ' Only the message text is shown here, while the approve and reject handlers show the
            ' full exception.
            MsgBox(l_excError.Message)
        End Try
    End Sub


#Region " Controls and Event Handlers "
    ''' <summary>
    ''' Selects only the trimmed length from the start, so typing on entry replaces the code while
    ''' trailing spaces stay unselected.
    ''' </summary>
    Private Sub mskTransCode_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles mskTransCode.GotFocus
        Me.mskTransCode.SelectionStart = 0
        Me.mskTransCode.SelectionLength = Len(Trim(Me.mskTransCode.Text))
    End Sub
    Private Sub btnCANCEL_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCANCEL.Click
        ' When the code box is disabled and there is no TxNum, ResetScreen(True) keeps the form
        ' open. Otherwise the form closes as cancelled, as it does with Escape.
        If Me.mskTransCode.Enabled = False And Me.TxNum.Length = 0 Then
            ' Check if this screen opens to verify transaction only
            Me.ResetScreen(True)

        Else
            Me.CancelClick = True
            Me.OnClose()
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Moving focus to OK first makes the control being edited lose focus, so its leave and
        ' validation handlers run before OnSubmit.
        Me.btnOK.Focus()
        Me.OnSubmit()
    End Sub

    Private Sub btnAdjust_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdjust.Click
        ' Adjust works only while the code box is disabled; otherwise the click is ignored.
        If Me.mskTransCode.Enabled = True Then Return

        Dim l_iCounter As Integer
        ' Values are taken from every entry except the last: with six entries the array bounds are
        ' 0 to 4 and index 5 is skipped. The business date and the code are saved before
        ' ResetScreen, because the screen is rebuilt afterwards.
        Dim l_arrValue(mv_arrObjFields.Length - 2) As String
        Dim l_strBusDate As String = Me.mv_strTxBusDate
        Dim l_strTxDesc As String = mv_strTxDesc
        Dim l_strTransCode As String = Me.mskTransCode.Text
        For l_iCounter = 0 To mv_arrObjFields.Length - 2
            l_arrValue(l_iCounter) = mv_arrObjFields(l_iCounter).DefaultValue
        Next

        Me.ResetScreen(Not Me.mv_blnAcctEntry)
        Me.mskTransCode.Text = l_strTransCode

        ' LoadScreen rebuilds the field list for the same code. Writing the values back by index
        ' assumes it produces the same number and order of entries; otherwise values land in other
        ' fields or the index goes out of range.
        Me.LoadScreen(Trim(Me.mskTransCode.Text), False, False, Nothing)

        For l_iCounter = 0 To mv_arrObjFields.Length - 2
            ' The saved values go into FieldValue, not DefaultValue, before DisplayScreen shows
            ' them.
            mv_arrObjFields(l_iCounter).FieldValue = l_arrValue(l_iCounter)
        Next

        ' Re-enabling the code box and showing OK puts the screen back into entry mode. The saved
        ' business date is restored after LoadScreen.
        Me.mskTransCode.Enabled = True
        Me.btnOK.Visible = True
        Me.mv_strTxBusDate = l_strBusDate
        Me.DisplayScreen()
        Me.btnOK.Focus()
    End Sub

    ''' <summary>
    ''' The posting dialog gets the current account, MIS and VAT arrays. It is read-only when OK is
    ''' hidden, and its arrays replace the form's only when OK is visible. RetrievePostmap and
    ''' RetrieveVATVoucher run after it in both cases.
    ''' </summary>
    Private Sub btnEntries_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEntries.Click
        Dim l_frmPostMap As frmPostmap
        Dim l_iPos As Integer


        l_frmPostMap = New frmPostmap(Me.UserLanguage)
        l_frmPostMap.mv_arrObjAccounts = Me.mv_arrObjAccounts
        l_frmPostMap.mv_arrObjMISEntry = Me.mv_arrObjIEFMIS
        l_frmPostMap.mv_arrObjVATVoucher = Me.mv_arrObjVAT
        l_frmPostMap.BusDate = Me.BusDate
        l_frmPostMap.TellerId = Me.TellerId
        l_frmPostMap.BranchId = Me.BranchId
        If Me.btnOK.Visible = False Then
            l_frmPostMap.mv_blnGridReadOnly = True
        End If
        For l_iPos = 0 To mv_arrObjFields.Length - 1
            If mv_arrObjFields(l_iPos).FieldName = "30" Then
                ' The description comes from field "30", which must be a TextBox. Any other
                ' control type makes CType throw, and this handler has no Try to catch it.
                l_frmPostMap.TxDesc = CType(pnTransDetail.Controls(mv_arrObjFields(l_iPos).ControlIndex), TextBox).Text.Trim
                Exit For
            End If
        Next
        l_frmPostMap.ShowDialog()
        If Me.btnOK.Visible = True Then
            mv_arrObjAccounts = l_frmPostMap.mv_arrObjAccounts
            Me.mv_arrObjVAT = l_frmPostMap.mv_arrObjVATVoucher
            Me.mv_arrObjIEFMIS = l_frmPostMap.mv_arrObjMISEntry
        End If
        l_frmPostMap.Dispose()
        Me.RetrievePostmap()
        Me.RetrieveVATVoucher()
    End Sub

    ''' <summary>
    ''' Approve sends ApproveMessage for status 4 or 1 and ApproveDeleteMessage for status 7. In
    ''' each case DELTD must not be "Y" and the override check below must pass; otherwise the
    ''' handler does nothing and shows no message.
    ''' </summary>
    Private Sub btnApprove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnApprove.Click
        Try
            Dim l_Doc As XmlDocument
            Dim l_XmlAttr As XmlAttributeCollection
            Dim l_iStatus As Integer
            Dim l_lngErr As Long
            Dim l_strOvrRqd As String
            Dim l_strChkId As String
            Dim l_strOffId As String
            Dim l_strDelTd As String
            Dim l_strErrMsg As String
            Dim l_xmlstrOut As String
            Dim l_strOVRID As String
            Dim l_execmsg As BDSDeliveryManagement
            Dim l_strWarnMsg As String
            Dim l_strError As String
            Dim strTxNum, strTxDate As String

            ' Get Selected Row's Values
            strTxNum = Me.TxNum
            strTxDate = Me.TxDate

            l_Doc = New Xml.XmlDocument
            l_XmlAttr = Nothing
            l_execmsg = New BDSDeliveryManagement
            l_strWarnMsg = String.Empty
            l_strError = String.Empty

            ' 1. Get status of message
            l_xmlstrOut = BuildXMLObjMsg(strTxDate, Me.BranchId, "", Me.TellerId, "Y", "O", "SY.AUTH", "INQUIRY", "", "", "GetMessage", "", strTxNum, "", "", "", "T", "", "", "VN")
            l_execmsg.Message(l_xmlstrOut)
            l_Doc.LoadXml(l_xmlstrOut)

            ' The reply's root element must carry STATUS, OVRRQD, CHKID, OFFID and DELTD. A
            ' missing one makes GetNamedItem return Nothing, and .Value then throws into the
            ' Catch; STATUS must also convert to an integer.
            l_XmlAttr = l_Doc.DocumentElement.Attributes
            l_iStatus = l_XmlAttr.GetNamedItem("STATUS").Value
            l_strOvrRqd = l_XmlAttr.GetNamedItem("OVRRQD").Value
            l_strChkId = l_XmlAttr.GetNamedItem("CHKID").Value
            l_strOffId = l_XmlAttr.GetNamedItem("OFFID").Value
            l_strDelTd = l_XmlAttr.GetNamedItem("DELTD").Value
            If (l_iStatus = 4 Or l_iStatus = 1) _
                And Trim(l_strDelTd) <> "Y" Then
                ' The action is allowed when OVRRQD, with every "@00" removed, is still non-blank
                ' and CHKID is empty, or when it contains "@00" and OFFID is empty. For "@00" only
                ' the second test applies, so OFFID must be empty. For "@01" only the first
                ' applies, so CHKID must be empty.
                If (Len(Trim(Replace(l_strOvrRqd, "@00", vbNullString))) > 0 And Len(l_strChkId) = 0) _
                        Or (InStr(l_strOvrRqd, "@00") > 0 And Len(l_strOffId) = 0) Then

                    ' 5. Approve the message
                    l_xmlstrOut = String.Empty
                    ' Unlike GetMessage, this request carries TellerType. Message returns the
                    ' error code and leaves the reply in l_xmlstrOut.
                    l_xmlstrOut = BuildXMLObjMsg(strTxDate, Me.BranchId, "", Me.TellerId, "Y", "O", "SY.AUTH", "INQUIRY", "", Me.TellerType, "ApproveMessage", "", strTxNum, "", "", "", "T", "", "", "VN")
                    l_lngErr = l_execmsg.Message(l_xmlstrOut)
                    ' Warnings and errors in the reply are shown before the error code is checked,
                    ' so they can appear on success or on failure.
                    Call GetWarningFromMessage(l_xmlstrOut, l_strWarnMsg, l_strError)
                    Cursor.Current = System.Windows.Forms.Cursors.Default
                    If l_strError <> String.Empty Then
                        MsgBox(l_strError, vbExclamation, Me.Text)
                    End If
                    If l_strWarnMsg <> String.Empty Then
                        MsgBox(l_strWarnMsg, vbExclamation, Me.Text)
                    End If
                    If l_lngErr <> 0 Then
                        ' Day la truong hop xoa ky quy ATD
                        If Me.mskTransCode.Text = "0033" Then
                            Dim l_xmlError As CommonLibrary.XmlDocumentEx
                            l_xmlError = New XmlDocumentEx
                            l_xmlError.LoadXml(l_xmlstrOut)
                            Dim l_node As Object
                            l_node = l_xmlError.SelectSingleNode("ObjectMessage/ObjData/Entry[@fldname='p_err_message']")
                            If l_node Is Nothing = False Then
                                l_strErrMsg = l_node.InnerText
                                Cursor.Current = System.Windows.Forms.Cursors.Default
                                MsgBox(l_strErrMsg, vbInformation, Me.Text)
                                Return
                            End If
                        End If

                        ' GetErrorFromMessage fills l_strErrMsg in UserLanguage from the error in
                        ' the reply.
                        Call GetErrorFromMessage(l_xmlstrOut, l_strOVRID, l_lngErr, l_strErrMsg, Me.UserLanguage)  ' Get Server Error
                        Cursor.Current = System.Windows.Forms.Cursors.Default
                        MsgBox(l_strErrMsg, vbInformation, Me.Text)
                    Else
                        MessageBox.Show(mv_ResourceManager.GetString("frmTransact.ApproveSuccessful"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ' The screen closes on success; nothing after this point touches its
                        ' controls.
                        Me.Close()
                    End If
                    Return
                End If  ' Check Override level / CHKID / OFFID
            ElseIf l_iStatus = 7 And Trim(l_strDelTd) <> "Y" Then
                ' The delete approval uses the same override test, but it does not show warnings
                ' from the reply.
                If (Len(Trim(Replace(l_strOvrRqd, "@00", vbNullString))) > 0 And Len(l_strChkId) = 0) _
                        Or (InStr(l_strOvrRqd, "@00") > 0 And Len(l_strOffId) = 0) Then
                    ' 5. Approve the message
                    l_xmlstrOut = String.Empty
                    l_xmlstrOut = BuildXMLObjMsg(strTxDate, Me.BranchId, "", Me.TellerId, "Y", "O", "SY.AUTH", "INQUIRY", "", Me.TellerType, "ApproveDeleteMessage", "", strTxNum, "", "", "", "T", "", "", "VN")
                    l_lngErr = l_execmsg.Message(l_xmlstrOut)
                    If l_lngErr <> 0 Then
                        Call GetErrorFromMessage(l_xmlstrOut, l_strOVRID, l_lngErr, l_strErrMsg, Me.UserLanguage)  ' Get Server Error
                        Cursor.Current = System.Windows.Forms.Cursors.Default
                        MsgBox(l_strErrMsg, vbInformation, Me.Text)
                    Else
                        MessageBox.Show(mv_ResourceManager.GetString("frmTransact.DeleteSuccessful"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Me.Close()
                    End If
                End If
            End If
        Catch err As Exception
            MsgBox(err.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Reject acts only on status 4 with DELTD not "Y", using the same GetMessage read and override
    ''' test as Approve. Statuses 1 and 7 are left alone.
    ''' </summary>
    Private Sub btnReject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnReject.Click
        Try
            Dim l_Doc As XmlDocument
            Dim l_XmlAttr As XmlAttributeCollection
            Dim l_iStatus As Integer
            Dim l_lngErr As Long
            Dim l_strOvrRqd As String
            Dim l_strChkId As String
            Dim l_strOffId As String
            Dim l_strDelTd As String
            Dim l_strDesc As String
            Dim l_strErrMsg As String
            Dim l_strOVRID As String
            Dim l_xmlstrOut, l_xmlstrIn As String
            Dim l_execmsg As BDSDeliveryManagement
            Dim strTxNUm, strTxDate As String

            strTxNUm = Me.TxNum
            strTxDate = Me.TxDate

            l_Doc = New Xml.XmlDocument
            l_XmlAttr = Nothing
            l_execmsg = New BDSDeliveryManagement

            l_xmlstrOut = BuildXMLObjMsg(strTxDate, Me.BranchId, "", Me.TellerId, "Y", "O", "SY.AUTH", "INQUIRY", "", "", "GetMessage", "", strTxNUm, "", "", "", "T", "", "", "VN")
            l_execmsg.Message(l_xmlstrOut)
            l_Doc.LoadXml(l_xmlstrOut)

            l_XmlAttr = l_Doc.DocumentElement.Attributes
            l_iStatus = l_XmlAttr.GetNamedItem("STATUS").Value
            l_strOvrRqd = l_XmlAttr.GetNamedItem("OVRRQD").Value
            l_strChkId = l_XmlAttr.GetNamedItem("CHKID").Value
            l_strOffId = l_XmlAttr.GetNamedItem("OFFID").Value

            l_strDelTd = l_XmlAttr.GetNamedItem("DELTD").Value
            If l_iStatus = 4 And Trim(l_strDelTd) <> "Y" Then
                If (Len(Trim(Replace(l_strOvrRqd, "@00", vbNullString))) > 0 And Len(l_strChkId) = 0) _
                        Or (InStr(l_strOvrRqd, "@00") > 0 And Len(l_strOffId) = 0) Then
                    ' InputBox returns an empty string when cancelled, so cancelling or leaving
                    ' the comment blank sends nothing.
                    l_strDesc = InputBox(mv_ResourceManager.GetString("frmTransact.RejectComment"), Me.Text, l_strDesc)
                    If Len(Trim(l_strDesc)) > 0 Then
                        l_xmlstrOut = String.Empty
                        ' The reject comment is passed as its own argument of the RejectMessage
                        ' request.
                        l_xmlstrOut = BuildXMLObjMsg(strTxDate, Me.BranchId, "", Me.TellerId, "Y", "O", "SY.AUTH", "INQUIRY", "", "", "RejectMessage", "", strTxNUm, l_strDesc, "", "", "T", "", "", "VN")
                        l_lngErr = l_execmsg.Message(l_xmlstrOut)
                        If l_lngErr <> 0 Then
                            Call GetErrorFromMessage(l_xmlstrOut, l_strOVRID, l_lngErr, l_strErrMsg, Me.UserLanguage)  ' Get Server Error
                            Cursor.Current = System.Windows.Forms.Cursors.Default
                            MsgBox(l_strErrMsg, vbInformation, Me.Text)
                        Else
                            MessageBox.Show(mv_ResourceManager.GetString("frmTransact.RejectedSuccessful"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                            Me.Close()
                        End If
                    End If
                End If  ' Check Override level / CHKID / OFFID
            End If
        Catch err As Exception
            MsgBox(err.ToString)
        End Try
    End Sub
#End Region

End Class
