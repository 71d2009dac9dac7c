' Builds the columns of an Xceed grid from a field schema returned by PrepareSearchParams,
' translates the captions of labels, group boxes and buttons from the form's resource manager, and
' routes the form's button clicks. LoadGridExSchema stores the schema's key-field list in the
' grid's Tag, and Button_Click later reads that Tag as the detail key field when it opens or
' deletes detail rows. Button_Click handles the fixed dialog buttons by recording the button kind
' and calling a handler. Data buttons fill one field control from an inventory value. Tab-page
' buttons open a child frmMaster for insert, edit or view, or delete the selected detail rows, and
' most of these reload the tab's detail data afterwards.
Imports System.Resources
Imports CommonLibrary
Imports System.Windows.Forms
Imports Xceed.Grid
Imports System.Data
Imports System.EventArgs
Imports Microsoft.VisualBasic
Imports System.Text
Imports System.Xml

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

#Region " Member Variables "
        ' khai bao bien
    Private mv_strLanguage As String ' bien mo ta ngon ngu nguoi dung dang chon
    Private mv_resourceManager As Resources.ResourceManager ' bien mo ta cac chuoi su dung cho giao dien (Label, Text)
    ''' <summary>
    ''' Records which fixed button started the current action; Button_Click sets it just before
    ''' calling that button's handler, so it always holds the kind of the last fixed button pressed.
    ''' </summary>
    Private mv_saveButtonType As SaveButtonType
    ''' <summary>
    ''' Declared WithEvents here, and Button_Click compares the sender against it by reference to
    ''' route navigation clicks to OnNavigate.
    ''' </summary>
    Protected WithEvents btnNavigate As System.Windows.Forms.Button
#End Region
#Region " Standard Interface Methods "

    ''' <summary>
    ''' Rebuilds the grid's columns from the schema of v_strObjMsg and returns the table name, where
    ''' clause and order-by through the ByRef arguments. The per-field arrays are parallel and read
    ''' from index 1 up to the field count. When the schema has no fields, the grid is left empty
    ''' and the three outputs are blanked.
    ''' </summary>
    Private Sub LoadGridExSchema(ByVal v_Grid As GridEx, ByVal v_strObjMsg As String, ByRef v_ObjectName As String, ByRef v_SearchSQL As String, ByRef v_OrderBy As String)
        Dim l_lngErrorCode As Long, l_strLogMsg As String
        l_lngErrorCode = 0
        ' Module path written into the error log entry; it includes the current ObjectName so the
        ' entry shows which object's grid failed.
        Dim c_ModuleName As String = "AppCore.frmMaster." & ObjectName & ".LoadGridExSchema"

        Dim l_objMsgBDS As BDSDeliveryManagement
        l_objMsgBDS = New BDSDeliveryManagement

        Dim l_objDOMDoc As XmlDocument
        l_objDOMDoc = New XmlDocument

        Dim l_arrCaptions() As String
        Dim l_arrFormatFields() As String
        Dim l_arrFieldTypes() As String
        Dim l_arrFieldNames() As String
        Dim l_arrDataTypes() As String
        Dim l_arrLabels() As String
        Dim l_arrWidth() As Integer
        Dim l_arrControlType() As String
        Dim l_arrLookUpData() As String
        Dim l_arrLookUpMember() As String
        Dim l_arrLookUpSource() As String
        Dim l_arrLookUpDataFields() As String
        Dim l_arrValueList() As String
        Dim l_intNumFields As Integer
        Dim l_intColumnLoop As Integer
        Dim l_WhereClause As String
        Dim l_OrderBy As String
        Dim l_strTableName As String
        Dim l_arrBtnVisibility() As String
        Dim l_FromClause As String
        Dim l_strLastChange As String
        Dim l_MainKeyFields As String
        Dim l_strApplGroup As String
        Dim l_strCmdSQL As String

        Dim l_dtmDateOper1 As String
        Dim l_strStart1 As String
        Dim l_strGroupBy1 As String

        Try
            ' Fills the parallel per-field arrays (names, captions, type codes, formats, widths,
            ' visibility) plus the field count, key fields, table name, where clause and order-by.
            ' The trailing literal arguments are fixed values for every grid schema load made
            ' here.
            Call PrepareSearchParams(UserLanguage, v_strObjMsg _
                    , l_strCmdSQL, l_FromClause, l_WhereClause, l_strTableName, l_strLastChange _
                    , l_arrFieldNames, l_arrCaptions, l_arrFieldTypes, l_arrLabels, l_arrDataTypes, l_arrControlType, l_arrFormatFields, l_arrBtnVisibility, l_arrWidth _
                    , l_arrLookUpData, l_arrLookUpMember, l_arrLookUpSource, l_arrLookUpDataFields, l_arrValueList _
                    , l_MainKeyFields, l_strApplGroup, l_intNumFields, l_dtmDateOper1, l_strStart1, l_OrderBy, l_strGroupBy1 _
                    , "N", "N", 0, "", "Y", "T", "", "N", "" _
                    )

            ' Rows and columns are cleared before the field count is checked, so a reload never
            ' keeps columns from an earlier schema, even when the new schema is empty.
            v_Grid.DataRows.Clear()
            v_Grid.Columns.Clear()
            If l_intNumFields > 0 Then
                ' Button_Click later casts this Tag to a string and uses it as the cell name of
                ' the detail key, so it must name a column added below.
                v_Grid.Tag = l_MainKeyFields
                v_ObjectName = l_strTableName
                v_SearchSQL = l_WhereClause
                v_OrderBy = l_OrderBy
                ' The loop starts at 1 because the arrays from PrepareSearchParams are read as
                ' 1-based; index 0 is never used here.
                For l_intColumnLoop = 1 To l_intNumFields
                    ' The type code picks both the column data type and the alignment: "N" gives a
                    ' right-aligned Double column, "D" a centered String column (dates are kept as
                    ' text), and any other code a left-aligned String column.
                    Select Case l_arrFieldTypes(l_intColumnLoop)
                        Case "N"
                            v_Grid.Columns.Add(New Column(l_arrFieldNames(l_intColumnLoop), GetType(Double)))
                            v_Grid.Columns(l_arrFieldNames(l_intColumnLoop)).HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
                        Case "D"
                            v_Grid.Columns.Add(New Column(l_arrFieldNames(l_intColumnLoop), GetType(String)))
                            v_Grid.Columns(l_arrFieldNames(l_intColumnLoop)).HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center

                        Case Else
                            v_Grid.Columns.Add(New Column(l_arrFieldNames(l_intColumnLoop), GetType(String)))
                            v_Grid.Columns(l_arrFieldNames(l_intColumnLoop)).HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Left

                    End Select

                    ' Format specifier, title and width are all taken from the same loop index, so
                    ' the arrays must stay aligned with l_arrFieldNames.
                    v_Grid.Columns(l_arrFieldNames(l_intColumnLoop)).FormatSpecifier = l_arrFormatFields(l_intColumnLoop)
                    v_Grid.Columns(l_arrFieldNames(l_intColumnLoop)).Title = l_arrCaptions(l_intColumnLoop)
                    v_Grid.Columns(l_arrFieldNames(l_intColumnLoop)).Width = l_arrWidth(l_intColumnLoop)
                    ' The column is hidden only when the flag is exactly "N", since the comparison
                    ' is case-sensitive; "Y", an empty string or "n" all leave it visible.
                    v_Grid.Columns(l_arrFieldNames(l_intColumnLoop)).Visible = IIf(String.Compare(l_arrBtnVisibility(l_intColumnLoop), "N") <> 0, True, False)
                    ' The handlers are attached to the data row template's cells, so rows built
                    ' from the template carry the double-click and key-up handling; the template
                    ' is not cleared here, so a repeated load adds handlers again for reused field
                    ' names.
                    AddHandler v_Grid.DataRowTemplate.Cells(l_arrFieldNames(l_intColumnLoop)).DoubleClick, AddressOf Grid_DblClick
                    ' add KeyUp event
                    AddHandler v_Grid.DataRowTemplate.Cells(l_arrFieldNames(l_intColumnLoop)).KeyUp, AddressOf Grid_KeyUp
                Next l_intColumnLoop
            Else
                ' Blanking the outputs keeps the caller from reusing the table, filter or ordering
                ' of a previous schema when the new one has no fields.
                v_ObjectName = String.Empty
                v_SearchSQL = String.Empty
                v_OrderBy = String.Empty
            End If

        Catch ex As Exception
            ' The error code is never changed from 0 in this method, so the log identifies the
            ' failure only by module path and exception message.
            l_strLogMsg = "Error source: " & c_ModuleName & vbNewLine & _
                    "Error code: " & l_lngErrorCode.ToString & vbNewLine & _
                    "Error message: " & ex.Message & _
                    vbNewLine & l_strLogMsg
            LogError.Write(l_strLogMsg, EventLogEntryType.Error)
            ' The exception is not rethrown, so the caller carries on. The ByRef outputs keep
            ' whatever values they had when the failure happened, and the grid may be left partly
            ' built.
            MsgBox(ResourceManager.GetString("InitDialogFailed"), MsgBoxStyle.Information, "FlexCustodian")
            Exit Sub
        Finally
            l_objDOMDoc = Nothing
            l_objMsgBDS = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Walks the control tree and sets each label, group box and button caption from the resource
    ''' string keyed by the control's Name. It recurses into group boxes and panels only, so
    ''' controls inside other containers keep their design-time text. ResourceManager.GetString
    ''' returns Nothing for a missing key, which leaves that control's text empty.
    ''' </summary>
    Private Sub LoadResource(ByRef pv_ctrl As Control)
        Dim l_ctrl As Control
        For Each l_ctrl In pv_ctrl.Controls
            If TypeOf l_ctrl Is Label Then
                CType(l_ctrl, Label).Text = mv_resourceManager.GetString(l_ctrl.Name)
            ElseIf TypeOf l_ctrl Is GroupBox Then
                CType(l_ctrl, GroupBox).Text = mv_resourceManager.GetString(l_ctrl.Name)
                LoadResource(l_ctrl)
            ElseIf TypeOf l_ctrl Is Button Then
                CType(l_ctrl, Button).Text = mv_resourceManager.GetString(l_ctrl.Name)
            ElseIf TypeOf l_ctrl Is Panel Then
                LoadResource(l_ctrl)
            End If
        Next
        ' This runs at the end of every call, including the recursive ones, so the form title is
        ' set once per container visited.
        Me.Text = mv_resourceManager.GetString("frmMaster")
    End Sub

    ''' <summary>
    ''' Single click handler for the form's buttons. Fixed dialog buttons are matched by reference;
    ''' generated buttons are matched by name prefix and carry an index in their Tag.
    ''' </summary>
    Private Sub Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim l_lngErrorNumber As Long
        l_lngErrorNumber = 0
        Dim c_ModuleName As String = "AppCore.frmMaster." & ObjectName & ".Button_Click"

        Dim l_Control As Control
        Dim l_intFieldIdx As Integer
        Dim l_Grid As GridEx

        Dim l_TabIdx As Integer
        Dim l_PanelIdx As Integer
        Dim l_GridIdx As Integer
        Dim l_Panel As Panel
        Dim l_strDetailKeyField As String
        Dim l_strFullObjName As String
        Dim l_MainKeyValue As String
        Dim l_Control2Fill As Control
        Dim l_intExeFlag As Integer
        Dim l_strInvName As String
        Dim l_strInvFormat As String
        Dim l_strInvValue As String
        Dim l_strObjName As String
        Dim l_strModuleCode As String
        Dim l_strSQL As String

        Dim l_frmChild As frmMaster
        Dim l_Dlg As DialogResult

        Dim l_Row As Integer
        Dim l_strKeyFieldValue As String

        Try
            ' get the control
            If sender Is btnOK Then
                ' Each fixed button sets mv_saveButtonType before its handler runs. The Exit Sub
                ' stops the name-prefix checks below from also treating that button as a generated
                ' one.
                mv_saveButtonType = SaveButtonType.OKButton
                OnSave()
                Exit Sub
            ElseIf sender Is btnApply Then
                mv_saveButtonType = SaveButtonType.ApplyButton
                OnSave()
                Exit Sub
            ElseIf sender Is btnCancel Then
                mv_saveButtonType = SaveButtonType.CancelButton
                OnClose()
                Exit Sub
            ElseIf sender Is btnExternal Then
                mv_saveButtonType = SaveButtonType.ExternalButton
                OnExternalField()
                Exit Sub
            ElseIf sender Is btnNavigate Then
                mv_saveButtonType = SaveButtonType.NavigateButton
                OnNavigate()
                Exit Sub
            ElseIf sender Is btnReject Then
                mv_saveButtonType = SaveButtonType.RejectButton
                OnReject()
                Exit Sub
            ElseIf sender Is btnApprove Then
                mv_saveButtonType = SaveButtonType.ApproveButton
                OnApprove()
                Exit Sub
            End If

            ' Past this point the sender is assumed to be a generated control whose Name carries
            ' one of the known prefixes; a sender of any other name falls through with no action.
            l_Control = CType(sender, Control)
            ' btnData button
            If l_Control.Name.IndexOf(PREFIXED_BTNDATA) <> -1 Then
                ' For data buttons, the Tag holds the index of the field in mv_arrObjFields; a
                ' missing entry ends the click silently.
                l_intFieldIdx = CType(l_Control.Tag, Integer)

                ' check whether the field can be found
                If mv_arrObjFields(l_intFieldIdx) Is Nothing Then Exit Sub

                l_strInvName = mv_arrObjFields(l_intFieldIdx).InvName
                l_strInvFormat = mv_arrObjFields(l_intFieldIdx).InvFormat
                ' The value comes from the inventory named by the field's InvName, formatted with
                ' its InvFormat.
                l_strInvValue = GetInventoryValue(l_strInvName, l_strInvFormat)

                l_TabIdx = mv_arrObjFields(l_intFieldIdx).TabIndex
                l_PanelIdx = mv_arrObjFields(l_intFieldIdx).GroupIndex

                ' The target control is found by position: tab page at TabIndex, panel at
                ' GroupIndex within it, then the control at ControlIndex within the panel. For
                ' example, 1, 0, 3 means the fourth control of the first panel on the second tab
                ' page.
                l_Panel = CType(tabMaster.TabPages.Item(l_TabIdx).Controls.Item(l_PanelIdx), Panel)
                l_Control2Fill = l_Panel.Controls.Item(mv_arrObjFields(l_intFieldIdx).ControlIndex)

                ' fill data back to the control
                l_Control2Fill.Text = l_strInvValue

                ' btnTabPage button
            ElseIf l_Control.Name.IndexOf(PREFIXED_BTNTABPAGE) <> -1 Then
                ' For tab-page buttons, the Tag holds the tab index, which also indexes
                ' mv_arrObjGroups.
                l_TabIdx = CInt(l_Control.Tag)

                If IsNumeric(l_TabIdx) Then
                    ' Builds a filter on the master key for the child form. Single quotes are
                    ' doubled, so the value 001'A gives KeyFieldName = '001''A'. Dates are wrapped
                    ' in TO_DATE with the dd/MM/yyyy pattern, and numbers are still quoted. Any
                    ' other key type leaves l_strSQL as Nothing.
                    Select Case KeyFieldType
                        Case "C"
                            l_strSQL = KeyFieldName + " = '" & Replace(GetControlValueByName(KeyFieldName, "V"), "'", "''") & "'"
                        Case "D"
                            l_strSQL = KeyFieldName + " = TO_DATE('" & Replace(GetControlValueByName(KeyFieldName, "V"), "'", "''") & "', 'dd/MM/yyyy')"
                        Case "N"
                            l_strSQL = KeyFieldName + " = '" & Replace(GetControlValueByName(KeyFieldName, "V").ToString, "'", "''") & "'"
                    End Select

                    If mv_arrObjGroups(l_TabIdx) IsNot Nothing Then
                        ' Only grid groups (GRTYPE "G") have actions; the panel and grid are then
                        ' located by the group's PANELIDX and GRIDIDX.
                        If mv_arrObjGroups(l_TabIdx).GRTYPE = "G" Then
                            l_PanelIdx = mv_arrObjGroups(l_TabIdx).PANELIDX
                            l_GridIdx = mv_arrObjGroups(l_TabIdx).GRIDIDX

                            l_Panel = CType(tabMaster.TabPages.Item(l_TabIdx).Controls.Item(l_PanelIdx), Panel)
                            l_Grid = CType(l_Panel.Controls.Item(l_GridIdx), GridEx)

                            l_strKeyFieldValue = KeyFieldValue
                            ' The detail key field comes from the grid's Tag, which
                            ' LoadGridExSchema set to the schema's key fields.
                            l_strDetailKeyField = CType(l_Grid.Tag, String)

                            l_strFullObjName = mv_arrObjGroups(l_TabIdx).OBJNAME
                            ' A qualified name such as OD.ODPROBRKAF splits into module OD and
                            ' object ODPROBRKAF. A name with no dot, or one that starts with a
                            ' dot, keeps the form's own ModuleCode and uses the whole name as the
                            ' object.
                            If l_strFullObjName.IndexOf(".") > 0 Then
                                l_strModuleCode = l_strFullObjName.Substring(0, l_strFullObjName.IndexOf("."))
                                l_strObjName = l_strFullObjName.Substring(l_strFullObjName.IndexOf(".") + 1)
                            Else
                                l_strModuleCode = ModuleCode
                                l_strObjName = l_strFullObjName
                            End If

                            ' A button whose name contains "_Reresh" gets no action. Other names
                            ' are matched by substring in the order below, so the first match
                            ' decides the action.
                            If l_Control.Name.IndexOf("_Reresh") = -1 Then

                                If l_Control.Name.IndexOf("_Insert") <> -1 Then

                                    ' The exe flag passed to the child form is 1 for insert, 2 for
                                    ' edit and 0 for view. Insert starts with an empty detail key
                                    ' value.
                                    l_intExeFlag = 1
                                    l_MainKeyValue = String.Empty

                                    ' This object opens a search form over ODFEEBRK instead of a
                                    ' child frmMaster, linked to the master through the key field
                                    ' value.
                                    Select Case l_strObjName
                                        Case "ODPROBRKAF"
                                            Dim frmOdBrk As frmSearch

                                            frmOdBrk = New frmSearch(mv_strLanguage)

                                            frmOdBrk.BusDate = BusDate
                                            frmOdBrk.TableName = "ODFEEBRK"
                                            frmOdBrk.ModuleCode = ModuleCode
                                            frmOdBrk.AuthCode = "NYNNYYYYNN"
                                            frmOdBrk.CMDTYPE = "V"
                                            frmOdBrk.IsLocalSearch = "N"
                                            frmOdBrk.SearchOnInit = False
                                            frmOdBrk.BranchId = BranchId
                                            frmOdBrk.TellerId = TellerId
                                            frmOdBrk.LinkValue = l_strKeyFieldValue
                                            frmOdBrk.ShowDialog()
                                            ' ShowDialog is modal, so the detail grid is reloaded
                                            ' only after the search form closes.
                                            Call LoadDetailData(tabMaster.TabPages.Item(l_TabIdx).Name)
                                        Case Else
                                            ' The child form receives the detail key field, the
                                            ' master's key value and field list, and the key
                                            ' filter built above, so it can work within the
                                            ' current master record.
                                            l_frmChild = New frmMaster(l_strObjName, l_intExeFlag, UserLanguage, l_strModuleCode _
                                                    , l_strFullObjName, "N", tabMaster.TabPages(l_TabIdx).Text _
                                                    , TellerId, TellerRight, GroupCareBy, AuthString, BranchId, BusDate _
                                                    , l_strDetailKeyField, KeyFieldType, l_MainKeyValue _
                                                    , LinkValue, LinkField, l_strKeyFieldValue, ObjectName, ModuleCode _
                                                    , mv_arrObjFields, l_strSQL, "", "", "")
                                            l_Dlg = l_frmChild.ShowDialog()
                                            Call LoadDetailData(tabMaster.TabPages.Item(l_TabIdx).Name)
                                    End Select

                                ElseIf l_Control.Name.IndexOf("_Edit") <> -1 Then
                                    ' edit detail
                                    l_MainKeyValue = Trim(CStr(CType(l_Grid.CurrentRow, Xceed.Grid.DataRow).Cells(l_strDetailKeyField).Value))
                                    ' The edit key is read from the grid's current row; if that
                                    ' row is not a data row, the cast throws and the click ends in
                                    ' the catch block.
                                    l_intExeFlag = 2
                                    l_frmChild = New frmMaster(l_strObjName, l_intExeFlag, UserLanguage, l_strModuleCode _
                                                            , l_strFullObjName, "N", tabMaster.TabPages(l_TabIdx).Text _
                                                            , TellerId, TellerRight, GroupCareBy, AuthString, BranchId, BusDate _
                                                            , l_strDetailKeyField, KeyFieldType, l_MainKeyValue _
                                                            , LinkValue, LinkField, l_strKeyFieldValue, ObjectName, ModuleCode _
                                                            , mv_arrObjFields, l_strSQL, "", "", "")
                                    l_Dlg = l_frmChild.ShowDialog()
                                    Call LoadDetailData(tabMaster.TabPages.Item(l_TabIdx).Name)
                                ElseIf l_Control.Name.IndexOf("_Delete") <> -1 Then
                                    ' delete detail
                                    If MsgBox(mv_resourceManager.GetString("DelConfirm"), MsgBoxStyle.YesNo + MsgBoxStyle.Question, Me.Text) = MsgBoxResult.Yes Then
                                        ' Every data row is checked against the selection, and
                                        ' OnDeleteDetail is called once per selected row; the grid
                                        ' is reloaded only once, after all deletions.
                                        For l_Row = 0 To l_Grid.DataRows.Count - 1
                                            If l_Grid.SelectedRows.Contains(l_Grid.DataRows.Item(l_Row)) Then
                                                l_MainKeyValue = Trim(CStr(CType(l_Grid.DataRows.Item(l_Row), CellRow).Cells(l_strDetailKeyField).Value))
                                                ' grid delete should be handled generalised in the OnDeleteDetail'
                                                Call OnDeleteDetail(l_strDetailKeyField, l_MainKeyValue, l_strFullObjName, ObjectName, l_strSQL)
                                            End If
                                        Next l_Row
                                        ' refresh screen after delete'
                                        Call LoadDetailData(tabMaster.TabPages.Item(l_TabIdx).Name)
                                    End If
                                ElseIf l_Control.Name.IndexOf("_View") <> -1 Then
                                    ' View mode opens the child with the current row's key, and
                                    ' unlike insert, edit and delete, it does not reload the
                                    ' detail data afterwards.
                                    l_intExeFlag = 0
                                    l_MainKeyValue = Trim(CType(CType(l_Grid.CurrentRow, Xceed.Grid.DataRow).Cells(l_strDetailKeyField).Value, String))
                                    l_frmChild = New frmMaster(l_strObjName, l_intExeFlag, UserLanguage, l_strModuleCode _
                                                             , l_strFullObjName, "N", tabMaster.TabPages(l_TabIdx).Text _
                                                             , TellerId, TellerRight, GroupCareBy, AuthString, BranchId, BusDate _
                                                             , l_strDetailKeyField, KeyFieldType, l_MainKeyValue _
                                                             , LinkValue, LinkField, l_strKeyFieldValue, ObjectName, ModuleCode _
                                                             , mv_arrObjFields, l_strSQL, "", "", "")
                                    l_Dlg = l_frmChild.ShowDialog()
                                ElseIf l_Control.Name.IndexOf("_First") <> -1 Then
                                    ' do nothing
                                ElseIf l_Control.Name.IndexOf("_Previous") <> -1 Then
                                    ' do nothing
                                ElseIf l_Control.Name.IndexOf("_Next") <> -1 Then
                                    ' do nothing
                                ElseIf l_Control.Name.IndexOf("_Last") <> -1 Then
                                    ' do nothing
                                ElseIf l_Control.Name.IndexOf("_Export") <> -1 Then
                                    ' The export acts on the grid located above for this tab's
                                    ' group.
                                    OnExport(l_Grid)
                                End If

                            End If

                        End If
                    End If

                End If

                Exit Sub
            End If

        Catch ex As Exception
            ' Failures are logged only; no message is shown to the user, and the click simply
            ' ends.
            LogError.Write("Error source: " & c_ModuleName & vbNewLine & _
                                        "Error code: " & l_lngErrorNumber.ToString & vbNewLine & _
                                        "Error message: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub
#End Region

End Class
