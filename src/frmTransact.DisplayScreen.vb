Imports CommonLibrary
Imports System.Xml

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

#Region " Code for Paint Form "
    ''' <summary>
    ''' Builds the transaction entry panel from mv_arrObjFields, one row per field object, plus an
    ''' optional posting-date row first. Each row is a caption label, a description label and one
    ''' input control. The panel's Controls indices are saved back into each field object. The
    ''' method then sizes the panel and form, places the buttons and centres the form. Any exception
    ''' is logged and shown in a message box rather than rethrown.
    ''' </summary>
    Private Sub DisplayScreen()
        Try
            Dim i As Integer
            Dim lbl As Label
            Dim lblCap As Label
            Dim ctl As Control
            Dim mskData As FlexMaskEditBox
            Dim cboData As ComboBox
            Dim txtData As TextBox
            Dim nWidth, nMaxY, iCol, nRow, nFieldCount, nTop As Integer
            Dim sLookUpList As String
            Dim objDeliveryManagement As New BDSDeliveryManagement
            Dim v_strFieldName As String
            Dim strRetMsg, strDefaultValue, strTagValue, strTagFieldValue As String
            ' The flag stays True only while controls are being created and filled. It is reset at
            ' the end and also in the Catch, so a failure part way through does not leave it set.
            mv_blnOnDisplayScreen = True
            ' Clearing first means the saved LabelIndex and ControlIndex values always refer to
            ' this build. The back-date label and mask always land at indices 0 and 1.
            pnTransDetail.Controls.Clear()
            If mv_blnAcctEntry Then
                btnEntries.Visible = True
            Else
                btnEntries.Visible = False
            End If
            btnAdjust.Visible = False
            btnReject.Visible = False
            btnApprove.Visible = False
            btnRefuse.Visible = False
            btnVoucher.Visible = False


            mv_strListOfTXFeeCode = String.Empty
            ' If mv_arrObjFields is Nothing, GetLength throws and the Catch below logs and reports
            ' it. An empty array takes the Else branch, which hides the panel.
            nFieldCount = mv_arrObjFields.GetLength(0)

            If nFieldCount > 0 Then
                pnTransDetail.Visible = True
                pnTransDetail.Top = PANEL_TOP
                lblCap = New Label
                lblCap.Text = mv_ResourceManager.GetString("POSTING_DATE_CAPTION")
                lblCap.RightToLeft = RightToLeft.Yes
                lblCap.Width = LBLCAPTION_WIDTH
                lblCap.ForeColor = Color.Red
                lblCap.Name = "lblCaptionBUSDATE"
                ' The posting-date row is always created, but it is shown only when back-dating
                ' applies. Whether it can be edited is controlled separately by
                ' mv_isEnableBackDate.
                lblCap.Visible = mv_isBackDate

                mskData = New FlexMaskEditBox

                mskData.FieldType = FlexMaskEditBox._FieldType.DATE_
                mskData.Name = "mskDataBUSDATE"
                mskData.MaxLength = 10
                mskData.Width = LBLCAPTION_WIDTH
                mskData.Mask = "99/99/9999"
                mskData.PromptChar = "_"
                mskData.MaskCharInclude = True
                mskData.Visible = mv_isBackDate
                ' A non-empty PostingDate takes precedence over the transaction business date as
                ' the initial text.
                If PostingDate.Length > 0 Then
                    mskData.Text = PostingDate
                Else
                    mskData.Text = mv_strTxBusDate
                End If
                mskData.Enabled = mv_isEnableBackDate
                lblCap.Top = CONTROL_TOP
                lblCap.Left = CONTROL_LEFT
                mskData.Top = lblCap.Top
                ' Column 162 is the shared left edge for every input control on the panel, so
                ' captions and inputs line up.
                mskData.Left = 162
                pnTransDetail.Controls.Add(lblCap)
                pnTransDetail.Controls.Add(mskData)
                ' When the posting-date row is visible, field rows start one row lower. Otherwise
                ' the first field takes the top row.
                nRow = CInt(IIf(mv_isBackDate, 1, 0))
                For i = 0 To nFieldCount - 1
                    ' Nothing entries in the array are skipped entirely. They add no controls and
                    ' do not advance the row.
                    If Not mv_arrObjFields(i) Is Nothing Then
                        lblCap = New Label
                        lbl = New Label
                        lblCap.Visible = mv_arrObjFields(i).Visible
                        lbl.Visible = False

                        ' Rows are 25 px apart, and only visible fields advance nRow. Example:
                        ' with the back-date row shown, visible field 0 gets CONTROL_TOP+25,
                        ' hidden field 1 gets +50, and visible field 2 also gets +50, sharing the
                        ' hidden field's slot.
                        nTop = CONTROL_TOP + nRow * 25
                        lblCap.Top = nTop
                        lblCap.Left = CONTROL_LEFT
                        lblCap.Width = LBLCAPTION_WIDTH

                        ' Red captions mark mandatory fields and blue captions mark optional ones.
                        If mv_arrObjFields(i).Mandatory Then
                            lblCap.ForeColor = Color.Red
                        Else
                            lblCap.ForeColor = Color.Blue
                        End If
                        lblCap.Tag = mv_arrObjFields(i).ValidTag
                        lblCap.Text = mv_arrObjFields(i).Caption
                        lblCap.RightToLeft = RightToLeft.Yes
                        lblCap.Name = PREFIXED_LBLCAP & Trim(mv_arrObjFields(i).FieldName)

                        ' For numeric fields with a rounding value, FieldValue and DefaultValue
                        ' are rewritten in place on the field object. Later reads of those
                        ' properties therefore see the rounded values. Each is rounded only when
                        ' both it and FldRound are numeric.
                        If Trim(mv_arrObjFields(i).DataType) = "N" Then
                            If Trim(mv_arrObjFields(i).FldRound).Length > 0 Then
                                If IsNumeric(mv_arrObjFields(i).FldRound) And IsNumeric(mv_arrObjFields(i).FieldValue) Then
                                    mv_arrObjFields(i).FieldValue = modCommond.gf_RoundNumber(mv_arrObjFields(i).FieldValue, mv_arrObjFields(i).FldRound)
                                End If
                                If IsNumeric(mv_arrObjFields(i).FldRound) And IsNumeric(mv_arrObjFields(i).DefaultValue) Then
                                    mv_arrObjFields(i).DefaultValue = modCommond.gf_RoundNumber(mv_arrObjFields(i).DefaultValue, mv_arrObjFields(i).FldRound)
                                End If
                            End If
                        End If
                        Select Case Trim(mv_arrObjFields(i).ControlType)
                            Case "T"
                                txtData = New TextBox
                                txtData.Visible = mv_arrObjFields(i).Visible
                                txtData.Top = nTop
                                iCol = 162
                                txtData.Left = iCol
                                ' Width is FieldLength times WIDTH_PERCHAR, clipped so the control
                                ' ends at ALL_WIDTH. Example: a product of 300 with ALL_WIDTH 400
                                ' is clipped to 400-162 = 238.
                                nWidth = mv_arrObjFields(i).FieldLength * WIDTH_PERCHAR
                                If ALL_WIDTH < iCol + nWidth Then
                                    nWidth = ALL_WIDTH - iCol
                                End If
                                txtData.MaxLength = mv_arrObjFields(i).FieldLength
                                ' A textbox uses two thirds of that width. CInt rounds to the
                                ' nearest integer, so 238*2/3 = 158.67 becomes 159.
                                txtData.Width = CInt(nWidth * 2 / 3)
                                ' Tag holds the field's index in mv_arrObjFields. GetOtherViewInfo
                                ' converts it back with CInt to find the field object for a
                                ' control.
                                txtData.Tag = i
                                txtData.Enabled = mv_arrObjFields(i).Enabled
                                txtData.ReadOnly = mv_arrObjFields(i).OnlyRead
                                ' Text boxes get the same PREFIXED_MSKDATA prefix as masked boxes
                                ' and combos. GetOtherViewInfo relies on this prefix to recognise
                                ' input controls.
                                txtData.Name = PREFIXED_MSKDATA & Trim(mv_arrObjFields(i).FieldName)
                                ' FieldValue wins when it is non-blank after trimming. Otherwise
                                ' the trimmed DefaultValue is used, even if that is empty. Numeric
                                ' text is then passed through FormatNumericTextbox.
                                If Len(Trim(mv_arrObjFields(i).FieldValue)) > 0 Then
                                    txtData.Text = Trim(mv_arrObjFields(i).FieldValue)
                                    If mv_arrObjFields(i).DataType = "N" Then FormatNumericTextbox(txtData)
                                Else
                                    If mv_arrObjFields(i).DataType = "N" Then
                                        txtData.Text = Trim(mv_arrObjFields(i).DefaultValue)
                                        FormatNumericTextbox(txtData)
                                    Else
                                        txtData.Text = Trim(mv_arrObjFields(i).DefaultValue)
                                    End If
                                End If
                                ' For an enabled CUSTODYCD field, any text shorter than 10
                                ' characters is replaced with the fixed literal. This happens
                                ' after the value and default have been applied, so it overrides
                                ' them.
                                If mv_arrObjFields(i).Enabled Then
                                    v_strFieldName = Trim(mv_arrObjFields(i).ColumnName)
                                    If Len(txtData.Text) < 10 And (v_strFieldName = "CUSTODYCD") Then
                                        txtData.Text = "022C"
                                    End If

                                End If

                                ' Text boxes share the masked box's focus and validation handlers,
                                ' so those handlers receive both control types.
                                AddHandler txtData.GotFocus, AddressOf mskData_GotFocus
                                AddHandler txtData.Validating, AddressOf mskData_Validating
                                AddHandler txtData.Validated, AddressOf mskData_Validated
                                lbl.Top = nTop
                                lbl.AutoSize = True
                                ' iCol moves to 2 px past the input's right edge. That position is
                                ' where the description label will start.
                                iCol = txtData.Left + txtData.Width + 2
                                If iCol >= ALL_WIDTH Then
                                    nWidth = 0
                                Else
                                    nWidth = ALL_WIDTH - iCol
                                End If
                                ' Data type "P" masks the typed characters with asterisks. The
                                ' stored field value is unchanged.
                                If Trim(mv_arrObjFields(i).DataType) = "P" Then
                                    txtData.PasswordChar = "*"c
                                End If
                            Case "M"
                                mskData = New FlexMaskEditBox
                                mskData.Visible = mv_arrObjFields(i).Visible
                                mskData.Top = nTop
                                iCol = 162
                                mskData.Left = iCol
                                nWidth = mv_arrObjFields(i).FieldLength * WIDTH_PERCHAR
                                If ALL_WIDTH < iCol + nWidth Then
                                    nWidth = ALL_WIDTH - iCol
                                End If
                                mskData.Width = CInt(nWidth * 2 / 3)
                                mskData.Tag = i
                                mskData.PromptChar = "_"
                                ' "N" gives a numeric mask and "C" an alphanumeric one, both
                                ' without mask characters in Text. Any other type falls back to a
                                ' date mask that includes the separators.
                                If Trim(mv_arrObjFields(i).DataType) = "N" Then
                                    mskData.MaskCharInclude = False
                                    mskData.FieldType = FlexMaskEditBox._FieldType.NUMERIC
                                ElseIf Trim(mv_arrObjFields(i).DataType) = "C" Then
                                    mskData.MaskCharInclude = False
                                    mskData.FieldType = FlexMaskEditBox._FieldType.ALFA
                                Else
                                    mskData.MaskCharInclude = True
                                    mskData.FieldType = FlexMaskEditBox._FieldType.DATE_
                                End If
                                mskData.Mask = mv_arrObjFields(i).InputMask
                                mskData.MaxLength = mv_arrObjFields(i).FieldLength
                                mskData.Enabled = mv_arrObjFields(i).Enabled
                                mskData.ReadOnly = mv_arrObjFields(i).OnlyRead
                                mskData.Name = PREFIXED_MSKDATA & Trim(mv_arrObjFields(i).FieldName)
                                ' Masked boxes fill in this order: FieldValue, then DefaultValue,
                                ' then "0" for numeric fields or the business date for "D" fields.
                                ' Any other type is left empty.
                                If Len(Trim(mv_arrObjFields(i).FieldValue)) > 0 Then
                                    mskData.Text = Trim(mv_arrObjFields(i).FieldValue)
                                ElseIf Len(Trim(mv_arrObjFields(i).DefaultValue)) > 0 Then
                                    mskData.Text = Trim(mv_arrObjFields(i).DefaultValue)
                                ElseIf Trim(mv_arrObjFields(i).DataType) = "N" Then
                                    mskData.Text = "0"
                                ElseIf Trim(mv_arrObjFields(i).DataType) = "D" Then
                                    mskData.Text = mv_strTxBusDate
                                End If
                                If mv_arrObjFields(i).Enabled Then
                                    v_strFieldName = Trim(mv_arrObjFields(i).ColumnName)
                                    If Len(mskData.Text) < 10 And (v_strFieldName = "CUSTODYCD") Then
                                        mskData.Text = "022C"
                                    End If

                                End If

                                AddHandler mskData.GotFocus, AddressOf mskData_GotFocus
                                AddHandler mskData.Validating, AddressOf mskData_Validating
                                AddHandler mskData.Validated, AddressOf mskData_Validated
                                lbl.Top = nTop
                                lbl.AutoSize = True
                                iCol = mskData.Left + mskData.Width + 2
                                If iCol >= ALL_WIDTH Then
                                    nWidth = 0
                                Else
                                    nWidth = ALL_WIDTH - iCol
                                End If
                            Case "C"
                                ' The variable is typed ComboBox but holds a ComboBoxEx. The
                                ' ReadOnly setting below therefore needs the cast.
                                cboData = New ComboBoxEx
                                cboData.Visible = mv_arrObjFields(i).Visible
                                cboData.Top = nTop
                                iCol = 162
                                cboData.Left = iCol
                                nWidth = mv_arrObjFields(i).FieldLength * WIDTH_PERCHAR
                                If ALL_WIDTH < iCol + nWidth Then
                                    nWidth = ALL_WIDTH - iCol
                                End If
                                ' Unlike text and masked boxes, the combo takes the full clipped
                                ' width rather than two thirds of it.
                                cboData.Width = nWidth
                                cboData.Tag = i
                                cboData.Enabled = mv_arrObjFields(i).Enabled
                                CType(cboData, ComboBoxEx).ReadOnly = mv_arrObjFields(i).OnlyRead
                                cboData.Name = PREFIXED_MSKDATA & Trim(mv_arrObjFields(i).FieldName)
                                cboData.DropDownStyle = ComboBoxStyle.DropDown
                                AddHandler cboData.Validating, AddressOf v_cboData_Validating
                                AddHandler cboData.SelectedIndexChanged, AddressOf cboData_SelectedIndexChanged
                                lbl.Top = nTop
                                lbl.AutoSize = True
                                iCol = cboData.Left + cboData.Width + 2
                                If iCol >= ALL_WIDTH Then
                                    nWidth = 0
                                Else
                                    nWidth = ALL_WIDTH - iCol
                                End If
                                ''''''''''''''''''''''''''''''''''''''''''''
                                'Load REF Combobox
                                ''''''''''''''''''''''''''''''''''''''''''''
                                If mv_arrObjFields(i).LookupList.Length > 0 Then
                                    sLookUpList = mv_arrObjFields(i).LookupList
                                    ' A field with its own LookupList is filled from the reference
                                    ' data already carried in mv_strXMLMessage, keyed by field
                                    ' name. No request is sent for it here.
                                    modCoreLib.FillComboExRefData(mv_strXMLMessage, cboData, mv_arrObjFields(i).FieldName, UserLanguage)
                                ElseIf mv_arrObjFields(i).TagList.Length > 0 Then
                                    ' A TagList makes this a dependent list whose query depends on
                                    ' another field's current value. That value falls back to the
                                    ' other field's default when empty. If both are empty, the
                                    ' combo is left unfilled.
                                    strTagFieldValue = GetFieldValueByName(mv_arrObjFields(i).TagField)
                                    strDefaultValue = GetDefaultValueByName(mv_arrObjFields(i).TagField)
                                    strTagValue = GetDefaultValueByName(mv_arrObjFields(i).TagValue)
                                    If strTagFieldValue = String.Empty Then strTagFieldValue = strDefaultValue
                                    If strTagFieldValue.Length > 0 Then

                                        ' The two placeholders are substituted with single quotes
                                        ' doubled, so each value stays inside a quoted literal in
                                        ' the lookup text.
                                        sLookUpList = mv_arrObjFields(i).TagList.Replace("<$TAGFIELD>", strTagFieldValue.Replace("'", "''"))
                                        sLookUpList = sLookUpList.Replace("<$TAGVALUE>", strTagValue.Replace("'", "''"))
                                        strRetMsg = modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.LOOKUP", "INQUIRY", sLookUpList, "", "", "", "", "", "", "", "T", "", "", "VN")
                                        ' strRetMsg is read afterwards as the lookup result that
                                        ' fills the combo.
                                        objDeliveryManagement.Message(strRetMsg)
                                        modCoreLib.FillComboEx(strRetMsg, cboData, "", UserLanguage)
                                    End If
                                End If

                        End Select
                        ' LookupCheck is kept on the description label's Tag, next to the label
                        ' that shows the looked-up text.
                        lbl.Tag = mv_arrObjFields(i).LookupCheck
                        lbl.Left = iCol
                        ' The label starts at iCol. Its width is the window-scaled base panel
                        ' width plus iCol, less 2.
                        lbl.Width = CInt((BASED_PANEL_WIDTH * mv_dblWindowSizeRatio_X) - (0 - iCol) - 2)
                        lbl.Text = ""
                        lbl.Name = PREFIXED_LBLDESC & Trim(mv_arrObjFields(i).FieldName)
                        ' Per field, the add order is caption, description label, then input.
                        ' LabelIndex is the position of the description label in
                        ' pnTransDetail.Controls.
                        pnTransDetail.Controls.Add(lblCap)
                        pnTransDetail.Controls.Add(lbl)
                        mv_arrObjFields(i).LabelIndex = pnTransDetail.Controls.IndexOf(lbl)
                        ''''''''''''''''''''''''''''''''''''''''''''''''''' 
                        'Controls array (to interact with control members 
                        ' related to a specific record field)         
                        ''''''''''''''''''''''''''''''''''''''''''''''''''' 
                        Select Case Trim(mv_arrObjFields(i).ControlType)
                            Case "T"
                                pnTransDetail.Controls.Add(txtData)

                                ' A search code colours the input GreenYellow and takes priority
                                ' over a lookup list, which colours it Khaki.
                                If Len(mv_arrObjFields(i).SearchCode) > 0 Then
                                    pnTransDetail.Controls.Item(pnTransDetail.Controls.IndexOf(txtData)).BackColor = Color.GreenYellow
                                ElseIf Len(mv_arrObjFields(i).LookupList) > 0 Then
                                    pnTransDetail.Controls.Item(pnTransDetail.Controls.IndexOf(txtData)).BackColor = Color.Khaki
                                End If
                                ' ControlIndex lets other code reach this field's input through
                                ' pnTransDetail.Controls.Item without searching by name.
                                mv_arrObjFields(i).ControlIndex = pnTransDetail.Controls.IndexOf(txtData)
                            Case "M"
                                pnTransDetail.Controls.Add(mskData)

                                If Len(mv_arrObjFields(i).SearchCode) > 0 Then
                                    pnTransDetail.Controls.Item(pnTransDetail.Controls.IndexOf(mskData)).BackColor = Color.GreenYellow
                                ElseIf Len(mv_arrObjFields(i).LookupList) > 0 Then
                                    pnTransDetail.Controls.Item(pnTransDetail.Controls.IndexOf(mskData)).BackColor = Color.Khaki
                                End If
                                mv_arrObjFields(i).ControlIndex = pnTransDetail.Controls.IndexOf(mskData)
                            Case "C"
                                pnTransDetail.Controls.Add(cboData)
                                mv_arrObjFields(i).ControlIndex = pnTransDetail.Controls.IndexOf(cboData)
                                ' The combo's selection is set only after its items were loaded
                                ' above and it has been added to the panel. FieldValue is
                                ' preferred, with DefaultValue as the fallback.
                                If Len(Trim(mv_arrObjFields(i).FieldValue)) > 0 Then
                                    CType(pnTransDetail.Controls.Item(mv_arrObjFields(i).ControlIndex), ComboBoxEx).SelectedValue = Trim(mv_arrObjFields(i).FieldValue)
                                Else
                                    CType(pnTransDetail.Controls.Item(mv_arrObjFields(i).ControlIndex), ComboBoxEx).SelectedValue = Trim(mv_arrObjFields(i).DefaultValue)
                                End If

                        End Select

                        ' Hidden fields neither advance the row nor count toward nMaxY, the top of
                        ' the last visible row.
                        If mv_arrObjFields(i).Visible Then
                            nRow += 1
                            nMaxY = nTop
                        End If
                    End If
                Next i
                pnTransDetail.Width = CInt(mv_dblWindowSizeRatio_X * BASED_PANEL_WIDTH)
                ' Height is the last visible row's top plus 46, capped at the scaled PANEL_HEIGHT.
                ' Example: nMaxY = 300 gives 346 if that is below the cap.
                If nMaxY + 46 < PANEL_TOP + PANEL_HEIGHT * mv_dblWindowSizeRatio_Y Then
                    pnTransDetail.Height = nMaxY + 46
                Else
                    pnTransDetail.Height = CInt(PANEL_HEIGHT * mv_dblWindowSizeRatio_Y)
                End If
                ' With account data, RetrievePostmap handles the rest of the layout. Otherwise the
                ' accounting tab is hidden and all buttons are lined up 10 px below the panel.
                If Not mv_arrObjAccounts Is Nothing Then
                    RetrievePostmap()
                Else
                    tabTransact.Visible = False
                    lblHelper.Top = pnTransDetail.Top + pnTransDetail.Height + 10
                    btnOK.Top = lblHelper.Top
                    btnVoucher.Top = lblHelper.Top
                    btnCANCEL.Top = lblHelper.Top
                    btnAdjust.Top = lblHelper.Top
                    btnEntries.Top = lblHelper.Top
                    btnReject.Top = lblHelper.Top
                    btnApprove.Top = lblHelper.Top
                    btnRefuse.Top = lblHelper.Top
                    ' The form height is derived from the button row. It grows by 20 px when the
                    ' status bar is visible.
                    Me.Height = btnOK.Top + btnOK.Height + CONTROL_HEIGHT + 10
                    If stbMain.Visible Then
                        Me.Height += 20
                        stbMain.Text = mv_ResourceManager.GetString("STATUSBAR_ACCINFO")
                    End If
                End If
                If Not mv_arrObjVAT Is Nothing Then
                    RetrieveVATVoucher()
                Else
                    tabVATVoucher.Visible = False
                End If
            Else
                ' With no fields, the panel and tab are hidden and the button row moves up to
                ' PANEL_TOP.
                tabTransact.Visible = False
                pnTransDetail.Visible = False
                lblHelper.Top = PANEL_TOP
                btnOK.Top = lblHelper.Top
                btnCANCEL.Top = lblHelper.Top
                btnAdjust.Top = lblHelper.Top
                btnEntries.Top = lblHelper.Top
                btnReject.Top = lblHelper.Top
                btnApprove.Top = lblHelper.Top
                btnRefuse.Top = lblHelper.Top
                Me.Height = btnOK.Top + btnOK.Height + CONTROL_HEIGHT + 10
                If stbMain.Visible Then
                    Me.Height += 20
                    stbMain.Text = mv_ResourceManager.GetString("STATUSBAR_ACCINFO")
                End If
            End If
            mv_blnOnDisplayScreen = False
            ' The back-date mask is always added second to the cleared panel. Index 1 is therefore
            ' that mask, and it gets the extra validation handler.
            For Each ctl In pnTransDetail.Controls
                If ctl.Name = "mskDataBUSDATE" Then
                    AddHandler pnTransDetail.Controls.Item(1).Validating, AddressOf v_ctl_Validating
                End If
            Next
            ' DisplayButton runs last, after every button's visibility has been settled above.
            DisplayButton()

            Dim intFormWidth, intFormHeight As Integer
            intFormWidth = Me.Width
            intFormHeight = Me.Height
            Dim SW As Screen = Screen.PrimaryScreen
            ' Calculate the screen size
            Dim ScreenHeight As Integer = SW.Bounds.Height
            Dim ScreenWidth As Integer = SW.Bounds.Width
            ' center form
            Me.Left = CInt((ScreenWidth - intFormWidth) / 2)
            Me.Top = CInt((ScreenHeight - intFormHeight) / 2)
        Catch ex As Exception
            mv_blnOnDisplayScreen = False
            LogError.Write(ex.Message & vbCrLf & ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

    ''' <summary>
    ''' Places the eight action buttons along the bottom edge, packing visible ones leftward from
    ''' the panel's right edge. Approve is always pinned to the panel's left edge instead.
    ''' </summary>
    Private Sub DisplayButton()
        Dim iCount As Integer
        Dim iLeft As Integer
        ' Bound 7 gives eight slots, 0 to 7, matching the loop below. Array order sets
        ' right-to-left placement, with Cancel rightmost.
        Dim btnButtons(7) As Button
        btnButtons(0) = btnCANCEL
        btnButtons(1) = btnOK
        btnButtons(2) = btnAdjust
        btnButtons(3) = btnEntries
        btnButtons(4) = btnReject
        btnButtons(5) = btnApprove
        btnButtons(6) = btnRefuse
        btnButtons(7) = btnVoucher
        iLeft = pnTransDetail.Left + pnTransDetail.Width - BTN_WIDTH
        For iCount = 0 To 7
            ' Hidden buttons take no slot, so visible ones close up. Example: panel Left 10, Width
            ' 600 and BTN_WIDTH 80 put Cancel at 530, the next visible non-Approve button at 443,
            ' and so on.
            If btnButtons(iCount).Visible Then
                If btnButtons(iCount) Is btnApprove Then
                    btnButtons(iCount).Left = pnTransDetail.Left
                Else
                    btnButtons(iCount).Left = iLeft
                    iLeft -= 87
                End If
            End If
        Next iCount
    End Sub

    ''' <summary>
    ''' Marks as visible every field object whose PrintInfo differs from the all-hash marker.
    ''' Controls already on the panel are not touched here. DisplayScreen reads the Visible flag
    ''' when it creates them.
    ''' </summary>
    Private Sub ShowUserViewInfo()
        Dim i As Integer
        Dim bStop As Boolean = False

        For i = 0 To mv_arrObjFields.Length - 1
            If Not mv_arrObjFields(i) Is Nothing Then
                If mv_arrObjFields(i).PrintInfo <> "##########" Then
                    mv_arrObjFields(i).Visible = True
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fills the description labels of input controls with text looked up from the server. Text and
    ''' masked boxes show the DISPLAY value of the row whose VALUE matches their text. CODEID combos
    ''' show the securities issuer's full name.
    ''' </summary>
    Private Sub GetOtherViewInfo()
        Dim bStop As Boolean = False
        Dim ctlControl As Control
        Dim n, k, j, i As Integer
        Dim xmlNodes As XmlNodeList
        Dim v_strFieldName, v_strFieldValue, v_strRetMsg, v_strLookupList As String
        Dim objDeliveryManagement As BDSDeliveryManagement
        Dim objXMLDoc As XmlDocument
        Dim objXMLNode As XmlNode
        Dim objXMLAttribute As XmlAttribute
        Dim objLabel As Control
        Dim v_strFullName As String


        ' One XmlDocument and one delivery object are reused for every control in the loop and
        ' released in Finally.
        objXMLDoc = New XmlDocument : objDeliveryManagement = New BDSDeliveryManagement
        ' Any exception, such as a reply row lacking a fldname attribute, ends processing of all
        ' remaining controls. The exception is only logged, with no message box.
        Try
            For Each ctlControl In pnTransDetail.Controls
                If TypeOf (ctlControl) Is TextBox Or TypeOf (ctlControl) Is FlexMaskEditBox Then
                    ' Only inputs named with the input prefix and carrying a field index in Tag
                    ' are handled. Labels and the back-date mask have no Tag.
                    If InStr(ctlControl.Name, PREFIXED_MSKDATA) > 0 And Not ctlControl.Tag Is Nothing Then
                        i = CInt(ctlControl.Tag)
                        If Not mv_arrObjFields(i) Is Nothing Then
                            ' These three PrintInfo codes only set Visible on the field object.
                            ' The control itself is not changed here.
                            If mv_arrObjFields(i).PrintInfo = "03CUSTNAME" Or mv_arrObjFields(i).PrintInfo = "03ADDRESS#" Or mv_arrObjFields(i).PrintInfo = "03LICENSE#" Then
                                mv_arrObjFields(i).Visible = True
                            End If

                            If mv_arrObjFields(i).LookUp = "Y" Then
                                v_strLookupList = mv_arrObjFields(i).LookupList
                                If v_strLookupList.Length > 0 Then
                                    v_strRetMsg = modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", v_strLookupList, "", "", "", "", "", "", "", "T", "", "", "VN")
                                    objDeliveryManagement.Message(v_strRetMsg)

                                    ' The reply is expected to carry result rows as
                                    ' ObjectMessage/ObjData elements. Each child of a row holds
                                    ' one column, named by its fldname attribute.
                                    objXMLDoc.LoadXml(v_strRetMsg)
                                    xmlNodes = objXMLDoc.SelectNodes("/ObjectMessage/ObjData")
                                    ''''''''''''''''''''''''''''''''''''''
                                    'XU LY NHIEU DONG
                                    ''''''''''''''''''''''''''''''''''''''
                                    bStop = False
                                    For j = 0 To xmlNodes.Count - 1
                                        For k = 0 To xmlNodes.Item(j).ChildNodes.Count - 1
                                            objXMLNode = xmlNodes.Item(j).ChildNodes(k)
                                            objXMLAttribute = objXMLNode.Attributes.GetNamedItem("fldname")
                                            If objXMLAttribute.Value = "VALUE" Then
                                                v_strFieldValue = Trim(objXMLNode.InnerText)
                                                ' The reply value is trimmed but the control's text
                                                ' is compared exactly as shown. Leading or trailing
                                                ' spaces in the control therefore prevent a match.
                                                If ctlControl.Text = v_strFieldValue Then
                                                    For n = 0 To xmlNodes.Item(j).ChildNodes.Count - 1
                                                        objXMLNode = xmlNodes.Item(j).ChildNodes(n)
                                                        objXMLAttribute = objXMLNode.Attributes.GetNamedItem("fldname")
                                                        If objXMLAttribute.Value = "DISPLAY" Then
                                                            v_strFieldName = Trim(objXMLNode.InnerText)
                                                            bStop = True
                                                            Exit For
                                                        End If
                                                        objXMLNode = Nothing
                                                    Next
                                                    ' On a match, the DISPLAY text goes to the field's
                                                    ' description label and the row loops stop. With no
                                                    ' match, the label keeps its previous text.
                                                    If bStop Then
                                                        objLabel = pnTransDetail.Controls.Item(mv_arrObjFields(i).LabelIndex)
                                                        objLabel.Top = ctlControl.Top
                                                        objLabel.Text = v_strFieldName
                                                        ' The label follows the input's visibility, so a
                                                        ' hidden field keeps a hidden description.
                                                        objLabel.Visible = ctlControl.Visible
                                                        Exit For
                                                    Else
                                                        bStop = False
                                                    End If
                                                End If
                                            End If
                                            objXMLNode = Nothing
                                        Next
                                        ' bStop carries the match out of the inner loop, so the
                                        ' row loop also stops at the first matching row.
                                        If bStop Then Exit For
                                    Next
                                End If
                            End If
                        End If
                    End If
                ElseIf TypeOf (ctlControl) Is ComboBox Or TypeOf (ctlControl) Is ComboBoxEx Then
                    If InStr(ctlControl.Name, PREFIXED_MSKDATA) > 0 And Not ctlControl.Tag Is Nothing Then
                        i = CInt(ctlControl.Tag)
                        If Not mv_arrObjFields(i) Is Nothing Then
                            ' Only combos whose column is CODEID trigger this lookup. Other lookup
                            ' combos are left as they are.
                            If mv_arrObjFields(i).LookUp = "Y" And mv_arrObjFields(i).ColumnName = "CODEID" Then
                                ' CStr turns a Nothing SelectedValue into an empty string, and
                                ' single quotes are doubled. With no selection, the query is sent
                                ' with an empty code.
                                v_strLookupList = "SELECT FULLNAME " & _
                                                 "FROM ISSUERS ISS,SBSECURITIES SB " & _
                                                 "WHERE ISS.ISSUERID=SB.ISSUERID AND SB.CODEID='" & Replace(CStr(CType(ctlControl, ComboBoxEx).SelectedValue), "'", "''") & "'"

                                v_strRetMsg = modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", v_strLookupList, "", "", "", "", "", "", "", "T", "", "", "VN")
                                objDeliveryManagement.Message(v_strRetMsg)

                                objXMLDoc.LoadXml(v_strRetMsg)
                                xmlNodes = objXMLDoc.SelectNodes("/ObjectMessage/ObjData")

                                xmlNodes = objXMLDoc.SelectNodes("/ObjectMessage/ObjData")
                                ' Reset for each combo so a missing result shows empty text rather
                                ' than a previous combo's name.
                                v_strFullName = String.Empty
                                For j = 0 To xmlNodes.Count - 1
                                    For k = 0 To xmlNodes.Item(j).ChildNodes.Count - 1
                                        objXMLNode = xmlNodes.Item(j).ChildNodes(k)
                                        v_strFieldValue = objXMLNode.InnerText
                                        objXMLAttribute = objXMLNode.Attributes.GetNamedItem("fldname")
                                        v_strFieldName = objXMLAttribute.Value

                                        ' Every FULLNAME column in every row is read, so with
                                        ' several rows the last one's value is shown.
                                        Select Case Trim(v_strFieldName)
                                            Case "FULLNAME"
                                                v_strFullName = v_strFieldValue
                                        End Select
                                        objXMLNode = Nothing
                                    Next
                                Next
                                objLabel = pnTransDetail.Controls.Item(mv_arrObjFields(i).LabelIndex)
                                objLabel.Top = ctlControl.Top
                                objLabel.Text = v_strFullName
                                ' Unlike the text-box branch, this label is always made visible,
                                ' even when the reply was empty.
                                objLabel.Visible = True
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            LogError.Write(ex.Message & vbCrLf & ex.StackTrace, EventLogEntryType.Error)
        Finally
            objXMLDoc = Nothing
            objDeliveryManagement = Nothing
        End Try
    End Sub
#End Region

End Class
