' Loads one stored transaction, identified by its date and number, and shows it read-only on the
' transaction form. ViewMessage sends a fixed sequence of INQUIRY messages built by BuildXMLObjMsg
' through BDSDeliveryManagement; each reply holds rows as ObjData elements whose children carry a
' fldname attribute naming the column. The replies come in order: header, field definitions with
' logged values, GL postings, VAT vouchers, then MITRAN entries, and they fill form-level state
' (mv_arrObjFields, mv_arrObjAccounts, mv_arrObjVAT, mv_arrObjIEFMIS and header flags) before
' ShowUserViewInfo and DisplayScreen run. A date equal to BusDate reads the current-day log
' tables, any other date reads TLLOGALL, TLLOGFLDALL and GLTRANA. An exception at any step stops
' the rest, is logged and is shown in a message box.
Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Expects v_strTXDATE in dd/MM/yyyy form, because every query wraps it in TO_DATE with that
    ''' mask, and compares it as text with BusDate to choose between current-day and archive tables.
    ''' Each reply is read the same way: Message is called with the built request, the text left in
    ''' l_strMsgOut is parsed, and each ObjData row is walked child by child, with the fldname
    ''' attribute of each child picking the target variable.
    ''' </summary>
    Public Sub ViewMessage(ByVal v_strTXDATE As String, ByVal v_strTXNUM As String)
        Dim l_strMsgOut As String
        Dim l_oXML As New System.Xml.XmlDocument
        Dim l_objDeliveryManagement As New BDSDeliveryManagement
        Dim l_nodeList As System.Xml.XmlNodeList
        Dim l_node As System.Xml.XmlNode
        Dim l_CheckEnable As Boolean
        Dim l_CheckVisible As Boolean
        Dim l_CheckMandatory As Boolean
        ' l_i walks rows and l_k walks columns; both are reused by every loop below.
        Dim l_i, l_k As Integer
        Dim l_FieldMasterObj As CommonLibrary.CFieldMaster
        Dim l_VATVoucherObj As CommonLibrary.CVATVoucher
        Dim l_IEFMISObj As CommonLibrary.CIEFMISEntry
        Dim l_AcctEntryObj As CommonLibrary.CAccountEntry
        Dim l_strNValue, l_strCValue As String
        Dim strFldName, strAcctNo, strDorc, strColumnName, strCaption, l_CcyCd As String
        Dim strSubTxno As String
        Dim strDefval As String
        Dim intFldLen, intOrder As Integer
        Dim dblAmount, dblQttyVAT, dblPriceVAT, dblVatRate As Double
        Dim dblSubTxno As Double
        Dim strVatCusID, strVatCusName As String
        Dim strCONTENTS, strADDRESS, strTaxcode, strTaskCode, strDeptCode As String
        Dim strTXSTATUS, strMICode, strDelTD, strDESC As String
        Dim strNewValue As String
        Dim strVoucherNo, strVoucherType, strSerieNo As String
        Dim strCustID, strCustName, strFldMask, strFldFormat As String
        Dim strFldType, strLChk, strLList As String
        Dim strAmtExp, strDefname, strChainName, strValidTag, strLookUp, strDataType As String
        Dim strCtlType, strInvName, strFldDesc, strFldSource As String
        Dim strSql As String
        Dim strPrintInfo As String
        Dim strPDefName As String
        Dim strTagField, strTagList, strTagValue As String
        Dim strVoucherDate As String
        Dim strTxNumSql, strTxDateSql As String
        Try
            ' Single quotes are doubled so the number and date can sit inside the quoted SQL
            ' literals below; a value such as 12'3 becomes 12''3.
            strTxNumSql = Replace(v_strTXNUM, "'", "''")
            strTxDateSql = Replace(v_strTXDATE, "'", "''")
            ' Today's transactions live in TLLOG; numbers starting with "99" go through the
            ' SA.BRGRP object with flag "N", others through SA.TLTX with "Y". Older dates read
            ' TLLOGALL through SA.BRGRP.
            If v_strTXDATE = BusDate Then
                If Microsoft.VisualBasic.Left(v_strTXNUM, 2) = "99" Then
                    l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.BRGRP", "INQUIRY", "SELECT TLTX.VOUCHERID,TLTX.TLTXCD, TLTX.TXDESC, TLTX.EN_TXDESC, TLTX.BGCOLOR, TLTX.BKDATE, TLTX.ACCTENTRY, TLLOG.TXSTATUS, TLLOG.BUSDATE, TLLOG.TXDESC LOGDESC,TLLOG.DELTD FROM TLTX, TLLOG " & vbCrLf & _
                                                                            "WHERE TLTX.TLTXCD=TLLOG.TLTXCD AND TXNUM='" & strTxNumSql & "' AND TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy')", "", "", "", "", "", "", "", "T", "", "", "VN")
                Else
                    l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.TLTX", "INQUIRY", "SELECT TLTX.VOUCHERID,TLTX.TLTXCD, TLTX.TXDESC, TLTX.EN_TXDESC, TLTX.BGCOLOR, TLTX.BKDATE, TLTX.ACCTENTRY, TLLOG.TXSTATUS, TLLOG.BUSDATE, TLLOG.TXDESC LOGDESC,TLLOG.DELTD FROM TLTX, TLLOG " & vbCrLf & _
                                                                            "WHERE TLTX.TLTXCD=TLLOG.TLTXCD AND TXNUM='" & strTxNumSql & "' AND TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy')", "", "", "", "", "", "", "", "T", "", "", "VN")
                End If
            Else
                l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.BRGRP", "INQUIRY", "SELECT TLTX.VOUCHERID,TLTX.TLTXCD, TLTX.TXDESC, TLTX.EN_TXDESC, TLTX.BGCOLOR, TLTX.BKDATE, TLTX.ACCTENTRY, TLLOGALL.TXSTATUS, TLLOGALL.BUSDATE, TLLOGALL.TXDESC LOGDESC,TLLOGALL.DELTD FROM TLTX, TLLOGALL " & vbCrLf & _
                                                                    "WHERE TLTX.TLTXCD=TLLOGALL.TLTXCD AND TXNUM='" & strTxNumSql & "' AND TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy')", "", "", "", "", "", "", "", "T", "", "", "VN")
            End If


            ' The reply is parsed from l_strMsgOut on the next line, so Message must leave the
            ' response text in that variable; LoadXml throws on a reply that is not well-formed
            ' XML, which lands in the Catch below.
            l_objDeliveryManagement.Message(l_strMsgOut)
            l_oXML.LoadXml(l_strMsgOut)

            ' Each ObjData element is one result row; the header query matches on number and date,
            ' so normally one row is expected, and with several rows the last value seen for each
            ' column wins.
            l_nodeList = l_oXML.SelectNodes("/ObjectMessage/ObjData")
            For l_i = 0 To l_nodeList.Count - 1
                For l_k = 0 To l_nodeList.Item(l_i).ChildNodes.Count - 1
                    l_node = l_nodeList.Item(l_i).ChildNodes(l_k)
                    strNewValue = l_node.InnerText
                    ' If a child has no fldname attribute, GetNamedItem returns Nothing and
                    ' reading Value throws, which aborts the whole view.
                    strColumnName = CType(l_node.Attributes.GetNamedItem("fldname"), System.Xml.XmlAttribute).Value
                    Select Case Trim(strColumnName)
                        Case "TLTXCD"
                            mskTransCode.Text = Trim(strNewValue)

                        ' Both language columns arrive in the same row; only the one matching
                        ' UserLanguage is written, so the caption follows the user's language
                        ' whatever the column order.
                        Case "TXDESC"
                            If UserLanguage <> "EN" Then
                                lblTransCaption.Text = Trim(strNewValue)
                            End If
                        Case "EN_TXDESC"
                            If UserLanguage = "EN" Then
                                lblTransCaption.Text = Trim(strNewValue)
                            End If
                        Case "ACCTENTRY"
                            If strNewValue = "Y" Then
                                mv_blnAcctEntry = True
                            Else
                                mv_blnAcctEntry = False
                            End If
                        Case "BGCOLOR"
                            ' An empty or non-numeric BGCOLOR makes the Integer conversion throw,
                            ' which ends the view in the Catch block.
                            pnTransDetail.BackColor = getTransBGColor(CType(Trim(strNewValue), Integer))
                        Case "TXSTATUS"
                            ' TXSTATUS is kept as text and later compared with 4 to decide whether
                            ' approval buttons appear.
                            strTXSTATUS = Trim(strNewValue)
                        Case "DELTD"
                            strDelTD = Trim(strNewValue)
                        Case "BUSDATE"
                            mv_strTxBusDate = Trim(strNewValue)
                        Case "LOGDESC"
                            mv_strTxDesc = Trim(strNewValue)
                        Case "VOUCHERID"

                            ' VoucherID from the header is a first value only; it is replaced
                            ' further down by a lookup on the transaction code.
                            VoucherID = IIf(strNewValue Is Nothing, "", strNewValue)

                        Case "BKDATE"
                            ' Only the exact trimmed value "Y" marks the transaction as
                            ' back-dated; anything else, including empty, gives False.
                            mv_isBackDate = IIf(Trim(strNewValue) = "Y", True, False)
                    End Select
                Next l_k

            Next l_i
            ' Back-dating is switched off before the fields load, because the form only displays a
            ' stored transaction here.
            mv_isEnableBackDate = False
            If v_strTXDATE = BusDate Then
                If Microsoft.VisualBasic.Left(v_strTXNUM, 2) = "99" Then
                    ' Joins field definitions (FLDMASTER, keyed by transaction code) with the
                    ' logged values of this transaction; ORDER BY ODRNUM puts rows in display
                    ' order, so array index follows display order. The same today, "99" and
                    ' archive split as the header query applies.
                    l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.BRGRP", "INQUIRY", "SELECT FLD.*,LGFLD.NVALUE, LGFLD.CVALUE " & vbCrLf & _
                                                                        "FROM FLDMASTER FLD, TLLOGFLD LGFLD, TLLOG LG " & vbCrLf & _
                                                                        "WHERE FLD.OBJNAME = LG.TLTXCD And LG.TXNUM = LGFLD.TXNUM And LG.TXDATE = LGFLD.TXDATE AND FLD.FLDNAME=LGFLD.FLDCD " & vbCrLf & _
                                                                        "AND LG.TXNUM='" & strTxNumSql & "' AND LG.TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy') " & vbCrLf & _
                                                                        "ORDER BY ODRNUM", "", "", "", "", "", "", "", "T", "", "", "VN")
                Else
                    l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.FLDMASTER", "INQUIRY", "SELECT FLD.*,LGFLD.NVALUE, LGFLD.CVALUE " & vbCrLf & _
                                                                        "FROM FLDMASTER FLD, TLLOGFLD LGFLD, TLLOG LG " & vbCrLf & _
                                                                        "WHERE FLD.OBJNAME = LG.TLTXCD And LG.TXNUM = LGFLD.TXNUM And LG.TXDATE = LGFLD.TXDATE AND FLD.FLDNAME=LGFLD.FLDCD " & vbCrLf & _
                                                                        "AND LG.TXNUM='" & strTxNumSql & "' AND LG.TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy') " & vbCrLf & _
                                                                        "ORDER BY ODRNUM", "", "", "", "", "", "", "", "T", "", "", "VN")
                End If
            Else
                l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.BRGRP", "INQUIRY", "SELECT FLD.*,LGFLD.NVALUE, LGFLD.CVALUE " & vbCrLf & _
                                                                        "FROM FLDMASTER FLD, TLLOGFLDALL LGFLD, TLLOGALL LG " & vbCrLf & _
                                                                        "WHERE FLD.OBJNAME = LG.TLTXCD And LG.TXNUM = LGFLD.TXNUM And LG.TXDATE = LGFLD.TXDATE AND FLD.FLDNAME=LGFLD.FLDCD " & vbCrLf & _
                                                                        "AND LG.TXNUM='" & strTxNumSql & "' AND LG.TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy') " & vbCrLf & _
                                                                        "ORDER BY ODRNUM", "", "", "", "", "", "", "", "T", "", "", "VN")

            End If

            l_objDeliveryManagement.Message(l_strMsgOut)
            l_oXML.LoadXml(l_strMsgOut)
            ' The raw field reply is kept in mv_strXMLMessage for other members of the form.
            mv_strXMLMessage = l_strMsgOut
            l_nodeList = l_oXML.SelectNodes("/ObjectMessage/ObjData")
            ' ReDim with Count gives Count+1 slots, so for 3 rows indexes 0 to 3 exist, the loop
            ' fills 0 to 2 and slot 3 stays Nothing.
            ReDim mv_arrObjFields(l_nodeList.Count)
            For l_i = 0 To l_nodeList.Count - 1
                ' Only the two logged values are cleared per row; the other per-field locals keep
                ' the previous row's value when a row lacks that column.
                l_strNValue = Nothing
                l_strCValue = Nothing
                For l_k = 0 To l_nodeList.Item(l_i).ChildNodes.Count - 1
                    l_node = l_nodeList.Item(l_i).ChildNodes(l_k)
                    strNewValue = l_node.InnerText
                    strColumnName = CType(l_node.Attributes.GetNamedItem("fldname"), System.Xml.XmlAttribute).Value
                    Select Case Trim(strColumnName)
                        Case "FLDNAME"
                            strFldName = Trim(strNewValue)
                        Case "DEFNAME"  'New jira 71 08/05/2013
                            strDefname = Trim(strNewValue)
                        Case "CAPTION"
                            If UserLanguage <> "EN" Then
                                strCaption = Trim(strNewValue)
                            End If
                        Case "EN_CAPTION"
                            If UserLanguage = "EN" Then
                                strCaption = Trim(strNewValue)
                            End If
                        Case "ODRNUM"
                            ' ODRNUM and FLDLEN are assigned to Integers by implicit conversion;
                            ' non-numeric text throws and ends the view.
                            intOrder = Trim(strNewValue)
                        Case "FLDTYPE"
                            strFldType = Trim(strNewValue)
                        Case "FLDMASK"
                            strFldMask = Trim(strNewValue)
                        Case "FLDFORMAT"
                            strFldFormat = Trim(strNewValue)
                        Case "FLDLEN"
                            intFldLen = Trim(strNewValue)
                        Case "LLIST"
                            strLList = Trim(strNewValue)
                        Case "LCHK"
                            strLChk = Trim(strNewValue)
                        Case "DEFVAL"
                            strDefval = Trim(strNewValue)
                        Case "VISIBLE"
                            ' Each flag is True only for the exact trimmed letter shown; an empty
                            ' value gives False.
                            l_CheckVisible = Trim(strNewValue) = "Y"
                        Case "DISABLE"
                            l_CheckEnable = Trim(strNewValue) = "N"
                        Case "MANDATORY"
                            l_CheckMandatory = Trim(strNewValue) = "Y"
                        Case "AMTEXP"
                            strAmtExp = Trim(strNewValue)
                        Case "VALIDTAG"
                            strValidTag = Trim(strNewValue)
                        Case "LOOKUP"
                            strLookUp = Trim(strNewValue)
                        Case "DATATYPE"
                            strDataType = Trim(strNewValue)
                        Case "CTLTYPE"
                            strCtlType = Trim(strNewValue)
                        Case "INVNAME"
                            strInvName = Trim(strNewValue)
                        Case "FLDSOURCE"
                            strFldSource = Trim(strNewValue)
                        Case "FLDDESC"
                            strFldDesc = Trim(strNewValue)
                        Case "CHAINNAME"
                            strChainName = Trim(strNewValue)
                        Case "PRINTINFO"
                            ' From here on the values are stored without Trim, so leading or
                            ' trailing spaces from the reply are kept.
                            strPrintInfo = strNewValue
                        Case "NVALUE"
                            l_strNValue = strNewValue
                        Case "CVALUE"
                            l_strCValue = strNewValue
                        Case "PDEFNAME" ' New jira 71   08/05/2013
                            strPDefName = strNewValue
                        Case "TAGLIST" 'single or multi
                            strTagList = strNewValue
                        Case "TAGFIELD"
                            strTagField = strNewValue
                        Case "TAGVALUE"
                            strTagValue = strNewValue
                    End Select
                Next l_k
                ' A fresh CFieldMaster per row, so no field shares an object with another slot of
                ' mv_arrObjFields.
                l_FieldMasterObj = New CommonLibrary.CFieldMaster
                With l_FieldMasterObj
                    .FieldName = strFldName
                    .ColumnName = strDefname
                    .Caption = strCaption
                    .DisplayOrder = intOrder
                    .FieldType = strFldType
                    .InputMask = strFldMask
                    .FieldFormat = strFldFormat
                    .FieldLength = intFldLen
                    .LookupList = strLList
                    .LookupCheck = strLChk
                    .TagList = strTagList
                    .TagField = strTagField
                    .TagValue = strTagValue
                    ' The logged value replaces DEFVAL. The string NVALUE is compared numerically:
                    ' Nothing counts as 0 and non-numeric text throws. NVALUE "1500" gives "1500";
                    ' NVALUE "0" with FLDTYPE "N" gives "0"; NVALUE "0" or missing on a character
                    ' field takes CVALUE.
                    If l_strNValue <> 0 Then
                        strDefval = l_strNValue
                    ElseIf strFldType = "N" Then
                        strDefval = l_strNValue
                    Else
                        strDefval = l_strCValue
                    End If


                    ' FieldValue and DefaultValue both get the logged value, so the displayed
                    ' value and the field's default match.
                    .FieldValue = strDefval
                    .DefaultValue = strDefval
                    .Visible = l_CheckVisible
                    ' Every field is locked whatever DISABLE says, since the loaded values are
                    ' only for viewing.
                    .Enabled = False
                    .Mandatory = l_CheckMandatory
                    .AmtExp = strAmtExp
                    .ValidTag = strValidTag
                    .LookUp = strLookUp
                    .DataType = strDataType
                    .ControlType = strCtlType
                    .InvName = strInvName
                    .FldSource = strFldSource
                    .FldDesc = strFldDesc
                    .PrintInfo = strPrintInfo
                    .PDefName = strPDefName
                    ' A single field with LookupCheck "Y" is enough to make stbMain visible;
                    ' nothing here hides it again.
                    If .LookupCheck = "Y" Then
                        stbMain.Visible = True
                    End If
                End With
                ' Row i of the reply becomes slot i, keeping the ODRNUM order.
                mv_arrObjFields(l_i) = l_FieldMasterObj
            Next l_i
            ' Re-dimensioning to the same bound with Preserve keeps the filled objects and the
            ' empty top slot.
            ReDim Preserve mv_arrObjFields(l_nodeList.Count)

            ' GL postings are ordered by SUBTXNO and then DORC descending, so each
            ' sub-transaction's lines stay together in a fixed order.
            If v_strTXDATE = BusDate Then
                If Microsoft.VisualBasic.Left(v_strTXNUM, 2) = "99" Then
                    l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.BRGRP", "INQUIRY", "SELECT GL.* FROM TLLOG LG, GLTRAN GL " & vbCrLf & _
                                                                        "WHERE LG.TXNUM=GL.TXNUM AND LG.TXDATE=GL.TXDATE " & vbCrLf & _
                                                                        "AND LG.TXNUM='" & strTxNumSql & "' AND LG.TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy') " & vbCrLf & _
                                                                        "ORDER BY GL.SUBTXNO, GL.DORC DESC", "", "", "", "", "", "", "", "T", "", "", "VN")
                Else
                    l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SY.TLLOG", "INQUIRY", "SELECT GL.* FROM TLLOG LG, GLTRAN GL " & vbCrLf & _
                               "WHERE LG.TXNUM=GL.TXNUM AND LG.TXDATE=GL.TXDATE " & vbCrLf & _
                               "AND LG.TXNUM='" & strTxNumSql & "' AND LG.TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy') " & vbCrLf & _
                               "ORDER BY GL.SUBTXNO, GL.DORC DESC", "", "", "", "", "", "", "", "T", "", "", "VN")
                End If
            Else
                l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.BRGRP", "INQUIRY", "SELECT GL.* FROM TLLOGALL LG, GLTRANA GL " & vbCrLf & _
                                                                        "WHERE LG.TXNUM=GL.TXNUM AND LG.TXDATE=GL.TXDATE " & vbCrLf & _
                                                                        "AND LG.TXNUM='" & strTxNumSql & "' AND LG.TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy') " & vbCrLf & _
                                                                        "ORDER BY GL.SUBTXNO, GL.DORC DESC", "", "", "", "", "", "", "", "T", "", "", "VN")

            End If
            l_objDeliveryManagement.Message(l_strMsgOut)
            l_oXML.LoadXml(l_strMsgOut)

            l_nodeList = l_oXML.SelectNodes("/ObjectMessage/ObjData")
            If l_nodeList.Count = 0 Then
                ' With no GL rows the array is set to Nothing, not to an empty array, so readers
                ' of mv_arrObjAccounts have to test for Nothing.
                mv_arrObjAccounts = Nothing
            Else
                ' Same layout as the field array: Count+1 slots with the last left Nothing.
                ReDim mv_arrObjAccounts(l_nodeList.Count)
                For l_i = 0 To l_nodeList.Count - 1

                    ' The column locals are not reset between rows, so a column absent from a row
                    ' keeps the value from the previous posting.
                    For l_k = 0 To l_nodeList.Item(l_i).ChildNodes.Count - 1
                        l_node = l_nodeList.Item(l_i).ChildNodes(l_k)
                        strNewValue = l_node.InnerText
                        strColumnName = CType(l_node.Attributes.GetNamedItem("fldname"), System.Xml.XmlAttribute).Value
                        Select Case Trim(strColumnName)
                            Case "SUBTXNO"
                                strSubTxno = Trim(strNewValue)
                            Case "CCYCD"
                                l_CcyCd = Trim(strNewValue)
                            Case "DORC"
                                strDorc = Trim(strNewValue)
                            Case "ACCTNO"
                                strAcctNo = Trim(strNewValue)
                            Case "AMT"
                                ' AMT text goes to a Double by implicit conversion using the
                                ' current culture's number format; empty text throws.
                                dblAmount = Trim(strNewValue)
                        End Select

                    Next l_k
                    l_AcctEntryObj = New CommonLibrary.CAccountEntry
                    With l_AcctEntryObj
                        ' SUBTXNO is stored as text here, while the MITRAN entries below store it
                        ' as a number.
                        .SUBTXNO = strSubTxno
                        .CCYCD = l_CcyCd
                        .DORC = strDorc
                        .ACCTNO = strAcctNo
                        .AMOUNT = dblAmount
                    End With
                    mv_arrObjAccounts(l_i) = l_AcctEntryObj
                Next l_i
                ReDim Preserve mv_arrObjAccounts(l_nodeList.Count)
            End If
            ' VAT vouchers come from VATTRAN on both paths; only the message object and flag
            ' change with the date, and there is no "99" branch.
            If v_strTXDATE = BusDate Then
                l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SY.TLLOG", "INQUIRY", "SELECT * FROM VATTRAN VAT WHERE VAT.TXNUM='" & strTxNumSql & "' AND VAT.TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy') ORDER BY VAT.VOUCHERNO", "", "", "", "", "", "", "", "T", "", "", "VN")
            Else
                l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.BRGRP", "INQUIRY", "SELECT * FROM VATTRAN VAT WHERE VAT.TXNUM='" & strTxNumSql & "' AND VAT.TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy') ORDER BY VAT.VOUCHERNO", "", "", "", "", "", "", "", "T", "", "", "VN")

            End If
            l_objDeliveryManagement.Message(l_strMsgOut)
            l_oXML.LoadXml(l_strMsgOut)

            l_nodeList = l_oXML.SelectNodes("/ObjectMessage/ObjData")
            ' No VAT rows leaves mv_arrObjVAT as Nothing, which the check before GetOtherViewInfo
            ' relies on.
            If l_nodeList.Count = 0 Then
                mv_arrObjVAT = Nothing
            Else
                ' The entries button is shown but disabled while loading; it is hidden again with
                ' the other buttons and re-enabled near the end when VAT or MITRAN data exists.
                btnEntries.Visible = True
                btnEntries.Enabled = False
                ReDim mv_arrObjVAT(l_nodeList.Count)
                For l_i = 0 To l_nodeList.Count - 1
                    For l_k = 0 To l_nodeList.Item(l_i).ChildNodes.Count - 1
                        l_node = l_nodeList.Item(l_i).ChildNodes(l_k)
                        strNewValue = l_node.InnerText
                        strColumnName = CType(l_node.Attributes.GetNamedItem("fldname"), System.Xml.XmlAttribute).Value
                        Select Case Trim(strColumnName)
                            Case "VOUCHERNO"
                                strVoucherNo = Trim(strNewValue)
                            Case "VOUCHERTYPE"
                                strVoucherType = Trim(strNewValue)
                            Case "SERIENO"
                                strSerieNo = Trim(strNewValue)
                            Case "VOUCHERDATE"
                                strVoucherDate = Trim(strNewValue)
                            Case "CUSTID"
                                strVatCusID = Trim(strNewValue)
                            Case "TAXCODE"
                                strTaxcode = Trim(strNewValue)
                            Case "CUSTNAME"
                                strVatCusName = Trim(strNewValue)
                            Case "ADDRESS"
                                strADDRESS = Trim(strNewValue)
                            Case "CONTENTS"
                                strCONTENTS = Trim(strNewValue)
                            Case "QTTY"
                                ' Quantity, price and rate are parsed to Double the same way as
                                ' AMT, so an empty value throws.
                                dblQttyVAT = Trim(strNewValue)
                            Case "PRICE"
                                dblPriceVAT = Trim(strNewValue)
                            Case "VATRATE"
                                dblVatRate = Trim(strNewValue)
                            Case "DESCRIPTION"
                                strDESC = Trim(strNewValue)
                        End Select
                    Next l_k
                    l_VATVoucherObj = New CommonLibrary.CVATVoucher
                    With l_VATVoucherObj
                        .VOUCHERNO = strVoucherNo
                        .VOUCHERTYPE = strVoucherType
                        .SERIENO = strSerieNo
                        .VOUCHERDATE = strVoucherDate
                        .CUSTID = strVatCusID
                        .TAXCODE = strTaxcode
                        .CUSTNAME = strVatCusName
                        .ADDRESS = strADDRESS
                        .CONTENTS = strCONTENTS
                        .QTTY = dblQttyVAT
                        .PRICE = dblPriceVAT
                        .VATRATE = dblVatRate
                        .DESCRIPTION = strDESC
                    End With
                    mv_arrObjVAT(l_i) = l_VATVoucherObj
                Next l_i
                ReDim Preserve mv_arrObjVAT(l_nodeList.Count)
            End If
            ' MITRAN is queried the same way whatever the date, through SY.TLLOG with flag "Y",
            ' ordered by sub-transaction and DORC descending like the GL postings.
            l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SY.TLLOG", "INQUIRY", "SELECT * FROM MITRAN MST WHERE MST.TXNUM='" & strTxNumSql & "' AND MST.TXDATE=TO_DATE('" & strTxDateSql & "', 'dd/MM/yyyy') ORDER BY MST.SUBTXNO,MST.DORC DESC", "", "", "", "", "", "", "", "T", "", "", "VN")
            l_objDeliveryManagement.Message(l_strMsgOut)
            l_oXML.LoadXml(l_strMsgOut)

            l_nodeList = l_oXML.SelectNodes("/ObjectMessage/ObjData")
            If l_nodeList.Count = 0 Then
                mv_arrObjIEFMIS = Nothing
            Else
                ReDim mv_arrObjIEFMIS(l_nodeList.Count)
                For l_i = 0 To l_nodeList.Count - 1
                    For l_k = 0 To l_nodeList.Item(l_i).ChildNodes.Count - 1
                        l_node = l_nodeList.Item(l_i).ChildNodes(l_k)
                        strNewValue = l_node.InnerText
                        strColumnName = CType(l_node.Attributes.GetNamedItem("fldname"), System.Xml.XmlAttribute).Value
                        Select Case Trim(strColumnName)
                            Case "SUBTXNO"
                                ' SUBTXNO is converted to Double here; strDorc, strAcctNo and
                                ' strDESC are reused from the loops above and keep their last
                                ' value if a MITRAN row lacks the column.
                                dblSubTxno = Trim(strNewValue)
                            Case "DORC"
                                strDorc = Trim(strNewValue)
                            Case "ACCTNO"
                                strAcctNo = Trim(strNewValue)
                            Case "CUSTID"
                                strCustID = Trim(strNewValue)
                            Case "CUSTNAME"
                                strCustName = Trim(strNewValue)
                            Case "TASKCD"
                                strTaskCode = Trim(strNewValue)
                            Case "DEPTCD"
                                strDeptCode = Trim(strNewValue)
                            Case "MICD"
                                strMICode = Trim(strNewValue)
                            Case "DESCRIPTION"
                                strDESC = Trim(strNewValue)
                        End Select
                    Next l_k
                    l_IEFMISObj = New CommonLibrary.CIEFMISEntry
                    With l_IEFMISObj
                        .SUBTXNO = dblSubTxno
                        .DORC = strDorc
                        .ACCTNO = strAcctNo
                        .CUSTID = strCustID
                        .CUSTNAME = strCustName
                        .TASKCD = strTaskCode
                        .DEPTCD = strDeptCode
                        .MICD = strMICode
                        .DESCRIPTION = strDESC
                    End With
                    ' Slot layout matches the other arrays: rows 0 to Count-1 filled, top slot
                    ' Nothing.
                    mv_arrObjIEFMIS(l_i) = l_IEFMISObj
                Next l_i
                ReDim Preserve mv_arrObjIEFMIS(l_nodeList.Count)
            End If
            ' Runs only after the header, fields and all three entry arrays have been loaded.
            ShowUserViewInfo()
            'Nhom Process
            DisplayScreen()
            ' The transaction code is locked and all action buttons are hidden, leaving Cancel as
            ' the only way out; the following steps reveal buttons case by case.
            mskTransCode.Enabled = False

            btnAdjust.Visible = False
            btnApprove.Visible = False
            btnReject.Visible = False
            btnRefuse.Visible = False
            btnEntries.Visible = False
            btnOK.Visible = False
            btnCANCEL.Visible = True
            ' Shows the voucher button on the header's VOUCHERID; the lookup below may show it as
            ' well but never hides it.
            If VoucherID.Trim.Length > 0 Then
                btnVoucher.Visible = True
            End If
            'End of nhom process

            strSql = "select VOUCHERID from tltx where tltxcd='" & Replace(mskTransCode.Text, "'", "''") & "'"
            ' Reads VOUCHERID for the displayed transaction code from TLTX. The code text is
            ' quote-doubled like the other values.
            l_strMsgOut = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.TLTX", "INQUIRY", strSql, "", "", "", "", "", "", "", "T", "", "", "VN")

            l_objDeliveryManagement.Message(l_strMsgOut)
            l_oXML.LoadXml(l_strMsgOut)

            l_nodeList = l_oXML.SelectNodes("/ObjectMessage/ObjData")
            If l_nodeList.Count = 0 Then
                VoucherID = ""
            Else
                ' Takes the first column of the first row, which is VOUCHERID because it is the
                ' only column selected; no rows gives an empty ID.
                VoucherID = l_nodeList.Item(0).ChildNodes(0).InnerText
            End If

            If VoucherID.Trim.Length > 0 Then
                btnVoucher.Visible = True
            End If
            ''New 28-07-2011
            If Not IsHistoryView Then
                ' strTXSTATUS is compared numerically, so "4" matches, Nothing counts as 0 and
                ' does not match, and non-numeric text throws. Only outside history view does
                ' status 4 show approve, reject and refuse.
                If strTXSTATUS = 4 Then
                    btnApprove.Visible = True
                    btnReject.Visible = True
                    btnRefuse.Visible = True
                End If
            End If
            ' Or evaluates both tests; the button is enabled when either MITRAN or VAT entries
            ' were loaded, and GL postings alone do not enable it.
            If Not mv_arrObjIEFMIS Is Nothing Or Not mv_arrObjVAT Is Nothing Then
                btnEntries.Visible = True
                btnEntries.Enabled = True
            End If
            GetOtherViewInfo()
            ' Fee details are loaded by transaction code, after the code box was filled from the
            ' header reply.
            ShowFEEDetails(mskTransCode.Text)
        Catch ex As System.Exception
            ' Any failure above, from the messaging, XML parsing or a type conversion, lands here;
            ' controls already set before the failure stay as they are.
            CommonLibrary.LogError.Write("Error source: " & ex.Source & vbNewLine & "Error code: System error!" & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        Finally
            ' Both references are dropped on every exit path, success or failure.
            l_oXML = Nothing
            l_objDeliveryManagement = Nothing
        End Try
    End Sub

End Class
