' Builds the entry screen for one transaction code by reading its definition from the server in
' three inquiries, each sent through BDSDeliveryManagement and read back as XML. The first reads
' the transaction header and its fee-map count into form state. The second reads the field master
' rows into mv_arrObjFields and resolves each field's default value. The default can come from
' tokens, a nested SQL inquiry, the form's DefaultValue string or, when chaining, an entry in a
' previous transaction's XML. The third reads validation rules into mv_arrObjFldVals, each rule
' pointing back at its field by array index, and DisplayScreen is called only once both arrays are
' filled.
#Region " Imports "
Imports System.Data.OleDb
Imports System.Xml
Imports System.Text
Imports System.Runtime.InteropServices
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports CommonLibrary
#End Region

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

#Region " Class Variables "
#End Region

#Region "Sub LoadScreen"
    ''' <summary>
    ''' strTLTXCD selects the transaction; v_strXML is parsed only when non-empty and is read only
    ''' when v_blnChain is True. Any exception while loading is logged and shown, and the method
    ''' returns without rethrowing, leaving whatever state was already assigned.
    ''' </summary>
    Public Sub LoadScreen(ByVal strTLTXCD As String, Optional ByVal v_blnChain As Boolean = False, Optional ByVal v_blnData As Boolean = False, Optional ByVal v_strXML As String = Nothing)
        Dim rowIdx As Integer
        Dim colIdx As Integer
        Dim objDeliveryManagement As BDSDeliveryManagement
        Dim objSysDoc As New XmlDocument
        Dim objChainDoc As New XmlDocument
        objDeliveryManagement = New BDSDeliveryManagement
        Try
            ' Len returns 0 for Nothing, so the default Nothing argument skips parsing and
            ' objChainDoc stays empty.
            If Len(v_strXML) > 0 Then
                objChainDoc.LoadXml(v_strXML)
            End If
            '----------
            'Load Trans Info
            Dim strSQL As String
            ' The inline view counts FEEMAP rows for the code and repeats the code as TLTXCD so it
            ' can join to TLTX, giving the count as the FEEENTRY column. Single quotes in the code
            ' are doubled so it stays a valid SQL literal, e.g. O'X becomes 'O''X'.
            strSQL = "SELECT TLTX.*,FEEENTRY FROM TLTX,(SELECT '" & Replace(strTLTXCD, "'", "''") & "' TLTXCD, COUNT(*) FEEENTRY FROM FEEMAP WHERE TLTXCD='" & Replace(strTLTXCD, "'", "''") & "') FEETX WHERE TLTX.TLTXCD=FEETX.TLTXCD"
            Dim strMessage As String = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", "SA.TLTX", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            ' The reply is read from strMessage on the next line, so Message is relied on to
            ' replace the request text with the server's response XML.
            objDeliveryManagement.Message(strMessage)
            objSysDoc.LoadXml(strMessage)
            Dim oNodes As XmlNodeList
            oNodes = objSysDoc.SelectNodes("/ObjectMessage/ObjData")
            ' No ObjData row means the code has no TLTX definition; the screen is reset and
            ' nothing further is loaded.
            If oNodes.Count = 0 Then
                MessageBox.Show(mv_ResourceManager.GetString("ERR_TLTXCD_NOTFOUND"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                ResetScreen(True)
                Exit Sub
            Else
                ' Cleared before the loop so a previous transaction's back-date setting does not
                ' survive if the new row has no BKDATE column.
                mv_isBackDate = False 'clear value first time load SOTXRQ3400
                mv_blnAcctEntry = mv_blnAcctEntry
                ' Each column arrives as a child element whose fldname attribute names it, so
                ' values are matched by name and column order does not matter; a child without
                ' fldname makes .Value fail on Nothing and ends the load in the Catch block.
                For rowIdx = 0 To oNodes.Count - 1
                    For colIdx = 0 To oNodes.Item(rowIdx).ChildNodes.Count - 1
                        Dim oNode As XmlNode = oNodes.Item(rowIdx).ChildNodes.Item(colIdx)
                        Dim v_strValue As String = oNode.InnerText
                        Dim v_strFldName As String = oNode.Attributes.GetNamedItem("fldname").Value
                        Select Case Trim(v_strFldName)
                            ' TXDESC and EN_TXDESC both arrive; only the one matching UserLanguage
                            ' sets the caption, so the result does not depend on which comes
                            ' first.
                            Case "TXDESC"
                                If Me.UserLanguage <> "EN" Then
                                    Me.lblTransCaption.Text = Trim(v_strValue)
                                End If
                            Case "EN_TXDESC"
                                If Me.UserLanguage = "EN" Then
                                    Me.lblTransCaption.Text = Trim(v_strValue)
                                End If
                            Case "ACCTENTRY"
                                ' No Trim here, so only an exact Y turns accounting entries on; a
                                ' padded or lowercase value turns them off.
                                If v_strValue = "Y" Then
                                    mv_blnAcctEntry = True
                                Else
                                    mv_blnAcctEntry = False
                                End If
                            Case "FEEENTRY"
                                ' CLng throws on an empty or non-numeric value, which would end
                                ' the load through the Catch block.
                                mv_lngFeeEntry = CLng(v_strValue)
                            Case "BGCOLOR"
                                ' The trimmed value must convert to an integer; getTransBGColor
                                ' turns it into the detail panel color.
                                pnTransDetail.BackColor = getTransBGColor(CInt(Trim(v_strValue)))
                            Case "BKDATE" 'System allow BACKDATE SOTXRQ3400?
                                mv_isBackDate = IIf(Trim(v_strValue) = "Y", True, False)
                            Case "VOUCHERID"
                                VoucherID = IIf(v_strValue Is Nothing, "", v_strValue)
                            Case "MSG_ACCT"
                                mv_strMsgAccount = IIf(v_strValue Is Nothing, "", v_strValue)
                            Case "CCYCD"
                                ' Unlike VOUCHERID and MSG_ACCT, which fall back to an empty
                                ' string, the currency code falls back to ##.
                                mv_strCCYCD = IIf(v_strValue Is Nothing, "##", v_strValue)
                        End Select
                    Next
                Next
            End If
            '----------
            Me.mskTransCode.Text = strTLTXCD
            mv_strTxBusDate = Me.BusDate 'we don't know if BranDate = DateClosing, so we use BusDate instead
            'load fld master
            strSQL = "upper(OBJNAME) = '" & Replace(strTLTXCD, "'", "''") & "' ORDER BY ODRNUM"
            strMessage = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", "SA.FLDMASTER", "INQUIRY", "", strSQL, "", "", "", "", "", "", "T", "", "", "VN")
            objDeliveryManagement.Message(strMessage)
            objSysDoc.LoadXml(strMessage)
            oNodes = objSysDoc.SelectNodes("/ObjectMessage/ObjData")
            ' The raw field master reply is kept on the form, not just the parsed fields.
            mv_strXMLMessage = strMessage
            Dim v_strDefaultValue As String
            ' ReDim takes an upper bound, so N rows give N+1 slots and the last stays Nothing,
            ' which is why the FLDVAL search below checks for Nothing.
            ReDim mv_arrObjFields(oNodes.Count)
            For rowIdx = 0 To oNodes.Count - 1
                ' These locals have no initializer, so VB keeps their values from one iteration to
                ' the next; a column missing from a row leaves the previous row's value.
                ' v_strDefaultValue is declared outside the loop and carries over the same way.
                Dim v_strFieldName As String
                Dim v_strDefName As String
                Dim v_strCaption As String
                Dim v_intDisplayOrder As Integer
                Dim v_strFldType As String
                Dim v_strInputMask As String
                Dim v_strFieldFormat As String
                Dim v_intFieldLength As Integer
                Dim v_strLookupList As String
                Dim v_strLookupCheck As String
                Dim v_blnVisible As Boolean
                Dim v_blnEnabled As Boolean
                Dim v_blnOnlyRead As Boolean
                Dim v_blnMandatory As Boolean
                Dim v_strAmtExp As String
                Dim v_strValidTag As String
                Dim v_strLookup As String
                Dim v_strDataType As String
                Dim v_strControlType As String
                Dim v_strInvName As String
                Dim v_strInvFormat As String
                Dim v_strFldSource As String
                Dim v_strFldDesc As String
                Dim v_strChainName As String
                Dim v_strLookupName As String
                Dim v_strSearchCode As String
                Dim v_strSrModCode As String
                Dim v_strPDefName As String
                Dim v_strPrintInfo As String
                Dim v_strTagList As String
                Dim v_strTagValue As String
                Dim v_strTagField As String
                Dim v_strFldRound As String
                For colIdx = 0 To oNodes.Item(rowIdx).ChildNodes.Count - 1
                    Dim oNode As XmlNode = oNodes.Item(rowIdx).ChildNodes.Item(colIdx)
                    Dim v_strValue As String = oNode.InnerText
                    Dim v_strFldName As String = oNode.Attributes.GetNamedItem("fldname").Value
                    Select Case Trim(v_strFldName)
                        Case "FLDNAME"
                            v_strFieldName = Trim(v_strValue)
                        Case "DEFNAME"
                            v_strDefName = Trim(v_strValue)
                        Case "CAPTION"
                            If Me.UserLanguage <> "EN" Then
                                v_strCaption = Trim(v_strValue)
                            End If
                        Case "EN_CAPTION"
                            If Me.UserLanguage = "EN" Then
                                v_strCaption = Trim(v_strValue)
                            End If
                        Case "ODRNUM"
                            ' CInt on the trimmed text; an empty ODRNUM or FLDLEN throws and ends
                            ' the load.
                            v_intDisplayOrder = CInt(Trim(v_strValue))
                        Case "FLDTYPE"
                            v_strFldType = Trim(v_strValue)
                        Case "FLDMASK"
                            v_strInputMask = Trim(v_strValue)
                        Case "FLDFORMAT"
                            v_strFieldFormat = Trim(v_strValue)
                        Case "FLDLEN"
                            v_intFieldLength = CInt(Trim(v_strValue))
                        Case "LLIST"
                            v_strLookupList = Trim(v_strValue)
                            ' Placeholders in the lookup list are replaced with the current
                            ' branch, teller and business date; unlike the <$SQL> default below,
                            ' these values are not quote-doubled.
                            v_strLookupList = v_strLookupList.Replace("<$BRID>", Me.BranchId)
                            v_strLookupList = v_strLookupList.Replace("<$TLID>", Me.TellerId)
                            v_strLookupList = v_strLookupList.Replace("<$BUSDATE>", Me.BusDate)
                        Case "LCHK"
                            v_strLookupCheck = Trim(v_strValue)
                        Case "DEFVAL"
                            v_strDefaultValue = Trim(v_strValue)
                        Case "VISIBLE"
                            v_blnVisible = CBool(IIf(Trim(v_strValue) = "Y", True, False))
                        Case "DISABLE"
                            ' DISABLE maps as: R gives enabled and read-only, N gives enabled and
                            ' editable, Y gives disabled and read-only, and any other value gives
                            ' disabled and not read-only.
                            If Trim(v_strValue) = "R" Then
                                v_blnEnabled = True
                                v_blnOnlyRead = True
                            Else
                                v_blnEnabled = CBool(IIf(Trim(v_strValue) = "N", True, False))
                                v_blnOnlyRead = CBool(IIf(Trim(v_strValue) = "Y", True, False))
                            End If
                        Case "MANDATORY"
                            v_blnMandatory = CBool(IIf(Trim(v_strValue) = "Y", True, False))
                        Case "AMTEXP"
                            v_strAmtExp = Trim(v_strValue)
                        Case "VALIDTAG"
                            v_strValidTag = Trim(v_strValue)
                        Case "LOOKUP"
                            v_strLookup = Trim(v_strValue)
                        Case "DATATYPE"
                            v_strDataType = Trim(v_strValue)
                        Case "CTLTYPE"
                            v_strControlType = Trim(v_strValue)
                        Case "INVNAME"
                            v_strInvName = Trim(v_strValue)
                        Case "INVFORMAT"
                            v_strInvFormat = Trim(v_strValue)
                        Case "FLDSOURCE"
                            v_strFldSource = Trim(v_strValue)
                        Case "FLDDESC"
                            v_strFldDesc = Trim(v_strValue)
                        Case "CHAINNAME"
                            v_strChainName = Trim(v_strValue)
                        Case "LOOKUPNAME"
                            v_strLookupName = Trim(v_strValue)
                        Case "SEARCHCODE"
                            v_strSearchCode = Trim(v_strValue)
                        Case "SRMODCODE"
                            v_strSrModCode = Trim(v_strValue)
                        Case "PDEFNAME"
                            v_strPDefName = Trim(v_strValue)
                        Case "PRINTINFO"
                            v_strPrintInfo = v_strValue
                        Case "TAGLIST"
                            v_strTagList = v_strValue
                        Case "TAGFIELD"
                            v_strTagField = v_strValue
                        Case "FLDRND"
                            v_strFldRound = v_strValue
                        Case "TAGVALUE"
                            v_strTagValue = v_strValue
                    End Select
                Next
                Dim intIdx As Integer, intIdx2 As Integer
                Dim v_FldMst As New CommonLibrary.CFieldMaster
                With v_FldMst
                    .FieldName = v_strFieldName
                    .ColumnName = v_strDefName
                    .Caption = v_strCaption
                    .DisplayOrder = v_intDisplayOrder
                    .FieldType = v_strFldType
                    .InputMask = v_strInputMask
                    .FieldFormat = v_strFieldFormat
                    .FieldLength = v_intFieldLength
                    .LookupList = v_strLookupList
                    .LookupCheck = v_strLookupCheck
                    .LookupName = v_strLookupName
                    .TagList = v_strTagList
                    .TagField = v_strTagField
                    .TagValue = v_strTagValue
                    'Set the Default Value and Chain Value
                    If v_strDefName = "DESC" And Len(v_strDefaultValue) = 0 Then
                        ' Only the first matching branch applies: a DESC column with no default
                        ' takes the transaction caption, the two exact tokens take the business
                        ' date or teller, a <$SQL> default is run as a query, and otherwise the
                        ' form's DefaultValue string may supply it.
                        v_strDefaultValue = Me.lblTransCaption.Text
                    ElseIf v_strDefaultValue = "<$BUSDATE>" Then
                        v_strDefaultValue = Me.BusDate
                    ElseIf v_strDefaultValue = "<$TLID>" Then
                        v_strDefaultValue = Me.TellerId
                    ElseIf v_strDefaultValue.IndexOf("<$SQL>") >= 0 Then
                        Dim v_xmlQueryDoc As New XmlDocument()
                        ' The marker is removed and placeholders get quote-doubled branch, teller
                        ' and date values, so the remaining text is sent as the SQL statement of
                        ' its own inquiry.
                        v_strDefaultValue = Replace(v_strDefaultValue, "<$SQL>", "")
                        v_strDefaultValue = Replace(v_strDefaultValue, "<$BRID>", Replace(Me.BranchId, "'", "''"))
                        v_strDefaultValue = Replace(v_strDefaultValue, "<$TLID>", Replace(Me.TellerId, "'", "''"))
                        v_strDefaultValue = Replace(v_strDefaultValue, "<$BUSDATE>", Replace(Me.BusDate, "'", "''"))
                        Dim v_strXMLDefaultVal As String = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "N", "O", "SA.FLDMASTER", "INQUIRY", v_strDefaultValue, "", "", "", "", "", "", "", "T", "", "", "VN")
                        objDeliveryManagement.Message(v_strXMLDefaultVal)
                        v_xmlQueryDoc.LoadXml(v_strXMLDefaultVal)
                        Dim v_nloopDeflIDX As Integer, v_nloopDeflFld As Integer
                        Dim v_oNodesDefl As XmlNodeList
                        v_oNodesDefl = v_xmlQueryDoc.SelectNodes("/ObjectMessage/ObjData")
                        ' Every returned row overwrites v_strDefaultValue with its DEFNAME column,
                        ' so the last row wins; with no rows the value keeps the query text.
                        For v_nloopDeflIDX = 0 To v_oNodesDefl.Count - 1
                            For v_nloopDeflFld = 0 To v_oNodesDefl.Item(v_nloopDeflIDX).ChildNodes.Count - 1
                                Dim oNode As XmlNode = v_oNodesDefl.Item(v_nloopDeflIDX).ChildNodes.Item(v_nloopDeflFld)
                                Dim v_strValue As String = oNode.InnerText
                                Dim v_strFldName As String = oNode.Attributes.GetNamedItem("fldname").Value
                                Select Case Trim(v_strFldName)
                                    Case "DEFNAME"
                                        v_strDefaultValue = Trim(v_strValue)
                                End Select
                            Next
                        Next
                    ElseIf Me.DefaultValue <> "" Then
                        ' Me.DefaultValue is scanned for [ followed by the field name. The offset
                        ' of 4 skips the bracket, two name characters and one separator: [03=ABC]
                        ' gives intIdx 1, intIdx2 8 and Mid(…, 5, 3) = ABC, so the layout expects
                        ' two-character field names. A missing ] gives a negative length and Mid
                        ' throws.
                        intIdx = InStr(1, Me.DefaultValue, "[" + v_strFieldName)
                        If intIdx > 0 Then
                            intIdx2 = InStr(intIdx, Me.DefaultValue, "]")
                            v_strDefaultValue = Mid(Me.DefaultValue, intIdx + 4, intIdx2 - intIdx - 4)
                        End If
                    End If
                    ' When chaining, an Entry in the previous transaction's XML whose fldname
                    ' equals this field's CHAINNAME overrides every default resolved above;
                    ' without a match or a CHAINNAME the resolved default stays.
                    If v_blnChain Then
                        If Len(v_strChainName) > 0 Then
                            Dim nodeChain As XmlNode = objChainDoc.SelectSingleNode("TransactMessage/ObjData/Entry[@fldname='" & v_strChainName & "']")
                            If Not nodeChain Is Nothing Then
                                v_strDefaultValue = Trim(nodeChain.InnerText)
                            End If
                        End If
                    Else
                    End If  'CHAIN CONDITION
                    '---
                    .DefaultValue = v_strDefaultValue
                    .Visible = v_blnVisible
                    .Enabled = v_blnEnabled
                    .Mandatory = v_blnMandatory
                    .AmtExp = v_strAmtExp
                    .ValidTag = v_strValidTag
                    .LookUp = v_strLookup
                    .DataType = v_strDataType
                    .ControlType = v_strControlType
                    .InvName = v_strInvName
                    .InvFormat = v_strInvFormat
                    .FldSource = v_strFldSource
                    .FldDesc = v_strFldDesc
                    .PrintInfo = v_strPrintInfo
                    .SearchCode = v_strSearchCode
                    .SrModCode = v_strSrModCode
                    ' Each load starts the entered value empty; the resolved default is held
                    ' separately in DefaultValue.
                    .FieldValue = String.Empty
                    .PDefName = v_strPDefName
                    .FldRound = v_strFldRound
                    .OnlyRead = v_blnOnlyRead
                    ' Any field with LookupCheck Y makes stbMain visible; nothing here hides it
                    ' again, so it stays visible from an earlier load.
                    If .LookupCheck = "Y" Then
                        Me.stbMain.Visible = True
                    End If
                End With
                ' Fields are stored at their row index, the position that FLDVAL rules record as
                ' IDXFLD below.
                mv_arrObjFields(rowIdx) = v_FldMst
            Next
            ReDim Preserve mv_arrObjFields(oNodes.Count)
            '---LOADING Field Value
            strSQL = "SELECT FLDNAME, VALTYPE, OPERATOR, VALEXP, VALEXP2, ERRMSG, EN_ERRMSG, CHKLEV,TAGFIELD,TAGVALUE FROM FLDVAL WHERE upper(OBJNAME) = '" & Replace(strTLTXCD, "'", "''") & "' ORDER BY ODRNUM"
            strMessage = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", "SA.FLDVAL", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            objDeliveryManagement.Message(strMessage)
            objSysDoc.LoadXml(strMessage)
            oNodes = objSysDoc.SelectNodes("/ObjectMessage/ObjData")
            ReDim mv_arrObjFldVals(oNodes.Count)
            For rowIdx = 0 To oNodes.Count - 1
                Dim v_strFieldName As String
                ' v_intMIdx has no initializer and is never reset, so a rule whose FLDNAME matches
                ' no field keeps the previous rule's index, or 0 for the first rule.
                Dim v_intMIdx As Integer
                Dim v_EN_ERRMSG As String
                Dim v_VALTYPE As String
                Dim v_OPERATOR As String
                Dim v_VALEXP, v_VALEXP2 As String
                Dim v_ERRMSG As String
                Dim v_CHKLEV As String
                Dim v_strTagField As String
                Dim v_strTagValue As String
                For colIdx = 0 To oNodes.Item(rowIdx).ChildNodes.Count - 1
                    Dim oNode As XmlNode = oNodes.Item(rowIdx).ChildNodes.Item(colIdx)
                    Dim v_strValue1 As String = oNode.InnerText
                    Dim v_strFldName As String = oNode.Attributes.GetNamedItem("fldname").Value
                    Select Case Trim(v_strFldName)
                        Case "FLDNAME"
                            v_strFieldName = Trim(v_strValue1)
                        Case "VALTYPE"
                            v_VALTYPE = Trim(v_strValue1)
                        Case "OPERATOR"
                            v_OPERATOR = Trim(v_strValue1)
                        Case "VALEXP"
                            v_VALEXP = Trim(v_strValue1)
                        Case "VALEXP2"
                            v_VALEXP2 = Trim(v_strValue1)
                        Case "ERRMSG"
                            v_ERRMSG = Trim(v_strValue1)
                        Case "EN_ERRMSG"
                            v_EN_ERRMSG = Trim(v_strValue1)
                        Case "CHKLEV"
                            v_CHKLEV = Trim(v_strValue1)
                        Case "TAGFIELD"
                            v_strTagField = Trim(v_strValue1)
                        Case "TAGVALUE"
                            v_strTagValue = Trim(v_strValue1)
                    End Select
                Next
                ' Linear search over every slot; if several fields share a name the last one wins,
                ' and the Nothing check skips the spare trailing slot.
                For colIdx = 0 To mv_arrObjFields.GetLength(0) - 1
                    If Not mv_arrObjFields(colIdx) Is Nothing AndAlso Trim(mv_arrObjFields(colIdx).FieldName) = Trim(v_strFieldName) Then
                        v_intMIdx = colIdx
                    End If
                Next
                Dim v_FldVal As New CommonLibrary.CFieldVal
                With v_FldVal
                    .OBJNAME = strTLTXCD
                    .FLDNAME = v_strFieldName
                    .VALTYPE = v_VALTYPE
                    .OPERATOR = v_OPERATOR
                    .VALEXP = v_VALEXP
                    .VALEXP2 = v_VALEXP2
                    .ERRMSG = v_ERRMSG
                    .EN_ERRMSG = v_EN_ERRMSG
                    .CHKLEV = v_CHKLEV
                    .IDXFLD = v_intMIdx
                    .TAGFIELD = v_strTagField
                    .TAGVALUE = v_strTagValue
                End With
                mv_arrObjFldVals(rowIdx) = v_FldVal
            Next
            ReDim Preserve mv_arrObjFldVals(oNodes.Count)
            ' Called only after both arrays are complete; the 9902 fill below runs after it, so
            ' its values replace any text those controls already hold.
            DisplayScreen()
            'Auto fill on 9902 form Delete Transaction
            If strTLTXCD = "9902" Then
                ' For code 9902, controls in the detail panel are matched by name and filled with
                ' the current branch, transaction date, transaction number and a description built
                ' from TXDESC.
                Dim ctl As Control
                For Each ctl In Me.pnTransDetail.Controls
                    If ctl.Name = "mskData03" Then
                        ctl.Text = Me.BranchId
                    ElseIf ctl.Name = "mskData90" Then
                        ctl.Text = Me.TxDate
                    ElseIf ctl.Name = "mskData91" Then
                        ctl.Text = Me.TxNum
                    ElseIf ctl.Name = "mskData30" Then
                        ctl.Text = "Delete: " & Me.TXDESC
                    End If
                Next
            End If
        Catch ex As Exception
            '---Handle Exception By Log Error
            LogError.Write("Error source: " & ex.Source & ControlChars.NewLine & "Error code: System error!" & _
                ControlChars.NewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            ' The error is logged and shown but not rethrown, and Exit Sub still passes through
            ' Finally.
            MsgBox(ex.Message, MsgBoxStyle.Critical + MsgBoxStyle.OKOnly, "FlexCustodian")
            Exit Sub
        Finally
            ' Runs on success, on the early exit for an unknown code and on error alike, dropping
            ' the references held for this load.
            objSysDoc = Nothing
            objChainDoc = Nothing
            objDeliveryManagement = Nothing
        End Try
    End Sub
#End Region

End Class
