' Stand-in for the application server of the teller / back-office system (the real server is not
' to be had). It takes the client's messages over HTTP, does what each asks against the bank's
' database (MariaDB in Oracle mode), and answers in the same document. What stands for another
' machine (the branch) is only recorded and answered with success.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports MySqlConnector

Public Module AppServer
    ''' <summary>What the stand-ins for other machines were asked, one line an entry.</summary>
    Public ReadOnly Received As New List(Of String)

    Public Sub Main()
        Start()
        Console.WriteLine("AppServer listening on " & ConfigurationManager.AppSettings("ServerPrefix"))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Listens at the setting ServerPrefix and serves each message on a background thread.</summary>
    Public Sub Start()
        Dim v_listener As New HttpListener
        v_listener.Prefixes.Add(ConfigurationManager.AppSettings("ServerPrefix"))
        v_listener.Start()
        Dim v_thread As New Thread(Sub() Serve(v_listener))
        v_thread.IsBackground = True
        v_thread.Start()
    End Sub

    Private Sub Serve(ByVal pv_listener As HttpListener)
        Do
            Dim v_context As HttpListenerContext = pv_listener.GetContext()
            Try
                Dim v_strRequest As String
                Using v_reader As New StreamReader(v_context.Request.InputStream, Encoding.UTF8)
                    v_strRequest = v_reader.ReadToEnd()
                End Using
                Dim v_arrReply() As Byte = Encoding.UTF8.GetBytes(Handle(v_strRequest))
                v_context.Response.ContentType = "text/xml; charset=utf-8"
                v_context.Response.OutputStream.Write(v_arrReply, 0, v_arrReply.Length)
                v_context.Response.Close()
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Does what the message asks and returns the reply: the same document with ERRCODE (and
    ''' ERRMSG / EN_ERRMSG on an error) on its root, and the rows as ObjData children.
    ''' </summary>
    Public Function Handle(ByVal pv_strRequest As String) As String
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strRequest)
        Dim v_xmlRoot As XmlElement = v_xmlDocument.DocumentElement
        Try
            Dim v_strAction As String = If(v_xmlRoot.Name = "TransactMessage", "TRANSACT:", v_xmlRoot.GetAttribute("ACTFLAG") & ":" & v_xmlRoot.GetAttribute("FUNCNAME"))
            Select Case v_strAction
                Case "INQUIRY:"
                    AddRows(v_xmlDocument, InquirySQL(v_xmlRoot))
                    If v_xmlRoot.GetAttribute("OBJNAME") = "SA.FLDMASTER" Then AddComboRows(v_xmlDocument)
                Case "INQUIRY:GetInventory"
                    v_xmlRoot.SetAttribute("CLAUSE", NextInventory(v_xmlRoot.GetAttribute("CLAUSE")))
                Case "INQUIRY:ExecDBFunction"
                    v_xmlRoot.SetAttribute("REFERENCE", Scalar("SELECT " & Identifier(v_xmlRoot.GetAttribute("CMDINQUIRY")) & "(" & _
                                                               v_xmlRoot.GetAttribute("CLAUSE") & ") FROM DUAL"))
                Case "ADD:", "EDIT:", "DELETE:"
                    WriteData(v_xmlRoot)
                Case "APPROVE:", "REJECT:"
                    Decide(v_xmlRoot)
                Case "ADHOC:RefreshCode"
                    For Each v_xmlEntry As XmlElement In v_xmlRoot.SelectNodes("fields/entry")
                        Record("RefreshCode " & v_xmlRoot.GetAttribute("BRID") & " " & v_xmlEntry.GetAttribute("MODCODE") & "." & _
                               v_xmlEntry.InnerText & " " & v_xmlEntry.GetAttribute("CMDINQUIRY"))
                    Next
                Case "ADHOC:RecoveryBranch"
                    Record("RecoveryBranch " & v_xmlRoot.GetAttribute("BRID"))
                Case "TRANSACT:"
                    Transact(v_xmlRoot)
                Case "INQUIRY:GetMessage"
                    GetMessage(v_xmlRoot)
                Case "INQUIRY:ApproveMessage", "INQUIRY:ApproveDeleteMessage", "INQUIRY:RejectMessage", "INQUIRY:RefuseMessage"
                    Authorize(v_xmlRoot)
                Case "INQUIRY:BankHoldDirect"
                    Record("BankHoldDirect " & v_xmlRoot.GetAttribute("BRID") & " " & v_xmlRoot.GetAttribute("TLID"))
                Case "INQUIRY:GetBankBalance"
                    Dim v_strBalance As String = Scalar("SELECT BALANCE FROM CUSTACCTX WHERE ACCTNO = @ACCTNO", New MySqlParameter("@ACCTNO", v_xmlRoot.GetAttribute("CLAUSE")))
                    If v_strBalance = String.Empty Then Throw New ArgumentException("No account " & v_xmlRoot.GetAttribute("CLAUSE"))
                    v_xmlRoot.SetAttribute("REFERENCE", v_strBalance & "|0|0")
                Case "ADHOC:GetAFtypes"
                    AddRows(v_xmlDocument, "SELECT ACTYPE VALUE, TYPENAME DISPLAY, EN_TYPENAME EN_DISPLAY FROM AFTYPE WHERE NVL(CAREBY, @CAREBY) = @CAREBY ORDER BY ACTYPE", _
                            {New MySqlParameter("@CAREBY", v_xmlRoot.GetAttribute("CLAUSE"))})
                Case Else
                    Throw New NotSupportedException("The server does not serve " & v_xmlRoot.GetAttribute("OBJNAME") & " " & v_strAction)
            End Select
            ' A transaction kept to wait for approval is accepted with the code of a held one (REASON).
            v_xmlRoot.SetAttribute("ERRCODE", If(v_strAction = "TRANSACT:" AndAlso v_xmlRoot.GetAttribute("TXSTATUS") = "4", "-100010", "0"))
        Catch ex As Exception
            v_xmlRoot.SetAttribute("ERRCODE", "-1")
            v_xmlRoot.SetAttribute("ERRSOURCE", v_xmlRoot.GetAttribute("OBJNAME"))
            v_xmlRoot.SetAttribute("ERRMSG", ex.Message)
            v_xmlRoot.SetAttribute("EN_ERRMSG", ex.Message)
        End Try
        Return v_xmlDocument.OuterXml
    End Function

    ''' <summary>
    ''' The query of an INQUIRY: its SQL, narrowed by its clause; with a clause alone, the object's
    ''' table ("MOD.OBJ" reads table OBJ) with that clause.
    ''' </summary>
    Private Function InquirySQL(ByVal pv_xmlRoot As XmlElement) As String
        Dim v_strSQL As String = pv_xmlRoot.GetAttribute("CMDINQUIRY")
        Dim v_strClause As String = pv_xmlRoot.GetAttribute("CLAUSE")
        If v_strClause = String.Empty Then Return v_strSQL
        If v_strSQL = String.Empty Then Return "SELECT * FROM " & TableOf(pv_xmlRoot) & " WHERE " & v_strClause
        Return v_strSQL & " AND " & v_strClause
    End Function

    ''' <summary>
    ''' A field-definition reply carries the rows of each combo field's list (LLIST), as
    ''' ObjDataRef elements named by the field.
    ''' </summary>
    Private Sub AddComboRows(ByVal pv_xmlDocument As XmlDocument)
        For Each v_xmlRow As XmlElement In pv_xmlDocument.SelectNodes("/*/ObjData[Entry[@fldname='CTLTYPE']='C' and Entry[@fldname='LLIST']!='']")
            Dim v_xmlList As New XmlDocument
            v_xmlList.LoadXml("<ObjectMessage/>")
            AddRows(v_xmlList, v_xmlRow.SelectSingleNode("Entry[@fldname='LLIST']").InnerText)
            Dim v_xmlRef As XmlElement = pv_xmlDocument.CreateElement("ObjDataRef")
            v_xmlRef.SetAttribute("fldname", v_xmlRow.SelectSingleNode("Entry[@fldname='FLDNAME']").InnerText)
            v_xmlRef.InnerXml = v_xmlList.DocumentElement.InnerXml
            pv_xmlDocument.DocumentElement.AppendChild(v_xmlRef)
        Next
    End Sub

    Private Function TableOf(ByVal pv_xmlRoot As XmlElement) As String
        Dim v_strObject As String = pv_xmlRoot.GetAttribute("OBJNAME")
        Return Identifier(v_strObject.Substring(v_strObject.IndexOf(".") + 1))
    End Function

    ''' <summary>A table, column or function name, refused unless it is a plain word.</summary>
    Private Function Identifier(ByVal pv_strName As String) As String
        If Not Text.RegularExpressions.Regex.IsMatch(pv_strName, "^[A-Za-z_][A-Za-z0-9_$#]*$") Then
            Throw New ArgumentException("Not a name: " & pv_strName)
        End If
        Return pv_strName
    End Function

    ''' <summary>The next number of the inventory the clause names, counted in INVENTORY.</summary>
    Private Function NextInventory(ByVal pv_strClause As String) As String
        Execute("INSERT INTO INVENTORY (INVNAME, LASTNUM) VALUES (@INVNAME, 1) ON DUPLICATE KEY UPDATE LASTNUM = LASTNUM + 1", New MySqlParameter("@INVNAME", pv_strClause))
        Return Scalar("SELECT LASTNUM FROM INVENTORY WHERE INVNAME = @INVNAME", New MySqlParameter("@INVNAME", pv_strClause))
    End Function

    ''' <summary>
    ''' ADD, EDIT or DELETE of the object's table with the message's data row: ADD inserts it (with
    ''' the next AUTOID, returned as REFERENCE, where the object uses one), EDIT updates the record
    ''' of the key clause, DELETE removes the record whose columns equal the row's values.
    ''' </summary>
    Private Sub WriteData(ByVal pv_xmlRoot As XmlElement)
        Dim v_strTable As String = TableOf(pv_xmlRoot)
        Dim v_lstData As New List(Of KeyValuePair(Of String, Object))
        For Each v_xmlEntry As XmlElement In pv_xmlRoot.SelectNodes("ObjData/*[@fldname]")
            v_lstData.Add(New KeyValuePair(Of String, Object)(Identifier(v_xmlEntry.GetAttribute("fldname")), ValueOf(v_xmlEntry)))
        Next
        If pv_xmlRoot.GetAttribute("ACTFLAG") = "ADD" AndAlso pv_xmlRoot.GetAttribute("AUTOID") = "Y" Then
            Dim v_strAutoId As String = Scalar("SELECT NVL(MAX(AUTOID), 0) + 1 FROM " & v_strTable)
            v_lstData.RemoveAll(Function(d) d.Key = "AUTOID")
            v_lstData.Add(New KeyValuePair(Of String, Object)("AUTOID", v_strAutoId))
            pv_xmlRoot.SetAttribute("REFERENCE", v_strAutoId)
        End If
        Dim v_arrParameters() As MySqlParameter = v_lstData.Select(Function(d, i) New MySqlParameter("@P" & i, d.Value)).ToArray()
        Dim v_arrPairs() As String = v_lstData.Select(Function(d, i) d.Key & " = @P" & i).ToArray()
        Select Case pv_xmlRoot.GetAttribute("ACTFLAG")
            Case "ADD"
                Execute("INSERT INTO " & v_strTable & " (" & String.Join(", ", v_lstData.Select(Function(d) d.Key)) & ") VALUES (" & _
                        String.Join(", ", v_arrParameters.Select(Function(p) p.ParameterName)) & ")", v_arrParameters)
            Case "EDIT"
                Execute("UPDATE " & v_strTable & " SET " & String.Join(", ", v_arrPairs) & " WHERE " & pv_xmlRoot.GetAttribute("CLAUSE"), v_arrParameters)
            Case "DELETE"
                Execute("DELETE FROM " & v_strTable & " WHERE " & String.Join(" AND ", v_arrPairs), v_arrParameters)
        End Select
    End Sub

    ''' <summary>
    ''' APPROVE or REJECT of the change waiting in APPRVEXEC for the object's record (the key clause).
    ''' Approving applies it by its ACTION_FLAG: ADD and EDIT write the memo row (table OBJMEMO) to
    ''' the table, DELETE removes the record. Either way the memo row goes and the APPRVEXEC row is
    ''' no longer pending (A approved, R rejected). A record with no pending change is an error.
    ''' </summary>
    Private Sub Decide(ByVal pv_xmlRoot As XmlElement)
        Dim v_strTable As String = TableOf(pv_xmlRoot)
        Dim v_strClause As String = pv_xmlRoot.GetAttribute("CLAUSE")
        Dim v_strFlag As String = Scalar("SELECT MAX(ACTION_FLAG) FROM APPRVEXEC WHERE TABLE_NAME = @TABLE_NAME AND RECORD_KEY = @RECORD_KEY AND STATUS = 'N'", _
                                         New MySqlParameter("@TABLE_NAME", v_strTable), New MySqlParameter("@RECORD_KEY", v_strClause))
        If v_strFlag = String.Empty Then Throw New InvalidOperationException("No change of " & v_strTable & " " & v_strClause & " waits for approval")
        If pv_xmlRoot.GetAttribute("ACTFLAG") = "APPROVE" Then
            If v_strFlag = "DELETE" Then
                Execute("DELETE FROM " & v_strTable & " WHERE " & v_strClause)
            Else
                Execute("REPLACE INTO " & v_strTable & " SELECT * FROM " & v_strTable & "MEMO WHERE " & v_strClause)
            End If
        End If
        Execute("DELETE FROM " & v_strTable & "MEMO WHERE " & v_strClause)
        Execute("UPDATE APPRVEXEC SET STATUS = @STATUS WHERE TABLE_NAME = @TABLE_NAME AND RECORD_KEY = @RECORD_KEY AND STATUS = 'N'", _
                New MySqlParameter("@STATUS", If(pv_xmlRoot.GetAttribute("ACTFLAG") = "APPROVE", "A", "R")), New MySqlParameter("@TABLE_NAME", v_strTable), _
                New MySqlParameter("@RECORD_KEY", v_strClause))
    End Sub

    ''' <summary>The value of a data entry by its fldtype: D is dd/MM/yyyy, N a number, empty is NULL.</summary>
    Private Function ValueOf(ByVal pv_xmlEntry As XmlElement) As Object
        Dim v_strValue As String = pv_xmlEntry.InnerText
        If v_strValue = String.Empty Then Return DBNull.Value
        Select Case pv_xmlEntry.GetAttribute("fldtype")
            Case "D"
                Return DateTime.ParseExact(v_strValue, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
            Case "N"
                Return Decimal.Parse(v_strValue.Replace(",", ""), Globalization.CultureInfo.InvariantCulture)
        End Select
        Return v_strValue
    End Function

    ''' <summary>Runs the statement; returns the number of rows it matched.</summary>
    Private Function Execute(ByVal pv_strSQL As String, ByVal ParamArray pv_arrParameters() As MySqlParameter) As Integer
        Using v_connection As MySqlConnection = Connect(), v_command As New MySqlCommand(pv_strSQL, v_connection)
            v_command.Parameters.AddRange(pv_arrParameters)
            Return v_command.ExecuteNonQuery()
        End Using
    End Function

    Private Function Scalar(ByVal pv_strSQL As String, ByVal ParamArray pv_arrParameters() As MySqlParameter) As String
        Using v_connection As MySqlConnection = Connect(), v_command As New MySqlCommand(pv_strSQL, v_connection)
            v_command.Parameters.AddRange(pv_arrParameters)
            Return Convert.ToString(v_command.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    Private Sub Record(ByVal pv_strLine As String)
        SyncLock Received
            Received.Add(pv_strLine)
        End SyncLock
        Console.WriteLine(pv_strLine)
    End Sub

    Private Function Connect() As MySqlConnection
        Dim v_connection As New MySqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
        v_connection.Open()
        Return v_connection
    End Function

    ''' <summary>
    ''' Runs the query and appends each row as ObjData, one Entry a column (fldname in upper case,
    ''' as Oracle names it; dates as dd/MM/yyyy).
    ''' </summary>
    Private Sub AddRows(ByVal pv_xmlDocument As XmlDocument, ByVal pv_strSQL As String, Optional ByVal pv_arrParameters() As MySqlParameter = Nothing)
        Using v_connection As MySqlConnection = Connect(), v_command As New MySqlCommand(pv_strSQL, v_connection)
            If pv_arrParameters IsNot Nothing Then v_command.Parameters.AddRange(pv_arrParameters)
            Using v_reader As MySqlDataReader = v_command.ExecuteReader()
                Do While v_reader.Read()
                    Dim v_xmlRow As XmlElement = pv_xmlDocument.CreateElement("ObjData")
                    For i As Integer = 0 To v_reader.FieldCount - 1
                        Dim v_xmlEntry As XmlElement = pv_xmlDocument.CreateElement("Entry")
                        Dim v_objValue As Object = v_reader.GetValue(i)
                        v_xmlEntry.SetAttribute("fldname", v_reader.GetName(i).ToUpperInvariant())
                        If TypeOf v_objValue Is DateTime Then
                            v_xmlEntry.SetAttribute("fldtype", "D")
                            v_xmlEntry.InnerText = CType(v_objValue, DateTime).ToString("dd/MM/yyyy")
                        Else
                            v_xmlEntry.SetAttribute("fldtype", IIf(IsNumeric(v_objValue) AndAlso Not TypeOf v_objValue Is String, "N", "C"))
                            ' Numbers as Oracle prints them: no trailing zeros after the point.
                            If TypeOf v_objValue Is Decimal Then v_objValue = CDec(v_objValue).ToString("0.############################", Globalization.CultureInfo.InvariantCulture)
                            v_xmlEntry.InnerText = Convert.ToString(v_objValue, Globalization.CultureInfo.InvariantCulture)
                        End If
                        v_xmlRow.AppendChild(v_xmlEntry)
                    Next
                    pv_xmlDocument.DocumentElement.AppendChild(v_xmlRow)
                Loop
            End Using
        End Using
    End Sub

#Region "Transactions"
    ''' <summary>
    ''' A TransactMessage. A transaction whose TLTX.CONFIRM is "Y" is first answered with NOSUBMIT 2
    ''' and what the teller confirms (printinfo, postmap), and kept nowhere; the message sent back
    ''' (NOSUBMIT 2), like any other transaction, is committed: it gets TXNUM and is kept in TLLOG,
    ''' TLLOGFLD, GLTRAN, VATTRAN and MITRAN. TXDATE is the business date (SYSVAR CURRDATE).
    ''' </summary>
    Private Sub Transact(ByVal pv_xmlRoot As XmlElement)
        Dim v_strConfirm As String = Scalar("SELECT NVL(CONFIRM, 'N') FROM TLTX WHERE TLTXCD = @TLTXCD", New MySqlParameter("@TLTXCD", pv_xmlRoot.GetAttribute("TLTXCD")))
        If v_strConfirm = String.Empty Then Throw New ArgumentException("No transaction " & pv_xmlRoot.GetAttribute("TLTXCD"))
        If pv_xmlRoot.SelectSingleNode("postmap") Is Nothing Then AddPostmap(pv_xmlRoot)
        AddInquiryRows(pv_xmlRoot, Scalar("SELECT INQSQL FROM TLTX WHERE TLTXCD = @TLTXCD", New MySqlParameter("@TLTXCD", pv_xmlRoot.GetAttribute("TLTXCD"))))
        pv_xmlRoot.SetAttribute("TXDATE", Scalar("SELECT VARVALUE FROM SYSVAR WHERE GRNAME = 'SYSTEM' AND VARNAME = 'CURRDATE'"))
        pv_xmlRoot.SetAttribute("LATE", "0")
        If v_strConfirm = "Y" AndAlso pv_xmlRoot.GetAttribute("NOSUBMIT") <> "2" Then
            AddPrintInfo(pv_xmlRoot)
            pv_xmlRoot.SetAttribute("NOSUBMIT", "2")
        Else
            Commit(pv_xmlRoot)
            pv_xmlRoot.SetAttribute("NOSUBMIT", "0")
        End If
    End Sub

    ''' <summary>
    ''' The rows an inquiry, history or schedule transaction answers with: the query its TLTX.INQSQL
    ''' holds, with the message's fields as parameters @F&lt;field code&gt;; each entry keeps its value as
    ''' oldval too (what a chained transaction copies).
    ''' </summary>
    Private Sub AddInquiryRows(ByVal pv_xmlRoot As XmlElement, ByVal pv_strSQL As String)
        If pv_strSQL = String.Empty Then Exit Sub
        AddRows(pv_xmlRoot.OwnerDocument, pv_strSQL, pv_xmlRoot.SelectNodes("fields/entry").Cast(Of XmlElement)() _
                .Select(Function(e) New MySqlParameter("@F" & e.GetAttribute("fldname"), e.InnerText)).ToArray())
        For Each v_xmlEntry As XmlElement In pv_xmlRoot.SelectNodes("ObjData/Entry")
            v_xmlEntry.SetAttribute("oldval", v_xmlEntry.InnerText)
        Next
    End Sub

    ''' <summary>
    ''' Keeps the transaction, under the next TXNUM of the branch (BRID and six digits). One whose
    ''' amount (the field named AMT) is over the teller's limit (TLPROFILES.TLLIMIT) waits for an
    ''' officer's approval: TXSTATUS 4, OVRRQD @00, and REASON says so; any other is complete (1).
    ''' A waiting one's postings are kept too, where the approver's view reads them (GLTRAN); the
    ''' account history leaves them out until it is approved.
    ''' </summary>
    Private Sub Commit(ByVal pv_xmlRoot As XmlElement)
        Dim v_datTxDate As Date = Date.ParseExact(pv_xmlRoot.GetAttribute("TXDATE"), "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
        Dim v_strTxNum As String = pv_xmlRoot.GetAttribute("BRID") & Right("00000" & Scalar("SELECT NVL(MAX(AUTOID), 0) + 1 FROM TLLOG"), 6)
        Dim v_strBusDate As String = pv_xmlRoot.GetAttribute("BUSDATE")
        pv_xmlRoot.SetAttribute("TXNUM", v_strTxNum)
        Dim v_xmlAmount As XmlElement = pv_xmlRoot.SelectSingleNode("fields/entry[@defname='AMT']")
        Dim v_blnHeld As Boolean = v_xmlAmount IsNot Nothing AndAlso Scalar("SELECT COUNT(*) FROM TLPROFILES WHERE TLID = @TLID AND TLLIMIT < @AMT", _
                                   New MySqlParameter("@TLID", pv_xmlRoot.GetAttribute("TLID")), New MySqlParameter("@AMT", ValueOf(v_xmlAmount))) <> "0"
        pv_xmlRoot.SetAttribute("TXSTATUS", If(v_blnHeld, "4", "1"))
        pv_xmlRoot.SetAttribute("OVRRQD", If(v_blnHeld, "@00", String.Empty))
        If v_blnHeld Then
            pv_xmlRoot.SetAttribute("REASON", "Giao dich " & v_strTxNum & " vuot han muc cua giao dich vien, cho duyet")
            pv_xmlRoot.SetAttribute("EN_REASON", "Transaction " & v_strTxNum & " is over the teller's limit and waits for approval")
        End If
        Insert("TLLOG", New Dictionary(Of String, Object) From {{"TXNUM", v_strTxNum}, {"TXDATE", v_datTxDate}, {"TLTXCD", pv_xmlRoot.GetAttribute("TLTXCD")}, _
               {"BRID", pv_xmlRoot.GetAttribute("BRID")}, {"TLID", pv_xmlRoot.GetAttribute("TLID")}, {"TXSTATUS", pv_xmlRoot.GetAttribute("TXSTATUS")}, _
               {"OVRRQD", pv_xmlRoot.GetAttribute("OVRRQD")}, _
               {"BUSDATE", If(v_strBusDate = String.Empty, v_datTxDate, DateValueOf(v_strBusDate))}, {"TXDESC", FieldValue(pv_xmlRoot, "DESC", "defname")}})
        For Each v_xmlEntry As XmlElement In pv_xmlRoot.SelectNodes("fields/entry")
            Insert("TLLOGFLD", New Dictionary(Of String, Object) From {{"TXNUM", v_strTxNum}, {"TXDATE", v_datTxDate}, {"FLDCD", v_xmlEntry.GetAttribute("fldname")}, _
                   {If(v_xmlEntry.GetAttribute("fldtype") = "N", "NVALUE", "CVALUE"), If(v_xmlEntry.GetAttribute("fldtype") = "N", Val(Replace(v_xmlEntry.InnerText, ",", "")), v_xmlEntry.InnerText)}})
        Next
        ' Each section's entries go to its table, an attribute a column; a posting's text is its amount.
        For Each v_arrSection() As String In {New String() {"postmap", "GLTRAN", "AMT"}, New String() {"vatvoucher", "VATTRAN", ""}, New String() {"mitran", "MITRAN", ""}}
            For Each v_xmlEntry As XmlElement In pv_xmlRoot.SelectNodes(v_arrSection(0) & "/entry")
                Dim v_dicData As New Dictionary(Of String, Object) From {{"TXNUM", v_strTxNum}, {"TXDATE", v_datTxDate}}
                For Each v_xmlAttribute As XmlAttribute In v_xmlEntry.Attributes
                    v_dicData(v_xmlAttribute.Name.ToUpperInvariant()) = If(v_xmlAttribute.Value = String.Empty, DBNull.Value, DateValueOf(v_xmlAttribute.Value))
                Next
                If v_arrSection(2) <> String.Empty Then v_dicData(v_arrSection(2)) = v_xmlEntry.InnerText
                Insert(v_arrSection(1), v_dicData)
            Next
        Next
    End Sub

    ''' <summary>
    ''' GetMessage: the status of the kept transaction TXNUM (REFERENCE) of TXDATE, as root attributes
    ''' STATUS, OVRRQD, CHKID, OFFID, DELTD (and TLTXCD); an unknown one is an error.
    ''' </summary>
    Private Sub GetMessage(ByVal pv_xmlRoot As XmlElement)
        Dim v_xmlRows As XmlNodeList = Rows("SELECT TLTXCD, TXSTATUS STATUS, OVRRQD, CHKID, OFFID, DELTD FROM TLLOG WHERE TXNUM = @TXNUM AND TXDATE = @TXDATE", _
                                            New MySqlParameter("@TXNUM", pv_xmlRoot.GetAttribute("REFERENCE")), New MySqlParameter("@TXDATE", DateValueOf(pv_xmlRoot.GetAttribute("TXDATE"))))
        If v_xmlRows.Count = 0 Then Throw New ArgumentException("No transaction " & pv_xmlRoot.GetAttribute("REFERENCE") & " of " & pv_xmlRoot.GetAttribute("TXDATE"))
        For Each v_xmlColumn As XmlElement In v_xmlRows(0).ChildNodes
            pv_xmlRoot.SetAttribute(v_xmlColumn.GetAttribute("fldname"), v_xmlColumn.InnerText)
        Next
    End Sub

    ''' <summary>
    ''' The approver's decision on the kept transaction TXNUM (REFERENCE) of TXDATE: ApproveMessage,
    ''' RejectMessage and RefuseMessage take one waiting for approval (4) to complete (1), rejected
    ''' (7) or refused (8), with the reason (RESERVER) in RJDESC; ApproveDeleteMessage deletes a
    ''' rejected one (DELTD Y). The approver (TLID) closes the open sign-off: OFFID for an
    ''' officer's (@00), else CHKID. A rejected or refused transaction's postings, kept for the
    ''' approver to see, are removed. Any other transaction is an error.
    ''' </summary>
    Private Sub Authorize(ByVal pv_xmlRoot As XmlElement)
        Dim v_strAction As String = pv_xmlRoot.GetAttribute("FUNCNAME")
        Dim v_strFrom As String = If(v_strAction = "ApproveDeleteMessage", "7", "4")
        Dim v_strTo As String = Choose(Array.IndexOf({"ApproveMessage", "RejectMessage", "RefuseMessage", "ApproveDeleteMessage"}, v_strAction) + 1, "1", "7", "8", "7")
        Dim v_strReason As String = pv_xmlRoot.GetAttribute("RESERVER")
        If Execute("UPDATE TLLOG SET TXSTATUS = @TO, DELTD = @DELTD, CHKTIME = @CHKTIME, RJDESC = NVL(@RJDESC, RJDESC), " & _
                   "OFFID = CASE WHEN INSTR(OVRRQD, '@00') > 0 THEN @TLID ELSE OFFID END, CHKID = CASE WHEN INSTR(OVRRQD, '@00') > 0 THEN CHKID ELSE @TLID END " & _
                   "WHERE TXNUM = @TXNUM AND TXDATE = @TXDATE AND TXSTATUS = @FROM AND DELTD <> 'Y'", _
                   New MySqlParameter("@TO", v_strTo), New MySqlParameter("@DELTD", If(v_strFrom = "7", "Y", "N")), New MySqlParameter("@CHKTIME", Now.ToString("HH:mm:ss")), _
                   New MySqlParameter("@RJDESC", If(v_strReason = String.Empty, DBNull.Value, v_strReason)), New MySqlParameter("@TLID", pv_xmlRoot.GetAttribute("TLID")), _
                   New MySqlParameter("@TXNUM", pv_xmlRoot.GetAttribute("REFERENCE")), New MySqlParameter("@TXDATE", DateValueOf(pv_xmlRoot.GetAttribute("TXDATE"))), _
                   New MySqlParameter("@FROM", v_strFrom)) = 0 Then
            GetMessage(pv_xmlRoot)
            Throw New InvalidOperationException("Transaction " & pv_xmlRoot.GetAttribute("REFERENCE") & " has status " & pv_xmlRoot.GetAttribute("STATUS") & _
                                                If(pv_xmlRoot.GetAttribute("DELTD") = "Y", " (deleted)", String.Empty) & ": " & v_strAction & " does not apply")
        End If
        If v_strTo = "1" Then Exit Sub
        For Each v_strTable As String In {"GLTRAN", "VATTRAN", "MITRAN"}
            Execute("DELETE FROM " & v_strTable & " WHERE TXNUM = @TXNUM AND TXDATE = @TXDATE", New MySqlParameter("@TXNUM", pv_xmlRoot.GetAttribute("REFERENCE")), _
                    New MySqlParameter("@TXDATE", DateValueOf(pv_xmlRoot.GetAttribute("TXDATE"))))
        Next
    End Sub

    ''' <summary>
    ''' The postings of the transaction's POSTMAP rows: account, currency and amount each name a
    ''' field of the message (its 2-character code) or are an @literal.
    ''' </summary>
    Private Sub AddPostmap(ByVal pv_xmlRoot As XmlElement)
        Dim v_xmlPostmap As XmlElement = pv_xmlRoot.OwnerDocument.CreateElement("postmap")
        For Each v_xmlRow As XmlNode In Rows("SELECT SUBTXNO, DORC, ACCTNO, CCYCD, AMTEXP FROM POSTMAP WHERE TLTXCD = @TLTXCD ORDER BY SUBTXNO, DORC DESC", _
                                             New MySqlParameter("@TLTXCD", pv_xmlRoot.GetAttribute("TLTXCD")))
            Dim v_xmlEntry As XmlElement = v_xmlPostmap.AppendChild(pv_xmlRoot.OwnerDocument.CreateElement("entry"))
            v_xmlEntry.SetAttribute("subtxno", Column(v_xmlRow, "SUBTXNO"))
            v_xmlEntry.SetAttribute("dorc", Column(v_xmlRow, "DORC"))
            v_xmlEntry.SetAttribute("ccycd", FieldValue(pv_xmlRoot, Column(v_xmlRow, "CCYCD")))
            v_xmlEntry.SetAttribute("acctno", FieldValue(pv_xmlRoot, Column(v_xmlRow, "ACCTNO")))
            v_xmlEntry.InnerText = FieldValue(pv_xmlRoot, Column(v_xmlRow, "AMTEXP"))
        Next
        If v_xmlPostmap.HasChildNodes Then pv_xmlRoot.AppendChild(v_xmlPostmap)
    End Sub

    ''' <summary>
    ''' What the teller confirms about a customer: for each field that FLDMASTER.PRINTINFO names
    ''' (e.g. "03CUSTNAME"), the row of that field's search (SEARCHCODE) whose key is the field's
    ''' value, each column an attribute in lower case. A value with no row refuses the transaction.
    ''' </summary>
    Private Sub AddPrintInfo(ByVal pv_xmlRoot As XmlElement)
        Dim v_xmlPrintInfo As XmlElement = pv_xmlRoot.AppendChild(pv_xmlRoot.OwnerDocument.CreateElement("printinfo"))
        For Each v_xmlField As XmlNode In Rows("SELECT DISTINCT F.FLDNAME, S.SEARCHCMDSQL, K.FIELDCODE FROM FLDMASTER P, FLDMASTER F, SEARCH S, SEARCHFLD K " & _
                                               "WHERE P.OBJNAME = @TLTXCD AND REPLACE(P.PRINTINFO, '#', '') <> '' AND F.OBJNAME = P.OBJNAME " & _
                                               "AND F.FLDNAME = SUBSTR(REPLACE(P.PRINTINFO, '#', ''), 1, 2) AND S.SEARCHCODE = F.SEARCHCODE " & _
                                               "AND K.SEARCHCODE = S.SEARCHCODE AND K.KEY = 'Y'", New MySqlParameter("@TLTXCD", pv_xmlRoot.GetAttribute("TLTXCD")))
            Dim v_strValue As String = FieldValue(pv_xmlRoot, Column(v_xmlField, "FLDNAME"))
            Dim v_xmlRows As XmlNodeList = Rows("SELECT * FROM (" & Column(v_xmlField, "SEARCHCMDSQL") & ") WHERE " & Identifier(Column(v_xmlField, "FIELDCODE")) & " = @KEY", _
                                                New MySqlParameter("@KEY", v_strValue))
            If v_xmlRows.Count = 0 Then Throw New ArgumentException("No record " & v_strValue)
            Dim v_xmlEntry As XmlElement = v_xmlPrintInfo.AppendChild(pv_xmlRoot.OwnerDocument.CreateElement("entry"))
            v_xmlEntry.SetAttribute("fldname", Column(v_xmlField, "FLDNAME"))
            For Each v_xmlColumn As XmlElement In v_xmlRows(0).ChildNodes
                v_xmlEntry.SetAttribute(v_xmlColumn.GetAttribute("fldname").ToLowerInvariant(), v_xmlColumn.InnerText)
            Next
        Next
    End Sub

    ''' <summary>An @literal, or the value of the message's field whose fldname (or other attribute) is pv_strName.</summary>
    Private Function FieldValue(ByVal pv_xmlRoot As XmlElement, ByVal pv_strName As String, Optional ByVal pv_strAttribute As String = "fldname") As String
        If pv_strName.StartsWith("@") Then Return pv_strName.Substring(1)
        Dim v_xmlEntry As XmlNode = pv_xmlRoot.SelectSingleNode("fields/entry[@" & pv_strAttribute & "='" & pv_strName.Replace("'", "") & "']")
        Return If(v_xmlEntry Is Nothing, String.Empty, v_xmlEntry.InnerText)
    End Function

    ''' <summary>A dd/MM/yyyy text as a date; any other text as it is.</summary>
    Private Function DateValueOf(ByVal pv_strValue As String) As Object
        Dim v_datValue As Date
        If Date.TryParseExact(pv_strValue, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, v_datValue) Then Return v_datValue
        Return pv_strValue
    End Function

    Private Sub Insert(ByVal pv_strTable As String, ByVal pv_dicData As Dictionary(Of String, Object))
        Dim v_arrParameters() As MySqlParameter = pv_dicData.Select(Function(d, i) New MySqlParameter("@P" & i, d.Value)).ToArray()
        Execute("INSERT INTO " & Identifier(pv_strTable) & " (" & String.Join(", ", pv_dicData.Keys.Select(Function(k) Identifier(k))) & ") VALUES (" & _
                String.Join(", ", v_arrParameters.Select(Function(p) p.ParameterName)) & ")", v_arrParameters)
    End Sub

    ''' <summary>The rows of the query, as a reply carries them (ObjData, an Entry a column).</summary>
    Private Function Rows(ByVal pv_strSQL As String, ByVal ParamArray pv_arrParameters() As MySqlParameter) As XmlNodeList
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml("<ObjectMessage/>")
        AddRows(v_xmlDocument, pv_strSQL, pv_arrParameters)
        Return v_xmlDocument.DocumentElement.ChildNodes
    End Function

    Private Function Column(ByVal pv_xmlRow As XmlNode, ByVal pv_strColumn As String) As String
        Return pv_xmlRow.SelectSingleNode("Entry[@fldname='" & pv_strColumn & "']").InnerText
    End Function
#End Region
End Module
