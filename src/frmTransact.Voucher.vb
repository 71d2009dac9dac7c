Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

#Region " Voucher "
    ''' <summary>Prints the voucher of the transaction shown (the form TLTX.VOUCHERID names).</summary>
    Private Sub btnVoucher_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnVoucher.Click
        ' A failed print is caught here so it does not escape the click handler, and the form
        ' stays open.
        Try
            PrintTransact(VoucherID)
        Catch ex As Exception
            ' The error is logged before the message box, which waits for the user to dismiss it,
            ' so the record is written first.
            LogError.Write("Error source: AppCore.frmTransact.btnVoucher_Click" & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
#End Region
End Class
