Imports System.ComponentModel
Imports System.Linq

''' <summary>
''' The entries of a transaction (the Entries button): its postings, MI entries and VAT vouchers,
''' one grid each. The grids hold copies; Add puts a new row in the grid shown, Delete removes the
''' selected ones; OK hands the filled rows back in the three arrays (Nothing for none), Cancel leaves
''' the arrays as they were. With mv_blnGridReadOnly nothing can be edited.
''' </summary>
Public Class frmPostmap
    Private mv_strLanguage As String

    Public Sub New(ByVal pv_strLanguage As String)
        MyBase.New()
        InitializeComponent()
        mv_strLanguage = pv_strLanguage
    End Sub

#Region "Properties"
    Public mv_arrObjAccounts() As CAccountEntry
    Public mv_arrObjMISEntry() As CIEFMISEntry
    Public mv_arrObjVATVoucher() As CVATVoucher
    Public mv_blnGridReadOnly As Boolean
    Public Property BusDate As String
    Public Property TellerId As String
    Public Property BranchId As String
    Public Property TxDesc As String
#End Region

    ''' <summary>A grid's rows: copies of the array's entries (empty slots left out).</summary>
    Private Function CopyRows(Of T As {Class, New})(ByVal pv_arrEntries() As T) As BindingList(Of T)
        Dim v_lstRows As New BindingList(Of T)
        If pv_arrEntries Is Nothing Then Return v_lstRows
        For Each v_objEntry As T In pv_arrEntries
            If v_objEntry Is Nothing Then Continue For
            Dim v_objCopy As New T
            For Each v_Property As Reflection.PropertyInfo In GetType(T).GetProperties()
                v_Property.SetValue(v_objCopy, v_Property.GetValue(v_objEntry, Nothing), Nothing)
            Next
            v_lstRows.Add(v_objCopy)
        Next
        Return v_lstRows
    End Function

    ''' <summary>The grid's rows that hold a value (a row left as Add made it is dropped), or Nothing for none.</summary>
    Private Shared Function ToArrayOrNothing(Of T As New)(ByVal pv_grdData As DataGridView) As T()
        Dim v_objBlank As New T
        Dim v_arrRows() As T = CType(pv_grdData.DataSource, BindingList(Of T)).Where(Function(r) GetType(T).GetProperties().Any( _
            Function(p) Convert.ToString(p.GetValue(r, Nothing)) <> Convert.ToString(p.GetValue(v_objBlank, Nothing)))).ToArray()
        Return IIf(v_arrRows.Length = 0, Nothing, v_arrRows)
    End Function

    Private Sub frmPostmap_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lblCaption.Text = BranchId & "  " & TellerId & "  " & BusDate & "  " & TxDesc
            grdAccounts.DataSource = CopyRows(mv_arrObjAccounts)
            grdMISEntry.DataSource = CopyRows(mv_arrObjMISEntry)
            grdVATVoucher.DataSource = CopyRows(mv_arrObjVATVoucher)
            For Each v_grdData As DataGridView In New DataGridView() {grdAccounts, grdMISEntry, grdVATVoucher}
                v_grdData.ReadOnly = mv_blnGridReadOnly
                ' Rows come from Add: Mono's grid fails on its own new-row line.
                v_grdData.AllowUserToAddRows = False
                v_grdData.AllowUserToDeleteRows = Not mv_blnGridReadOnly
            Next
            btnOK.Enabled = Not mv_blnGridReadOnly
            btnAdd.Enabled = Not mv_blnGridReadOnly
        Catch ex As Exception
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

    ''' <summary>Adds an empty row to the grid shown and starts editing its first cell.</summary>
    Private Sub btnAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Try
            Dim v_grdData As DataGridView = CType(tabEntries.SelectedTab.Controls(0), DataGridView)
            v_grdData.EndEdit()
            CType(v_grdData.DataSource, IBindingList).AddNew()
            v_grdData.CurrentCell = v_grdData.Rows(v_grdData.Rows.Count - 1).Cells(0)
            v_grdData.BeginEdit(True)
        Catch ex As Exception
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Try
            grdAccounts.EndEdit()
            grdMISEntry.EndEdit()
            grdVATVoucher.EndEdit()
            mv_arrObjAccounts = ToArrayOrNothing(Of CAccountEntry)(grdAccounts)
            mv_arrObjMISEntry = ToArrayOrNothing(Of CIEFMISEntry)(grdMISEntry)
            mv_arrObjVATVoucher = ToArrayOrNothing(Of CVATVoucher)(grdVATVoucher)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
End Class
