' Shows a checked list of replication codes read from the SYNCODE table and sends the checked ones
' to the server to be refreshed, with an optional branch recovery action. On load InitDialog
' builds the language resource set, labels the controls, shows or hides the recovery button from
' RecoveryMod and calls LoadSynCode, which fills lstDATA and the mv_hSYNCMD map together. OnSubmit
' reads the checked item texts back, looks each up in that map for its command text, and packs
' them all into one ADHOC RefreshCode message. OnRecovery first asks for the branch status and
' sends RecoveryBranch only when the branch is not active. Each server call goes through
' BDSDeliveryManagement.Message, and the reply is read from the same string that held the request.
Imports CorBankBusiness
Imports CommonLibrary
Imports System.Resources
Imports System.Reflection
Imports System.Xml
Imports System.Windows.Forms

Public Class frmReplicate
    ''' <summary>
    ''' The resource base name is this prefix plus the user language, so with language "EN"
    ''' InitDialog loads "AppCore.frmReplicate-EN" from the executing assembly.
    ''' </summary>
    Private Const c_ResourceManager As String = "AppCore.frmReplicate-"

    Private mv_intExecFlag As Integer
    Private mv_strLanguage As String                ' Form Language
    Private mv_resourceManager As ResourceManager   ' Form Resource Manager

    ''' <summary>
    ''' The language given here picks the resource set and, in LoadSynCode, whether DESCOBJ or
    ''' EN_DESCOBJ is shown; UserLanguage can still change it before the form loads.
    ''' </summary>
    Public Sub New(ByVal pv_strLanguage As String)
        MyBase.New()
        InitializeComponent()
        mv_strLanguage = pv_strLanguage
    End Sub

#Region "Member Variables, Properties and Methods"
    Private mv_strModuleCode As String
    Private mv_strObjectName As String
    Private mv_strTableName As String
    ''' <summary>
    ''' Read only in InitDialog and LoadSynCode, so it must be set before the form's Load event to
    ''' have any effect on the recovery button.
    ''' </summary>
    Private mv_blnRecoveryMod As Boolean = False
    Private mv_arrObjFields() As CommonLibrary.CFieldMaster
    ''' <summary>
    ''' Maps each list item's text without its "ID::" prefix, as "MOD.OBJ: DESC", to that row's
    ''' SYNCMD; LoadSynCode fills it alongside lstDATA and OnSubmit reads it, so the two must stay
    ''' in step.
    ''' </summary>
    Private mv_hSYNCMD As Hashtable = New Hashtable()
    Private mv_strBranchId As String
    Private mv_strTellerId As String
    Private mv_strLocalObject As String

    Public Property ModuleCode() As String
        Get
            Return mv_strModuleCode
        End Get
        Set(ByVal Value As String)
            mv_strModuleCode = Value
        End Set
    End Property
    Public Property RecoveryMod() As Boolean
        Get
            Return mv_blnRecoveryMod
        End Get
        Set(ByVal Value As Boolean)
            mv_blnRecoveryMod = Value
        End Set
    End Property
    Public Property ObjectName() As String
        Get
            Return mv_strObjectName
        End Get
        Set(ByVal Value As String)
            mv_strObjectName = Value
        End Set
    End Property
    Public Property TableName() As String
        Get
            Return mv_strTableName
        End Get
        Set(ByVal Value As String)
            mv_strTableName = Value
        End Set
    End Property
    Public Property BranchId() As String
        Get
            Return mv_strBranchId
        End Get
        Set(ByVal Value As String)
            mv_strBranchId = Value
        End Set
    End Property
    Public Property TellerId() As String
        Get
            Return mv_strTellerId
        End Get
        Set(ByVal Value As String)
            mv_strTellerId = Value
        End Set
    End Property
    Public Property LocalObject() As String
        Get
            Return mv_strLocalObject
        End Get
        Set(ByVal Value As String)
            mv_strLocalObject = Value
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

    ''' <summary>
    ''' InitDialog replaces this with a new ResourceManager on Load, so a value set before the form
    ''' loads does not survive.
    ''' </summary>
    Public Property ResourceManager() As ResourceManager
        Get
            Return mv_resourceManager
        End Get

        Set(ByVal Value As ResourceManager)
            mv_resourceManager = Value
        End Set
    End Property

    ' Procedure : OnClose
    ' DateTime  : 12/02/2005 18:25
    Private Sub OnClose()
        ' Call base form close function
        Me.Close()
    End Sub

    ' Procedure : OnSubmit
    ' DateTime  : 12/02/2005 18:05
    Private Sub OnSubmit()
        Try
            Dim pp_strErrSource As String
            ' DefaultButton2 makes No the default answer, so pressing Enter on the prompt does not
            ' start replication.
            If MsgBox(mv_resourceManager.GetString("frmReplicate.ConfirmReplicate"), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Me.Text) = MsgBoxResult.Yes Then
                Cursor.Current = Cursors.WaitCursor
                ' With no item checked, confirming sends nothing and shows no message.
                If lstDATA.CheckedItems.Count > 0 Then
                    Dim pp_DATA As String
                    Dim pp_Document As XmlDocument
                    Dim pp_xmlFields As XmlElement
                    Dim pp_xmlEntry As XmlNode

                    Dim pp_errCode As Long
                    Dim pp_errDesc As String

                    Dim pp_strValue As String
                    Dim pp_strModCode As String
                    Dim pp_strObjName As String
                    Dim pp_strCMDInquiry As String
                    Dim pp_ComObj As New BDSDeliveryManagement

                    Dim pp_intDot As Integer

                    Dim pp_xmlAttribute As XmlAttribute

                    pp_Document = New XmlDocument()
                    ' The request starts as an ADHOC "RefreshCode" message for the current branch;
                    ' the checked codes are added to it below under a fields element.
                    pp_DATA = BuildXMLObjMsg("", BranchId, "", "", "Y", "O", "SA.SYNCODE", "ADHOC", "", "", _
                                  "RefreshCode", "", "", "", "", "", "T", "", "", "VN")
                    pp_Document.LoadXml(pp_DATA)
                    pp_xmlFields = pp_Document.CreateElement("fields")

                    Dim i As Integer
                    For i = 0 To lstDATA.Items.Count - 1
                        If lstDATA.GetItemChecked(i) = True Then
                            pp_strValue = lstDATA.Items(i)
                            ' Drops the row number and its "::", so "12::SA.BRANCH: Branch list"
                            ' becomes "SA.BRANCH: Branch list", the same text LoadSynCode used as
                            ' the map key.
                            pp_strValue = Mid(pp_strValue, InStr(pp_strValue, "::") + 2)
                            pp_intDot = InStr(pp_strValue, ".")
                            pp_strModCode = Mid(pp_strValue, 1, pp_intDot - 1)
                            ' The first "." and the first ":" split the key, so a module code
                            ' cannot contain "." and an object name cannot contain ":". For
                            ' "SA.BRANCH: Branch list", pp_intDot = 3 and ":" is at 10, so the
                            ' module is "SA" and the object is Mid(value, 4, 10 - 3 - 1) =
                            ' "BRANCH".
                            pp_strObjName = Mid(pp_strValue, pp_intDot + 1, InStr(pp_strValue, ":") - pp_intDot - 1)
                            ' Hashtable returns Nothing for a key it lacks, so an item whose text
                            ' matches no key makes ToString throw, and the catch below reports it
                            ' before anything is sent.
                            pp_strCMDInquiry = mv_hSYNCMD.Item(pp_strValue).ToString()

                            ' Each checked code becomes an entry element carrying MODCODE and
                            ' CMDINQUIRY attributes, with the object name as its text.
                            pp_xmlEntry = pp_Document.CreateNode(XmlNodeType.Element, "entry", "")

                            pp_xmlAttribute = pp_Document.CreateAttribute("MODCODE")
                            pp_xmlAttribute.Value = pp_strModCode
                            pp_xmlEntry.Attributes.Append(pp_xmlAttribute)

                            pp_xmlAttribute = pp_Document.CreateAttribute("CMDINQUIRY")
                            pp_xmlAttribute.Value = pp_strCMDInquiry
                            pp_xmlEntry.Attributes.Append(pp_xmlAttribute)

                            pp_xmlEntry.InnerText = pp_strObjName

                            pp_xmlFields.AppendChild(pp_xmlEntry)
                            ' Appending a node already in the tree moves it, so repeating this for
                            ' each item still leaves a single fields element as the last child of
                            ' the root.
                            pp_Document.DocumentElement.AppendChild(pp_xmlFields)
                        End If
                    Next

                    pp_DATA = pp_Document.InnerXml

                    ' DO REPLICATE
                    pp_ComObj.Message(pp_DATA)
                    ' The reply is read from pp_DATA, the variable that held the request, and its
                    ' error code and text are taken from it; only a zero code counts as success.
                    GetErrorFromMessage(pp_DATA, pp_strErrSource, pp_errCode, pp_errDesc, UserLanguage)
                    If pp_errCode <> 0 Then
                        Cursor.Current = Cursors.Default
                        MsgBox(pp_errDesc, MsgBoxStyle.Information, Me.Text)
                        Exit Sub
                    Else
                        MsgBox(mv_resourceManager.GetString("frmReplicate.SavingSuccess"), MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "FlexCustodian")
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any exception, such as a failed parse or map lookup, is written to the event log and
            ' shown, and the form stays open.
            LogError.Write("Error source: " & ex.Source & vbNewLine & "Error code: System error!" & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

    Private Sub OnRecovery()
        Try
            Dim pp_xmlDocument As XmlDocument
            Dim pp_xmlNodeList As XmlNodeList
            Dim pp_xmlField As XmlNode
            Dim i, j As Integer

            Dim pp_strFieldName, pp_strFieldValue As String
            Dim pp_DATA As String
            Dim pp_BranchStatus As String
            Dim pp_ComObj As BDSDeliveryManagement
            pp_xmlDocument = New XmlDocument()
            pp_ComObj = New BDSDeliveryManagement()
            ' The status inquiry reads VARVALUE for the BRSTATUS variable of the SYSTEM group in
            ' SYSVAR.
            pp_DATA = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.SYNCODE", "INQUIRY", "SELECT VARVALUE from SYSVAR WHERE VARNAME ='BRSTATUS' and grname ='SYSTEM'", "", "", "", "", "", "", "", "T", "", "", "VN")
            pp_ComObj.Message(pp_DATA)
            pp_xmlDocument.LoadXml(pp_DATA)
            pp_xmlNodeList = pp_xmlDocument.SelectNodes("/ObjectMessage/ObjData")

            ' Only the VARVALUE field is kept; if several rows come back, the last one wins.
            For i = 0 To pp_xmlNodeList.Count - 1
                For j = 0 To pp_xmlNodeList.Item(i).ChildNodes.Count - 1
                    pp_xmlField = pp_xmlNodeList.Item(i).ChildNodes.Item(j)
                    pp_strFieldValue = Trim(pp_xmlField.InnerText)
                    pp_strFieldName = pp_xmlField.Attributes.GetNamedItem("fldname").Value
                    Select Case Trim(pp_strFieldName)
                        Case "VARVALUE"
                            pp_BranchStatus = pp_strFieldValue
                    End Select
                    pp_xmlField = Nothing
                Next
            Next
            ' If no row comes back, pp_BranchStatus stays Nothing, which VB compares as an empty
            ' string, so the flow goes on to the recovery prompt; only "1" stops it.
            If (pp_BranchStatus = "1") Then
                MsgBox(mv_resourceManager.GetString("frmReplicate.BranchActive"), MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Me.Text)
                Exit Sub
            End If
            If MsgBox(mv_resourceManager.GetString("frmReplicate.ConfirmRecovery"), MsgBoxStyle.Question + MsgBoxStyle.YesNo + MsgBoxStyle.DefaultButton2, Me.Text) = MsgBoxResult.Yes Then
                Cursor.Current = Cursors.WaitCursor
                Dim errSource As String
                Dim errCode As Long
                Dim errDesc As String
                ' Recovery goes out as an ADHOC "RecoveryBranch" request for the branch, and its
                ' reply is checked the same way as in OnSubmit.
                pp_DATA = BuildXMLObjMsg("", BranchId, "", "", "Y", "O", "SA.SYNCODE", "ADHOC", "", "", "RecoveryBranch", "", "", "", "", "", "T", "", "", "VN")
                pp_ComObj.Message(pp_DATA)
                GetErrorFromMessage(pp_DATA, errSource, errCode, errDesc, UserLanguage)
                If errCode <> 0 Then
                    Cursor.Current = Cursors.Default
                    MsgBox(errDesc, MsgBoxStyle.Information, Me.Text)
                    Exit Sub
                Else
                    MsgBox(mv_resourceManager.GetString("frmReplicate.RecoverySuccess"), MsgBoxStyle.Information + MsgBoxStyle.OkOnly, "FlexCustodian")
                End If
            End If
        Catch ex As Exception
            LogError.Write("Error source: " & ex.Source & vbNewLine & "Error code: System error!" & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

    ' Procedure : InitDialog
    ' DateTime  : 12/02/2005 15:35
    ' Purpose   : Init dialog environment
    Private Sub InitDialog()
        ' This must run first, because LoadResource, OnSubmit and OnRecovery all read their texts
        ' through mv_resourceManager.
        mv_resourceManager = New ResourceManager(c_ResourceManager & UserLanguage, [Assembly].GetExecutingAssembly())
        LoadResource(Me)

        DoResizeForm()
        If (RecoveryMod = True) Then
            Me.btnRecovery.Visible = True
        Else
            Me.btnRecovery.Visible = False
        End If
        ' LoadSynCode makes its own server call, so the list is filled during the Load event,
        ' before the user sees the form.
        LoadSynCode()
    End Sub

    ' Procedure : LoadSynCode
    ' DateTime  : 05/06/2009 10:34
    Private Sub LoadSynCode()
        Try
            Dim pp_DATA As String
            Dim pp_Document As XmlDocument
            Dim pp_ComObj As BDSDeliveryManagement
            pp_Document = New XmlDocument()
            pp_ComObj = New BDSDeliveryManagement()
            Dim pp_xmlNodeList As XmlNodeList
            Dim pp_xmlField As XmlNode
            Dim i, j As Integer
            Dim pp_strFieldName, pp_strFieldValue As String
            Dim pp_DescObj, pp_ObjName, pp_ModCode, pp_strID, pp_strSYNCMD As String
            Dim pp_SQL As String
            If RecoveryMod = True Then
                ' ROWNUM is assigned after the inner ORDER BY, so ID numbers the rows 1, 2, 3 in
                ' ODRNUM order, and that ID becomes the "ID::" prefix of each list item.
                pp_SQL = "select ROWNUM ID,ODRNUM,MODCODE,OBJNAME,DESCOBJ,EN_DESCOBJ,SYNCMD from (SELECT ODRNUM,MODCODE,OBJNAME,DESCOBJ,EN_DESCOBJ,SYNCMD FROM SYNCODE ORDER BY ODRNUM)"
            Else
                pp_SQL = "select ROWNUM ID,ODRNUM,MODCODE,OBJNAME,DESCOBJ,EN_DESCOBJ,SYNCMD from (SELECT ODRNUM,MODCODE,OBJNAME,DESCOBJ,EN_DESCOBJ,SYNCMD FROM SYNCODE ORDER BY ODRNUM)"
            End If
            pp_DATA = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.SYNCODE", "INQUIRY", pp_SQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            pp_ComObj.Message(pp_DATA)
            pp_Document.LoadXml(pp_DATA)
            pp_xmlNodeList = pp_Document.SelectNodes("/ObjectMessage/ObjData")
            ' Both collections are cleared only after the reply has parsed, so a failed call
            ' leaves the previous list and map in place.
            lstDATA.Items.Clear()
            mv_hSYNCMD.Clear()
            ' The row variables are not reset between rows, so a field missing from one ObjData
            ' row keeps the value from the row before.
            For i = 0 To pp_xmlNodeList.Count - 1
                For j = 0 To pp_xmlNodeList.Item(i).ChildNodes.Count - 1
                    pp_xmlField = pp_xmlNodeList.Item(i).ChildNodes.Item(j)
                    pp_strFieldValue = Trim(pp_xmlField.InnerText)
                    pp_strFieldName = pp_xmlField.Attributes.GetNamedItem("fldname").Value
                    Select Case Trim(pp_strFieldName)
                        Case "MODCODE"
                            pp_ModCode = pp_strFieldValue
                        Case "OBJNAME"
                            pp_ObjName = pp_strFieldValue
                        Case "DESCOBJ"
                            ' Only one description is kept: EN_DESCOBJ when UserLanguage is "EN",
                            ' DESCOBJ for any other language.
                            If UserLanguage <> "EN" Then
                                pp_DescObj = pp_strFieldValue
                            End If
                        Case "EN_DESCOBJ"
                            If UserLanguage = "EN" Then
                                pp_DescObj = pp_strFieldValue
                            End If
                        Case "SYNCMD"
                            pp_strSYNCMD = pp_strFieldValue.Trim()
                        Case "ID"
                            pp_strID = pp_strFieldValue.Trim()
                    End Select
                    pp_xmlField = Nothing
                Next
                lstDATA.Items.Add(pp_strID & "::" & pp_ModCode & "." & pp_ObjName & ": " & pp_DescObj)
                ' Hashtable.Add throws on a key already present, so two rows with the same module,
                ' object and description stop the loop; that row's list item, added just above,
                ' stays without a map entry, and later rows are not listed.
                mv_hSYNCMD.Add(pp_ModCode & "." & pp_ObjName & ": " & pp_DescObj, pp_strSYNCMD)
            Next
        Catch ex As Exception
            LogError.Write("Error source: " & ex.Source & vbNewLine & "Error code: System error!" & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

    ' Procedure : LoadResource
    ' DateTime  : 12/02/2005 15:01
    ' Purpose   : Load resource to menu, label, button...
    Private Sub LoadResource(ByRef pv_ctrl As Control)
        Dim lv_ctl As Control
        ' Only GroupBox children are searched recursively; controls inside any other container
        ' keep their designer text. A missing resource key returns Nothing, which leaves the
        ' control's text empty.
        For Each lv_ctl In pv_ctrl.Controls
            If TypeOf lv_ctl Is Label Then
                CType(lv_ctl, Label).Text = mv_resourceManager.GetString("frmReplicate." & lv_ctl.Name)
            ElseIf TypeOf lv_ctl Is GroupBox Then
                CType(lv_ctl, GroupBox).Text = mv_resourceManager.GetString("frmReplicate." & lv_ctl.Name)
                Call LoadResource(lv_ctl)
            ElseIf TypeOf lv_ctl Is Button Then
                CType(lv_ctl, Button).Text = mv_resourceManager.GetString("frmReplicate." & lv_ctl.Name)
            ElseIf TypeOf lv_ctl Is CheckedListBox Then
                CType(lv_ctl, CheckedListBox).Text = mv_resourceManager.GetString("frmReplicate." & lv_ctl.Name)
            End If
        Next
        ' chkSelectAll is a CheckBox, which derives from ButtonBase rather than Button, so the
        ' type checks above skip it and its text is set here.
        chkSelectAll.Text = mv_resourceManager.GetString("frmReplicate.chkSelectAll")
        lblCaption.Text = mv_resourceManager.GetString("frmReplicate.lblCaption")
        ' The form title uses the bare key "frmReplicate", with no control name after it.
        Me.Text = mv_resourceManager.GetString("frmReplicate")
    End Sub

    ' Procedure : DoResizeForm
    ' DateTime  : 12/02/2005 15:19
    Private Sub DoResizeForm()
    End Sub
#End Region

#Region "Event Handle"
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Call OnClose()
    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Call OnSubmit()
    End Sub
    Private Sub frmRefreshCode_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call InitDialog()
    End Sub
    Private Sub frmRefreshCode_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Call DoResizeForm()
    End Sub
    ''' <summary>
    ''' KeyPreview is on, so Enter anywhere on the form submits and Escape closes. They act on
    ''' the key's press, so the release of a key that answered a message box starts nothing.
    ''' </summary>
    Private Sub frmRefreshCode_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Select Case e.KeyCode
            Case Keys.Escape
                Call OnClose()
            Case Keys.Enter
                Call OnSubmit()
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Checking or clearing the box sets every item the same way and overrides earlier single
    ''' choices; items can still be toggled one by one afterwards.
    ''' </summary>
    Private Sub chkSelectAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSelectAll.CheckedChanged
        Dim i As Integer
        If chkSelectAll.Checked = True Then
            For i = 0 To lstDATA.Items.Count - 1
                lstDATA.SetItemChecked(i, True)
            Next
        Else
            For i = 0 To lstDATA.Items.Count - 1
                lstDATA.SetItemChecked(i, False)
            Next
        End If
    End Sub

    Private Sub btnRecovery_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRecovery.Click
        Call OnRecovery()
    End Sub
End Class
