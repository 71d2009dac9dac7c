Imports System.IO
Imports CommonLibrary

''' <summary>The maintenance screen, as "master SA.CUSTOMERX …" starts it.</summary>
Public Class MasterTests
    Private Function Field(Of T As Control)(ByVal pv_frm As Form, ByVal pv_strField As String) As T
        Return Find(Of T)(pv_frm, "mskData" & pv_strField)
    End Function

    Private Function Click(ByVal pv_frm As Form, ByVal pv_strButton As String, ByVal ParamArray pv_arrAnswers() As DialogResult) As List(Of String)
        Return Answering(Sub() Find(Of Button)(pv_frm, pv_strButton).PerformClick(), pv_arrAnswers)
    End Function

    <Fact>
    Public Sub Add_BuildsTheScreenFromTheMetadataWithDefaultsAndCombos()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "add")
            Dim v_tab = Find(Of TabControl)(v_frm, "tabMaster")
            Assert.Equal({"MAIN", "ACCOUNTS"}, v_tab.TabPages.Cast(Of TabPage)().Select(Function(p) p.Name))
            Assert.Equal("14/12/2026", Field(Of TextBox)(v_frm, "OPNDATE").Text)
            Dim v_cbo = Field(Of ComboBoxEx)(v_frm, "CUSTTYPE")
            Assert.True(v_cbo.Items.Count > 1)
            Assert.NotNull(v_cbo.SelectedValue)
            Assert.IsAssignableFrom(Of GridEx)(v_tab.TabPages(1).Controls.Find("pnACCOUNTS", False)(0).Controls(0))
        End Using
    End Sub

    <Fact>
    Public Sub Add_InventoryNumberFormulaAndSave_InsertTheRecord()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "add")
            Find(Of Button)(v_frm, "btnDataCUSTID").PerformClick()
            Dim v_strCustId = Field(Of TextBox)(v_frm, "CUSTID").Text
            Assert.Matches("^0001[0-9]{6}$", v_strCustId)
            Enter(Field(Of TextBox)(v_frm, "FULLNAME"), "Le Van Cuong", Field(Of TextBox)(v_frm, "IDCODE"))
            Enter(Field(Of TextBox)(v_frm, "IDCODE"), "034567890123", Field(Of TextBox)(v_frm, "ADDRESS"))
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
            Dim v_lstMessages = Answering(Sub() Enter(Field(Of TextBox)(v_frm, "IDDATE"), "31/02/2026", Field(Of TextBox)(v_frm, "ADDRESS")))
            Assert.Equal({"Issue date must be a date (dd/mm/yyyy)."}, v_lstMessages)
            Field(Of TextBox)(v_frm, "IDDATE").Text = "14/03/2015"
            Assert.Equal({"Full name is required."}, Click(v_frm, "btnOK"))
            Enter(Field(Of TextBox)(v_frm, "FULLNAME"), "Pham Thi Dung", Field(Of TextBox)(v_frm, "ADDRESS"))
            Field(Of TextBox)(v_frm, "IDCODE").Text = "12AB"
            Assert.Equal({"The ID number must have 9 to 12 digits"}, Click(v_frm, "btnOK"))
            Assert.Equal(0L, CLng(Execute("SELECT COUNT(*) FROM CUSTOMERX WHERE CUSTID = '" & v_strCustId & "'")))
        End Using
    End Sub

    <Fact>
    Public Sub Edit_ShowsTheRecordAndSavesAChange()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "edit", "0001000003")
            Assert.Equal("Cong ty TNHH Minh Phat", Field(Of TextBox)(v_frm, "FULLNAME").Text)
            Assert.False(Field(Of TextBox)(v_frm, "CUSTID").Enabled)
            Enter(Field(Of TextBox)(v_frm, "ADDRESS"), "10 Trang Tien, Ha Noi", Field(Of TextBox)(v_frm, "FULLNAME"))
            Assert.Equal({"Customer saved."}, Click(v_frm, "btnOK"))
            Assert.Equal("10 Trang Tien, Ha Noi", Execute("SELECT ADDRESS FROM CUSTOMERX WHERE CUSTID = '0001000003'"))
        End Using
    End Sub

    <Fact>
    Public Sub ViewAndApprove_DisableEditingAndApproveShowsThePendingValues()
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "view", "0001000001")
            Assert.Equal("12 Ly Thuong Kiet, Ha Noi", Field(Of TextBox)(v_frm, "ADDRESS").Text)
            Assert.False(Field(Of TextBox)(v_frm, "ADDRESS").Enabled)
            Assert.False(Field(Of ComboBoxEx)(v_frm, "STATUS").Enabled)
            Assert.False(Find(Of Button)(v_frm, "btnOK").Enabled)
            Assert.False(Find(Of Button)(v_frm, "btnApply").Enabled)
        End Using
        Using v_frm = OpenScreen("master", "SA.CUSTOMERX", "approve", "0001000002")
            Assert.Equal("99 Nguyen Hue, TP Ho Chi Minh", Field(Of TextBox)(v_frm, "ADDRESS").Text)
            Assert.True(Find(Of Button)(v_frm, "btnApprove").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_ClosesTheScreen()
        Dim v_frm = OpenScreen("master", "SA.CUSTOMERX", "add")
        Find(Of Button)(v_frm, "btnCancel").PerformClick()
        Assert.True(v_frm.IsDisposed)
    End Sub
End Class
