Imports System.IO
Imports System.Reflection
Imports System.Resources
Imports System.Xml
Imports CommonLibrary

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

#Region "Member Variables"
    Private Const c_ResourceManager As String = "AppCore.frmMaster-"
    ''' <summary>Width of a tab-page button; the buttons stand 65 pixels apart.</summary>
    Private Const tabpage_Button_POS_WIDTH As Integer = 60

    Private mv_dblWindowSizeRatio_X As Double
    Private mv_dblWindowSizeRatio_Y As Double
    Private mv_strXMLFldMaster As String
    Private mv_xmlDocumentMaster As XmlDocument
    ''' <summary>The key clause of the record shown, as GetLogMaster looks up its pending change.</summary>
    Private mv_strRecordKey As String
#End Region

#Region "Constructors"
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        ' The form buttons are told apart inside Button_Click.
        For Each v_btn As Button In New Button() {btnOK, btnApply, btnCancel, btnExternal, btnNavigate, btnReject, btnApprove}
            AddHandler v_btn.Click, AddressOf Button_Click
        Next
    End Sub

    ''' <summary>
    ''' A child screen of a detail tab (Button_Click): the detail object, its mode and key, and
    ''' the parent record it belongs to. pv_strCaption is the parent's tab caption, shown until the
    ''' object's own title is loaded.
    ''' </summary>
    Public Sub New(ByVal pv_strTableName As String, ByVal pv_intExeFlag As Integer, ByVal pv_strLanguage As String, _
                   ByVal pv_strModuleCode As String, ByVal pv_strObjectName As String, ByVal pv_strLocalObject As String, _
                   ByVal pv_strCaption As String, ByVal pv_strTellerId As String, ByVal pv_strTellerRight As String, _
                   ByVal pv_strGroupCareBy As String, ByVal pv_strAuthString As String, ByVal pv_strBranchId As String, _
                   ByVal pv_strBusDate As String, ByVal pv_strKeyFieldName As String, ByVal pv_strKeyFieldType As String, _
                   ByVal pv_strKeyFieldValue As String, ByVal pv_strLinkValue As String, ByVal pv_strLinkField As String, _
                   ByVal pv_strParentValue As String, ByVal pv_strParentObject As String, ByVal pv_strParentModule As String, _
                   ByVal pv_arrParentFields() As CFieldMaster, ByVal pv_strParentClause As String, _
                   ByVal pv_strCompanyCode As String, ByVal pv_strNextDate As String, ByVal pv_strObjCareBy As String)
        Me.New()
        TableName = pv_strTableName
        ExeFlag = pv_intExeFlag
        UserLanguage = pv_strLanguage
        ModuleCode = pv_strModuleCode
        ObjectName = pv_strObjectName
        LocalObject = pv_strLocalObject
        Me.Text = pv_strCaption
        TellerId = pv_strTellerId
        TellerRight = pv_strTellerRight
        GroupCareBy = pv_strGroupCareBy
        AuthString = pv_strAuthString
        BranchId = pv_strBranchId
        BusDate = pv_strBusDate
        KeyFieldName = pv_strKeyFieldName
        KeyFieldType = pv_strKeyFieldType
        KeyFieldValue = pv_strKeyFieldValue
        LinkValue = pv_strLinkValue
        LinkField = pv_strLinkField
        ParentValue = pv_strParentValue
        ParentObject = pv_strParentObject
        ParentModule = pv_strParentModule
        mv_arrRefObjFields = pv_arrParentFields
        ParentClause = pv_strParentClause
        CompanyCode = pv_strCompanyCode
        NextDate = pv_strNextDate
        ObjCareBy = pv_strObjCareBy
    End Sub
#End Region

#Region "Properties"
    ''' <summary>"MOD.OBJ" in upper case: the server object and the metadata key.</summary>
    Public Property ObjectName As String
    Public Property ModuleCode As String
    ''' <summary>The object's table (the part after the dot).</summary>
    Public Property TableName As String
    Public Property BranchId As String
    Public Property TellerId As String
    Public Property TellerRight As String
    Public Property GroupCareBy As String
    Public Property AuthString As String
    ''' <summary>0 view, 1 add, 2 edit, 9 approve.</summary>
    Public Property ExeFlag As Integer
    Public Property KeyFieldName As String
    ''' <summary>"C", "D" or "N".</summary>
    Public Property KeyFieldType As String
    Public Property KeyFieldValue As String
    Public Property NextDate As String
    Public Property CompanyCode As String
    Public Property LinkValue As String
    Public Property LinkField As String
    Public Property ParentValue As String
    Public Property ParentObject As String
    Public Property ParentModule As String
    Public Property ParentClause As String
    Public Property LocalObject As String
    ''' <summary>Any value but "NONE" (a pending change read by GetLogMaster) stops OnSave.</summary>
    Public Property FlagLog As String = "NONE"
    Public Property ObjCareBy As String
    Public Property ObjAutoID As String
    Public Property IsRiskManagement As Boolean

    ''' <summary>The business date, dd/MM/yyyy.</summary>
    Public Property BusDate() As String
        Get
            Return mv_strBusDate
        End Get
        Set(ByVal Value As String)
            mv_strBusDate = Value
        End Set
    End Property

    Public Property UserLanguage() As String
        Get
            Return mv_strLanguage
        End Get
        Set(ByVal Value As String)
            mv_strLanguage = Value
        End Set
    End Property

    Public Property ResourceManager() As ResourceManager
        Get
            Return mv_resourceManager
        End Get
        Set(ByVal Value As ResourceManager)
            mv_resourceManager = Value
        End Set
    End Property

    ''' <summary>The button that started the save (set in Button_Click).</summary>
    Public ReadOnly Property attrSaveButtonType() As SaveButtonType
        Get
            Return mv_saveButtonType
        End Get
    End Property
#End Region

#Region "Form Events"
    ''' <summary>
    ''' Builds the screen from the metadata. The static texts come first, so that the object's
    ''' title from the metadata is the caption the save messages name.
    ''' </summary>
    Private Sub frmMaster_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            mv_resourceManager = New ResourceManager(c_ResourceManager & UserLanguage, [Assembly].GetExecutingAssembly())
            LoadResource(Me)
            ' While the screen is built, filling and setting the combos is not a user's change.
            mv_blnIsLoading = True
            LoadScreen()
            LoadTabPageControl()
            DisplayButton()
            LoadDetailData()
            ShowScreenBasedOnActionFlag()
        Catch ex As Exception
            LogError.Write("Error source: AppCore.frmMaster." & ObjectName & ".frmMaster_Load" & vbNewLine & _
                           "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ResourceManager.GetString("InitDialogFailed"), MsgBoxStyle.Information, "FlexCustodian")
        Finally
            mv_blnIsLoading = False
        End Try
    End Sub

    Private Sub OnClose()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sends the DELETE of one detail record of pv_strObjName, found by its key column and value,
    ''' with the parent record it belongs to.
    ''' </summary>
    Private Sub OnDeleteDetail(ByVal pv_strKeyField As String, ByVal pv_strKeyValue As String, ByVal pv_strObjName As String, _
                               ByVal pv_strParentObject As String, ByVal pv_strParentClause As String)
        Dim v_strMsg As String = BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", pv_strObjName, "DELETE", "", "", "", "", "", "", "", "", "T", _
                                                pv_strParentObject, pv_strParentClause, "VN")
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(v_strMsg)
        Dim v_xmlEntry As XmlElement = v_xmlDocument.DocumentElement.AppendChild(v_xmlDocument.CreateElement("ObjData")).AppendChild(v_xmlDocument.CreateElement("Entry"))
        v_xmlEntry.SetAttribute("fldname", pv_strKeyField)
        v_xmlEntry.InnerText = pv_strKeyValue
        v_strMsg = v_xmlDocument.OuterXml
        Dim v_strSource As String = String.Empty, v_lngErrorCode As Long, v_strErrorMessage As String = String.Empty
        If New BDSDeliveryManagement().Message(v_strMsg) <> 0 Then
            GetErrorFromMessage(v_strMsg, v_strSource, v_lngErrorCode, v_strErrorMessage, UserLanguage)
            MsgBox(v_strErrorMessage, MsgBoxStyle.Information, Me.Text)
        End If
    End Sub

    ''' <summary>
    ''' Sends the decision (APPROVE or REJECT) on the pending change of the record shown. As OnSave
    ''' does, the server's error is shown and the screen stays; on success the resource's message
    ''' (@ the screen's title) is shown and the screen closes.
    ''' </summary>
    Private Sub OnDecide(ByVal pv_strAction As String, ByVal pv_strSuccessKey As String)
        Dim v_strMsg As String = BuildXMLObjMsg("", BranchId, "", TellerId, LocalObject, "O", ObjectName, pv_strAction, "", mv_strRecordKey, "", "", "", "", "", "", "T", _
                                                ParentObject, ParentClause, "VN")
        Dim v_strSource As String = String.Empty, v_strErrorMessage As String = String.Empty
        Try
            Dim v_lngErrorCode As Long = New BDSDeliveryManagement().Message(v_strMsg)
            If v_lngErrorCode <> 0 Then
                GetErrorFromMessage(v_strMsg, v_strSource, v_lngErrorCode, v_strErrorMessage, UserLanguage)
                MsgBox(v_strErrorMessage, vbInformation + vbOKOnly, Me.Text)
            Else
                MsgBox(Replace(ResourceManager.GetString(pv_strSuccessKey), "@", Me.Text), MsgBoxStyle.Information + vbOKOnly, "FlexCustodian")
                OnClose()
            End If
        Catch ex As Exception
            LogError.Write("Error source: AppCore.frmMaster." & ObjectName & ".OnDecide" & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

    ''' <summary>Writes the grid's visible columns and rows, tab separated, to a file the user picks.</summary>
    Private Sub OnExport(ByVal pv_grid As GridEx)
        Using v_dlgSave As New SaveFileDialog
            v_dlgSave.Filter = "Text (*.txt)|*.txt|All files (*.*)|*.*"
            If v_dlgSave.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Dim v_lstColumns As New List(Of Xceed.Grid.Column)
            For v_intColumn As Integer = 0 To pv_grid.Columns.Count - 1
                If pv_grid.Columns(v_intColumn).Visible Then v_lstColumns.Add(pv_grid.Columns(v_intColumn))
            Next
            Using v_writer As New StreamWriter(v_dlgSave.FileName)
                v_writer.WriteLine(String.Join(vbTab, v_lstColumns.Select(Function(c) c.Title)))
                For v_intRow As Integer = 0 To pv_grid.DataRows.Count - 1
                    Dim v_row As Xceed.Grid.CellRow = pv_grid.DataRows.Item(v_intRow)
                    v_writer.WriteLine(String.Join(vbTab, v_lstColumns.Select(Function(c) Convert.ToString(v_row.Cells(c.FieldName).Value))))
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Shows the sub-fields (SubField "Y") that belong to their parent's current value, that is
    ''' where the value of PDefName followed by ColumnName is the FieldName, and hides the others;
    ''' pv_blnShowAll shows every sub-field.
    ''' </summary>
    Private Sub ToggleFirstTabBasicAdvancedShow(ByVal pv_blnShowAll As Boolean)
        For Each v_field As CFieldMaster In mv_arrObjFields
            If v_field IsNot Nothing AndAlso v_field.SubField = "Y" AndAlso v_field.TabIndex >= 0 Then
                Dim v_pnl As Control = tabMaster.TabPages(v_field.TabIndex).Controls(v_field.GroupIndex)
                Dim v_blnVisible As Boolean = pv_blnShowAll OrElse GetFieldValueByName(v_field.PDefName) & v_field.ColumnName = v_field.FieldName
                v_pnl.Controls(v_field.ControlIndex).Visible = v_blnVisible
                v_pnl.Controls(v_field.CaptionIndex).Visible = v_blnVisible
            End If
        Next
    End Sub

    ''' <summary>A double click on a detail row opens it, for editing where the tab allows it.</summary>
    Private Sub Grid_DblClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ClickTabButton(sender, "_Edit", "_View")
    End Sub

    ''' <summary>The grid selects the clicked row itself.</summary>
    Private Sub Grid_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>Enter opens the current detail row, Delete deletes the selected ones.</summary>
    Private Sub Grid_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Enter
                ClickTabButton(sender, "_Edit", "_View")
            Case Keys.Delete
                ClickTabButton(sender, "_Delete")
        End Select
    End Sub

    ''' <summary>Runs the first enabled tab-page button, in the given order, of the grid's tab page.</summary>
    Private Sub ClickTabButton(ByVal pv_sender As Object, ByVal ParamArray pv_arrSuffixes() As String)
        Dim v_ctrl As Control = TryCast(pv_sender, Control)
        If v_ctrl Is Nothing Then v_ctrl = tabMaster.SelectedTab
        Do Until v_ctrl Is Nothing OrElse TypeOf v_ctrl Is TabPage
            v_ctrl = v_ctrl.Parent
        Loop
        If v_ctrl Is Nothing Then Exit Sub
        For Each v_strSuffix As String In pv_arrSuffixes
            For Each v_btn As Control In v_ctrl.Controls
                If TypeOf v_btn Is Button AndAlso v_btn.Enabled AndAlso v_btn.Name.EndsWith(v_strSuffix) Then
                    Button_Click(v_btn, EventArgs.Empty)
                    Exit Sub
                End If
            Next
        Next
    End Sub
#End Region

End Class
