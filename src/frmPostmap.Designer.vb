Partial Class frmPostmap
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Protected WithEvents lblCaption As System.Windows.Forms.Label
    Protected WithEvents tabEntries As System.Windows.Forms.TabControl
    Protected WithEvents tabAccounts As System.Windows.Forms.TabPage
    Protected WithEvents tabMISEntry As System.Windows.Forms.TabPage
    Protected WithEvents tabVATVoucher As System.Windows.Forms.TabPage
    Protected WithEvents grdAccounts As System.Windows.Forms.DataGridView
    Protected WithEvents grdMISEntry As System.Windows.Forms.DataGridView
    Protected WithEvents grdVATVoucher As System.Windows.Forms.DataGridView
    Protected WithEvents btnAdd As System.Windows.Forms.Button
    Protected WithEvents btnOK As System.Windows.Forms.Button
    Protected WithEvents btnCancel As System.Windows.Forms.Button
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblCaption = New System.Windows.Forms.Label
        Me.tabEntries = New System.Windows.Forms.TabControl
        Me.tabAccounts = New System.Windows.Forms.TabPage
        Me.tabMISEntry = New System.Windows.Forms.TabPage
        Me.tabVATVoucher = New System.Windows.Forms.TabPage
        Me.grdAccounts = New System.Windows.Forms.DataGridView
        Me.grdMISEntry = New System.Windows.Forms.DataGridView
        Me.grdVATVoucher = New System.Windows.Forms.DataGridView
        Me.btnAdd = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.tabEntries.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblCaption
        '
        Me.lblCaption.BackColor = System.Drawing.Color.LightSteelBlue
        Me.lblCaption.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Padding = New System.Windows.Forms.Padding(8, 0, 0, 0)
        Me.lblCaption.Size = New System.Drawing.Size(720, 32)
        Me.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tabEntries
        '
        Me.tabEntries.Anchor = CType(System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tabEntries.Controls.Add(Me.tabAccounts)
        Me.tabEntries.Controls.Add(Me.tabMISEntry)
        Me.tabEntries.Controls.Add(Me.tabVATVoucher)
        Me.tabEntries.Location = New System.Drawing.Point(8, 40)
        Me.tabEntries.Name = "tabEntries"
        Me.tabEntries.Size = New System.Drawing.Size(704, 330)
        Me.tabEntries.TabIndex = 0
        '
        'tabAccounts, tabMISEntry, tabVATVoucher: one grid each, filling the page
        '
        Me.tabAccounts.Controls.Add(Me.grdAccounts)
        Me.tabAccounts.Name = "tabAccounts"
        Me.tabAccounts.Text = "Accounting entries"
        Me.tabMISEntry.Controls.Add(Me.grdMISEntry)
        Me.tabMISEntry.Name = "tabMISEntry"
        Me.tabMISEntry.Text = "MI entries"
        Me.tabVATVoucher.Controls.Add(Me.grdVATVoucher)
        Me.tabVATVoucher.Name = "tabVATVoucher"
        Me.tabVATVoucher.Text = "VAT vouchers"
        Me.grdAccounts.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdAccounts.Name = "grdAccounts"
        Me.grdMISEntry.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdMISEntry.Name = "grdMISEntry"
        Me.grdVATVoucher.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdVATVoucher.Name = "grdVATVoucher"
        '
        'btnAdd: a new row in the grid shown
        '
        Me.btnAdd.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left, System.Windows.Forms.AnchorStyles)
        Me.btnAdd.Location = New System.Drawing.Point(8, 378)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 23)
        Me.btnAdd.TabIndex = 3
        Me.btnAdd.Text = "Add"
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.btnOK.Location = New System.Drawing.Point(556, 378)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType(System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(637, 378)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 2
        Me.btnCancel.Text = "Cancel"
        '
        'frmPostmap
        '
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(720, 410)
        Me.Controls.Add(Me.tabEntries)
        Me.Controls.Add(Me.btnAdd)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lblCaption)
        Me.MinimizeBox = False
        Me.Name = "frmPostmap"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Entries"
        Me.tabEntries.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub
End Class
