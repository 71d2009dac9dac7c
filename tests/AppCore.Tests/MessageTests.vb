Imports CommonLibrary

''' <summary>The request the screens build, the reply they read, and the stand-in's INQUIRY.</summary>
Public Class MessageTests
    ''' <summary>
    ''' Loads the built request as XML and reads eleven attributes back by name, so an argument that
    ''' lands in the wrong attribute, or text that breaks the XML, fails here.
    ''' </summary>
    <Fact>
    Public Sub BuildXMLObjMsg_PutsEachArgumentInItsAttribute()
        Dim v_xmlDocument As New XmlDocument
        ' The SQL argument holds a raw '<', so LoadXml only succeeds if BuildXMLObjMsg escapes
        ' attribute text. Twenty arguments are passed, and the empty ones are not checked.
        v_xmlDocument.LoadXml(BuildXMLObjMsg("14/12/2026", "0001", "", "0002", "Y", "O", "SA.SYNCODE", "INQUIRY", "SELECT 'a<b' X FROM DUAL", "ID = 1", _
                                             "RefreshCode", "Y", "123", "", "", "", "T", "CF.CFMAST", "CUSTID = 1", "VN"))
        Dim v_xmlRoot = v_xmlDocument.DocumentElement
        Assert.Equal("ObjectMessage", v_xmlRoot.Name)
        ' Joining the eleven values with "|" gives one string, so a mismatch shows every position
        ' at once. The twelfth and thirteenth arguments come back as AUTOID ("Y") and REFERENCE
        ' ("123").
        Assert.Equal("0001|0002|SA.SYNCODE|INQUIRY|SELECT 'a<b' X FROM DUAL|ID = 1|RefreshCode|Y|123|CF.CFMAST|CUSTID = 1", _
                     String.Join("|", {"BRID", "TLID", "OBJNAME", "ACTFLAG", "CMDINQUIRY", "CLAUSE", "FUNCNAME", "AUTOID", "REFERENCE", "PARENTOBJNAME", "PARENTCLAUSE"}.Select(Function(n) v_xmlRoot.GetAttribute(n))))
    End Sub

    ''' <summary>
    ''' A zero ERRCODE must set only the code. A failure fills the source, and the text comes from
    ''' EN_ERRMSG for "EN" or from ERRMSG for "VN".
    ''' </summary>
    <Fact>
    Public Sub GetErrorFromMessage_ReadsSuccessAndTheErrorInTheUsersLanguage()
        ' The code starts at 99, so the first call has to overwrite it with 0.
        Dim v_strSource As String = Nothing, v_lngCode As Long = 99, v_strText As String = Nothing
        GetErrorFromMessage("<ObjectMessage ERRCODE=""0"" />", v_strSource, v_lngCode, v_strText, "EN")
        Assert.Equal(0L, v_lngCode)
        ' The reply holds the error text twice, so the language argument alone decides which text
        ' is returned.
        Dim v_strReply = "<ObjectMessage ERRCODE=""-100"" ERRSOURCE=""SA.SYNCODE"" ERRMSG=""Loi"" EN_ERRMSG=""Failure"" />"
        GetErrorFromMessage(v_strReply, v_strSource, v_lngCode, v_strText, "EN")
        ' CStr on the Long lets the three outputs be compared as one string array.
        Assert.Equal({"-100", "SA.SYNCODE", "Failure"}, {CStr(v_lngCode), v_strSource, v_strText})
        ' With "VN", the plain ERRMSG attribute is read instead of EN_ERRMSG.
        GetErrorFromMessage(v_strReply, v_strSource, v_lngCode, v_strText, "VN")
        Assert.Equal("Loi", v_strText)
    End Sub

    ''' <summary>
    ''' The reply comes back in the same string variable that carried the request. It is then parsed
    ''' for its ObjData rows.
    ''' </summary>
    <Fact>
    Public Sub Inquiry_RunsOracleStyleSqlAndAnswersRows()
        ' StartServer is guarded by a module flag, so each test can call it.
        StartServer()
        ' The statement uses Oracle forms (ROWNUM, NVL, ||, TO_DATE). The expected rows show that
        ' ROWNUM is applied after the inner ORDER BY: the two highest ODRNUM rows come back in
        ' descending order (30, then 20).
        Dim v_strMessage = BuildXMLObjMsg("", "0001", "", "0001", "Y", "O", "SA.SYNCODE", "INQUIRY", _
            "SELECT ROWNUM ID, OBJNAME, NVL(NULL, 'x') || '-' || odrnum tag, TO_DATE('14/12/2026', 'dd/MM/yyyy') D FROM (SELECT * FROM SYNCODE ORDER BY ODRNUM DESC) WHERE ROWNUM <= 2", _
            "", "", "", "", "", "", "", "T", "", "", "VN")
        ' 0 is the code returned for success.
        Assert.Equal(0L, New BDSDeliveryManagement().Message(v_strMessage))
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(v_strMessage)
        ' Each ObjData node is one row, and its child elements carry the column name in fldname
        ' and the value as text. Aliases come back upper-cased, so tag is read as TAG.
        Dim v_lstRows = v_xmlDocument.SelectNodes("/ObjectMessage/ObjData").Cast(Of XmlNode)().Select(Function(r) String.Join(",", r.ChildNodes.Cast(Of XmlElement)().Select(Function(e) e.GetAttribute("fldname") & "=" & e.InnerText)))
        Assert.Equal({"ID=1,OBJNAME=SYSVAR,TAG=x-30,D=14/12/2026", "ID=2,OBJNAME=ALLCODE,TAG=x-20,D=14/12/2026"}, v_lstRows)
    End Sub

    ''' <summary>
    ''' A statement that fails and an ADHOC call to an unknown FUNCNAME must both answer -1 with an
    ''' error text that GetErrorFromMessage can read.
    ''' </summary>
    <Fact>
    Public Sub Inquiry_ABadStatementOrAnUnknownCallAnswersAnError()
        StartServer()
        For Each v_strMessage In {BuildXMLObjMsg("", "0001", "", "0001", "Y", "O", "SA.SYNCODE", "INQUIRY", "SELECT NOSUCH FROM SYNCODE", "", "", "", "", "", "", "", "T", "", "", "VN"), _
                                  BuildXMLObjMsg("", "0001", "", "0001", "Y", "O", "SA.SYNCODE", "ADHOC", "", "", "NoSuchCall", "", "", "", "", "", "T", "", "", "VN")}
            ' The reply is read from this copy after the call.
            Dim v_strReply = v_strMessage
            Assert.Equal(-1L, New BDSDeliveryManagement().Message(v_strReply))
            Dim v_strSource As String = Nothing, v_lngCode As Long, v_strText As String = Nothing
            GetErrorFromMessage(v_strReply, v_strSource, v_lngCode, v_strText, "EN")
            ' Only a non-empty text is required, so the wording of the error can change freely.
            Assert.NotEqual("", v_strText)
        Next
    End Sub
    ''' <summary>
    ''' Builds an SA.APPRVEXEC request and splices the ObjData payload in by turning the
    ''' self-closing end "/&gt;" into a full element. It then sends the request and parses whatever
    ''' the string holds afterwards.
    ''' </summary>
    Private Function Send(ByVal pv_strAction As String, ByVal pv_strClause As String, ByVal pv_strAutoId As String, ByVal pv_strData As String) As XmlElement
        Dim v_strMessage = BuildXMLObjMsg("", "0001", "", "0001", "N", "O", "SA.APPRVEXEC", pv_strAction, "", pv_strClause, "", pv_strAutoId, "", "", "", "", "T", "", "", "VN")
        ' With empty data, this step still yields a valid, empty ObjectMessage element.
        v_strMessage = v_strMessage.Replace("/>", ">" & pv_strData & "</ObjectMessage>")
        ' The return code is ignored here; callers read ERRCODE from the parsed reply instead.
        Call New BDSDeliveryManagement().Message(v_strMessage)
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(v_strMessage)
        Return v_xmlDocument.DocumentElement
    End Function

    <Fact>
    Public Sub AddEditDelete_WriteTheObjectsTableFromTheMessagesData()
        StartServer()
        ' On an ADD, the reply's REFERENCE attribute carries the new AUTOID, and it must match the
        ' table's largest AUTOID.
        Dim v_xmlReply = Send("ADD", "", "Y", "<ObjData><Entry fldname=""TABLE_NAME"">CUSTOMERX</Entry><Entry fldname=""RECORD_KEY"">CUSTID = '9'</Entry><Entry fldname=""ACTION_FLAG"">ADD</Entry></ObjData>")
        Dim v_strAutoId = v_xmlReply.GetAttribute("REFERENCE")
        Assert.Equal(CStr(Execute("SELECT MAX(AUTOID) FROM APPRVEXEC")), v_strAutoId)
        ' EDIT finds its row through the clause and sends only STATUS, so ACTION_FLAG must keep
        ' its ADD value.
        Send("EDIT", "AUTOID = " & v_strAutoId, "", "<ObjData><Entry fldname=""STATUS"">A</Entry></ObjData>")
        Assert.Equal("ADD A", Execute("SELECT ACTION_FLAG || ' ' || STATUS FROM APPRVEXEC WHERE AUTOID = " & v_strAutoId))
        ' A DELETE with no data has no key and is answered with -1.
        Assert.Equal("-1", Send("DELETE", "", "", "").GetAttribute("ERRCODE"))
        ' The key comes as a numeric AUTOID entry in the data, not through the clause.
        Send("DELETE", "", "", "<ObjData><Entry fldname=""AUTOID"" fldtype=""N"">" & v_strAutoId & "</Entry></ObjData>")
        Assert.Equal(0L, CLng(Execute("SELECT COUNT(*) FROM APPRVEXEC WHERE AUTOID = " & v_strAutoId)))
    End Sub
End Class
