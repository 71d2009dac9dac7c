Imports System.Reflection
Imports CommonLibrary

''' <summary>The transaction screen as "transact [CODE]" starts it: 1120 (deposit, with a fee) and 1121 (withdrawal, confirmed).</summary>
Public Class TransactTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so the test account is ensured before every
    ''' test. INSERT IGNORE leaves the rows unchanged on repeats.
    ''' </summary>
    Public Sub New()
        AddTransactAccount()
    End Sub

    ''' <summary>
    ''' Fields are named "mskData" plus the field code, for example "03" gives mskData03.
    ''' </summary>
    Private Function Fld(ByVal pv_frm As Form, ByVal pv_strField As String) As Control
        Return Find(Of Control)(pv_frm, "mskData" & pv_strField)
    End Function

    ''' <summary>Types each value into its field and leaves it (for the description; the description for the account).</summary>
    Private Function Type(ByVal pv_frm As Form, ByVal ParamArray pv_arrValues() As String) As List(Of String)
        ' Values come in (code, value) pairs, and an odd count would index past the end. The boxes
        ' raised while leaving each field are collected and answered OK.
        Return Answering(Sub()
                             For i As Integer = 0 To pv_arrValues.Length - 1 Step 2
                                 Fld(pv_frm, pv_arrValues(i)).Focus() : Application.DoEvents()
                                 Fld(pv_frm, pv_arrValues(i)).Text = pv_arrValues(i + 1)
                                 ' Moving to 30, or to 03 when the field itself is 30, guarantees
                                 ' a real focus change, so the leave handling runs. The DoEvents
                                 ' calls let the focus events be processed.
                                 Fld(pv_frm, If(pv_arrValues(i) = "30", "03", "30")).Focus() : Application.DoEvents()
                             Next
                         End Sub)
    End Function

    ''' <summary>Puts values into fields without leaving them, as before a click on OK.</summary>
    Private Sub Fill(ByVal pv_frm As Form, ByVal ParamArray pv_arrValues() As String)
        ' No focus change happens, so leave-time checks and descriptions do not run; only OK's own
        ' checks see these values.
        For i As Integer = 0 To pv_arrValues.Length - 1 Step 2
            Fld(pv_frm, pv_arrValues(i)).Text = pv_arrValues(i + 1)
        Next
    End Sub

    Private Function Click(ByVal pv_frm As Form, ByVal pv_strButton As String) As List(Of String)
        ' Returns the texts of the boxes the click raises, each answered OK.
        Return Answering(Sub() Find(Of Button)(pv_frm, pv_strButton).PerformClick())
    End Function

    Private Function Logged(ByVal pv_strSQL As String) As String
        ' Convert.ToString turns whatever ExecuteScalar returns (a number, text or DBNull) into
        ' text, so results can be compared as strings.
        Return Convert.ToString(Execute(pv_strSQL))
    End Function

    <Fact>
    Public Sub ACodeAndEnterBuildTheScreenFromTheMetadata()
        Using v_frm = OpenTransact()
            Dim v_txtCode = Find(Of Control)(v_frm, "mskTransCode")
            v_txtCode.Focus()
            v_txtCode.Text = "9999"
            ' An unknown code gives one box and leaves the screen unbuilt.
            Assert.Equal({"The transaction code does not exist."}, Answering(Sub() KeyDown(v_frm, Keys.Enter)))
            v_txtCode.Focus()
            v_txtCode.Text = "1120"
            ' A known code builds with no box, and the caption comes from the code's metadata.
            Assert.Empty(Answering(Sub() KeyDown(v_frm, Keys.Enter)))
            Assert.Equal("Cash deposit to an account", Find(Of Label)(v_frm, "lblTransCaption").Text)
            ' Enter moves on to the first field, and from a field to the next one.
            Assert.Equal("mskDataBUSDATE", v_frm.ActiveControl.Name)
            ' Enter from the posting date moves on to field 03.
            Answering(Sub() KeyDown(v_frm, Keys.Enter))
            Assert.Equal("mskData03", v_frm.ActiveControl.Name)
            ' A real Enter on the drop-down moves on and keeps its choice.
            Type(v_frm, "03", "0001000091")
            ' PressKey sends a real Return through xdotool, so the key passes through the
            ' drop-down's own handling instead of a raised event.
            Fld(v_frm, "06").Focus()
            PressKey(v_frm, "Return")
            Assert.Equal("mskData10", v_frm.ActiveControl.Name)
            ' After the build, BUSDATE and 11 hold the same date, 88 holds the branch, 05 the
            ' currency, and 30 the transaction caption.
            Assert.Equal({"14/12/2026", "14/12/2026", "0001", "VND", "Cash deposit to an account"}, _
                         {"BUSDATE", "11", "88", "05", "30"}.Select(Function(f) Fld(v_frm, f).Text))
            Assert.Equal("C", CType(Fld(v_frm, "06"), ComboBoxEx).SelectedValue)
            Assert.Equal({"Account number", "Red"}, {Find(Of Label)(v_frm, "lblCaption03").Text, Find(Of Label)(v_frm, "lblCaption03").ForeColor.Name})
            Assert.False(Fld(v_frm, "12").Enabled)
        End Using
        Using v_frm = OpenTransact()
            Dim v_lstRows As List(Of String) = Nothing
            Find(Of Control)(v_frm, "mskTransCode").Focus()
            ' F5, raised on KeyUp from the code box, opens the pick list modally. Answering hands
            ' that dialog to Pick, which records the unfiltered rows, filters on "withdrawal" and
            ' confirms the first row left.
            Answering(Sub() KeyUp(v_frm, Keys.F5), Sub(dlg) v_lstRows = Pick(dlg, "withdrawal"))
            ' Rows are "code|caption", in code order.
            Assert.Equal({"1120|Cash deposit to an account", "1121|Cash withdrawal from an account", "1122|Custody code of an account", "1123|Cash deposit with a voucher", "1130|Manual entries", "1171|Account inquiry", "1172|Account history", "8873|Clearing schedule"}, v_lstRows)
            Assert.Equal("1121", Find(Of Control)(v_frm, "mskTransCode").Text)
            Assert.Equal("Cash withdrawal from an account", Find(Of Label)(v_frm, "lblTransCaption").Text)
        End Using
        ' A read-only drop-down (DISABLE R) keeps its choice; the posting date stays editable.
        Execute("UPDATE FLDMASTER SET DISABLE = 'R' WHERE OBJNAME = '1120' AND FLDNAME = '06'")
        ' DISABLE 'R' is set before opening, so the build reads it. The Finally block puts back
        ' 'N' for the other tests.
        Try
            Using v_frm = OpenTransact("1120")
                Assert.False(CType(Fld(v_frm, "BUSDATE"), TextBox).ReadOnly)
                Fld(v_frm, "06").Focus()
                ' Down and a letter key would change an editable drop-down; the assertion shows
                ' that both the value and the text stay put.
                PressKey(v_frm, "Down")
                PressKey(v_frm, "q")
                Assert.Equal({"C", "Cash"}, {CType(Fld(v_frm, "06"), ComboBoxEx).SelectedValue, Fld(v_frm, "06").Text})
            End Using
        Finally
            Execute("UPDATE FLDMASTER SET DISABLE = 'N' WHERE OBJNAME = '1120' AND FLDNAME = '06'")
        End Try
    End Sub

    <Fact>
    Public Sub LeavingAFieldChecksItAndFillsDescriptionsAndFormulas()
        Using v_frm = OpenTransact("1120")
            ' An empty required field is refused when it is left.
            Assert.Equal({"This field is required."}, Type(v_frm, "03", ""))
            ' A valid account fills lblDesc03 with the customer's name.
            Assert.Empty(Type(v_frm, "03", "0001000091"))
            Assert.Equal("Pham Thi Dung", Find(Of Label)(v_frm, "lblDesc03").Text)
            ' Field 05 is checked against a list; a listed code is accepted and shows its
            ' description.
            Assert.Equal({"The value is not in the list."}, Type(v_frm, "05", "XYZ"))
            Assert.Empty(Type(v_frm, "05", "USD"))
            Assert.Equal("Do la My", Find(Of Label)(v_frm, "lblDesc05").Text)
            Assert.Equal({"The value must be a number."}, Type(v_frm, "10", "12a"))
            Assert.Empty(Type(v_frm, "10", "2000000"))
            ' The amount is shown with thousands separators, and 13 shows the same figure as 10.
            ' At OK, the logged 13 also includes the fee in 12.
            Assert.Equal({"2,000,000", "2,000,000"}, {Fld(v_frm, "10").Text, Fld(v_frm, "13").Text})
            ' A day past the end of the month is refused as a date.
            Assert.Equal({"The value must be a date (dd/mm/yyyy)."}, Type(v_frm, "11", "31/02/2026"))
            Assert.Empty(Type(v_frm, "11", "11/12/2026"))
            ' A real date that is not a working day is refused for the posting date.
            Assert.Equal({"The posting date must be a working day."}, Type(v_frm, "BUSDATE", "13/12/2026"))
        End Using
        ' A teller of branch 0002 whose account search keeps to the teller's branch.
        Execute("UPDATE SEARCH SET SEARCHCMDSQL = SEARCHCMDSQL || ' AND A.ACCTNO LIKE ''<$BRID>%''' WHERE SEARCHCODE = 'ACCTX'")
        ' Together with the SEARCH change above, this makes the account search keep to <$BRID>. A
        ' second account with the 0002 prefix exists only inside this block, and the Finally
        ' undoes both changes.
        Execute("INSERT INTO CUSTACCTX (ACCTNO, CUSTID, CCYCD, BALANCE, STATUS) VALUES ('0002000091', '0001000009', 'VND', 0, 'A')")
        Try
            Using v_frm = OpenTransact("1120")
                ' BranchId is set after the screen is open, yet the 0002 account is still found.
                ' So <$BRID> is taken from the teller's branch at lookup time, not at load.
                CType(v_frm, AppCore.frmTransact).BranchId = "0002"
                Assert.Empty(Type(v_frm, "03", "0002000091"))
                Assert.Equal("Pham Thi Dung", Find(Of Label)(v_frm, "lblDesc03").Text)
            End Using
        Finally
            ' REPLACE removes exactly the filter text that was appended.
            Execute("UPDATE SEARCH SET SEARCHCMDSQL = REPLACE(SEARCHCMDSQL, ' AND A.ACCTNO LIKE ''<$BRID>%''', '') WHERE SEARCHCODE = 'ACCTX'")
            Execute("DELETE FROM CUSTACCTX WHERE ACCTNO = '0002000091'")
        End Try
        Using v_frm = OpenTransact("1122")
            ' The field opens holding the prefix.
            Assert.Equal("022C", Fld(v_frm, "02").Text)
            ' The bare prefix counts as an empty field.
            Assert.Equal({"This field is required."}, Type(v_frm, "02", "022C"))
            Assert.Equal({"The 4th character of the custody code must be C, P, F, E or M."}, Type(v_frm, "02", "001X12"))
            ' Short, lower-case input is normalised: upper-cased and zero-padded after the
            ' 4-character prefix up to 10 characters, so "022c12" becomes "022C000012".
            Assert.Empty(Type(v_frm, "02", "022c12"))
            Assert.Equal("022C000012", Fld(v_frm, "02").Text)
            ' Eleven characters are refused rather than cut down.
            Assert.Equal({"A custody code has 10 characters."}, Type(v_frm, "02", "022C1234567"))
            ' The same field in a mask box, entered while it holds less than "022C".
            Dim v_mskCode As New AppCore.FlexMaskEditBox With {.Tag = Fld(v_frm, "02").Tag, .Text = "02"}
            ' mskData_GotFocus is called directly, with a box sharing the field's Tag (its index
            ' in mv_arrObjFields) and holding less than the prefix. No box may appear.
            Assert.Empty(Answering(Sub() CType(v_frm, AppCore.frmTransact).mskData_GotFocus(v_mskCode, EventArgs.Empty)))
        End Using
    End Sub

    <Fact>
    Public Sub OKSendsTheTransactionWithItsFee_AMistakeIsRefusedAndNothingSent()
        Using v_frm = OpenTransact("1123")
            ' A code without fees is sent first; 1120 follows on the same screen.
            Fill(v_frm, "03", "0001000091", "10", "1000")
            Assert.Empty(Click(v_frm, "btnOK"))
            Find(Of Control)(v_frm, "mskTransCode").Focus()
            Find(Of Control)(v_frm, "mskTransCode").Text = "1120"
            Assert.Empty(Answering(Sub() KeyDown(v_frm, Keys.Enter)))
            ' The TLLOG count before the refused attempts; it must be the same after them.
            Dim v_strCount = Logged("SELECT COUNT(*) FROM TLLOG")
            Fill(v_frm, "03", "0001000091", "10", "2000000", "11", "13/12/2026")
            ' A holiday value date is refused at OK.
            Assert.Equal({"The value date is a holiday"}, Click(v_frm, "btnOK"))
            ' With the date fixed and 03 emptied, the refusal becomes the required-field check.
            Fill(v_frm, "11", "11/12/2026", "03", "")
            Assert.Equal({"This field is required."}, Click(v_frm, "btnOK"))
            Assert.Equal(v_strCount, Logged("SELECT COUNT(*) FROM TLLOG"))
            Fill(v_frm, "03", "0001000091")
            ' The third OK commits 1120.
            Assert.Empty(Click(v_frm, "btnOK"))
            ' The fee grid is the first control on TabFEEDetails, and its first row holds the fee
            ' code and its MINVAL.
            Dim v_grdFees = CType(Find(Of TabPage)(v_frm, "TabFEEDetails").Controls(0), GridEx)
            Assert.Equal({"CASHDEP", "10000"}, {v_grdFees.DataRows(0).Cells("FEECD").Value, CStr(v_grdFees.DataRows(0).Cells("MINVAL").Value)})
            ' Worked numbers: 12 is the fee, 10000, and 13 is 10 plus 12, so 2000000 + 10000 =
            ' 2010000. NVL shows CVALUE for text fields and otherwise the floored numeric value.
            Assert.Equal("03=0001000091|10=2000000|11=11/12/2026|12=10000|13=2010000", _
                         Logged("SELECT GROUP_CONCAT(FLDCD || '=' || NVL(CVALUE, FLOOR(NVALUE)) ORDER BY FLDCD SEPARATOR '|') FROM TLLOGFLD " & _
                                "WHERE FLDCD IN ('03','10','11','12','13') AND TXNUM = (SELECT MAX(TXNUM) FROM TLLOG WHERE TLTXCD = '1120')"))
            ' After a commit that needs no confirmation, the code box is enabled again for the
            ' next transaction.
            Assert.True(Find(Of Control)(v_frm, "mskTransCode").Enabled)
        End Using
        Using v_frm = OpenTransact("1121")
            Fill(v_frm, "03", "0001000091", "10", "12a")
            ' A non-number in 10 is caught at OK with its own wording, different from the leave
            ' check's.
            Assert.Equal({"The value is not a valid number."}, Click(v_frm, "btnOK"))
        End Using
    End Sub

    <Fact>
    Public Sub AConfirmedTransactionShowsTheServersValues_OKCommits_AdjustReturnsToEntry()
        Using v_frm = OpenTransact("1121")
            Type(v_frm, "03", "0001000091", "10", "500000")
            ' Field 32 is emptied, so the address it shows after OK can only come from the
            ' server's reply.
            Fld(v_frm, "32").Text = String.Empty
            Dim v_strCount = Logged("SELECT COUNT(*) FROM TLLOG")
            ' 1121 needs confirmation: the first OK sends the transaction and shows the server's
            ' values without logging anything.
            Assert.Empty(Click(v_frm, "btnOK"))
            ' The code box stays disabled while the confirmation is shown.
            Assert.False(Find(Of Control)(v_frm, "mskTransCode").Enabled)
            Assert.Equal("7 Hang Bac, Ha Noi", Fld(v_frm, "32").Text)
            Dim v_xmlConfirm As New XmlDocument
            ' MessageData holds the confirmation reply, in which field 32 is typed C.
            v_xmlConfirm.LoadXml(CType(v_frm, AppCore.frmTransact).MessageData)
            Assert.Equal("C", v_xmlConfirm.SelectSingleNode("//fields/entry[@fldname='32']/@fldtype").Value)
            ' Two account-entry rows are shown from the reply.
            Assert.Equal(2, CType(Find(Of TabPage)(v_frm, "tabAccountEntry").Controls(0), GridEx).DataRows.Count)
            Assert.Equal(v_strCount, Logged("SELECT COUNT(*) FROM TLLOG"))
            ' Adjust returns to entry and keeps the values typed before.
            Assert.Empty(Click(v_frm, "btnAdjust"))
            Assert.Equal({"True", "0001000091", "500000"}, {Find(Of Control)(v_frm, "mskTransCode").Enabled.ToString(), Fld(v_frm, "03").Text, Fld(v_frm, "10").Text})
            ' The first OK after Adjust asks for confirmation again; the second commits.
            Click(v_frm, "btnOK")
            Assert.Empty(Click(v_frm, "btnOK"))
            ' The committed row shows the code, the logged text of field 32, and the GL entries
            ' with D before C: a debit to the test account and a credit to 1011000001.
            Assert.Equal("1121 7 Hang Bac, Ha Noi D0001000091 C1011000001", _
                         Logged("SELECT MAX(L.TLTXCD) || ' ' || MAX(F.CVALUE) || ' ' || GROUP_CONCAT(G.DORC || G.ACCTNO ORDER BY G.DORC DESC SEPARATOR ' ') " & _
                                "FROM TLLOG L, TLLOGFLD F, GLTRAN G WHERE L.AUTOID = (SELECT MAX(AUTOID) FROM TLLOG) AND F.TXNUM = L.TXNUM AND F.FLDCD = '32' AND G.TXNUM = L.TXNUM"))
        End Using
    End Sub

    <Fact>
    Public Sub CancelResetsAConfirmationAndClosesAnEntry_EscapeCloses()
        Dim v_frm = OpenTransact("1121")
        Type(v_frm, "03", "0001000091", "10", "500000")
        Click(v_frm, "btnOK")
        Click(v_frm, "btnCANCEL")
        ' Cancel during a confirmation returns to entry instead of closing: the form stays alive,
        ' the code box is enabled and the detail panel is hidden.
        Assert.Equal({"False", "True", "False"}, {v_frm.IsDisposed.ToString(), Find(Of Control)(v_frm, "mskTransCode").Enabled.ToString(), Find(Of Panel)(v_frm, "pnTransDetail").Visible.ToString()})
        ' A second Cancel, now on entry, closes the form.
        Click(v_frm, "btnCANCEL")
        Assert.True(v_frm.IsDisposed)
        ' A click on Cancel from the empty account field: the press moves the focus, then the release clicks.
        v_frm = OpenTransact("1120")
        ' Focusing 10 and then 03 leaves the empty account field focused, so the move to Cancel
        ' leaves it.
        Fld(v_frm, "10").Focus()
        Fld(v_frm, "03").Focus()
        ' Focusing Cancel stands for the mouse press, and the click follows only while the form is
        ' alive. No box is expected when an empty required field is left for Cancel.
        Assert.Empty(Answering(Sub()
                                   Find(Of Button)(v_frm, "btnCANCEL").Focus()
                                   Application.DoEvents()
                                   If Not v_frm.IsDisposed Then Find(Of Button)(v_frm, "btnCANCEL").PerformClick()
                               End Sub))
        Assert.True(v_frm.IsDisposed)
        v_frm = OpenTransact("1120")
        Fld(v_frm, "03").Focus()
        ' Escape raised on KeyUp from the empty account field closes the form without a box.
        Assert.Empty(Answering(Sub() KeyUp(v_frm, Keys.Escape)))
        Assert.True(v_frm.IsDisposed)
    End Sub

    ' ---- The rules the screen rests on, on the 1120 screen: a rule put in place of FLDVAL's, the private members called as the screen calls them.
    Private Function Run(ByVal pv_frm As Form, ByVal pv_strMethod As String, ByVal ParamArray pv_arrArgs() As Object) As Object
        ' Arguments travel in an array, and Invoke writes ByRef parameters back into that array;
        ' Verify relies on this.
        Return GetType(AppCore.frmTransact).GetMethod(pv_strMethod, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(pv_frm, pv_arrArgs)
    End Function

    Private Function Member(ByVal pv_frm As Form, ByVal pv_strField As String) As Object
        ' Reads a private instance field of frmTransact by name.
        Return GetType(AppCore.frmTransact).GetField(pv_strField, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(pv_frm)
    End Function

    ''' <summary>Makes the rule the screen's only FLDVAL row, on the field it names.</summary>
    Private Sub SetRule(ByVal pv_frm As Form, ByVal pv_strField As String, ByVal pv_strType As String, ByVal pv_strOperator As String, ByVal pv_strExp As String, Optional ByVal pv_strExp2 As String = "")
        ' IDXFLD is the field's index in mv_arrObjFields, found by its code. Entries may be
        ' Nothing, hence the check.
        Dim v_arrFields() As CFieldMaster = Member(pv_frm, "mv_arrObjFields")
        ' EN_ERRMSG "refused" is the text a failing rule shows, which Verify and the lookup test
        ' expect.
        Dim v_rule As New CFieldVal With {.FLDNAME = pv_strField, .IDXFLD = Array.FindIndex(v_arrFields, Function(f) f IsNot Nothing AndAlso f.FieldName = pv_strField), _
                                          .VALTYPE = pv_strType, .OPERATOR = pv_strOperator, .VALEXP = pv_strExp, .VALEXP2 = pv_strExp2, _
                                          .TAGFIELD = "", .TAGVALUE = "", .CHKLEV = "0", .EN_ERRMSG = "refused"}
        ' mv_arrObjFldVals is replaced with a two-element array holding the rule, then Nothing.
        GetType(AppCore.frmTransact).GetField("mv_arrObjFldVals", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(pv_frm, New CFieldVal() {v_rule, Nothing})
    End Sub

    ''' <summary>VerifyRules as OK runs it: whether it lets the message go, and the message it builds.</summary>
    Private Function Verify(ByVal pv_frm As Form, ByRef pv_strMessage As String) As Boolean
        ' Slot 0 receives the built message through VerifyRules' ByRef parameter; slot 1 passes
        ' the code 1120.
        Dim v_arrArgs() As Object = {Nothing, "1120"}
        Dim v_blnResult As Boolean
        ' Every "refused" box is dropped by Except, and any other box fails the test.
        Assert.Empty(Answering(Sub() v_blnResult = Run(pv_frm, "VerifyRules", v_arrArgs)).Except({"refused"}))
        ' The message written into slot 0 is copied out to the caller's ByRef argument.
        pv_strMessage = v_arrArgs(0)
        Return v_blnResult
    End Function

    <Theory>
    <InlineData("10", "500", ">>", "@500", False), InlineData("10", "500", ">=", "@500", True), InlineData("10", "500", "<<", "10++@1", True)>
    <InlineData("10", "500", "<=", "@499", False), InlineData("10", "500", "==", "@500", True), InlineData("10", "500", "<>", "@500", False)>
    <InlineData("30", "B", "IN", "ABC", True), InlineData("30", "B", "NI", "ABC", False), InlineData("30", "Cash", "==", "@Cash", True)>
    <InlineData("11", "15/12/2026", "<=", "BD", False), InlineData("11", "12/12/2026", "==", "<$WORKDATE>", False), InlineData("11", "11/12/2026", ">=", "@10/12/2026", True)>
    Public Sub VerifyRules_ChecksEachOperatorAgainstItsExpression(ByVal pv_strField As String, ByVal pv_strValue As String, ByVal pv_strOperator As String, ByVal pv_strExp As String, ByVal pv_blnPasses As Boolean)
        Using v_frm = OpenTransact("1120")
            ' 03 and 10 are filled first so the required checks pass; for field 10, the last pair
            ' writes the same value again.
            Fill(v_frm, "03", "0001000091", "10", "500", pv_strField, pv_strValue)
            SetRule(v_frm, pv_strField, "V", pv_strOperator, pv_strExp)
            Assert.Equal(pv_blnPasses, Verify(v_frm, Nothing))
        End Using
    End Sub

    <Theory>
    <InlineData("10", "-500"), InlineData("06", "C")>
    Public Sub ALookupRuleThatRefusesKeepsTheFocusOnItsField(ByVal pv_strField As String, ByVal pv_strValue As String)
        Using v_frm = OpenTransact("1120")
            Fill(v_frm, "10", "-500")
            SetRule(v_frm, pv_strField, "I", "FX", "SIGN", "10")
            ' Type tries to move on to another field; afterwards the active control is still the
            ' rule's field, so the refusal cancelled the move.
            Assert.Equal({"refused"}, Type(v_frm, pv_strField, pv_strValue))
            Assert.Equal("mskData" & pv_strField, v_frm.ActiveControl.Name)
        End Using
    End Sub

    <Fact>
    Public Sub VerifyRules_IFSetsTheFieldWhenItsConditionHolds()
        Using v_frm = OpenTransact("1120")
            Fill(v_frm, "03", "0001000091", "10", "500")
            ' The IF condition 10==10**@1 holds because 500 equals 500×1, so VALEXP2 (@7) is
            ' written into field 13.
            SetRule(v_frm, "13", "E", "IF", "10==10**@1", "@7")
            Assert.True(Verify(v_frm, Nothing))
            Assert.Equal("7", Fld(v_frm, "13").Text)
        End Using
    End Sub

    <Theory>
    <InlineData("EX", "10++10", "", "1,000"), InlineData("MA", "10", "@700", "700"), InlineData("MI", "10", "@700", "500")>
    <InlineData("IP", "@0", "10", "500"), InlineData("FM", "@7.9", "@9", "7"), InlineData("ES", "@10M3", "", "4"), InlineData("ES", "@10M0", "", "0")>
    <InlineData("RM", "03", "BALANCE", "9,000,000")>
    Public Sub ExecFldval_ComputesTheFormulaField(ByVal pv_strOperator As String, ByVal pv_strExp As String, ByVal pv_strExp2 As String, ByVal pv_strResult As String)
        ' With field 10 holding 500: EX 10++10 gives 500 + 500, shown as 1,000. MA with 700 gives
        ' 700 and MI gives 500. RM reads column BALANCE of the record named in field 03, which is
        ' 9,000,000 for the test account.
        Using v_frm = OpenTransact("1120")
            Fill(v_frm, "03", "0001000091", "10", "500")
            SetRule(v_frm, "13", "E", pv_strOperator, pv_strExp, pv_strExp2)
            ' A new, empty message document and 0 are enough for ExecFldval to set field 13.
            Run(v_frm, "ExecFldval", New XmlDocument, 0)
            Assert.Equal(pv_strResult, Fld(v_frm, "13").Text)
        End Using
    End Sub

    <Fact>
    Public Sub BuildAMTEXPBuildFUNCPARAAndBuildCONCAT_TurnTokensIntoArithmeticSqlParametersAndText()
        Using v_frm = OpenTransact("1120")
            ' The amount carries separators, so the builders are shown to strip them.
            Fill(v_frm, "03", "0001000091", "10", "2,000,000", "30", "Cash")
            Dim v_xmlDocument As New XmlDocument
            ' FF and VV take their values from the FEEAMT and VATAMT attributes of this document.
            v_xmlDocument.LoadXml("<TransactMessage FEEAMT=""10000"" VATAMT=""1000"" />")
            ' A code that matches no field (ZZ) adds nothing.
            Assert.Equal({"2000000+10000-1000*(1)", "12", "14/12/2026", "2000000+"}, _
                         {"10++FF--VV**((@1))", "@12", "BD", "10++ZZ"}.Select(Function(e) CStr(Run(v_frm, "BuildAMTEXP", v_xmlDocument, e))))
            ' Tokens are split on "##": a text field is quoted, BD becomes TO_DATE with
            ' dd/MM/yyyy, BR the quoted branch, @x goes in raw, 10 a bare number, and 06 its
            ' quoted selected value. Each emitted value is followed by a comma, and ZZ emits
            ' nothing.
            Assert.Equal("'0001000091',TO_DATE('14/12/2026','dd/MM/yyyy'),'0001',x,2000000,'C',", Run(v_frm, "BuildFUNCPARA", "03##BD##BR##@x##10##06##ZZ"))
            ' Fields split on "&&" are joined with no separator, and ZZ adds nothing.
            Assert.Equal("0001000091Cash", Run(v_frm, "BuildCONCAT", "03&&ZZ&&30"))
            ' A field of another type (a password) is quoted as text.
            CType(Member(v_frm, "mv_arrObjFields"), CFieldMaster())(CInt(Fld(v_frm, "30").Tag)).DataType = "P"
            Assert.Equal("'Cash'", Run(v_frm, "BuildFUNCPARA", "30"))
        End Using
    End Sub

    <Theory>
    <InlineData("2,000,000", "10000", "1000"), InlineData("50,000,000", "50000", "5000"), InlineData("2,000,000,000", "1000000", "100000")>
    Public Sub CreateFeemap_TakesTheRateWithinItsBoundsAndItsVAT(ByVal pv_strAmount As String, ByVal pv_strFee As String, ByVal pv_strVAT As String)
        ' Whatever the amount, the VAT in each row is one tenth of the fee, and the lowest fee,
        ' 10000, matches the MINVAL shown in the fee grid.
        Using v_frm = OpenTransact("1120")
            Fill(v_frm, "10", pv_strAmount)
            Dim v_xmlDocument As New XmlDocument
            ' FEEAMT and VATAMT start empty. CreateFeemap fills them with its totals and adds a
            ' feemap entry with the fee as text and its vatamt, feecd and glacctno.
            v_xmlDocument.LoadXml("<TransactMessage TLTXCD=""1120"" FEEAMT="""" VATAMT="""" />")
            Run(v_frm, "CreateFeemap", v_xmlDocument)
            Dim v_xmlEntry = CType(v_xmlDocument.SelectSingleNode("/TransactMessage/feemap/entry"), XmlElement)
            Assert.Equal({pv_strFee, pv_strVAT, "CASHDEP", "1131000001", pv_strFee, pv_strVAT}, _
                         {v_xmlEntry.InnerText, v_xmlEntry.GetAttribute("vatamt"), v_xmlEntry.GetAttribute("feecd"), v_xmlEntry.GetAttribute("glacctno"), _
                          v_xmlDocument.DocumentElement.GetAttribute("FEEAMT"), v_xmlDocument.DocumentElement.GetAttribute("VATAMT")})
        End Using
    End Sub

    <Fact>
    Public Sub TheMessage_CarriesTheHeaderTheFieldsAndTheFees()
        Using v_frm = OpenTransact("1120")
            Fill(v_frm, "03", "0001000091", "05", "USD", "10", "2,000,000")
            Dim v_strMessage As String = Nothing
            ' Verify returns True and hands back the message it built.
            Assert.True(Verify(v_frm, v_strMessage))
            Dim v_xmlDocument As New XmlDocument
            v_xmlDocument.LoadXml(v_strMessage)
            Dim v_xmlRoot = v_xmlDocument.DocumentElement
            ' The header carries the code, branch, teller, currency (from 05), the flags, the
            ' batch name and posting date, then the fee and VAT totals.
            Assert.Equal("TransactMessage 1120 0001 0001 USD N 0 0 DAY 14/12/2026 10000 1000", _
                         String.Join(" ", {v_xmlRoot.Name}.Concat({"TLTXCD", "BRID", "TLID", "CCYCD", "BACKDATE", "NOSUBMIT", "LATE", "BATCHNAME", "BUSDATE", "FEEAMT", "VATAMT"}.Select(Function(a) v_xmlRoot.GetAttribute(a)))))
            ' Each entry carries fldtype C or N and its defname. Numbers go without separators,
            ' and 13 already includes the fee: 2000000 + 10000 = 2010000.
            Assert.Equal("03 C ACCTNO 0001000091|10 N AMT 2000000|13 N TOTALAMT 2010000", String.Join("|", v_xmlRoot.SelectNodes("fields/entry[@fldname='03' or @fldname='10' or @fldname='13']").Cast(Of XmlElement)() _
                         .Select(Function(e) e.GetAttribute("fldname") & " " & e.GetAttribute("fldtype") & " " & e.GetAttribute("defname") & " " & e.InnerText)))
            Assert.Equal("CASHDEP", v_xmlRoot.SelectSingleNode("feemap/entry/@feecd").Value)
        End Using
    End Sub

    ' ---- The server stand-in's handling of a TransactMessage.
    Private Function Send(ByVal pv_strTLTXCD As String, ByVal ParamArray pv_arrFields() As String) As XmlElement
        ' Builds a TransactMessage with BuildXMLTxMsg and appends a fields element with one entry
        ' per (code, value) pair; 10 is typed N and every other field C.
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(BuildXMLTxMsg("T", "Y", pv_strTLTXCD, "0001", "0001", "", "", "", "", "0", "N", "14/12/2026", "", "", "", "", "", "", "", "", "", "0", "0", "", "00", "N", "0", "0", "Y", "Y", "", "DAY"))
        Dim v_xmlFields = v_xmlDocument.DocumentElement.AppendChild(v_xmlDocument.CreateElement("fields"))
        For i As Integer = 0 To pv_arrFields.Length - 1 Step 2
            Dim v_xmlEntry = CType(v_xmlFields.AppendChild(v_xmlDocument.CreateElement("entry")), XmlElement)
            v_xmlEntry.SetAttribute("fldname", pv_arrFields(i))
            v_xmlEntry.SetAttribute("fldtype", If(pv_arrFields(i) = "10", "N", "C"))
            v_xmlEntry.InnerText = pv_arrFields(i + 1)
        Next
        ' The reply is parsed from the same string the message was sent in.
        Return Resend(v_xmlDocument.OuterXml)
    End Function

    Private Function Resend(ByVal pv_strMessage As String) As XmlElement
        ' Returning the root lets a caller send a reply back unchanged through its OwnerDocument.
        StartServer()
        Call New BDSDeliveryManagement().Message(pv_strMessage)
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strMessage)
        Return v_xmlDocument.DocumentElement
    End Function

    <Fact>
    Public Sub Server_CommitsATransaction_AsksToConfirmOneWithCONFIRM_RefusesAnUnknownOne()
        ' 1120 needs no confirmation: the reply has ERRCODE 0 and NOSUBMIT 0.
        Dim v_xmlReply = Send("1120", "03", "0001000091", "05", "VND", "10", "700000")
        Assert.Equal({"0", "14/12/2026", "0"}, {"ERRCODE", "TXDATE", "NOSUBMIT"}.Select(Function(a) v_xmlReply.GetAttribute(a)))
        ' The GL entries debit 1011000001 and credit the test account, for 700000.
        Assert.Equal("1120 D1011000001 C0001000091 700000", Logged("SELECT MAX(L.TLTXCD) || ' ' || GROUP_CONCAT(G.DORC || G.ACCTNO ORDER BY G.DORC DESC SEPARATOR ' ') || ' ' || FLOOR(MAX(G.AMT)) " & _
                                                                 "FROM TLLOG L, GLTRAN G WHERE L.TXNUM = '" & v_xmlReply.GetAttribute("TXNUM") & "' AND G.TXNUM = L.TXNUM"))
        Dim v_strCount = Logged("SELECT COUNT(*) FROM TLLOG")
        ' 1121 answers NOSUBMIT 2 with no TXNUM: a request to confirm that carries printinfo and a
        ' postmap, with nothing logged yet.
        v_xmlReply = Send("1121", "03", "0001000091", "10", "300000")
        Assert.Equal({"0", "2", "0", ""}, {"ERRCODE", "NOSUBMIT", "LATE", "TXNUM"}.Select(Function(a) v_xmlReply.GetAttribute(a)))
        Assert.Equal({"Pham Thi Dung", "7 Hang Bac, Ha Noi"}, {"custname", "address"}.Select(Function(a) v_xmlReply.SelectSingleNode("printinfo/entry[@fldname='03']/@" & a).Value))
        Assert.Equal("D 0001000091 300000|C 1011000001 300000", String.Join("|", v_xmlReply.SelectNodes("postmap/entry").Cast(Of XmlElement)().Select(Function(e) e.GetAttribute("dorc") & " " & e.GetAttribute("acctno") & " " & e.InnerText)))
        Assert.Equal(v_strCount, Logged("SELECT COUNT(*) FROM TLLOG"))
        ' Sending the reply back unchanged commits it, and its TXNUM then finds a 1121 row.
        v_xmlReply = Resend(v_xmlReply.OwnerDocument.OuterXml)
        Assert.Equal("1121", Logged("SELECT TLTXCD FROM TLLOG WHERE TXNUM = '" & v_xmlReply.GetAttribute("TXNUM") & "'"))
        ' An unknown transaction code is refused with -1 and an English message.
        Assert.Equal({"-1", "No transaction 9999"}, {"ERRCODE", "EN_ERRMSG"}.Select(Function(a) Send("9999", "03", "0001000091").GetAttribute(a)))
        ' An unknown account is refused with its own message.
        Assert.Equal("No record 0009999999", Send("1121", "03", "0009999999", "10", "1").GetAttribute("EN_ERRMSG"))
        ' Of all the sends after the count, only the resent 1121 was logged.
        Assert.Equal(CStr(CInt(v_strCount) + 1), Logged("SELECT COUNT(*) FROM TLLOG"))
    End Sub
End Class
