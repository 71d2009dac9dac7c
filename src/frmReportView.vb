Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared

''' <summary>Shows the report file RptFileName (an exported report) under the title RptName.</summary>
Public Class frmReportView
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public Property RptFileName As String
    Public Property RptName As String

    Private Sub frmReportView_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim v_rptDocument As New ReportDocument
            ' The title is set before the report loads, so it stays even when Load fails and the
            ' Catch below reports the error.
            Me.Text = RptName
            ' Load opens a temporary copy of RptFileName rather than the file itself.
            v_rptDocument.Load(RptFileName, OpenReportMethod.OpenReportByTempCopy)
            ' The viewer gets a source only after Load succeeds; on failure it gets none.
            crvReport.ReportSource = v_rptDocument
        Catch ex As Exception
            LogError.Write(ex.Message + vbNewLine + ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
End Class
