Imports System.Reflection
Imports CommonLibrary

''' <summary>The transaction screen as "transact [CODE]" starts it: 1120 (deposit, with a fee) and 1121 (withdrawal, confirmed).</summary>
Public Class TransactTests
    Private Function Open(ByVal ParamArray pv_arrArgs() As String) As Form
        Dim v_frm As Form = Nothing
        Answering(Sub() v_frm = OpenScreen(New String() {"transact"}.Concat(pv_arrArgs).ToArray()))
        Return v_frm
    End Function

    Private Function Fld(ByVal pv_frm As Form, ByVal pv_strField As String) As Control
        Return Find(Of Control)(pv_frm, "mskData" & pv_strField)
    End Function

    ''' <summary>Types each value into its field and leaves it (for the description; the description for the account).</summary>
    Private Function Type(ByVal pv_frm As Form, ByVal ParamArray pv_arrValues() As String) As List(Of String)
        Return Answering(Sub()
                             For i As Integer = 0 To pv_arrValues.Length - 1 Step 2
                                 Fld(pv_frm, pv_arrValues(i)).Focus() : Application.DoEvents()
                                 Fld(pv_frm, pv_arrValues(i)).Text = pv_arrValues(i + 1)
                                 Fld(pv_frm, If(pv_arrValues(i) = "30", "03", "30")).Focus() : Application.DoEvents()
                             Next
                         End Sub)
    End Function

    ''' <summary>Puts values into fields without leaving them, as before a click on OK.</summary>
    Private Sub Fill(ByVal pv_frm As Form, ByVal ParamArray pv_arrValues() As String)
        For i As Integer = 0 To pv_arrValues.Length - 1 Step 2
            Fld(pv_frm, pv_arrValues(i)).Text = pv_arrValues(i + 1)
        Next
    End Sub

    Private Function Click(ByVal pv_frm As Form, ByVal pv_strButton As String) As List(Of String)
        Return Answering(Sub() Find(Of Button)(pv_frm, pv_strButton).PerformClick())
    End Function

    Private Function Logged(ByVal pv_strSQL As String) As String
        Return Convert.ToString(Execute(pv_strSQL))
    End Function

    <Fact>
    Public Sub Job1_ACodeAndEnterBuildTheScreenFromTheMetadata()
        Using v_frm = Open()
            Dim v_txtCode = Find(Of Control)(v_frm, "mskTransCode")
            Dim v_OnKeyDown = GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic)
            v_txtCode.Focus()
            v_txtCode.Text = "9999"
            Assert.Equal({"The transaction code does not exist."}, Answering(Sub() v_OnKeyDown.Invoke(v_frm, {New KeyEventArgs(Keys.Enter)})))
            v_txtCode.Text = "1120"
            Assert.Empty(Answering(Sub() v_OnKeyDown.Invoke(v_frm, {New KeyEventArgs(Keys.Enter)})))
            Assert.Equal("Cash deposit to an account", Find(Of Label)(v_frm, "lblTransCaption").Text)
            Assert.Equal({"14/12/2026", "14/12/2026", "0001", "VND", "Cash deposit to an account"}, _
                         {"BUSDATE", "11", "88", "05", "30"}.Select(Function(f) Fld(v_frm, f).Text))
            Assert.Equal("C", CType(Fld(v_frm, "06"), ComboBoxEx).SelectedValue)
            Assert.Equal({"Account number", "Red"}, {Find(Of Label)(v_frm, "lblCaption03").Text, Find(Of Label)(v_frm, "lblCaption03").ForeColor.Name})
            Assert.False(Fld(v_frm, "12").Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub Job2_LeavingAFieldChecksItAndFillsDescriptionsAndFormulas()
        Using v_frm = Open("1120")
            Assert.Equal({"This field is required."}, Type(v_frm, "03", ""))
            Assert.Empty(Type(v_frm, "03", "0001000011"))
            Assert.Equal("Nguyen Van An", Find(Of Label)(v_frm, "lblDesc03").Text)
            Assert.Equal({"The value is not in the list."}, Type(v_frm, "05", "XYZ"))
            Assert.Empty(Type(v_frm, "05", "USD"))
            Assert.Equal("Do la My", Find(Of Label)(v_frm, "lblDesc05").Text)
            Assert.Equal({"The value must be a number."}, Type(v_frm, "10", "12a"))
            Assert.Empty(Type(v_frm, "10", "2000000"))
            Assert.Equal({"2,000,000", "2,000,000"}, {Fld(v_frm, "10").Text, Fld(v_frm, "13").Text})
            Assert.Equal({"The value must be a date (dd/mm/yyyy)."}, Type(v_frm, "11", "31/02/2026"))
            Assert.Empty(Type(v_frm, "11", "11/12/2026"))
            Assert.Equal({"The posting date must be a working day."}, Type(v_frm, "BUSDATE", "13/12/2026"))
        End Using
        Using v_frm = Open("1122")
            Assert.Equal("022C", Fld(v_frm, "02").Text)
            Assert.Equal({"This field is required."}, Type(v_frm, "02", "022C"))
            Assert.Equal({"The 4th character of the custody code must be C, P, F, E or M."}, Type(v_frm, "02", "001X12"))
            Assert.Empty(Type(v_frm, "02", "022c12"))
            Assert.Equal("022C000012", Fld(v_frm, "02").Text)
        End Using
    End Sub

    <Fact>
    Public Sub Job3_OKSendsTheTransactionWithItsFee_AMistakeIsRefusedAndNothingSent()
        Using v_frm = Open("1120")
            Dim v_strCount = Logged("SELECT COUNT(*) FROM TLLOG")
            Fill(v_frm, "03", "0001000011", "10", "2000000", "11", "13/12/2026")
            Assert.Equal({"The value date is a holiday"}, Click(v_frm, "btnOK"))
            Fill(v_frm, "11", "11/12/2026", "03", "")
            Assert.Equal({"This field is required."}, Click(v_frm, "btnOK"))
            Assert.Equal(v_strCount, Logged("SELECT COUNT(*) FROM TLLOG"))
            Fill(v_frm, "03", "0001000011")
            Assert.Empty(Click(v_frm, "btnOK"))
            Dim v_grdFees = CType(Find(Of TabPage)(v_frm, "TabFEEDetails").Controls(0), GridEx)
            Assert.Equal({"CASHDEP", "10000"}, {v_grdFees.DataRows(0).Cells("FEECD").Value, CStr(v_grdFees.DataRows(0).Cells("MINVAL").Value)})
            Assert.Equal("03=0001000011|10=2000000|11=11/12/2026|12=10000|13=2010000", _
                         Logged("SELECT GROUP_CONCAT(FLDCD || '=' || NVL(CVALUE, FLOOR(NVALUE)) ORDER BY FLDCD SEPARATOR '|') FROM TLLOGFLD " & _
                                "WHERE FLDCD IN ('03','10','11','12','13') AND TXNUM = (SELECT MAX(TXNUM) FROM TLLOG WHERE TLTXCD = '1120')"))
            Assert.True(Find(Of Control)(v_frm, "mskTransCode").Enabled)
        End Using
        Using v_frm = Open("1121")
            Fill(v_frm, "03", "0001000011", "10", "12a")
            Assert.Equal({"The value is not a valid number."}, Click(v_frm, "btnOK"))
        End Using
    End Sub

    <Fact>
    Public Sub Job4_AConfirmedTransactionShowsTheServersValues_OKCommits_AdjustReturnsToEntry()
        Using v_frm = Open("1121")
            Type(v_frm, "03", "0001000011", "10", "500000")
            Fld(v_frm, "32").Text = String.Empty
            Dim v_strCount = Logged("SELECT COUNT(*) FROM TLLOG")
            Assert.Empty(Click(v_frm, "btnOK"))
            Assert.False(Find(Of Control)(v_frm, "mskTransCode").Enabled)
            Assert.Equal("12 Ly Thuong Kiet, Ha Noi", Fld(v_frm, "32").Text)
            Assert.Equal(2, CType(Find(Of TabPage)(v_frm, "tabAccountEntry").Controls(0), GridEx).DataRows.Count)
            Assert.Equal(v_strCount, Logged("SELECT COUNT(*) FROM TLLOG"))
            Assert.Empty(Click(v_frm, "btnAdjust"))
            Assert.Equal({"True", "0001000011", "500000"}, {Find(Of Control)(v_frm, "mskTransCode").Enabled.ToString(), Fld(v_frm, "03").Text, Fld(v_frm, "10").Text})
            Click(v_frm, "btnOK")
            Assert.Empty(Click(v_frm, "btnOK"))
            Assert.Equal("1121 12 Ly Thuong Kiet, Ha Noi D0001000011 C1011000001", _
                         Logged("SELECT MAX(L.TLTXCD) || ' ' || MAX(F.CVALUE) || ' ' || GROUP_CONCAT(G.DORC || G.ACCTNO ORDER BY G.DORC DESC SEPARATOR ' ') " & _
                                "FROM TLLOG L, TLLOGFLD F, GLTRAN G WHERE L.AUTOID = (SELECT MAX(AUTOID) FROM TLLOG) AND F.TXNUM = L.TXNUM AND F.FLDCD = '32' AND G.TXNUM = L.TXNUM"))
        End Using
    End Sub

    <Fact>
    Public Sub Job5_CancelResetsAConfirmationAndClosesAnEntry_EscapeCloses()
        Dim v_frm = Open("1121")
        Type(v_frm, "03", "0001000011", "10", "500000")
        Click(v_frm, "btnOK")
        Click(v_frm, "btnCANCEL")
        Assert.Equal({"False", "True", "False"}, {v_frm.IsDisposed.ToString(), Find(Of Control)(v_frm, "mskTransCode").Enabled.ToString(), Find(Of Panel)(v_frm, "pnTransDetail").Visible.ToString()})
        Click(v_frm, "btnCANCEL")
        Assert.True(v_frm.IsDisposed)
        v_frm = Open("1120")
        Type(v_frm, "03", "0001000011")
        Assert.Empty(Answering(Sub() KeyUp(v_frm, Keys.Escape)))
        Assert.True(v_frm.IsDisposed)
    End Sub
End Class
