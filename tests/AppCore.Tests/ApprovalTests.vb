Imports CommonLibrary

''' <summary>
''' A transaction over the teller's limit (TLPROFILES 0001: 100,000,000) waits for approval;
''' "transact next" opens the newest one, "transact view DATE TXNUM" any kept one.
''' </summary>
Public Class ApprovalTests
    ''' <summary>
    ''' Runs the SQL through Execute and returns the single value as text; a null result becomes an
    ''' empty string, so a missing row compares as "".
    ''' </summary>
    Private Function Logged(ByVal pv_strSQL As String) As String
        Return Convert.ToString(Execute(pv_strSQL))
    End Function

    ''' <summary>Submits a 1120 deposit of the amount on the screen as "transact 1120" opens it; returns its TXNUM.</summary>
    Private Function Submit(ByVal pv_strAmount As String) As String
        ' Declared outside the lambda so the screen that Answering opens can be handed on to the
        ' Using block, which disposes it once the deposit is sent.
        Dim v_frm As Form = Nothing
        Answering(Sub() v_frm = OpenScreen("transact", "1120"))
        Using v_frm
            ' Every deposit goes to the same account, so the tests tell submissions apart only by
            ' the TXNUM that comes back.
            Find(Of Control)(v_frm, "mskData03").Text = "0001000001"
            Find(Of Control)(v_frm, "mskData10").Text = pv_strAmount
            ' Sending an over-limit deposit must raise no message box: the transaction is logged
            ' and left waiting, with no error shown.
            Assert.Empty(Answering(Sub() Find(Of Button)(v_frm, "btnOK").PerformClick()))
        End Using
        ' The newest TLLOG row by AUTOID is taken to be the deposit just sent, so nothing else may
        ' log a transaction between the click and this query.
        Return Logged("SELECT TXNUM FROM TLLOG WHERE AUTOID = (SELECT MAX(AUTOID) FROM TLLOG)")
    End Function

    ''' <summary>
    ''' Starts the screen with the arguments as Sub Main does and runs it until it closes, which it
    ''' must do by itself; each frmTransact it opens goes to pv_view, an InputBox gets the reason.
    ''' Returns the boxes' texts.
    ''' </summary>
    Private Function Run(ByVal pv_view As Action(Of Form), ByVal pv_strReason As String, ByVal ParamArray pv_arrArgs() As String) As List(Of String)
        ' The server is started before CreateForm so that the screen can reach it as it opens.
        StartServer()
        Dim v_frm As Form = AppCore.modMain.CreateForm(pv_arrArgs)
        ' A 30-second deadline ends the message loop if the screen never closes, so the test fails
        ' on the IsDisposed assertion and does not hang.
        Dim v_datEnd As Date = Now.AddSeconds(30)
        Dim v_lstTexts As List(Of String) = Answering(Sub()
                                                          v_frm.Show()
                                                          ' Application.DoEvents pumps the screen's messages
                                                          ' by hand, because Show is not modal and nothing
                                                          ' else would run the form.
                                                          Do While Not v_frm.IsDisposed AndAlso Now < v_datEnd
                                                              Application.DoEvents()
                                                              ' With "view" the screen itself is the transaction
                                                              ' form, so the action is called on it on every pass;
                                                              ' the action must close it on the first call, or
                                                              ' each later pass would record the view again. With
                                                              ' "next" the form opens as a dialog and reaches the
                                                              ' action through the handler below.
                                                              If pv_arrArgs(1) = "view" Then pv_view(v_frm)
                                                          Loop
                                                      End Sub,
                                                      Sub(dlg)
                                                          ' Any dialog that is not the transaction form is
                                                          ' treated as the reason InputBox: its first TextBox
                                                          ' gets the reason and its OK button is clicked.
                                                          If TypeOf dlg Is AppCore.frmTransact Then
                                                              pv_view(dlg)
                                                          Else
                                                              dlg.Controls.OfType(Of TextBox)().First().Text = pv_strReason
                                                              dlg.Controls.OfType(Of Button)().First(Function(b) b.Text = "OK").PerformClick()
                                                          End If
                                                      End Sub)
        Assert.True(v_frm.IsDisposed, "the screen did not close")
        Return v_lstTexts
    End Function

    ''' <summary>What the view shows: code, fields 03 and 10, postings, fees, and the visible buttons.</summary>
    Private Function Shown(ByVal pv_frm As Form) As String
        ' Joins seven parts with spaces: code, field 03, field 10, whether field 10 is enabled
        ' (False means read-only), the number of posting rows, the first fee code, and the visible
        ' approval buttons joined by commas. When no button is visible the string ends in a space,
        ' as in "... CASHDEP ".
        Return String.Join(" ", Find(Of Control)(pv_frm, "mskTransCode").Text, Find(Of Control)(pv_frm, "mskData03").Text, Find(Of Control)(pv_frm, "mskData10").Text, _
                           Find(Of Control)(pv_frm, "mskData10").Enabled, CType(Find(Of TabPage)(pv_frm, "tabAccountEntry").Controls(0), GridEx).DataRows.Count, _
                           CType(Find(Of TabPage)(pv_frm, "TabFEEDetails").Controls(0), GridEx).DataRows(0).Cells("FEECD").Value, _
                           String.Join(",", {"btnOK", "btnApprove", "btnReject", "btnRefuse"}.Where(Function(b) Find(Of Button)(pv_frm, b).Visible)))
    End Function

    ''' <summary>Records what the view showed and clicks the button on it, Cancel when none is given, or presses a real Escape.</summary>
    Private Function Act(ByVal pv_strButton As String, ByVal pv_lstShown As List(Of String)) As Action(Of Form)
        ' Returns a closure, so Run can call the same recorder on the screen itself or on a
        ' dialog.
        Return Sub(v)
                   Try
                       pv_lstShown.Add(Shown(v))
                       ' "Escape" sends the key itself, which tests the keyboard path. An empty
                       ' button name falls back to Cancel, which leaves the transaction as it is.
                       If pv_strButton = "Escape" Then PressKey(v, "Escape") Else Find(Of Button)(v, If(pv_strButton = String.Empty, "btnCANCEL", pv_strButton)).PerformClick()
                   Catch ex As Exception
                       ' The exception text is recorded rather than thrown. It then shows up in
                       ' the comparison of the recorded list instead of being lost inside the
                       ' message loop.
                       pv_lstShown.Add(ex.ToString())
                   End Try
               End Sub
    End Function

    <Fact>
    Public Sub ATransactionOverTheLimitWaits_NextOpensItReadOnlyWithTheApprovalButtons()
        Dim v_strTxNum As String = Submit("150,000,000")
        ' 150,000,000 is over the limit of 100,000,000, so the row is kept with TXSTATUS 4
        ' (waiting) and OVRRQD "@00". The separators typed on screen do not reach the log.
        Assert.Equal("4 @00", Logged("SELECT TXSTATUS || ' ' || OVRRQD FROM TLLOG WHERE TXNUM = '" & v_strTxNum & "'"))
        Dim v_lstShown As New List(Of String)
        ' Cancel leaves the waiting transaction untouched and raises no message box.
        Assert.Empty(Run(Act("", v_lstShown), "", "transact", "next"))
        ' The view shows the amount without separators and with field 10 disabled, two postings,
        ' the CASHDEP fee, and only the three approval buttons.
        Assert.Equal({"1120 0001000001 150000000 False 2 CASHDEP btnApprove,btnReject,btnRefuse"}, v_lstShown)
    End Sub

    <Fact>
    Public Sub ApproveRejectAndRefuseEachLeaveTheirStatus()
        Dim v_lstShown As New List(Of String)
        ' The amount is typed without separators here, which the screen accepts just as well.
        Dim v_strTxNum As String = Submit("200000000")
        Assert.Equal({"The transaction was approved."}, Run(Act("btnApprove", v_lstShown), "", "transact", "next"))
        ' Approval sets TXSTATUS to 1 and records the approving teller, 0001, in OFFID.
        Assert.Equal("1 0001", Logged("SELECT TXSTATUS || ' ' || OFFID FROM TLLOG WHERE TXNUM = '" & v_strTxNum & "'"))
        v_strTxNum = Submit("300000000")
        Assert.Equal({"The transaction was rejected."}, Run(Act("btnReject", v_lstShown), "Over the amount agreed", "transact", "next"))
        ' A rejection leaves status 7, and the reason typed into the InputBox is stored in RJDESC.
        Assert.Equal("7 0001 Over the amount agreed", Logged("SELECT TXSTATUS || ' ' || OFFID || ' ' || RJDESC FROM TLLOG WHERE TXNUM = '" & v_strTxNum & "'"))
        v_strTxNum = Submit("400000000")
        Assert.Equal({"The transaction was refused."}, Run(Act("btnRefuse", v_lstShown), "No voucher", "transact", "next"))
        Assert.Equal("8 0001 No voucher", Logged("SELECT TXSTATUS || ' ' || OFFID || ' ' || RJDESC FROM TLLOG WHERE TXNUM = '" & v_strTxNum & "'"))
        ' The list is shared by all three runs, so a count of 3 shows that each "next" opened the
        ' view exactly once.
        Assert.Equal(3, v_lstShown.Count)
    End Sub

    <Fact>
    Public Sub ViewShowsACompletedOneWithoutApprovalAndEscapeClosesIt_NextWithNothingPendingSaysSo()
        Dim v_lstShown As New List(Of String)
        ' A completed transaction kept in the log is viewed by its date and number and closed with
        ' Cancel. It shows no approval buttons, which is why the recorded string ends in a space.
        Assert.Empty(Run(Act("", v_lstShown), "", "transact", "view", "11/12/2026", "0001000900"))
        ' 1,000,000 is under the limit, so it completes at once. It is then viewed by its own
        ' number and closed with Escape.
        Dim v_strTxNum As String = Submit("1000000")
        Assert.Empty(Run(Act("Escape", v_lstShown), "", "transact", "view", "14/12/2026", v_strTxNum))
        Assert.Equal({"1120 0001000001 250000000 False 2 CASHDEP ", "1120 0001000001 1000000 False 2 CASHDEP "}, v_lstShown)
        ' Every transaction still waiting, left by this or other tests, is refused through the
        ' server so that "next" finds none. RemoveEmptyEntries makes the loop run zero times when
        ' GROUP_CONCAT returns nothing.
        For Each v_strPending As String In Logged("SELECT GROUP_CONCAT(TXNUM) FROM TLLOG WHERE TXSTATUS = '4'").Split({","c}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal("0", Authorize("RefuseMessage", v_strPending, "cleared").GetAttribute("ERRCODE"))
        Next
        Assert.Equal({"No transaction is waiting for approval."}, Run(Act("", v_lstShown), "", "transact", "next"))
    End Sub

    ''' <summary>Sends the SY.AUTH function for the transaction of 14/12/2026 as teller 0002 and returns the reply's root.</summary>
    Private Function Authorize(ByVal pv_strFunction As String, ByVal pv_strTxNum As String, Optional ByVal pv_strReason As String = "") As Xml.XmlElement
        StartServer()
        ' The message is sent on behalf of teller 0002, which is why the checks below expect OFFID
        ' 0002 and not the submitting teller.
        Dim v_strMessage As String = BuildXMLObjMsg("14/12/2026", "0001", "", "0002", "Y", "O", "SY.AUTH", "INQUIRY", "", "", pv_strFunction, "", pv_strTxNum, pv_strReason, "", "", "T", "", "", "VN")
        ' Message writes its reply back into v_strMessage, which is why the same string is parsed
        ' afterwards as the reply.
        Call New BDSDeliveryManagement().Message(v_strMessage)
        Dim v_xmlDocument As New Xml.XmlDocument
        v_xmlDocument.LoadXml(v_strMessage)
        Return v_xmlDocument.DocumentElement
    End Function

    Private Function Status(ByVal pv_strTxNum As String) As String
        ' NVL turns a null OFFID or RJDESC into "-", so all four parts always appear and the
        ' expected strings keep a fixed shape.
        Return Logged("SELECT TXSTATUS || ' ' || DELTD || ' ' || NVL(OFFID, '-') || ' ' || NVL(RJDESC, '-') FROM TLLOG WHERE TXNUM = '" & pv_strTxNum & "'")
    End Function

    <Fact>
    Public Sub Server_GetMessageApproveRejectRefuseAndApproveDelete_AWrongNumberIsAnError()
        ' Three deposits of 500,000,000 each wait for approval, one for each of the three
        ' decisions below.
        Dim v_arrTxNum() As String = {Submit("500000000"), Submit("500000000"), Submit("500000000")}
        ' CHKID and OFFID are still empty while the transaction waits, which leaves the three
        ' spaces in a row in the expected string.
        Assert.Equal("4 @00   N 1120", String.Join(" ", {"STATUS", "OVRRQD", "CHKID", "OFFID", "DELTD", "TLTXCD"}.Select(Function(a) Authorize("GetMessage", v_arrTxNum(0)).GetAttribute(a))))
        Assert.Equal("0", Authorize("ApproveMessage", v_arrTxNum(0)).GetAttribute("ERRCODE"))
        Assert.Equal("0", Authorize("RejectMessage", v_arrTxNum(1), "Wrong account").GetAttribute("ERRCODE"))
        Assert.Equal("0", Authorize("RefuseMessage", v_arrTxNum(2), "No voucher").GetAttribute("ERRCODE"))
        ' Each decision records teller 0002, the sender of SY.AUTH, and keeps the given reason.
        Assert.Equal({"1 N 0002 -", "7 N 0002 Wrong account", "8 N 0002 No voucher"}, v_arrTxNum.Select(Function(t) Status(t)))
        ' The approved one keeps its postings, the rejected and the refused ones none.
        Assert.Equal({"2", "0", "0"}, v_arrTxNum.Select(Function(t) Logged("SELECT COUNT(*) FROM GLTRAN WHERE TXNUM = '" & t & "'")))
        ' ApproveDelete marks the rejected transaction as deleted (DELTD Y) but keeps its status 7
        ' and its reason.
        Assert.Equal("0", Authorize("ApproveDeleteMessage", v_arrTxNum(1)).GetAttribute("ERRCODE"))
        Assert.Equal("7 Y 0002 Wrong account", Status(v_arrTxNum(1)))
        ' What the client shows of an error (GetErrorFromMessage).
        For Each v_arrCase() As String In {New String() {"ApproveMessage", v_arrTxNum(0), "Transaction " & v_arrTxNum(0) & " has status 1: ApproveMessage does not apply"}, _
                                           New String() {"RejectMessage", v_arrTxNum(1), "Transaction " & v_arrTxNum(1) & " has status 7 (deleted): RejectMessage does not apply"}, _
                                           New String() {"GetMessage", "0001999999", "No transaction 0001999999 of 14/12/2026"}, _
                                           New String() {"RefuseMessage", "x'1", "No transaction x'1 of 14/12/2026"}}
            Dim v_strErrMsg As String = Nothing
            ' GetErrorFromMessage puts the English text of the reply's error into v_strErrMsg. The
            ' cases are: approving one already approved, rejecting one deleted, an unknown number,
            ' and a number containing an apostrophe, which is reported as unknown.
            GetErrorFromMessage(Authorize(v_arrCase(0), v_arrCase(1), "r").OwnerDocument.OuterXml, Nothing, 0, v_strErrMsg, "EN")
            Assert.Equal(v_arrCase(2), v_strErrMsg)
        Next
        ' An amount equal to the limit completes at once with status 1, so only amounts above the
        ' limit wait for approval.
        Assert.Equal("1", Logged("SELECT TXSTATUS FROM TLLOG WHERE TXNUM = '" & Submit("100000000") & "'"))
    End Sub
End Class
