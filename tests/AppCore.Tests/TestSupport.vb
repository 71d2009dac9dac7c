Imports System.Configuration
Imports System.Reflection
Imports MySqlConnector

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the server stand-in in this process, the test database, and the message
''' boxes a screen shows, answered and recorded so that no test waits on one.
''' </summary>
Public Module TestSupport
    Private mv_blnServerStarted As Boolean

    Public Sub StartServer()
        If Not mv_blnServerStarted Then
            AppServer.AppServer.Start()
            mv_blnServerStarted = True
        End If
    End Sub

    Public Function Execute(ByVal pv_strSQL As String) As Object
        Using v_connection As New MySqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
            v_connection.Open()
            Using v_command As New MySqlCommand(pv_strSQL, v_connection)
                Return v_command.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>Creates a screen as Sub Main does and shows it, which runs its Load.</summary>
    Public Function OpenScreen(ByVal ParamArray pv_arrArgs() As String) As Form
        StartServer()
        Dim v_frm As Form = AppCore.modMain.CreateForm(pv_arrArgs)
        Dim v_lstMessages As List(Of String) = Answering(Sub()
                                                             v_frm.Show()
                                                             Application.DoEvents()
                                                         End Sub)
        If v_lstMessages.Count > 0 Then Throw New InvalidOperationException(String.Join(vbNewLine, v_lstMessages))
        Return v_frm
    End Function

    ''' <summary>The transaction tests' own customer and account (0001000091), which no other test changes.</summary>
    Public Sub AddTransactAccount()
        Execute("INSERT IGNORE INTO CUSTOMERX (CUSTID, FULLNAME, CUSTTYPE, IDCODE, ADDRESS, CCYCD, STATUS) VALUES ('0001000009', 'Pham Thi Dung', 'I', '034567890123', '7 Hang Bac, Ha Noi', 'VND', 'A')")
        Execute("INSERT IGNORE INTO CUSTACCTX (ACCTNO, CUSTID, CCYCD, BALANCE, STATUS) VALUES ('0001000091', '0001000009', 'VND', 9000000, 'A')")
    End Sub

    ''' <summary>Opens "transact [args]", the messages of its start answered.</summary>
    Public Function OpenTransact(ByVal ParamArray pv_arrArgs() As String) As Form
        Dim v_frm As Form = Nothing
        Answering(Sub() v_frm = OpenScreen(New String() {"transact"}.Concat(pv_arrArgs).ToArray()))
        Return v_frm
    End Function

    Public Function Find(Of T As Control)(ByVal pv_frm As Form, ByVal pv_strName As String) As T
        Return CType(pv_frm.Controls.Find(pv_strName, True)(0), T)
    End Function

    ''' <summary>Types the text into the control and leaves it for the next one, as a user does.</summary>
    Public Sub Enter(ByVal pv_ctrl As Control, ByVal pv_strText As String, ByVal pv_ctrlNext As Control)
        pv_ctrl.Focus()
        pv_ctrl.Text = pv_strText
        pv_ctrlNext.Focus()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Works a pick list dialog: narrows it with the filter text, picks the first row left and
    ''' presses OK. Returns the rows it listed before the filter, a line each (columns "|"-joined).
    ''' </summary>
    Public Function Pick(ByVal pv_dlg As Form, ByVal pv_strFilter As String) As List(Of String)
        Dim v_lvw = Find(Of ListView)(pv_dlg, "lvwData")
        Dim v_lstRows = v_lvw.Items.Cast(Of ListViewItem)().Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem)().Select(Function(c) c.Text))).ToList()
        Find(Of TextBox)(pv_dlg, "txtFilter").Text = pv_strFilter
        v_lvw.Items(0).Selected = True
        Find(Of Button)(pv_dlg, "btnOK").PerformClick()
        Return v_lstRows
    End Function

    ''' <summary>Presses a real key (xdotool's name for it) on the display, the pointer over the form, and lets the form take it.</summary>
    Public Sub PressKey(ByVal pv_frm As Form, ByVal pv_strKey As String)
        Dim v_ptOver As Drawing.Point = pv_frm.PointToScreen(New Drawing.Point(pv_frm.ClientSize.Width \ 2, 5))
        Process.Start("xdotool", String.Format("mousemove {0} {1} key {2}", v_ptOver.X, v_ptOver.Y, pv_strKey)).WaitForExit()
        For i As Integer = 1 To 25 : Application.DoEvents() : Threading.Thread.Sleep(20) : Next
    End Sub

    ''' <summary>Raises the form's KeyDown as a key pressed on it.</summary>
    Public Sub KeyDown(ByVal pv_frm As Form, ByVal pv_key As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(pv_frm, {New KeyEventArgs(pv_key)})
    End Sub

    ''' <summary>Raises the form's KeyUp as a key released on it.</summary>
    Public Sub KeyUp(ByVal pv_frm As Form, ByVal pv_key As Keys)
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(pv_frm, {New KeyEventArgs(pv_key)})
    End Sub

    ''' <summary>
    ''' Runs the action; each message box it shows is answered in turn with the given results (OK
    ''' once they run out). Returns the texts of the boxes, in order.
    ''' </summary>
    Public Function Answering(ByVal pv_action As Action, ByVal ParamArray pv_arrAnswers() As DialogResult) As List(Of String)
        Return Answering(pv_action, Nothing, pv_arrAnswers)
    End Function

    ''' <summary>
    ''' As above; each other form the action shows modally is handed to pv_dialog once, which
    ''' works and closes it.
    ''' </summary>
    Public Function Answering(ByVal pv_action As Action, ByVal pv_dialog As Action(Of Form), ByVal ParamArray pv_arrAnswers() As DialogResult) As List(Of String)
        Dim v_lstTexts As New List(Of String)
        Dim v_lstSeen As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
        Dim v_timer As New Timer With {.Interval = 20}
        AddHandler v_timer.Tick, Sub()
                                     For Each v_frm As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                         If v_frm.GetType().Name = "MessageBoxForm" AndAlso v_frm.Visible Then
                                             v_lstTexts.Add(CStr(v_frm.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(v_frm)))
                                             v_frm.DialogResult = If(v_lstTexts.Count <= pv_arrAnswers.Length, pv_arrAnswers(v_lstTexts.Count - 1), DialogResult.OK)
                                             Exit For
                                         ElseIf pv_dialog IsNot Nothing AndAlso v_frm.Modal AndAlso v_frm.Visible AndAlso Not v_lstSeen.Contains(v_frm) Then
                                             v_lstSeen.Add(v_frm)
                                             ' Run from the dialog's own loop, so that the boxes it shows are answered too.
                                             v_frm.BeginInvoke(pv_dialog, v_frm)
                                             Exit For
                                         End If
                                     Next
                                 End Sub
        v_timer.Start()
        Try
            pv_action()
        Finally
            v_timer.Stop()
            v_timer.Dispose()
        End Try
        Return v_lstTexts
    End Function
End Module
