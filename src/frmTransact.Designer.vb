Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Creates the form's fixed controls: the code box and caption at the top, the field panel
    ''' (filled by DisplayScreen), the posting / VAT / fee tabs, the helper line and the buttons.
    ''' Only OK and Cancel show until a transaction is loaded.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblTransCode = New System.Windows.Forms.Label
        Me.mskTransCode = New AppCore.FlexMaskEditBox
        Me.lblTransCaption = New System.Windows.Forms.Label
        Me.pnTransDetail = New System.Windows.Forms.Panel
        Me.tabTransact = New System.Windows.Forms.TabControl
        Me.tabAccountEntry = New System.Windows.Forms.TabPage
        Me.tabVATVoucher = New System.Windows.Forms.TabPage
        Me.TabFEEDetails = New System.Windows.Forms.TabPage
        Me.lblHelper = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCANCEL = New System.Windows.Forms.Button
        Me.btnAdjust = New System.Windows.Forms.Button
        Me.btnEntries = New System.Windows.Forms.Button
        Me.btnReject = New System.Windows.Forms.Button
        Me.btnApprove = New System.Windows.Forms.Button
        Me.btnRefuse = New System.Windows.Forms.Button
        Me.btnVoucher = New System.Windows.Forms.Button
        Me.stbMain = New System.Windows.Forms.StatusBar
        Me.dtpValidateField = New System.Windows.Forms.DateTimePicker
        Me.Panel1.SuspendLayout()
        Me.tabTransact.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1: the code box and the transaction's caption
        '
        Me.Panel1.BackColor = System.Drawing.Color.LightSteelBlue
        Me.Panel1.Controls.Add(Me.lblTransCode)
        Me.Panel1.Controls.Add(Me.mskTransCode)
        Me.Panel1.Controls.Add(Me.lblTransCaption)
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(800, 48)
        Me.lblTransCode.Location = New System.Drawing.Point(10, 16)
        Me.lblTransCode.Name = "lblTransCode"
        Me.lblTransCode.Size = New System.Drawing.Size(110, 16)
        Me.mskTransCode.Location = New System.Drawing.Point(124, 13)
        Me.mskTransCode.MaxLength = 4
        Me.mskTransCode.Name = "mskTransCode"
        Me.mskTransCode.Size = New System.Drawing.Size(60, 20)
        Me.mskTransCode.TabIndex = 0
        Me.lblTransCaption.AutoSize = True
        Me.lblTransCaption.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold)
        Me.lblTransCaption.Location = New System.Drawing.Point(200, 15)
        Me.lblTransCaption.Name = "lblTransCaption"
        '
        'pnTransDetail: DisplayScreen puts the fields here
        '
        Me.pnTransDetail.AutoScroll = True
        Me.pnTransDetail.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnTransDetail.Location = New System.Drawing.Point(8, PANEL_TOP)
        Me.pnTransDetail.Name = "pnTransDetail"
        Me.pnTransDetail.Size = New System.Drawing.Size(BASED_PANEL_WIDTH, PANEL_HEIGHT)
        Me.pnTransDetail.TabIndex = 1
        Me.pnTransDetail.Visible = False
        '
        'tabTransact: postings, VAT vouchers, fees
        '
        Me.tabTransact.Controls.Add(Me.tabAccountEntry)
        Me.tabTransact.Controls.Add(Me.tabVATVoucher)
        Me.tabTransact.Controls.Add(Me.TabFEEDetails)
        Me.tabTransact.Location = New System.Drawing.Point(8, 364)
        Me.tabTransact.Name = "tabTransact"
        Me.tabTransact.Size = New System.Drawing.Size(BASED_PANEL_WIDTH, TABS_HEIGHT)
        Me.tabTransact.TabIndex = 2
        Me.tabTransact.Visible = False
        Me.tabAccountEntry.Name = "tabAccountEntry"
        Me.tabVATVoucher.Name = "tabVATVoucher"
        Me.TabFEEDetails.Name = "TabFEEDetails"
        '
        'lblHelper and the buttons (DisplayButton places them)
        '
        Me.lblHelper.Location = New System.Drawing.Point(8, LABEL_HELPER_TOP)
        Me.lblHelper.Name = "lblHelper"
        Me.lblHelper.Size = New System.Drawing.Size(360, 23)
        Me.lblHelper.ForeColor = System.Drawing.Color.DimGray
        For Each v_btn As System.Windows.Forms.Button In New System.Windows.Forms.Button() {btnOK, btnCANCEL, btnAdjust, btnEntries, btnReject, btnApprove, btnRefuse, btnVoucher}
            v_btn.Size = New System.Drawing.Size(BTN_WIDTH, CONTROL_HEIGHT)
            v_btn.Top = LABEL_HELPER_TOP
            v_btn.Visible = v_btn Is btnOK OrElse v_btn Is btnCANCEL
        Next
        Me.btnOK.Name = "btnOK"
        Me.btnOK.TabIndex = 3
        Me.btnCANCEL.Name = "btnCANCEL"
        Me.btnCANCEL.TabIndex = 4
        Me.btnAdjust.Name = "btnAdjust"
        Me.btnEntries.Name = "btnEntries"
        Me.btnReject.Name = "btnReject"
        Me.btnApprove.Name = "btnApprove"
        Me.btnRefuse.Name = "btnRefuse"
        Me.btnVoucher.Name = "btnVoucher"
        '
        'stbMain (shown for a transaction with a LCHK field) and the date picker the checks use
        '
        Me.stbMain.Name = "stbMain"
        Me.stbMain.Visible = False
        Me.dtpValidateField.Name = "dtpValidateField"
        Me.dtpValidateField.Visible = False
        '
        'frmTransact
        '
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.pnTransDetail)
        Me.Controls.Add(Me.tabTransact)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCANCEL)
        Me.Controls.Add(Me.btnAdjust)
        Me.Controls.Add(Me.btnEntries)
        Me.Controls.Add(Me.btnReject)
        Me.Controls.Add(Me.btnApprove)
        Me.Controls.Add(Me.btnRefuse)
        Me.Controls.Add(Me.btnVoucher)
        ' Added after the buttons, so it is drawn behind them.
        Me.Controls.Add(Me.lblHelper)
        Me.Controls.Add(Me.stbMain)
        Me.Controls.Add(Me.dtpValidateField)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.Name = "frmTransact"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.tabTransact.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub
End Class
