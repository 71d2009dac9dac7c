' Builds the editing controls on the master form's tab pages at run time from the field
' descriptors in mv_arrObjFields, and sets which pages and buttons can be used depending on
' ExeFlag. LoadTabPageControl works in two passes. The first pass fills the panel named "pn" plus
' the page name with a caption label, a description label, an editor and an optional "@" button
' for each field of that page, and records the tab, panel and control indices back on the field.
' The second pass uses those indices to find the controls again and fill lookup descriptions and
' the ListView. mv_strCCYCD and mv_strGLGRP are captured in the first pass and read in the second.
' ShowScreenBasedOnActionFlag only changes the enabled state of tab pages and buttons, using the
' first character of each page's Tag.
Imports CommonLibrary
Imports CommonLibrary.CConstantCodes
Imports CommonLibrary.CConstantMessages
Imports CommonLibrary.CConstantGeneral
Imports CommonLibrary.CStringLibrary
Imports CommonLibrary.CProcessPacket
Imports CommonLibrary.CBuildQueryMsg
Imports CommonLibrary.CCheckProcess
Imports CommonLibrary.CPopulateObjField
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports TORVIVAN.SendFiles.B14SendFiles

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Its layout is suspended and resumed around the whole control build in LoadTabPageControl,
    ''' together with the tab control and the form.
    ''' </summary>
    Protected WithEvents Panel1 As System.Windows.Forms.Panel

#Region "Declare const values of prefixed"

    ''' <summary>
    ''' Name prefixes for generated controls; each is joined with the trimmed FieldName, so one
    ''' field's caption, description, editor, ListView and button share a suffix and can be found by
    ''' name. TextBox, mask and combo editors all use the mskData prefix.
    ''' </summary>
    Private Const PREFIXED_BTNDATA As String = "btnData"
    Private Const PREFIXED_MSKDATA As String = "mskData"
    Private Const PREFIXED_LBLDESC As String = "lblDesc"
    Private Const PREFIXED_LBLCAP As String = "lblCaption"
    Private Const PREFIXED_BTNTABPAGE As String = "btnTabPage"
    Private Const PREFIXED_LTVDATA As String = "ltvData"
    ''' <summary>
    ''' Default ListView width in pixels. Like every generated editor it starts at x=207 and is
    ''' clipped so its right edge does not pass x=550; 207+232=439, so the default is never clipped.
    ''' </summary>
    Private Const LTV_WIDTH As Integer = 232

#End Region

    'Add code to refresh referance code 09/1/2015
    Dim mv_ListOfObjDataRef As List(Of ObjDataRef)

    ''' <summary>
    ''' Rebuilds every non-"G" tab page from mv_arrObjFields. Each page's Tag must be a string of at
    ''' least one character, because its first character is read. Fields are placed by GroupName,
    ''' which must equal the page's Name. The indices stored on each field (TabIndex, GroupIndex,
    ''' CaptionIndex, LabelIndex, ControlIndex, ButtonIndex) are positions in the Controls
    ''' collections as added here, so adding or removing panel controls afterwards would make them
    ''' point at the wrong control.
    ''' </summary>
    Private Sub LoadTabPageControl()
        Dim i_LoopIndex As Integer
        Dim I_TabIdx As Integer
        Dim I_GroupIndx As Integer
        Dim lngCtl As Long = 0
        Dim ltv As ListView
        Dim txtedt As TextBox
        Dim mskedt As FlexMaskEditBox
        Dim comboex As ComboBoxEx
        Dim SubGroupScreen As Panel
        Dim i_nPosY As Integer
        Dim l_blnTagEnabled As Boolean
        Dim i_findpos As Integer
        Dim I_CurIdx As Integer
        Dim I_MaxIdx As Integer
        Dim i_leftPos As Integer
        Dim i_ctrWidth As Integer
        Dim l_intRowCount As Integer
        Dim l_intNumOfField As Integer
        Dim l_strFuncName As String = "AppCore.frmMaster." & ObjectName & ".LoadTabPageControl"
        Dim l_strTagGroupName As String
        Dim l_strPanelName As String
        Dim l_strTagValue As String
        Dim l_strTagFieldValue As String
        Dim l_ctrl As Control
        'Tao moi 1 E2E
        Dim l_obj As New BDSDeliveryManagement
        Dim l_strLKPList As String
        Dim l_strData As String

        ' Layout is suspended so that adding many controls does not relayout after each one; it is
        ' resumed only after both passes finish.
        Me.tabMaster.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        Try
            'Load Control to each tab page
            If tabMaster.TabPages.Count > 0 Then
                For i_LoopIndex = 0 To tabMaster.TabPages.Count - 1
                    ' The first character of the Tag drives behaviour here and in
                    ' ShowScreenBasedOnActionFlag; Substring(0, 1) needs a non-empty Tag.
                    l_strTagValue = CStr(Me.tabMaster.TabPages(i_LoopIndex).Tag)
                    l_strTagGroupName = tabMaster.TabPages(i_LoopIndex).Name
                    ' Pages whose Tag starts with "G" get no generated controls.
                    If l_strTagValue.Substring(0, 1) = "G" Then
                        Continue For
                    End If
                    ' Only the child whose name is "pn" plus the page name is filled; other
                    ' children of the page are only suspended and resumed.
                    l_strPanelName = "pn" & tabMaster.TabPages(i_LoopIndex).Name
                    ' Each page is made the selected page while it is filled, and page 0 is
                    ' selected again after the loop.
                    tabMaster.SelectedIndex = i_LoopIndex

                    For Each l_ctrl In tabMaster.TabPages(i_LoopIndex).Controls
                        l_ctrl.SuspendLayout()
                        If l_ctrl.Name = l_strPanelName Then
                            l_ctrl.Show()

                            SubGroupScreen = l_ctrl
                            ' Clearing first makes a rebuild start from an empty panel, so the
                            ' stored control indices count only the controls added below.
                            SubGroupScreen.Controls.Clear()
                            SubGroupScreen.Tag = 0
                            SubGroupScreen.AutoScroll = True
                            SubGroupScreen.Visible = True

                            ' The whole field array is scanned for every page and filtered by
                            ' GroupName, so a field appears only on the page whose Name matches
                            ' it.
                            l_intNumOfField = mv_arrObjFields.GetLength(0)
                            I_CurIdx = 0
                            l_intRowCount = 0
                            If l_intNumOfField > 0 Then
                                Dim k_LoopIndex As Integer
                                For k_LoopIndex = 0 To l_intNumOfField - 1
                                    ' Empty slots in the array are allowed and skipped, here and
                                    ' in the second pass.
                                    If mv_arrObjFields(k_LoopIndex) Is Nothing Then
                                        Continue For
                                    End If
                                    If mv_arrObjFields(k_LoopIndex).GroupName <> l_strTagGroupName Then
                                        Continue For
                                    End If
                                    Dim lb, lbDesc As Label
                                    lb = New Label
                                    lbDesc = New Label
                                    lb.Visible = mv_arrObjFields(k_LoopIndex).Visible
                                    lbDesc.Text = mv_arrObjFields(k_LoopIndex).TagLookUpDesc
                                    ' The description label is shown only for text or mask editors
                                    ' that have a TagLookUpDesc and either LookUp = "Y" or a
                                    ' SearchCode; combos and ListViews never show it.
                                    If mv_arrObjFields(k_LoopIndex).TagLookUpDesc.Trim.Length > 0 And mv_arrObjFields(k_LoopIndex).LookUp = "Y" _
                                    And (mv_arrObjFields(k_LoopIndex).ControlType.Trim = "T" Or mv_arrObjFields(k_LoopIndex).ControlType.Trim = "M") Then
                                        lbDesc.Visible = True
                                    ElseIf mv_arrObjFields(k_LoopIndex).TagLookUpDesc.Trim.Length > 0 And mv_arrObjFields(k_LoopIndex).SearchCode.Length > 0 _
                                    And (mv_arrObjFields(k_LoopIndex).ControlType.Trim = "T" Or mv_arrObjFields(k_LoopIndex).ControlType.Trim = "M") Then
                                        lbDesc.Visible = True
                                    Else
                                        lbDesc.Visible = False
                                    End If
                                    ' Rows are 25 pixels apart starting at 10; for example the
                                    ' fourth visible row (l_intRowCount = 3) sits at y=85. The row
                                    ' count only moves past visible controls, so a hidden field
                                    ' shares the y of the next one.
                                    i_nPosY = 10 + l_intRowCount * 25

                                    lb.Top = i_nPosY
                                    lb.Left = 5

                                    ' The caption spans x=5 to 205, leaving a 2-pixel gap before
                                    ' every editor at x=207.
                                    lb.Width = 200

                                    ' Mandatory fields show a red caption, others blue.
                                    If mv_arrObjFields(k_LoopIndex).Mandatory = True Then
                                        lb.ForeColor = Color.Red
                                    Else
                                        lb.ForeColor = Color.Blue
                                    End If
                                    lb.Tag = mv_arrObjFields(k_LoopIndex).ValidTag
                                    'Add 09/04/2013
                                    'Load lang
                                    If UserLanguage = "VN" Then
                                        ' Caption is used when UserLanguage is "VN", EnCaption for
                                        ' any other language.
                                        lb.Text = mv_arrObjFields(k_LoopIndex).Caption
                                    Else
                                        lb.Text = mv_arrObjFields(k_LoopIndex).EnCaption
                                    End If

                                    ' With right-to-left reading order the caption text is placed
                                    ' against the label's right edge, next to the editor.
                                    lb.RightToLeft = System.Windows.Forms.RightToLeft.Yes
                                    lb.Name = PREFIXED_LBLCAP & Trim(mv_arrObjFields(k_LoopIndex).FieldName)

                                    'Xac dinh cac truong cua cac control doi tuong
                                    l_blnTagEnabled = False
                                    ' l_blnTagEnabled is only used when TagField is set; otherwise
                                    ' each editor takes the field's own Enabled flag.
                                    l_strTagFieldValue = String.Empty
                                    If mv_arrObjFields(k_LoopIndex).TagField.Trim.Length > 0 Then
                                        ' If the trimmed TagValue starts with "[", it is a list of
                                        ' bracketed values and the field is enabled only when the
                                        ' other field's current value is one of them. For example,
                                        ' TagValue "[A][B]" with the TagField holding "B" gives
                                        ' enabled, and with "C" disabled. If TagValue has no "["
                                        ' or does not start with one, Enabled is used.
                                        i_findpos = mv_arrObjFields(k_LoopIndex).TagValue.Trim.IndexOf("[")
                                        If i_findpos = 0 Then
                                            l_strTagFieldValue = GetFieldValueByName(mv_arrObjFields(k_LoopIndex).TagField)
                                            If mv_arrObjFields(k_LoopIndex).TagValue.IndexOf("[" & l_strTagFieldValue & "]") >= 0 Then
                                                l_blnTagEnabled = True
                                            End If
                                        Else
                                            l_blnTagEnabled = mv_arrObjFields(k_LoopIndex).Enabled
                                        End If
                                    End If

                                    ' The editor is created and configured here but added to the
                                    ' panel only after the two labels, so its index always follows
                                    ' theirs.
                                    Select Case Trim(mv_arrObjFields(k_LoopIndex).ControlType)
                                        Case "L"
                                            'Khai bao ltv
                                            ltv = New ListView
                                            ltv.Visible = mv_arrObjFields(k_LoopIndex).Visible
                                            ltv.Top = i_nPosY

                                            ' ListViews always start at x=207 and keep that as
                                            ' i_leftPos, so their description label also starts at
                                            ' 207.
                                            i_leftPos = 207
                                            ltv.Left = i_leftPos
                                            i_ctrWidth = LTV_WIDTH
                                            If 550 < i_leftPos + i_ctrWidth Then
                                                i_ctrWidth = 550 - i_leftPos
                                            End If
                                            ltv.Width = i_ctrWidth

                                            ' Each generated editor's Tag holds its index in
                                            ' mv_arrObjFields, which lets shared event handlers
                                            ' find the field that raised the event.
                                            ltv.Tag = k_LoopIndex
                                            ltv.Font = New  _
                                                Font("Tahoma", 8.0!, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
                                            ltv.FullRowSelect = True
                                            ltv.GridLines = True
                                            ltv.HeaderStyle = ColumnHeaderStyle.Nonclickable
                                            ltv.View = View.Details
                                            ltv.Name = PREFIXED_LTVDATA & Trim(mv_arrObjFields(k_LoopIndex).FieldName)
                                        Case "T"
                                            txtedt = New TextBox
                                            txtedt.Visible = mv_arrObjFields(k_LoopIndex).Visible
                                            txtedt.Top = i_nPosY

                                            i_leftPos = 207
                                            txtedt.Left = i_leftPos
                                            ' Text width is 15 pixels per character, clipped at
                                            ' x=550. For example, FieldLength 10 gives 150 pixels,
                                            ' but FieldLength 30 gives 450 and 207+450=657 > 550,
                                            ' so the width becomes 343.
                                            i_ctrWidth = mv_arrObjFields(k_LoopIndex).FieldLength * 15
                                            If 550 < i_leftPos + i_ctrWidth Then
                                                i_ctrWidth = 550 - i_leftPos
                                            End If
                                            ' MaxLength keeps the unclipped FieldLength, so a
                                            ' clipped box still accepts the full number of
                                            ' characters.
                                            txtedt.MaxLength = mv_arrObjFields(k_LoopIndex).FieldLength
                                            txtedt.Width = i_ctrWidth

                                            txtedt.Tag = k_LoopIndex

                                            ' A TagField overrides the field's Enabled flag with
                                            ' the result worked out above.
                                            If mv_arrObjFields(k_LoopIndex).TagField.Trim.Length > 0 Then
                                                txtedt.Enabled = l_blnTagEnabled

                                            Else
                                                txtedt.Enabled = mv_arrObjFields(k_LoopIndex).Enabled
                                            End If
                                            ' With ExeFlag 2 the key field and risk fields are
                                            ' locked, and with ExeFlag 0 every editor is locked.
                                            ' Other ExeFlag values keep the state set above.
                                            If ExeFlag = 2 Then
                                                If String.Compare(mv_arrObjFields(k_LoopIndex).FieldName, KeyFieldName) = 0 _
                                                 Or mv_arrObjFields(k_LoopIndex).RiskField = True Then
                                                    txtedt.Enabled = False
                                                End If
                                            ElseIf ExeFlag = 0 Then
                                                txtedt.Enabled = False
                                            End If
                                            txtedt.Name = PREFIXED_MSKDATA & Trim(mv_arrObjFields(k_LoopIndex).FieldName)
                                            'Set gia tri mac dinh
                                            If Len(Trim(mv_arrObjFields(k_LoopIndex).FieldValue)) > 0 Then
                                                ' Initial text comes from FieldValue first, then
                                                ' from FillDefinitionDescription when DefDesc is
                                                ' set, then from DefaultValue. Numeric fields are
                                                ' passed to FormatNumericTextbox except when the
                                                ' text came from DefDesc.
                                                txtedt.Text = Trim(mv_arrObjFields(k_LoopIndex).FieldValue)
                                                If mv_arrObjFields(k_LoopIndex).DataType = "N" Then
                                                    FormatNumericTextbox(txtedt)
                                                End If
                                            ElseIf mv_arrObjFields(k_LoopIndex).DefDesc.Length > 0 Then
                                                txtedt.Text = FillDefinitionDescription(k_LoopIndex)
                                            Else
                                                If mv_arrObjFields(k_LoopIndex).DataType = "N" Then
                                                    txtedt.Text = Trim(mv_arrObjFields(k_LoopIndex).DefaultValue)
                                                    FormatNumericTextbox(txtedt)
                                                Else
                                                    txtedt.Text = Trim(mv_arrObjFields(k_LoopIndex).DefaultValue)
                                                End If
                                            End If


                                            ' Text and mask editors share the same GotFocus and
                                            ' Validating handlers, told apart by Tag.
                                            AddHandler txtedt.GotFocus, New EventHandler(AddressOf mskData_GotFocus)
                                            AddHandler txtedt.Validating, New System.ComponentModel.CancelEventHandler(AddressOf mskData_Validating)

                                            lbDesc.Top = i_nPosY

                                            ' The description label starts 2 pixels right of the
                                            ' editor. With the clipped 343-pixel box,
                                            ' 207+343+2=552 reaches x=550, so i_ctrWidth becomes
                                            ' 0. The label width itself is set later from the
                                            ' panel width, not from i_ctrWidth.
                                            i_leftPos = txtedt.Left + txtedt.Width + 2
                                            If i_leftPos >= 550 Then
                                                i_ctrWidth = 0
                                            Else
                                                i_ctrWidth = 550 - i_leftPos
                                            End If

                                            If Trim(mv_arrObjFields(k_LoopIndex).DataType) = "P" Then
                                                ' Fields with DataType "P" are masked with
                                                ' asterisks.
                                                txtedt.PasswordChar = "*"c
                                            End If
                                            ' When ExeFlag is 2 and IsRiskManagement is set, this
                                            ' replaces the locking above: only risk fields are
                                            ' editable. A risk field locked a few lines earlier is
                                            ' enabled again, and every other field, including the
                                            ' key field, is disabled.
                                            If ExeFlag = 2 And IsRiskManagement Then
                                                txtedt.Enabled = mv_arrObjFields(k_LoopIndex).RiskField
                                            End If

                                        Case "M"
                                            mskedt = New FlexMaskEditBox
                                            mskedt.Visible = mv_arrObjFields(k_LoopIndex).Visible
                                            mskedt.Top = i_nPosY

                                            i_leftPos = 207
                                            mskedt.Left = i_leftPos
                                            i_ctrWidth = mv_arrObjFields(k_LoopIndex).FieldLength * 15
                                            If 550 < i_leftPos + i_ctrWidth Then
                                                i_ctrWidth = 550 - i_leftPos
                                            End If
                                            mskedt.Width = i_ctrWidth

                                            mskedt.Tag = k_LoopIndex
                                            mskedt.PromptChar = "_"
                                            ' DataType "N" makes a numeric mask and "C" an
                                            ' alphanumeric one, both without literal characters in
                                            ' the value. Any other DataType is treated as a date
                                            ' mask that keeps its literals.
                                            If Trim(mv_arrObjFields(k_LoopIndex).DataType) = "N" Then
                                                mskedt.MaskCharInclude = False
                                                mskedt.FieldType = FlexMaskEditBox._FieldType.NUMERIC
                                            ElseIf Trim(mv_arrObjFields(k_LoopIndex).DataType) = "C" Then
                                                mskedt.MaskCharInclude = False
                                                mskedt.FieldType = FlexMaskEditBox._FieldType.ALFA
                                            Else
                                                mskedt.MaskCharInclude = True
                                                mskedt.FieldType = FlexMaskEditBox._FieldType.DATE_
                                            End If
                                            ' The mask comes from InputMask, and MaxLength from
                                            ' FieldLength as for text boxes; the width follows the
                                            ' same 15-per-character rule.
                                            mskedt.Mask = mv_arrObjFields(k_LoopIndex).InputMask
                                            mskedt.MaxLength = mv_arrObjFields(k_LoopIndex).FieldLength

                                            If mv_arrObjFields(k_LoopIndex).TagField.Trim.Length > 0 Then
                                                mskedt.Enabled = l_blnTagEnabled
                                            Else
                                                mskedt.Enabled = mv_arrObjFields(k_LoopIndex).Enabled
                                            End If
                                            If ExeFlag = 2 Then
                                                If String.Compare(mv_arrObjFields(k_LoopIndex).FieldName, KeyFieldName) = 0 _
                                                Or mv_arrObjFields(k_LoopIndex).RiskField = True Then
                                                    mskedt.Enabled = False
                                                End If
                                            ElseIf ExeFlag = 0 Then
                                                mskedt.Enabled = False
                                            End If
                                            mskedt.Name = PREFIXED_MSKDATA & Trim(mv_arrObjFields(k_LoopIndex).FieldName)

                                            'Set gia tri mac dinh
                                            If Len(Trim(mv_arrObjFields(k_LoopIndex).FieldValue)) > 0 Then
                                                mskedt.Text = Trim(mv_arrObjFields(k_LoopIndex).FieldValue)

                                            ElseIf Len(Trim(mv_arrObjFields(k_LoopIndex).DefaultValue)) > 0 Then
                                                mskedt.Text = Trim(mv_arrObjFields(k_LoopIndex).DefaultValue)

                                            ElseIf Trim(mv_arrObjFields(k_LoopIndex).DataType) = "N" Then
                                                mskedt.Text = "0"
                                            ElseIf Trim(mv_arrObjFields(k_LoopIndex).DataType) = "D" AndAlso ExeFlag = 1 Then
                                                mskedt.Text = BusDate
                                            End If

                                            AddHandler mskedt.GotFocus, New EventHandler(AddressOf mskData_GotFocus)
                                            AddHandler mskedt.Validating, New System.ComponentModel.CancelEventHandler(AddressOf mskData_Validating)

                                            lbDesc.Top = i_nPosY

                                            i_leftPos = mskedt.Left + mskedt.Width + 2
                                            If i_leftPos >= 550 Then
                                                i_ctrWidth = 0
                                            Else
                                                i_ctrWidth = 550 - i_leftPos
                                            End If
                                            If ExeFlag = 2 And IsRiskManagement Then
                                                mskedt.Enabled = mv_arrObjFields(k_LoopIndex).RiskField
                                            End If
                                        Case "C"
                                            comboex = New ComboBoxEx
                                            ' The DropDown style lets the user type into the combo
                                            ' as well as pick from the list.
                                            comboex.DropDownStyle = ComboBoxStyle.DropDown

                                            comboex.Top = i_nPosY

                                            i_leftPos = 207
                                            comboex.Left = i_leftPos
                                            ' Combos are at least 225 pixels wide: FieldLength up
                                            ' to 15 gives 225, so FieldLength 10 ends at
                                            ' 207+225=432. Longer fields use 15 per character and
                                            ' are clipped at x=550 like the other editors.
                                            If mv_arrObjFields(k_LoopIndex).FieldLength <= 15 Then
                                                i_ctrWidth = 150 + 75
                                            Else
                                                i_ctrWidth = mv_arrObjFields(k_LoopIndex).FieldLength * 15
                                            End If
                                            If 550 < i_leftPos + i_ctrWidth Then
                                                i_ctrWidth = 550 - i_leftPos
                                            End If
                                            comboex.Width = i_ctrWidth

                                            comboex.Tag = k_LoopIndex
                                            If mv_arrObjFields(k_LoopIndex).TagField.Trim.Length > 0 Then
                                                comboex.Enabled = l_blnTagEnabled
                                            Else
                                                comboex.Enabled = mv_arrObjFields(k_LoopIndex).Enabled
                                            End If

                                            If ExeFlag = 2 Then
                                                ' Same locking rule as for text and mask editors.
                                                If String.Compare(mv_arrObjFields(k_LoopIndex).FieldName, KeyFieldName) = 0 _
                                                Or mv_arrObjFields(k_LoopIndex).RiskField = True Then
                                                    comboex.Enabled = False
                                                End If
                                            ElseIf ExeFlag = 0 Then
                                                comboex.Enabled = False
                                            End If
                                            comboex.Name = PREFIXED_MSKDATA & Trim(mv_arrObjFields(k_LoopIndex).FieldName)
                                            comboex.DropDownStyle = ComboBoxStyle.DropDown

                                            AddHandler comboex.SelectedIndexChanged, New EventHandler(AddressOf cboData_SelectedIndexChanged)

                                            lbDesc.Top = i_nPosY

                                            i_leftPos = comboex.Left + comboex.Width + 2
                                            If i_leftPos >= 550 Then
                                                i_ctrWidth = 0
                                            Else
                                                i_ctrWidth = 550 - i_leftPos
                                            End If
                                            If ExeFlag = 2 And IsRiskManagement Then
                                                comboex.Enabled = mv_arrObjFields(k_LoopIndex).RiskField
                                            End If

                                            'Load combo desc: neu combo co mo ta thi check la ref hay
                                            ' A separate BindingContext per combo keeps combos
                                            ' bound to the same data source from sharing one
                                            ' current position.
                                            comboex.BindingContext = New System.Windows.Forms.BindingContext()
                                            ' A LookupList fills the combo from the shared
                                            ' reference data list; a TagList below can also fill
                                            ' it, so both sources may apply to one combo.
                                            If mv_arrObjFields(k_LoopIndex).LookupList.Trim.Length > 0 Then
                                                FillComboExRefData(mv_ListOfObjDataRef, comboex, mv_arrObjFields(k_LoopIndex).FieldName, UserLanguage)
                                            End If

                                            'Voi loai combo nhung do du lieu tu cac ma ref lay tren bo
                                            'can phai dua ved bo de lay du lieu
                                            l_strLKPList = mv_arrObjFields(k_LoopIndex).TagList
                                            ' TagList holds the lookup request text. The
                                            ' "<$TAGFIELD>" placeholder is replaced with the
                                            ' current value of the field named in TagField, so the
                                            ' items depend on another field's value at build time.
                                            If l_strLKPList.Trim.Length > 0 Then
                                                If mv_arrObjFields(k_LoopIndex).TagField.Length > 0 Then
                                                    l_strTagFieldValue = GetFieldValueByName(mv_arrObjFields(k_LoopIndex).TagField)
                                                    l_strLKPList = l_strLKPList.Replace("<$TAGFIELD>", l_strTagFieldValue)
                                                End If

                                                ' The request is wrapped as an "SA.LOOKUP" "INQUIRY"
                                                ' message with the current branch and teller.
                                                l_strData = BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", _
                                                "SA.LOOKUP", _
                                                "INQUIRY", l_strLKPList, "", "", "", "", "", "", "", "T", "", "", "VN")
                                                ' l_strData as it stands after this call is both
                                                ' stored on the field as TagListData and used to
                                                ' fill the combo, so the combo's items come from
                                                ' that string.
                                                l_obj.Message(l_strData)
                                                mv_arrObjFields(k_LoopIndex).TagListData = l_strData
                                                'Fill du lieu vao combo
                                                FillComboEx(l_strData, comboex, "", UserLanguage)
                                            End If

                                    End Select
                                    'hien thi Description
                                    lbDesc.Tag = mv_arrObjFields(k_LoopIndex).LookupCheck
                                    ' For text, mask and combo editors i_leftPos is 2 pixels past
                                    ' the editor's right edge; for a ListView it is still 207.
                                    lbDesc.Left = i_leftPos
                                    ' The description label ends 100 pixels short of the panel's
                                    ' right edge.
                                    lbDesc.Width = SubGroupScreen.Width - i_leftPos - 100
                                    lbDesc.Name = PREFIXED_LBLDESC & Trim(mv_arrObjFields(k_LoopIndex).FieldName)
                                    ' Controls are added in a fixed order (caption, description,
                                    ' editor, optional button), and each index is read right after
                                    ' its control is added.
                                    SubGroupScreen.Controls.Add(lb)
                                    SubGroupScreen.Controls.Add(lbDesc)
                                    mv_arrObjFields(k_LoopIndex).CaptionIndex = SubGroupScreen.Controls.IndexOf(lb)
                                    mv_arrObjFields(k_LoopIndex).LabelIndex = SubGroupScreen.Controls.IndexOf(lbDesc)

                                    ' GroupIndex and TabIndex locate this panel again in the
                                    ' second pass:
                                    ' TabPages(TabIndex).Controls(GroupIndex).Controls(ControlIndex)
                                    ' gives the editor.
                                    mv_arrObjFields(k_LoopIndex).GroupIndex = tabMaster.TabPages(i_LoopIndex).Controls.IndexOf(SubGroupScreen)
                                    mv_arrObjFields(k_LoopIndex).TabIndex = i_LoopIndex

                                    Select Case Trim(mv_arrObjFields(k_LoopIndex).ControlType)
                                        Case "L"
                                            SubGroupScreen.Controls.Add(ltv)
                                            mv_arrObjFields(k_LoopIndex).ControlIndex = SubGroupScreen.Controls.IndexOf(ltv)
                                        Case "T"
                                            SubGroupScreen.Controls.Add(txtedt)
                                            ' Enabled text editors with a SearchCode are shown in
                                            ' green-yellow, and those with only a LookupList in
                                            ' khaki; disabled ones keep the default colour.
                                            If (Len(mv_arrObjFields(k_LoopIndex).SearchCode) > 0) And _
                                            (SubGroupScreen.Controls(SubGroupScreen.Controls.IndexOf(txtedt)).Enabled = True) Then
                                                SubGroupScreen.Controls(SubGroupScreen.Controls.IndexOf(txtedt)).BackColor = Color.GreenYellow
                                            ElseIf (Len(mv_arrObjFields(k_LoopIndex).LookupList) > 0) And _
                                            (SubGroupScreen.Controls(SubGroupScreen.Controls.IndexOf(txtedt)).Enabled = True) Then
                                                SubGroupScreen.Controls(SubGroupScreen.Controls.IndexOf(txtedt)).BackColor = Color.Khaki
                                            End If
                                            mv_arrObjFields(k_LoopIndex).ControlIndex = SubGroupScreen.Controls.IndexOf(txtedt)
                                            ' FieldValue is copied back from the control so the
                                            ' field object holds exactly what is displayed,
                                            ' including default values and numeric formatting.
                                            mv_arrObjFields(k_LoopIndex).FieldValue = txtedt.Text
                                        Case "M"
                                            SubGroupScreen.Controls.Add(mskedt)
                                            If (Len(mv_arrObjFields(k_LoopIndex).SearchCode) > 0) _
                                             AndAlso mskedt.Enabled = True Then
                                                SubGroupScreen.Controls(SubGroupScreen.Controls.IndexOf(mskedt)).BackColor = Color.GreenYellow
                                            ElseIf (Len(mv_arrObjFields(k_LoopIndex).LookupList) > 0) _
                                            AndAlso mskedt.Enabled = True Then
                                                SubGroupScreen.Controls(SubGroupScreen.Controls.IndexOf(mskedt)).BackColor = Color.Khaki
                                            End If
                                            mv_arrObjFields(k_LoopIndex).ControlIndex = SubGroupScreen.Controls.IndexOf(mskedt)
                                            mv_arrObjFields(k_LoopIndex).FieldValue = mskedt.Text
                                            ' The currency and GL group values are kept in form
                                            ' fields because the ListView fill in the second pass
                                            ' needs them, whatever the order of the fields in the
                                            ' array.
                                            If mv_arrObjFields(k_LoopIndex).FieldName = "CCYCD" Then
                                                mv_strCCYCD = mskedt.Text
                                            ElseIf mv_arrObjFields(k_LoopIndex).FieldName = "GLGRP" Then
                                                mv_strGLGRP = mskedt.Text
                                            End If
                                        Case "C"
                                            SubGroupScreen.Controls.Add(comboex)
                                            mv_arrObjFields(k_LoopIndex).ControlIndex = SubGroupScreen.Controls.IndexOf(comboex)
                                            ' The requested selection is FieldValue, then
                                            ' DefaultValue. FieldValue is then read back from
                                            ' SelectedValue, so it ends as whatever the combo
                                            ' actually selected, which can differ from the request
                                            ' if no item has that value.
                                            If Len(Trim(mv_arrObjFields(k_LoopIndex).FieldValue)) > 0 Then
                                                comboex.SelectedValue = Trim(mv_arrObjFields(k_LoopIndex).FieldValue)
                                            ElseIf Len(Trim(mv_arrObjFields(k_LoopIndex).DefaultValue)) > 0 Then
                                                comboex.SelectedValue = Trim(mv_arrObjFields(k_LoopIndex).DefaultValue)
                                            End If
                                            mv_arrObjFields(k_LoopIndex).FieldValue = CStr(DirectCast _
                                           (SubGroupScreen.Controls(mv_arrObjFields(k_LoopIndex).ControlIndex), _
                                            ComboBoxEx).SelectedValue)
                                            If mv_arrObjFields(k_LoopIndex).FieldName = "CCYCD" Then
                                                mv_strCCYCD = mv_arrObjFields(k_LoopIndex).FieldValue
                                            ElseIf mv_arrObjFields(k_LoopIndex).FieldName = "GLGRP" Then
                                                mv_strGLGRP = mv_arrObjFields(k_LoopIndex).FieldValue
                                            End If
                                            ' Combo visibility is set only after it is added and
                                            ' filled.
                                            comboex.Visible = mv_arrObjFields(k_LoopIndex).Visible
                                            comboex.Show()
                                    End Select

                                    ' The "@" button appears only when ExeFlag is 1 and InvName is
                                    ' set. It takes the description label's position and height
                                    ' and hides that label, so the two never show together.
                                    If mv_arrObjFields(k_LoopIndex).InvName.Trim.Length > 0 And ExeFlag = 1 Then
                                        Dim btndata As Button
                                        btndata = New Button
                                        btndata.Name = PREFIXED_BTNDATA & Trim(mv_arrObjFields(k_LoopIndex).FieldName)
                                        btndata.Text = "@"
                                        ' Its Tag holds the field index for Button_Click;
                                        ' ButtonIndex stays -1 for fields without a button.
                                        btndata.Tag = k_LoopIndex

                                        btndata.Top = lbDesc.Top
                                        btndata.Left = lbDesc.Left
                                        btndata.Height = lbDesc.Height
                                        btndata.Width = 24
                                        btndata.Visible = True
                                        lbDesc.Visible = False
                                        AddHandler btndata.Click, New EventHandler(AddressOf Button_Click)
                                        SubGroupScreen.Controls.Add(btndata)
                                        mv_arrObjFields(k_LoopIndex).ButtonIndex = SubGroupScreen.Controls.IndexOf(btndata)
                                    Else
                                        mv_arrObjFields(k_LoopIndex).ButtonIndex = -1
                                    End If
                                    ' A visible ListView takes four rows (100 pixels) and any
                                    ' other visible editor one row; hidden editors take no row.
                                    If SubGroupScreen.Controls.Item(mv_arrObjFields(k_LoopIndex).ControlIndex).Visible Then
                                        If mv_arrObjFields(k_LoopIndex).ControlType = "L" Then
                                            l_intRowCount = l_intRowCount + 4
                                        Else
                                            l_intRowCount = l_intRowCount + 1
                                        End If
                                        I_MaxIdx = i_nPosY
                                    End If
                                    ' I_CurIdx counts every field placed on the panel, hidden or
                                    ' not, and is kept in the panel's Tag.
                                    I_CurIdx = I_CurIdx + 1
                                Next
                            End If
                            SubGroupScreen.Tag = I_CurIdx
                        End If
                        l_ctrl.ResumeLayout()
                    Next
                Next
                'Active the first Tab page
                tabMaster.SelectedIndex = 0

                'Set gia tri default cho cac truong control
                For i_LoopIndex = 0 To l_intNumOfField - 1
                    ' Second pass. It runs after every page is built, so each lookup fill and
                    ' ListView fill sees the final FieldValue of every field and the captured
                    ' CCYCD and GLGRP. l_intNumOfField holds the array length only if a matching
                    ' panel was found on some page.
                    If mv_arrObjFields(i_LoopIndex) Is Nothing Then
                        Continue For
                    End If
                    ' Only text or mask fields with a non-empty FieldValue get a description fill;
                    ' the SearchCode fill takes priority over the LookUp fill when a field has
                    ' both.
                    If Len(mv_arrObjFields(i_LoopIndex).SearchCode) > 0 Or
                            mv_arrObjFields(i_LoopIndex).LookUp = "Y" Then
                        I_TabIdx = mv_arrObjFields(i_LoopIndex).TabIndex
                        I_GroupIndx = mv_arrObjFields(i_LoopIndex).GroupIndex

                        ' The panel and editor are found again from the indices stored in the
                        ' first pass.
                        SubGroupScreen = tabMaster.TabPages(I_TabIdx).Controls(I_GroupIndx)
                        l_ctrl = SubGroupScreen.Controls(mv_arrObjFields(i_LoopIndex).ControlIndex)

                        If mv_arrObjFields(i_LoopIndex).ControlType = "T" Or
                             mv_arrObjFields(i_LoopIndex).ControlType = "M" Then
                            If Len(mv_arrObjFields(i_LoopIndex).SearchCode) > 0 And
                                 Len(mv_arrObjFields(i_LoopIndex).FieldValue) > 0 Then
                                FillControlValueBySearchCode(l_ctrl, mv_arrObjFields(i_LoopIndex).FieldValue, _
                                                            mv_arrObjFields(i_LoopIndex).FieldName)
                            ElseIf (mv_arrObjFields(i_LoopIndex).LookUp = "Y") And
                                    Len(mv_arrObjFields(i_LoopIndex).FieldValue) > 0 Then
                                FillControlValueByLookup(l_ctrl, mv_arrObjFields(i_LoopIndex).FieldValue, _
                                                        mv_arrObjFields(i_LoopIndex).FieldName)
                            End If
                        End If
                    End If

                    ' ListView fields are filled through DoFillReturnValue only when a GL group
                    ' value was captured; the currency value is passed along even if it is empty.
                    If mv_arrObjFields(i_LoopIndex).ControlType = "L" Then
                        I_TabIdx = mv_arrObjFields(i_LoopIndex).TabIndex
                        I_GroupIndx = mv_arrObjFields(i_LoopIndex).GroupIndex
                        SubGroupScreen = tabMaster.TabPages(I_TabIdx).Controls(I_GroupIndx)
                        l_ctrl = SubGroupScreen.Controls(mv_arrObjFields(i_LoopIndex).ControlIndex)
                        If mv_strGLGRP <> String.Empty Then
                            DoFillReturnValue(mv_strGLGRP, ModuleCode, CType(l_ctrl, ListView), mv_strCCYCD)
                        End If
                    End If
                Next
            End If
            Me.tabMaster.ResumeLayout()
            Me.Panel1.ResumeLayout()
            Me.ResumeLayout()
        Catch l_error As Exception
            Throw l_error
        Finally
            ' Releases the shared lookup object whether or not the build succeeded.
            l_obj = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Sets page and button enablement from ExeFlag, using the first character of each page's Tag;
    ''' pages tagged "N" are never changed, and ExeFlag values other than 0, 1 and 2 change nothing.
    ''' Only controls placed directly on a page are checked, not those inside its generated panel.
    ''' </summary>
    Private Sub ShowScreenBasedOnActionFlag()
        Dim lngCtl As Long = 0
        Dim I_LoopIndex As Integer
        Dim l_ctrl As Control
        Dim l_strTagValue As String
        Dim l_strFuncName As String = "AppCore.frmMaster." & ObjectName & ".ShowScreenBasedOnActionFlag"
        Try
            'Show cac tab tren tabpage theo action flag, add 05/11/15
            Select Case ExeFlag
                ' With ExeFlag 1, every page whose Tag does not start with "N" is disabled as a
                ' whole.
                Case 1
                    For I_LoopIndex = 0 To tabMaster.TabPages.Count - 1
                        l_strTagValue = CStr(Me.tabMaster.TabPages(I_LoopIndex).Tag)
                        If l_strTagValue.Substring(0, 1) <> "N" Then
                            tabMaster.TabPages(I_LoopIndex).Enabled = False
                        End If
                    Next
                ' With ExeFlag 2, every button directly on a non-"N" page is enabled, and each
                ' form action button is enabled only if it is visible.
                Case 2
                    For I_LoopIndex = 0 To tabMaster.TabPages.Count - 1
                        l_strTagValue = CStr(Me.tabMaster.TabPages(I_LoopIndex).Tag)
                        If l_strTagValue.Substring(0, 1) <> "N" Then
                            For Each l_ctrl In tabMaster.TabPages(I_LoopIndex).Controls
                                If TypeOf l_ctrl Is Button Then
                                    l_ctrl.Enabled = True
                                End If
                            Next
                        End If
                    Next
                    If btnApply.Visible Then
                        btnApply.Enabled = True
                    End If
                    If btnApprove.Visible Then
                        btnApprove.Enabled = True
                    End If
                    If btnExternal.Visible Then
                        btnExternal.Enabled = True
                    End If
                    If btnOK.Visible Then btnOK.Enabled = True
                    If btnReject.Visible Then btnReject.Enabled = True
                ' With ExeFlag 0, page buttons are told apart by name rather than type: any
                ' control whose name contains the btnTabPage prefix is disabled when its name also
                ' contains "_Insert", "_Edit" or "_Delete", and enabled otherwise.
                Case 0
                    For I_LoopIndex = 0 To tabMaster.TabPages.Count - 1
                        l_strTagValue = CStr(Me.tabMaster.TabPages(I_LoopIndex).Tag)
                        If l_strTagValue.Substring(0, 1) <> "N" Then
                            For Each l_ctrl In tabMaster.TabPages(I_LoopIndex).Controls
                                If l_ctrl.Name.IndexOf(PREFIXED_BTNTABPAGE) <> -1 Then
                                    If l_ctrl.Name.IndexOf("_Insert") <> -1 Or _
                                        l_ctrl.Name.IndexOf("_Edit") <> -1 Or _
                                            l_ctrl.Name.IndexOf("_Delete") <> -1 Then
                                        l_ctrl.Enabled = False
                                    Else
                                        l_ctrl.Enabled = True
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' The visible form action buttons are disabled; hidden ones keep their current
                    ' state.
                    If btnApply.Visible Then
                        btnApply.Enabled = False
                    End If
                    If btnApprove.Visible Then
                        btnApprove.Enabled = False
                    End If
                    If btnExternal.Visible Then
                        btnExternal.Enabled = False
                    End If
                    If btnOK.Visible Then btnOK.Enabled = False
                    If btnReject.Visible Then btnReject.Enabled = False
            End Select
        Catch l_er As Exception
            Throw l_er
        Finally

        End Try
    End Sub

End Class
