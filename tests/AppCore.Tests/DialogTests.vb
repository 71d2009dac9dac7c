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
            Assert.Equal({"BRKSTD|Phi moi gioi chuan|0.25", "BRKVIP|Phi moi gioi uu dai|0.15"}, v_lstRows)
            Assert.Equal("BRKVIP", v_strPicked)
        End Using
    End Sub

    <Fact>
    Public Sub ReplaceSearchParams_PutsTheScreensValuesIntoTheSearchSql()
        Dim v_strSQL = "WHERE K = '<$KEYVAL>' AND D = '<$BUSDATE>' AND B LIKE '<$BRID>' AND T LIKE '<$TLID>' AND S = '<$SUPERID>'"
        Assert.Equal("WHERE K = 'O''Hara' AND D = '14/12/2026' AND B LIKE '%' AND T LIKE '%' AND S = 'Y'",
                     AppCore.frmSearch.ReplaceSearchParams(v_strSQL, "0001", "0001", "14/12/2026", "SA", "O'Hara"))
        Assert.Equal("WHERE K = '' AND D = '' AND B LIKE '0002' AND T LIKE '0001' AND S = 'N'",
                     AppCore.frmSearch.ReplaceSearchParams(v_strSQL, "0002", "0001", "", "SA", Nothing))
    End Sub
End Class
