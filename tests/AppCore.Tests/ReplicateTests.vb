Imports CommonLibrary

''' <summary>The replicate screen, as "replicate" and "replicate recovery" start it.</summary>
Public Class ReplicateTests
    ''' <summary>
    ''' Counts the messages AppServer has already received before running the action, then returns
    ''' only those that arrived during it. This keeps the traffic of earlier tests and steps out of
    ''' the result.
    ''' </summary>
    Private Function Sent(ByVal pv_action As Action) As List(Of String)
        Dim v_intBefore As Integer = AppServer.AppServer.Received.Count
        pv_action()
        Return AppServer.AppServer.Received.Skip(v_intBefore).ToList()
    End Function

    ''' <summary>
    ''' Each item reads "n::OBJNAME: caption", numbered from 1, with the caption in the form's
    ''' UserLanguage. Started without "recovery", the screen keeps btnRecovery hidden.
    ''' </summary>
    <Theory>
    <InlineData("EN", "1::SA.BRANCH: Branch list|2::SA.ALLCODE: Common codes|3::SA.SYSVAR: System variables")>
    <InlineData("VN", "1::SA.BRANCH: Danh sach chi nhanh|2::SA.ALLCODE: Bang ma chung|3::SA.SYSVAR: Bien he thong")>
    Public Sub Open_ListsTheCodeSetsInOrderInTheUsersLanguage(ByVal pv_strLanguage As String, ByVal pv_strItems As String)
        StartServer()
        ' CreateForm is called directly instead of OpenScreen, so that UserLanguage can be set
        ' before Show runs the Load that fills the list.
        Using v_frmReplicate = CType(AppCore.modMain.CreateForm({"replicate"}), AppCore.frmReplicate)
            v_frmReplicate.UserLanguage = pv_strLanguage
            v_frmReplicate.Show()
            Dim v_lst = Find(Of CheckedListBox)(v_frmReplicate, "lstDATA")
            Assert.Equal(pv_strItems, String.Join("|", v_lst.Items.Cast(Of String)()))
            Assert.False(Find(Of Button)(v_frmReplicate, "btnRecovery").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub OK_SendsOneRefreshCodeEntryPerTickedSet()
        Using v_frm = OpenScreen("replicate")
            Dim v_lst = Find(Of CheckedListBox)(v_frm, "lstDATA")
            ' Ticks the first and third sets and leaves the middle one unticked.
            v_lst.SetItemChecked(0, True)
            v_lst.SetItemChecked(2, True)
            Dim v_lstMessages As List(Of String) = Nothing
            ' Yes answers the confirmation, and the later notice takes OK through Answering's
            ' default.
            Dim v_lstSent = Sent(Sub() v_lstMessages = Answering(Sub() Find(Of Button)(v_frm, "btnOK").PerformClick(), DialogResult.Yes))
            ' Each ticked set becomes one "RefreshCode branch objname sql" entry, in list order.
            ' The SQL for a set need not read a table of the same name: SA.BRANCH reads BRGRP.
            Assert.Equal({"RefreshCode 0001 SA.BRANCH SELECT * FROM BRGRP", "RefreshCode 0001 SA.SYSVAR SELECT * FROM SYSVAR"}, v_lstSent)
            Assert.Equal({"Replicate the ticked code sets to the branch?", "The code sets were replicated."}, v_lstMessages)
        End Using
    End Sub

    <Fact>
    Public Sub SelectAllAndEnter_SendsEverySet_NoSendsNothing()
        Using v_frm = OpenScreen("replicate")
            ' Select-all ticks all three sets.
            Find(Of CheckBox)(v_frm, "chkSelectAll").Checked = True
            ' Answering No to Enter's confirmation sends nothing. The same screen then sends all
            ' three sets after a Yes.
            Assert.Empty(Sent(Sub() Answering(Sub() KeyDown(v_frm, Keys.Enter), DialogResult.No)))
            Assert.Equal(3, Sent(Sub() Answering(Sub() KeyDown(v_frm, Keys.Enter), DialogResult.Yes)).Count)
            ' The release of the Enter that answered the last box comes to the form: it starts nothing.
            Assert.Empty(Answering(Sub() KeyUp(v_frm, Keys.Enter)))
        End Using
    End Sub

    ''' <summary>
    ''' The confirmation is asked even with nothing ticked, but nothing is sent and no notice
    ''' follows.
    ''' </summary>
    <Fact>
    Public Sub OK_WithNothingTicked_SendsNothing()
        Using v_frm = OpenScreen("replicate")
            Dim v_lstMessages As List(Of String) = Nothing
            Assert.Empty(Sent(Sub() v_lstMessages = Answering(Sub() Find(Of Button)(v_frm, "btnOK").PerformClick(), DialogResult.Yes)))
            Assert.Equal({"Replicate the ticked code sets to the branch?"}, v_lstMessages)
        End Using
    End Sub

    <Fact>
    Public Sub Recovery_RefusedWhileTheBranchIsActive_SentAfterYesOtherwise()
        ' The extra "recovery" argument makes btnRecovery visible.
        Using v_frm = OpenScreen("replicate", "recovery")
            Dim v_btnRecovery = Find(Of Button)(v_frm, "btnRecovery")
            Assert.True(v_btnRecovery.Visible)
            Try
                ' BRSTATUS '1' marks the branch active. The Finally block puts back '0', so a
                ' failed assertion cannot leave an active branch behind for other tests.
                Execute("UPDATE SYSVAR SET VARVALUE = '1' WHERE GRNAME = 'SYSTEM' AND VARNAME = 'BRSTATUS'")
                Dim v_lstMessages As List(Of String) = Nothing
                ' No answers are given: the refusal takes OK, and no confirmation is asked before
                ' it.
                Assert.Empty(Sent(Sub() v_lstMessages = Answering(Sub() v_btnRecovery.PerformClick())))
                Assert.Equal({"The branch is active; it cannot be recovered."}, v_lstMessages)
            Finally
                Execute("UPDATE SYSVAR SET VARVALUE = '0' WHERE GRNAME = 'SYSTEM' AND VARNAME = 'BRSTATUS'")
            End Try
            Dim v_lstTexts As List(Of String) = Nothing
            ' After Yes, a single RecoveryBranch entry carrying the branch id is sent.
            Assert.Equal({"RecoveryBranch 0001"}, Sent(Sub() v_lstTexts = Answering(Sub() v_btnRecovery.PerformClick(), DialogResult.Yes)))
            Assert.Equal({"Recover the branch?", "The branch was recovered."}, v_lstTexts)
        End Using
    End Sub

    ''' <summary>
    ''' No Using block here, because the screen itself must dispose the form on Cancel and on
    ''' Escape.
    ''' </summary>
    <Fact>
    Public Sub CancelAndEscape_CloseTheScreen()
        Dim v_frm = OpenScreen("replicate")
        Find(Of Button)(v_frm, "btnCancel").PerformClick()
        Assert.True(v_frm.IsDisposed)
        v_frm = OpenScreen("replicate")
        KeyDown(v_frm, Keys.Escape)
        Assert.True(v_frm.IsDisposed)
    End Sub
End Class
