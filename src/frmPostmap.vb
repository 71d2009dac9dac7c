Imports System.ComponentModel
Imports System.Linq

''' <summary>
''' The entries of a transaction (the Entries button): its postings, MI entries and VAT vouchers,
''' one grid each. The grids hold copies; OK hands the edited rows back in the three arrays (Nothing
''' for an empty list), Cancel leaves the arrays as they were. With mv_blnGridReadOnly nothing can be
''' edited.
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

    Private Shared Function ToArrayOrNothing(Of T)(ByVal pv_grdData As DataGridView) As T()
        Dim v_lstRows As BindingList(Of T) = CType(pv_grdData.DataSource, BindingList(Of T))
        Return IIf(v_lstRows.Count = 0, Nothing, v_lstRows.ToArray())
    End Function

    Private Sub frmPostmap_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            lblCaption.Text = BranchId & "  " & TellerId & "  " & BusDate & "  " & TxDesc
            grdAccounts.DataSource = CopyRows(mv_arrObjAccounts)
            grdMISEntry.DataSource = CopyRows(mv_arrObjMISEntry)
            grdVATVoucher.DataSource = CopyRows(mv_arrObjVATVoucher)
            For Each v_grdData As DataGridView In New DataGridView() {grdAccounts, grdMISEntry, grdVATVoucher}
                v_grdData.ReadOnly = mv_blnGridReadOnly
                v_grdData.AllowUserToAddRows = Not mv_blnGridReadOnly
                v_grdData.AllowUserToDeleteRows = Not mv_blnGridReadOnly
            Next
            btnOK.Enabled = Not mv_blnGridReadOnly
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
