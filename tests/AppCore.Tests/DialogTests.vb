''' <summary>The dialogs the maintenance and transaction screens open.</summary>
Public Class DialogTests
    <Fact>
    Public Sub Search_FromTheBrokerFeeTab_ListsTheFeeList()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "edit", "0001000001")
            Find(Of TabControl)(v_frm, "tabMaster").SelectedIndex = 2
            Dim v_lstRows As List(Of String) = Nothing, v_strPicked As String = Nothing
            Answering(Sub() Find(Of Button)(v_frm, "btnTabPage_FEES_Insert").PerformClick(),
                      Sub(v_dlg)
                          v_lstRows = Pick(v_dlg, "uu dai")
                          v_strPicked = CType(v_dlg, AppCore.frmSearch).ReturnValue
                      End Sub)
            ' Pick returns every row the dialog listed, not just the rows matching the filter; the
            ' filter text only decides which row is picked.
            Assert.Equal({"BRKSTD|Phi moi gioi chuan|0.25", "BRKVIP|Phi moi gioi uu dai|0.15"}, v_lstRows)
            Assert.Equal("BRKVIP", v_strPicked)
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceSearchParams_PutsTheScreensValuesIntoTheSearchSql()
        ' Each `<$...>` placeholder is replaced with a value of the screen.
        Dim v_strSQL = "WHERE K = '<$KEYVAL>' AND D = '<$BUSDATE>' AND B LIKE '<$BRID>' AND T LIKE '<$TLID>' AND S = '<$SUPERID>'"
        ' The arguments go branch, teller, business date, then key. With branch 0001 both LIKE
        ' values become '%' and SUPERID becomes 'Y'. The apostrophe in the key is doubled so it
        ' stays inside the SQL literal.
        Assert.Equal("WHERE K = 'O''Hara' AND D = '14/12/2026' AND B LIKE '%' AND T LIKE '%' AND S = 'Y'",
                     AppCore.frmSearch.ReplaceSearchParams(v_strSQL, "0001", "0001", "14/12/2026", "SA", "O'Hara"))
        ' With branch 0002 the branch and teller are kept as given and SUPERID is 'N'. A Nothing
        ' key and an empty date both become empty text.
        Assert.Equal("WHERE K = '' AND D = '' AND B LIKE '0002' AND T LIKE '0001' AND S = 'N'",
                     AppCore.frmSearch.ReplaceSearchParams(v_strSQL, "0002", "0001", "", "SA", Nothing))
    End Sub

    ' ---- The dialogs of the transaction screen.
    Private Function Fld(ByVal pv_frm As Form, ByVal pv_strField As String) As Control
        ' Transaction fields are named "mskData" followed by the field number, e.g. "03" gives
        ' mskData03.
        Return Find(Of Control)(pv_frm, "mskData" & pv_strField)
    End Function

    ''' <summary>Clicks the button and picks a row of the dialog it opens by the filter text; returns the dialog's rows.</summary>
    Private Function ClickAndPick(ByVal pv_frm As Form, ByVal pv_strButton As String, ByVal pv_strFilter As String) As List(Of String)
        Dim v_lstRows As List(Of String) = Nothing
        ' Clicking the button must raise no message box; the only window it may open is the dialog
        ' handed to Pick.
        Assert.Empty(Answering(Sub() Find(Of Button)(pv_frm, pv_strButton).PerformClick(), Sub(v_dlg) v_lstRows = Pick(v_dlg, pv_strFilter)))
        Return v_lstRows
    End Function

    <Fact>
    Public Sub Search_F5OnATransactionField_GivesTheKeyAndItsDescription()
        Using v_frm = OpenScreen("transact", "1120")
            Dim v_lstRows As List(Of String) = Nothing
            ' F5 opens the search for whichever field has focus, so field 03 must be focused
            ' before the key is sent.
            Fld(v_frm, "03").Focus()
            Assert.Empty(Answering(Sub() KeyUp(v_frm, Keys.F5), Sub(v_dlg) v_lstRows = Pick(v_dlg, "Minh Phat")))
            Assert.Contains(v_lstRows, Function(r) r.StartsWith("0001000031|Cong ty TNHH Minh Phat|0001000003|USD|"))
            ' The picked row's first column goes into the field and its second into the field's
            ' description label.
            Assert.Equal({"0001000031", "Cong ty TNHH Minh Phat"}, {Fld(v_frm, "03").Text, Find(Of Label)(v_frm, "lblDesc03").Text})
        End Using
    End Sub

    <Fact>
    Public Sub Inquiry_1171_ShowsTheServersRows_AndOpensTheFollowOnWithThem()
        Using v_frm = OpenScreen("transact", "1171")
            ' Inquiry 1171 lists the server's rows for the account. Picking one switches the
            ' screen to the follow-on code 1124, carrying the account into field 03 and the name
            ' into field 31.
            Fld(v_frm, "03").Text = "0001000021"
            Assert.Equal({"0001000021|Tran Thi Binh|VND|8000000|1124"}, ClickAndPick(v_frm, "btnOK", ""))
            Assert.Equal({"1124", "0001000021", "Tran Thi Binh"}, {Find(Of Control)(v_frm, "mskTransCode").Text, Fld(v_frm, "03").Text, Fld(v_frm, "31").Text})
        End Using
    End Sub

    <Fact>
    Public Sub History_1172_ShowsTheRowsOfTheRequest()
        Using v_frm = OpenScreen("transact", "1172")
            ' The history request lists the account's movements. After the pick the transaction
            ' code field stays enabled, so the teller can still switch codes.
            Fld(v_frm, "03").Text = "0001000012"
            Assert.Equal({"0001000901|10/12/2026|C|USD|700", "0001000902|11/12/2026|D|USD|250"}, ClickAndPick(v_frm, "btnOK", ""))
            Assert.True(Find(Of Control)(v_frm, "mskTransCode").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ClearingSchedule_8873_OpensTheCodeOfThePickedRowsDueTypeWithItsValues()
        Using v_frm = OpenScreen("transact", "8873")
            ' The filter "SS" picks a row out of the four listed. Its due type chooses code 8823,
            ' and the row's values fill fields 01, 03 and 10.
            Assert.Equal(4, ClickAndPick(v_frm, "btnOK", "SS").Count)
            Assert.Equal({"8823", "4", "0001000031", "200"}, {Find(Of Control)(v_frm, "mskTransCode").Text, Fld(v_frm, "01").Text, Fld(v_frm, "03").Text, Fld(v_frm, "10").Text})
        End Using
    End Sub

    ''' <summary>
    ''' Each due type maps to one chained code: RM to 8822, SM to 8821, RS to 8824, SS to 8823.
    ''' </summary>
    <Theory, InlineData("RM", "8822"), InlineData("SM", "8821"), InlineData("RS", "8824"), InlineData("SS", "8823")>
    Public Sub ClearingSchedule_TheDueTypeChoosesTheChainedCode(ByVal pv_strDueType As String, ByVal pv_strCode As String)
        Using v_frm As AppCore.frmTransact = OpenScreen("transact")
            Find(Of Control)(v_frm, "mskTransCode").Text = "8873"
            ' ShowInquiry takes the code and the XML by reference. The assertions read both
            ' variables after the call, expecting the chosen code and a TLTXCD attribute.
            Dim v_strCode As String = "8873"
            ' The inquiry row holds AUTOID 7 and the due type under test; this due type alone must
            ' decide the code.
            Dim v_strXml As String = "<TransactMessage><ObjData><Entry fldname='AUTOID' fldtype='N' oldval='7'>7</Entry><Entry fldname='DUETYPE' fldtype='C' oldval=''>" & pv_strDueType & "</Entry></ObjData></TransactMessage>"
            Answering(Sub() v_frm.ShowInquiry(v_strCode, v_strXml), Sub(v_dlg) Pick(v_dlg, ""))
            Assert.Equal(pv_strCode, v_strCode)
            Assert.Contains("TLTXCD=""" & pv_strCode & """", v_strXml)
        End Using
    End Sub

    ''' <summary>Adds a row with the dialog's Add button and types the values into its cells in turn (Nothing leaves a cell untouched).</summary>
    Private Sub AddRow(ByVal pv_dlg As Form, ByVal ParamArray pv_arrValues() As String)
        ' Each click of Add makes the new row current. Value i is typed into column i of that row.
        Find(Of Button)(pv_dlg, "btnAdd").PerformClick()
        Dim v_grdAccounts = Find(Of DataGridView)(pv_dlg, "grdAccounts")
        For i As Integer = 0 To pv_arrValues.Length - 1
            ' Nothing skips the column, leaving its cell empty; the third row uses this to leave
            ' D/C blank.
            If pv_arrValues(i) Is Nothing Then Continue For
            v_grdAccounts.CurrentCell = v_grdAccounts.CurrentRow.Cells(i)
            v_grdAccounts.BeginEdit(True)
            ' The edit is not ended here, so after the last AddRow a cell is still being edited.
            ' The dialog's OK has to commit it for the value to reach the postings.
            v_grdAccounts.EditingControl.Text = pv_arrValues(i)
        Next
    End Sub

    <Fact>
    Public Sub Entries_TheTellersPostingsComeBackAndAreSent()
        Using v_frm = OpenScreen("transact", "1130")
            ' Two rows typed in, a third with D/C left blank, the last cell still being edited, and a fourth row added and left empty.
            Answering(Sub() Find(Of Button)(v_frm, "btnEntries").PerformClick(),
                      Sub(v_dlg)
                          AddRow(v_dlg, "1", "D", "VND", "1011000001", "75000")
                          AddRow(v_dlg, "1", "C", "VND", "0001000011", "75000")
                          AddRow(v_dlg, "2", Nothing, "VND", "0001000011", "1000")
                          ' A fourth row is added and left empty; it must not turn into a posting.
                          Find(Of Button)(v_dlg, "btnAdd").PerformClick()
                          Find(Of Button)(v_dlg, "btnOK").PerformClick()
                      End Sub)
            Dim v_grdPostings = CType(Find(Of TabPage)(v_frm, "tabAccountEntry").Controls(0), CommonLibrary.GridEx)
            ' The CRAMT column of posting rows 1 and 2 shows the amounts with thousands
            ' separators. The row with blank D/C still carries its amount there.
            Assert.Equal({"75,000", "1,000"}, {v_grdPostings.DataRows(1).Cells("CRAMT").Value, v_grdPostings.DataRows(2).Cells("CRAMT").Value})
            Assert.Empty(Answering(Sub() Find(Of Button)(v_frm, "btnOK").PerformClick()))
            ' ORDER BY DORC DESC lists D, then C, then the empty D/C, and FLOOR drops the
            ' decimals. The third posting is stored with an empty DORC, so its account number has
            ' no letter in front.
            Assert.Equal("D1011000001 75000 C0001000011 75000 0001000011 1000", Convert.ToString(Execute("SELECT GROUP_CONCAT(G.DORC || G.ACCTNO || ' ' || FLOOR(G.AMT) ORDER BY G.DORC DESC SEPARATOR ' ') FROM GLTRAN G " & _
                                                                           "WHERE G.TXNUM = (SELECT TXNUM FROM TLLOG WHERE AUTOID = (SELECT MAX(AUTOID) FROM TLLOG WHERE TLTXCD = '1130'))")))
        End Using
    End Sub

    <Fact>
    Public Sub ContractInfo_F9OnTheContract_PutsThePickedPersonIntoTheFields()
        Using v_frm = OpenScreen("transact", "1124")
            Dim v_lstRows As List(Of String) = Nothing
            ' F9 opens the contract's list of people for the focused field, and the contract
            ' number is typed in first so the list belongs to it.
            Fld(v_frm, "03").Focus()
            Fld(v_frm, "03").Text = "0001000021"
            Assert.Empty(Answering(Sub() KeyUp(v_frm, Keys.F9), Sub(v_dlg) v_lstRows = Pick(v_dlg, "Nguyen")))
            ' Only the first three columns of each row are compared: role letter, customer number
            ' and name.
            Assert.Equal({"O|0001000002|Tran Thi Binh", "R|0001000001|Nguyen Van An"}, v_lstRows.Select(Function(r) String.Join("|", r.Split("|"c).Take(3))))
            ' The picked person's name, ID number and customer number go into fields 31, 33 and
            ' 34.
            Assert.Equal({"Nguyen Van An", "012345678901", "0001000001"}, {"31", "33", "34"}.Select(Function(f) Fld(v_frm, f).Text))
        End Using
    End Sub
End Class
