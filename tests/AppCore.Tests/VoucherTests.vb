Imports System.IO
Imports CommonLibrary

''' <summary>The voucher of a transaction (TLTX.VOUCHERID, a form in REPORTS) and the amount in words it shows.</summary>
Public Class VoucherTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so AddTransactAccount runs before every test
    ''' method in this class.
    ''' </summary>
    Public Sub New()
        AddTransactAccount()
    End Sub

    ''' <summary>
    ''' Clicks the named button on the form through Answering, passing along the optional handler
    ''' for a dialog that opens. It returns Answering's list, which tests compare with the expected
    ''' message texts, an empty list meaning none.
    ''' </summary>
    Private Function Click(ByVal pv_frm As Form, ByVal pv_strButton As String, Optional ByVal pv_dialog As Action(Of Form) = Nothing) As List(Of String)
        Return Answering(Sub() Find(Of Button)(pv_frm, pv_strButton).PerformClick(), pv_dialog)
    End Function

    ''' <summary>
    ''' Takes pairs of field suffix and value, so "03", "0001000091" sets the text of mskData03. An
    ''' odd count fails on the last pair with an index out of range.
    ''' </summary>
    Private Sub Fill(ByVal pv_frm As Form, ByVal ParamArray pv_arrValues() As String)
        For i As Integer = 0 To pv_arrValues.Length - 1 Step 2
            Find(Of Control)(pv_frm, "mskData" & pv_arrValues(i)).Text = pv_arrValues(i + 1)
        Next
    End Sub

    <Fact>
    Public Sub Voucher_ShowsThePostedTransactionInItsForm_AMissingFormIsReported()
        ' The tests run in the test runner's folder: the forms are the ones copied beside AppCore.
        Dim v_strDir As String = Path.Combine(Path.GetDirectoryName(GetType(AppCore.frmTransact).Assembly.Location), "REPORTS")
        ' Single quotes in the path are doubled so it can sit inside the SQL literal, for example
        ' a folder a'b is written as a''b.
        Execute("INSERT INTO SYSVAR (GRNAME, VARNAME, VARVALUE) VALUES ('SYSTEM', 'DIRRPTFILES', '" & v_strDir.Replace("'", "''") & "')")
        ' The Finally block removes the DIRRPTFILES row even when an assertion fails, so later
        ' tests don't see this folder setting.
        Try
            Using v_frm = OpenTransact("1123")
                Fill(v_frm, "03", "0001000091", "10", "2500000", "30", "Nop tien hoc phi")
                Assert.Empty(Click(v_frm, "btnOK"))
            End Using
            ' Takes the highest TXNUM logged for code 1123, which stands for the transaction
            ' posted just above.
            Dim v_strTxNum As String = CStr(Execute("SELECT MAX(TXNUM) FROM TLLOG WHERE TLTXCD = '1123'"))
            Dim v_strReport As String = Nothing
            Using v_frm = OpenTransact("view", "14/12/2026", v_strTxNum)
                ' The handler copies the report text out of crvReport before closing the dialog.
                Assert.Empty(Click(v_frm, "btnVoucher", Sub(dlg)
                                                            v_strReport = Find(Of TextBox)(dlg, "crvReport").Text
                                                            dlg.Close()
                                                        End Sub))
            End Using
            ' Each line only needs to appear somewhere in the report. The space after the number
            ' keeps a shorter number from matching a longer one, for example "No.: 12 " won't
            ' match "No.: 123".
            For Each v_strLine As String In {"Cong ty Chung khoan - Chi nhanh Ha Noi", "12 Ly Thai To, Ha Noi  Tel/Fax: 024 3825 0000 / 024 3825 0001", _
                                             "No.: " & v_strTxNum & " ", "Date: 14/12/2026", "Branch: Chi nhanh Ha Noi", "Account: 0001000091", _
                                             "Amount: 2500000", "In words: Hai triệu năm trăm nghìn đồng", "Description: Nop tien hoc phi", _
                                             "Ngày 14 tháng 12 năm 2026", "Teller: Nguyen Van An (0001)"}
                Assert.Contains(v_strLine, v_strReport)
            Next
            Using v_frm = OpenTransact("1121")
                Fill(v_frm, "03", "0001000091", "10", "500000")
                Assert.Empty(Click(v_frm, "btnOK"))
                ' Posting 1121 succeeds, but its voucher click must yield exactly this one
                ' message.
                Assert.Equal({"The voucher form does not exist."}, Click(v_frm, "btnVoucher"))
            End Using
        Finally
            Execute("DELETE FROM SYSVAR WHERE VARNAME = 'DIRRPTFILES'")
        End Try
    End Sub

    ''' <summary>
    ''' The cases cover "linh" for a zero tens digit, "mốt" and "lăm" after tens, and "không trăm"
    ''' inside a group. Comma separators are accepted.
    ''' </summary>
    <Theory>
    <InlineData("0", "Không đồng")>
    <InlineData("5", "Năm đồng")>
    <InlineData("10", "Mười đồng")>
    <InlineData("15", "Mười lăm đồng")>
    <InlineData("21", "Hai mươi mốt đồng")>
    <InlineData("105", "Một trăm linh năm đồng")>
    <InlineData("110", "Một trăm mười đồng")>
    <InlineData("1,021", "Một nghìn không trăm hai mươi mốt đồng")>
    <InlineData("2,500,000", "Hai triệu năm trăm nghìn đồng")>
    <InlineData("1,005,000", "Một triệu không trăm linh năm nghìn đồng")>
    <InlineData("1,000,000,000", "Một tỷ đồng")>
    <InlineData("12,345,678,905", "Mười hai tỷ ba trăm bốn mươi lăm triệu sáu trăm bảy mươi tám nghìn chín trăm linh năm đồng")>
    <InlineData("1,000,000,000,000", "Một nghìn tỷ đồng")>
    Public Sub NumberToText_ReadsTheAmountInDong(ByVal pv_strAmount As String, ByVal pv_strWords As String)
        ' For "1,005,000" the groups 1, 005 and 000 read as "Một triệu", then "không trăm linh năm
        ' nghìn", and the empty last group adds no words.
        Assert.Equal(pv_strWords, NumberToText(pv_strAmount))
    End Sub

    <Theory>
    <InlineData("2000000", "Hai triệu")>
    <InlineData("1234.56", "Một nghìn hai trăm ba mươi bốn")>
    <InlineData("-1,500", "Âm một nghìn năm trăm")>
    <InlineData("2,000,000,055", "Hai tỷ không trăm năm mươi lăm")>
    Public Sub Num2Text_ReadsTheWholeNumberWithoutCurrency(ByVal pv_strNumber As String, ByVal pv_strWords As String)
        ' With False no "đồng" is added, the fraction .56 is dropped, and a minus sign reads as
        ' "Âm".
        Assert.Equal(pv_strWords, Num2Text(pv_strNumber, False))
    End Sub
End Class
