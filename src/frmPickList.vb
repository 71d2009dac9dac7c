Imports System.Resources
Imports System.Reflection
Imports System.Linq
Imports System.Xml

''' <summary>
''' The list the helper dialogs share: rows of a reply (its ObjData children) shown in columns, a
''' text box that narrows them to the rows holding its text, and OK / double click to pick one.
''' Each dialog fills it in LoadData and takes what it gives back from the picked row in OnPick.
''' </summary>
Public Class frmPickList
    Private Const c_ResourceManager As String = "AppCore.frmPickList-"

    Protected mv_strLanguage As String
    Protected mv_resourceManager As ResourceManager
    Private mv_arrColumns() As String
    Private mv_lstRows As New List(Of XmlNode)

    Public Sub New(ByVal pv_strLanguage As String)
        MyBase.New()
        InitializeComponent()
        mv_strLanguage = pv_strLanguage
    End Sub

#Region "Overridables"
    ''' <summary>Fills the list when the dialog opens.</summary>
    Protected Overridable Sub LoadData()
    End Sub

    ''' <summary>Takes the dialog's results from the row the user picked.</summary>
    Protected Overridable Sub OnPick(ByVal pv_xmlRow As XmlNode)
    End Sub
#End Region

#Region "Rows"
    ''' <summary>Sends the message; the reply replaces it. A server error is thrown with its text.</summary>
    Protected Sub SendMessage(ByRef pv_strMessage As String)
        Dim v_execMsg As New BDSDeliveryManagement
        Dim v_lngErr As Long, v_strSource As String = String.Empty, v_strErrMsg As String = String.Empty
        If v_execMsg.Message(pv_strMessage) <> 0 Then
            GetErrorFromMessage(pv_strMessage, v_strSource, v_lngErr, v_strErrMsg, mv_strLanguage)
            Throw New Exception(v_strErrMsg)
        End If
    End Sub

    ''' <summary>
    ''' Shows the ObjData rows of the reply. Without pv_arrColumns the columns are the fldnames of
    ''' the first row; captions and widths are optional (the column name and 100).
    ''' </summary>
    Protected Sub ShowRows(ByVal pv_strXml As String, Optional ByVal pv_arrColumns() As String = Nothing, _
                           Optional ByVal pv_arrCaptions() As String = Nothing, Optional ByVal pv_arrWidths() As Integer = Nothing)
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strXml)
        mv_lstRows = v_xmlDocument.SelectNodes("/*/ObjData").Cast(Of XmlNode).ToList()
        If pv_arrColumns Is Nothing Then
            pv_arrColumns = If(mv_lstRows.Count = 0, New String() {}, _
                mv_lstRows(0).SelectNodes("*[@fldname]").Cast(Of XmlElement).Select(Function(e) e.GetAttribute("fldname")).ToArray())
        End If
        mv_arrColumns = pv_arrColumns
        lvwData.Columns.Clear()
        For i As Integer = 0 To mv_arrColumns.Length - 1
            lvwData.Columns.Add(If(pv_arrCaptions Is Nothing, mv_arrColumns(i), pv_arrCaptions(i)), If(pv_arrWidths Is Nothing, 100, pv_arrWidths(i)))
        Next
        FilterRows()
    End Sub

    ''' <summary>The text of the row's entry for the column; "" when the row has none.</summary>
    Protected Shared Function RowValue(ByVal pv_xmlRow As XmlNode, ByVal pv_strColumn As String) As String
        Dim v_xmlEntry As XmlNode = pv_xmlRow.SelectSingleNode("*[@fldname='" & pv_strColumn & "']")
        Return IIf(v_xmlEntry Is Nothing, String.Empty, v_xmlEntry.InnerText)
    End Function

    ''' <summary>Lists the rows where some shown column holds the filter text (any case).</summary>
    Private Sub FilterRows()
        Dim v_strFilter As String = txtFilter.Text.Trim.ToUpper
        lvwData.BeginUpdate()
        lvwData.Items.Clear()
        For Each v_xmlRow As XmlNode In mv_lstRows
            Dim v_arrTexts() As String = mv_arrColumns.Select(Function(c) RowValue(v_xmlRow, c)).ToArray()
            If v_strFilter.Length = 0 OrElse v_arrTexts.Any(Function(t) t.ToUpper.Contains(v_strFilter)) Then
                Dim v_lvwItem As New ListViewItem(v_arrTexts)
                v_lvwItem.Tag = v_xmlRow
                lvwData.Items.Add(v_lvwItem)
            End If
        Next
        If lvwData.Items.Count > 0 Then lvwData.Items(0).Selected = True
        lvwData.EndUpdate()
    End Sub
#End Region

#Region "Events"
    Private Sub frmPickList_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            mv_resourceManager = New ResourceManager(c_ResourceManager & mv_strLanguage, [Assembly].GetExecutingAssembly())
            Me.Text = mv_resourceManager.GetString(Me.GetType().Name)
            btnOK.Text = mv_resourceManager.GetString("frmPickList.btnOK")
            btnCancel.Text = mv_resourceManager.GetString("frmPickList.btnCancel")
            lblFilter.Text = mv_resourceManager.GetString("frmPickList.lblFilter")
            lblCaption.Text = Me.Text
            LoadData()
        Catch ex As Exception
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

    Private Sub txtFilter_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtFilter.TextChanged
        If mv_arrColumns IsNot Nothing Then FilterRows()
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click, lvwData.DoubleClick
        Try
            If lvwData.SelectedItems.Count > 0 Then OnPick(CType(lvwData.SelectedItems(0).Tag, XmlNode))
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
#End Region
End Class
