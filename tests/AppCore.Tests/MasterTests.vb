Imports System.IO
Imports CommonLibrary

''' <summary>The maintenance screen, as "master SA.CUSTOMERX …" starts it.</summary>
Public Class MasterTests
    Private Function Field(Of T As Control)(ByVal pv_frm As Form, ByVal pv_strField As String) As T
        ' Maintenance fields are named "mskData" followed by the metadata field name, e.g. CUSTID
        ' gives mskDataCUSTID.
        Return Find(Of T)(pv_frm, "mskData" & pv_strField)
    End Function

    Private Function Click(ByVal pv_frm As Form, ByVal pv_strButton As String, ByVal ParamArray pv_arrAnswers() As DialogResult) As List(Of String)
        ' The given results answer the message boxes in turn, and the texts of those boxes are
        ' returned.
        Return Answering(Sub() Find(Of Button)(pv_frm, pv_strButton).PerformClick(), pv_arrAnswers)
    End Function

    ''' <summary>A private member of the screen, as the screen's own code reads it.</summary>
    Private Function Member(ByVal pv_frm As Form, ByVal pv_strName As String) As Object
        ' Reads a non-public instance field of frmMaster by reflection. GetField returns Nothing
        ' for an unknown name, so a misspelt name fails with a NullReferenceException.
        Return GetType(AppCore.frmMaster).GetField(pv_strName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(pv_frm)
    End Function

    <Fact>
    Public Sub Add_BuildsTheScreenFromTheMetadataWithDefaultsAndCombos()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "add")
            Dim v_tab = Find(Of TabControl)(v_frm, "tabMaster")
            ' The tabs are built from the object's metadata groups in their defined order.
            Assert.Equal({"MAIN", "ACCOUNTS", "FEES"}, v_tab.TabPages.Cast(Of TabPage)().Select(Function(p) p.Name))
            ' In add mode the opening date defaults to the business date.
            Assert.Equal("14/12/2026", Field(Of TextBox)(v_frm, "OPNDATE").Text)
            Dim v_cbo = Field(Of ComboBoxEx)(v_frm, "CUSTTYPE")
            Assert.True(v_cbo.Items.Count > 1)
            Assert.NotNull(v_cbo.SelectedValue)
            ' A detail tab holds a panel named pn plus the group name, and the panel's first
            ' control is the grid.
            Assert.IsAssignableFrom(Of GridEx)(v_tab.TabPages(1).Controls.Find("pnACCOUNTS", False)(0).Controls(0))
            ' The button flags of the second group are compared exactly as they were loaded into
            ' the private group array.
            Assert.Equal("EEEENNNNNE", CType(Member(v_frm, "mv_arrObjGroups"), CGrpMaster())(1).GRBUTTONS)
            ' FillDataCombo fills the combo it is given from a lookup reply.
            Dim v_strReply = BuildXMLObjMsg("", "0001", "", "0001", "Y", "O", "SA.LOOKUP", "INQUIRY", "SELECT CDVAL VALUE, EN_CDCONTENT DISPLAY FROM ALLCODE WHERE CDNAME = 'CUSTTYPE' ORDER BY LSTODR", _
                                            "", "", "", "", "", "", "", "T", "", "", "VN")
            ' Message writes the lookup reply into v_strReply, which FillDataCombo then reads.
            Call New BDSDeliveryManagement().Message(v_strReply)
            ' A fresh ComboBoxEx held as a ComboBox shows that FillDataCombo fills any combo it is
            ' handed, not just one of the screen's own.
            Dim v_cboFilled As ComboBox = New ComboBoxEx()
            CType(v_frm, AppCore.frmMaster).FillDataCombo(v_strReply, v_cboFilled)
            Assert.Equal({"Individual", "Corporate"}, v_cboFilled.Items.Cast(Of Object)().Select(Function(i) v_cboFilled.GetItemText(i)))
            ' After filling, the first row (value I) is selected.
            Assert.Equal("I", v_cboFilled.SelectedValue)
        End Using
    End Sub

    <Fact>
    Public Sub Add_InventoryNumberFormulaAndSave_InsertTheRecord()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "add")
            ' The button generates the next customer number: the branch prefix 0001 followed by
            ' six digits.
            Find(Of Button)(v_frm, "btnDataCUSTID").PerformClick()
            Dim v_strCustId = Field(Of TextBox)(v_frm, "CUSTID").Text
            Assert.Matches("^0001[0-9]{6}$", v_strCustId)
            ' Enter types the text and moves focus to the third control, so the field's leave
            ' logic runs as it would for a user.
            Enter(Field(Of TextBox)(v_frm, "FULLNAME"), "Le Van Cuong", Field(Of TextBox)(v_frm, "IDCODE"))
            Enter(Field(Of TextBox)(v_frm, "IDCODE"), "034567890123", Field(Of TextBox)(v_frm, "ADDRESS"))
            ' The field is left so that the formula runs: for a credit limit of 1,200,000 it puts
            ' 100,000 into MTHLMT. The screen shows the value with a separator, and the table
            ' stores 100000.
            Enter(Field(Of TextBox)(v_frm, "CREDITLMT"), "1200000", Field(Of TextBox)(v_frm, "ADDRESS"))
            Assert.Equal("100,000", Field(Of TextBox)(v_frm, "MTHLMT").Text)
            Assert.Equal({"Customer added."}, Click(v_frm, "btnOK"))
            Assert.Equal("Le Van Cuong|100000", Execute("SELECT FULLNAME || '|' || MTHLMT FROM CUSTOMERX WHERE CUSTID = '" & v_strCustId & "'"))
        End Using
    End Sub

    <Fact>
    Public Sub Add_RefusesAnEmptyMandatoryFieldABadDateAndABrokenRule()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "add")
            Find(Of Button)(v_frm, "btnDataCUSTID").PerformClick()
            Dim v_strCustId = Field(Of TextBox)(v_frm, "CUSTID").Text
            ' An impossible day is refused as soon as the field is left, before any save.
            Dim v_lstMessages = Answering(Sub() Enter(Field(Of TextBox)(v_frm, "IDDATE"), "31/02/2026", Field(Of TextBox)(v_frm, "ADDRESS")))
            Assert.Equal({"Issue date must be a date (dd/mm/yyyy)."}, v_lstMessages)
            ' Setting Text directly skips the leave check, so the next message can only come from
            ' the save.
            Field(Of TextBox)(v_frm, "IDDATE").Text = "14/03/2015"
            ' The mandatory check fires on OK before the other rules, so the wrong ID number is
            ' not reported yet.
            Assert.Equal({"Full name is required."}, Click(v_frm, "btnOK"))
            Enter(Field(Of TextBox)(v_frm, "FULLNAME"), "Pham Thi Dung", Field(Of TextBox)(v_frm, "ADDRESS"))
            Field(Of TextBox)(v_frm, "IDCODE").Text = "12AB"
            ' With the name filled in, the rule on the ID number is the next to refuse the save.
            Assert.Equal({"The ID number must have 9 to 12 digits"}, Click(v_frm, "btnOK"))
            ' None of the refused saves inserted the record.
            Assert.Equal(0L, CLng(Execute("SELECT COUNT(*) FROM CUSTOMERX WHERE CUSTID = '" & v_strCustId & "'")))
        End Using
    End Sub

    <Fact>
    Public Sub LeavingALookupOrSearchCodeField_ShowsItsDescriptionOrRefusesAnUnknownValue()
        ' For this test the address is described from the issue place, and the introducer is one
        ' of the customers of the teller's branch.
        Execute("UPDATE FLDMASTER SET DEFDESC = '{0}, Viet Nam', DEFPARAM = '$REF_IDPLACE' WHERE OBJNAME = 'SA.CUSTOMERX' AND FLDNAME = 'ADDRESS'")
        ' The customer search is limited to numbers that start with `<$BRID>`. For branch 0001 the
        ' placeholder becomes '%', so any customer matches. After the branch is switched to 0002
        ' the pattern is '0002%': 0002000001 is accepted and 0009999999 is refused.
        Execute("UPDATE SEARCH SET SEARCHCMDSQL = SEARCHCMDSQL || ' WHERE CUSTID LIKE ''<$BRID>%''' WHERE SEARCHCODE = 'CUSTOMERX'")
        ' The customer is added in branch 0002 so that the branch-limited search has a row to
        ' accept.
        Execute("INSERT INTO CUSTOMERX (CUSTID, FULLNAME, STATUS) VALUES ('0002000001', 'Do Thi Lan', 'A')")
        ' The metadata and data changes above affect every screen, so the Finally block undoes
        ' them even when an assertion fails.
        Try
            Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "add")
                Enter(Field(Of TextBox)(v_frm, "REFCUSTID"), "0001000003", Field(Of TextBox)(v_frm, "ADDRESS"))
                Assert.Equal("Cong ty TNHH Minh Phat", Find(Of Label)(v_frm, "lblDescREFCUSTID").Text)
                Enter(Field(Of TextBox)(v_frm, "CCYCD"), "USD", Field(Of TextBox)(v_frm, "ADDRESS"))
                Assert.Equal("Do la My", Find(Of Label)(v_frm, "lblDescCCYCD").Text)
                ' Leaving the currency field also stores the code in the screen's private
                ' mv_strCCYCD.
                Assert.Equal("USD", Member(v_frm, "mv_strCCYCD"))
                Enter(Field(Of TextBox)(v_frm, "IDPLACE"), "Ha Noi", Field(Of TextBox)(v_frm, "ADDRESS"))
                ' The address is described by putting the issue place into {0} of DEFDESC, which
                ' gives the place followed by ", Viet Nam".
                Assert.Equal("Ha Noi, Viet Nam", Field(Of TextBox)(v_frm, "ADDRESS").Text)
                ' Changing BranchId changes the `<$BRID>` value that later searches use.
                CType(v_frm, AppCore.frmMaster).BranchId = "0002"
                Assert.Empty(Answering(Sub() Enter(Field(Of TextBox)(v_frm, "REFCUSTID"), "0002000001", Field(Of TextBox)(v_frm, "ADDRESS"))))
                Assert.Equal("Do Thi Lan", Find(Of Label)(v_frm, "lblDescREFCUSTID").Text)
                Assert.Equal({"The value of Introduced by is not in its list."}, Answering(Sub() Enter(Field(Of TextBox)(v_frm, "REFCUSTID"), "0009999999", Field(Of TextBox)(v_frm, "ADDRESS"))))
                Field(Of TextBox)(v_frm, "REFCUSTID").Text = ""
                Assert.Equal({"The value of Currency is not in its list."}, Answering(Sub() Enter(Field(Of TextBox)(v_frm, "CCYCD"), "XYZ", Field(Of TextBox)(v_frm, "ADDRESS"))))
            End Using
        Finally
            ' Each undo mirrors one setup step: the metadata is reset to null, the appended filter
            ' is cut out with REPLACE, and the added customer is deleted.
            Execute("UPDATE FLDMASTER SET DEFDESC = NULL, DEFPARAM = NULL WHERE OBJNAME = 'SA.CUSTOMERX' AND FLDNAME = 'ADDRESS'")
            Execute("UPDATE SEARCH SET SEARCHCMDSQL = REPLACE(SEARCHCMDSQL, ' WHERE CUSTID LIKE ''<$BRID>%''', '') WHERE SEARCHCODE = 'CUSTOMERX'")
            Execute("DELETE FROM CUSTOMERX WHERE CUSTID = '0002000001'")
        End Try
    End Sub

    <Theory>
    <InlineData("CREDITLMT", "-5", "The credit limit must not be negative")>
    <InlineData("IDDATE", "15/12/2026", "The issue date must not be after the business date")>
    <InlineData("OPNDATE", "13/12/2026", "The opening date must be a working day")>
    Public Sub Save_RefusesAValueItsRuleForbids(ByVal pv_strField As String, ByVal pv_strValue As String, ByVal pv_strMessage As String)
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "edit", "0001000001")
            Field(Of TextBox)(v_frm, pv_strField).Text = pv_strValue
            ' Apply runs the same rules as OK, and exactly one message names the broken rule.
            Assert.Equal({pv_strMessage}, Click(v_frm, "btnApply"))
            ' The stored credit limit and dates are unchanged, so a refused Apply writes nothing.
            Assert.Equal("120000000 14/03/2015 05/01/2026", Execute("SELECT CREDITLMT || ' ' || TO_CHAR(IDDATE, 'DD/MM/YYYY') || ' ' || TO_CHAR(OPNDATE, 'DD/MM/YYYY') FROM CUSTOMERX WHERE CUSTID = '0001000001'"))
        End Using
    End Sub

    <Fact>
    Public Sub Edit_ShowsTheRecordAndSavesAChange()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "edit", "0001000003")
            Assert.Equal("Cong ty TNHH Minh Phat", Field(Of TextBox)(v_frm, "FULLNAME").Text)
            ' In edit mode the key field is disabled, so the record's key cannot be changed.
            Assert.False(Field(Of TextBox)(v_frm, "CUSTID").Enabled)
            Enter(Field(Of TextBox)(v_frm, "ADDRESS"), "10 Trang Tien, Ha Noi", Field(Of TextBox)(v_frm, "FULLNAME"))
            Assert.Equal({"Customer saved."}, Click(v_frm, "btnOK"))
            Assert.Equal("10 Trang Tien, Ha Noi", Execute("SELECT ADDRESS FROM CUSTOMERX WHERE CUSTID = '0001000003'"))
        End Using
    End Sub

    <Fact>
    Public Sub ViewAndApprove_DisableEditingAndApproveShowsThePendingValues()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "view", "0001000001")
            ' View mode shows the stored record with every field and every save button disabled.
            Assert.Equal("12 Ly Thuong Kiet, Ha Noi", Field(Of TextBox)(v_frm, "ADDRESS").Text)
            Assert.False(Field(Of TextBox)(v_frm, "ADDRESS").Enabled)
            Assert.False(Field(Of ComboBoxEx)(v_frm, "STATUS").Enabled)
            Assert.False(Find(Of Button)(v_frm, "btnOK").Enabled)
            Assert.False(Find(Of Button)(v_frm, "btnApply").Enabled)
        End Using
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "approve", "0001000002")
            ' Approve mode shows the pending values of the change and the Approve button.
            Assert.Equal("99 Nguyen Hue, TP Ho Chi Minh", Field(Of TextBox)(v_frm, "ADDRESS").Text)
            Assert.True(Find(Of Button)(v_frm, "btnApprove").Visible)
        End Using
    End Sub

    ''' <summary>A customer of the test's own whose change of address waits for approval.</summary>
    Private Sub PendingChange(ByVal pv_strCustId As String)
        ' Three rows make a pending change: the stored record, a memo row with the new address,
        ' and an APPRVEXEC row with status N. Its RECORD_KEY is the condition text CUSTID = '...'.
        Execute("INSERT INTO CUSTOMERX (CUSTID, FULLNAME, ADDRESS, STATUS) VALUES ('" & pv_strCustId & "', 'Vu Thi Hoa', '1 Hang Ngang, Ha Noi', 'A')")
        Execute("INSERT INTO CUSTOMERXMEMO (CUSTID, FULLNAME, ADDRESS, STATUS) VALUES ('" & pv_strCustId & "', 'Vu Thi Hoa', '2 Hang Dao, Ha Noi', 'A')")
        Execute("INSERT INTO APPRVEXEC (TABLE_NAME, RECORD_KEY, ACTION_FLAG, STATUS) VALUES ('CUSTOMERX', 'CUSTID = ''" & pv_strCustId & "''', 'EDIT', 'N')")
    End Sub

    ''' <summary>The customer's address, how many memo rows it has, and the status of its APPRVEXEC row.</summary>
    Private Function Decided(ByVal pv_strCustId As String) As Object
        ' Joins three parts with "|": the stored address, the number of memo rows, and the
        ' APPRVEXEC status.
        Return Execute("SELECT C.ADDRESS || '|' || (SELECT COUNT(*) FROM CUSTOMERXMEMO M WHERE M.CUSTID = C.CUSTID) || '|' || " & _
                       "(SELECT STATUS FROM APPRVEXEC WHERE RECORD_KEY = 'CUSTID = ''" & pv_strCustId & "''') FROM CUSTOMERX C WHERE C.CUSTID = '" & pv_strCustId & "'")
    End Function

    <Fact>
    Public Sub Approve_AppliesThePendingChangeAndCloses()
        PendingChange("0001000081")
        ' Not wrapped in Using, because approval must close and dispose the screen by itself,
        ' which the next assertion checks.
        Dim v_frm = OpenScreen("master", "SA.CUSTOMERX", "approve", "0001000081")
        Assert.Equal({"Customer: the change was approved."}, Click(v_frm, "btnApprove"))
        Assert.True(v_frm.IsDisposed)
        ' Approval copies the memo address into the record, removes the memo row and sets the
        ' status to A.
        Assert.Equal("2 Hang Dao, Ha Noi|0|A", Decided("0001000081"))
    End Sub

    <Fact>
    Public Sub Reject_DropsThePendingChange_WithNothingPendingTheServerSaysSo()
        PendingChange("0001000082")
        Dim v_frm = OpenScreen("master", "SA.CUSTOMERX", "approve", "0001000082")
        Assert.Equal({"Customer: the change was rejected."}, Click(v_frm, "btnReject"))
        ' Rejection keeps the old address, removes the memo row and sets the status to R.
        Assert.Equal("1 Hang Ngang, Ha Noi|0|R", Decided("0001000082"))
        Using v_frmNothingPending = OpenScreen("master", "SA.CUSTOMERX", "approve", "0001000003")
            ' With no APPRVEXEC row for the record, the server's error is shown and the screen
            ' stays open.
            Assert.Equal({"No change of CUSTOMERX CUSTID = '0001000003' waits for approval"}, Click(v_frmNothingPending, "btnReject"))
            Assert.False(v_frmNothingPending.IsDisposed)
            ' Shown again from its fields, the record keeps its loaded values.
            Assert.Empty(Answering(Sub() GetType(AppCore.frmMaster).GetMethod("DoDataExchange", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(v_frmNothingPending, {False})))
            ' DoDataExchange(False), invoked by reflection, fills the screen from its fields
            ' without a message box, and the loaded values survive the failed reject.
            Assert.Equal("Cong ty TNHH Minh Phat", Field(Of TextBox)(v_frmNothingPending, "FULLNAME").Text)
        End Using
    End Sub

    Private Function Grid(ByVal pv_frm As Form) As GridEx
        ' The accounts grid is the first control of the panel pnACCOUNTS.
        Return CType(Find(Of Panel)(pv_frm, "pnACCOUNTS").Controls(0), GridEx)
    End Function

    Private Function Accounts(ByVal pv_frm As Form) As String
        Dim v_grid = Grid(pv_frm)
        ' Joins the ACCTNO of each data row in grid order, so the assertions check both the set of
        ' accounts and their order.
        Return String.Join(",", Enumerable.Range(0, v_grid.DataRows.Count).Select(Function(i) v_grid.DataRows(i).Cells("ACCTNO").Value))
    End Function

    Private Sub SelectRow(ByVal pv_frm As Form, ByVal pv_intRow As Integer)
        ' The grid's first control is its DataGridView, on which the row is made current and
        ' selected.
        Dim v_dgv = CType(Grid(pv_frm).Controls(0), DataGridView)
        v_dgv.CurrentCell = v_dgv.Rows(pv_intRow).Cells(0)
        v_dgv.Rows(pv_intRow).Selected = True
    End Sub

    <Fact>
    Public Sub DetailTab_ListsInsertsOpensAndDeletesTheRecordsAccounts()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "edit", "0001000001")
            Assert.Equal("0001000011,0001000012", Accounts(v_frm))
            Find(Of TabControl)(v_frm, "tabMaster").SelectedIndex = 1
            Dim v_lstMessages = Answering(Sub() Find(Of Button)(v_frm, "btnTabPage_ACCOUNTS_Insert").PerformClick(),
                                          Sub(v_frmChild)
                                              ' The child screen opened by Insert gets the
                                              ' parent's CUSTID already filled in.
                                              Assert.Equal("0001000001", Field(Of TextBox)(v_frmChild, "CUSTID").Text)
                                              Enter(Field(Of TextBox)(v_frmChild, "ACCTNO"), "0001000013", Field(Of TextBox)(v_frmChild, "BALANCE"))
                                              Find(Of Button)(v_frmChild, "btnOK").PerformClick()
                                          End Sub)
            Assert.Equal({"Customer account added."}, v_lstMessages)
            Assert.Equal("0001000011,0001000012,0001000013", Accounts(v_frm))
            ' Edit and View both open the selected row, row 1, in a child screen, which is closed
            ' with Cancel. Only Edit leaves OK enabled there.
            For Each v_strButton In {"Edit", "View"}
                SelectRow(v_frm, 1)
                Dim v_strShown As String = Nothing, v_blnEnabled As Boolean
                Answering(Sub() Find(Of Button)(v_frm, "btnTabPage_ACCOUNTS_" & v_strButton).PerformClick(),
                          Sub(v_frmChild)
                              v_strShown = Field(Of TextBox)(v_frmChild, "ACCTNO").Text
                              v_blnEnabled = Find(Of Button)(v_frmChild, "btnOK").Enabled
                              Find(Of Button)(v_frmChild, "btnCancel").PerformClick()
                          End Sub)
                Assert.Equal("0001000012", v_strShown)
                Assert.Equal(v_strButton = "Edit", v_blnEnabled)
            Next
            SelectRow(v_frm, 0)
            ' Delete asks for confirmation, answered Yes. The row then leaves both the grid and
            ' the CUSTACCTX table.
            Answering(Sub() Find(Of Button)(v_frm, "btnTabPage_ACCOUNTS_Delete").PerformClick(), DialogResult.Yes)
            Assert.Equal("0001000012,0001000013", Accounts(v_frm))
            Assert.Equal(0L, CLng(Execute("SELECT COUNT(*) FROM CUSTACCTX WHERE ACCTNO = '0001000011'")))
            Dim v_strFile = Path.Combine(Path.GetTempPath(), "accounts-export.txt")
            ' The old file is deleted first so that the line count proves a fresh export.
            ' File.Delete does nothing when the file is absent.
            File.Delete(v_strFile)
            Answering(Sub() Find(Of Button)(v_frm, "btnTabPage_ACCOUNTS_Export").PerformClick(), Sub(v_dlg) SaveAs(v_dlg, v_strFile))
            Dim v_arrLines = File.ReadAllLines(v_strFile)
            ' Three lines: a header, then the two remaining accounts.
            Assert.Equal(3, v_arrLines.Length)
            Assert.StartsWith("Account number" & vbTab, v_arrLines(0))
            Assert.StartsWith("0001000012" & vbTab & "0001000001" & vbTab & "USD", v_arrLines(1))
        End Using
    End Sub

    ''' <summary>Types the file name into a save dialog and presses Save.</summary>
    Private Sub SaveAs(ByVal pv_dlg As Form, ByVal pv_strFile As String)
        Dim v_lstControls = pv_dlg.Controls.Cast(Of Control)().ToList()
        ' The file-name box is taken to be the first empty ComboBox, and the button labelled Save
        ' is pressed.
        v_lstControls.OfType(Of ComboBox)().First(Function(c) c.Text = "").Text = pv_strFile
        v_lstControls.OfType(Of Button)().First(Function(b) b.Text = "Save").PerformClick()
    End Sub

    <Fact>
    Public Sub Cancel_ClosesTheScreen()
        Dim v_frm = OpenScreen("master", "SA.CUSTOMERX", "add")
        ' Cancel closes and disposes the screen by itself, so no Using is needed.
        Find(Of Button)(v_frm, "btnCancel").PerformClick()
        Assert.True(v_frm.IsDisposed)
    End Sub
End Class
