Imports System.Xml
Imports System.Resources
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports CommonLibrary

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

    Public Sub ShowNextTran()
        Dim objOBJMsg As BDSDeliveryManagement
        Dim xmlDocResult As XmlDocument
        Dim strOutput As String

        Dim xmlDocNodList As XmlNodeList
        Dim xmlNode As XmlNode

        Dim i, j As Integer
        Dim strFldname, strFldvalue As String
        Dim strTxnum, StrTxdate As String
        Dim strSQL As String
        Dim frmNextTran As frmTransact
        'Lay ra giao dich lien quan ke tiep trong DB
        strSQL = "select TXNUM,TXDATE from TLLOG where AUTOID= " & _
                 "(SELECT MAX(AUTOID) from TLLOG WHERE DELTD <> 'Y' AND TXSTATUS='" & CStr(4) & "')"

        strOutput = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SY.TLLOG", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
        objOBJMsg = New BDSDeliveryManagement()
        ' The reply is read back from strOutput, so this call is relied on to replace its content
        ' with the response XML.
        objOBJMsg.Message(strOutput)
        xmlDocResult = New XmlDocument()
        xmlDocResult.LoadXml(strOutput)


        xmlDocNodList = xmlDocResult.SelectNodes("/ObjectMessage/ObjData")

        ' With no rows both keys are empty, and the check below shows the "cannot show next"
        ' message.
        If xmlDocNodList.Count < 1 Then
            strTxnum = ""
            StrTxdate = ""
        Else

            For i = 0 To xmlDocNodList.Count - 1
                For j = 0 To xmlDocNodList.Item(i).ChildNodes.Count - 1
                    xmlNode = xmlDocNodList.Item(i).ChildNodes.Item(j)
                    strFldvalue = xmlNode.InnerText
                    ' Every child node must carry a fldname attribute; otherwise reading Value
                    ' throws.
                    strFldname = CType(xmlNode.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                    Select Case Trim(strFldname)
                        Case "TXNUM" : strTxnum = Trim(strFldvalue)
                        Case "TXDATE" : StrTxdate = Trim(strFldvalue)
                    End Select
                    xmlNode = Nothing
                Next
            Next
        End If
        ' The next form opens only when both the transaction number and the date were found.
        If Not StrTxdate.Length = 0 And Not strTxnum.Length = 0 Then
            frmNextTran = New frmTransact(UserLanguage)
            frmNextTran.LocalObject = "N"
            frmNextTran.ObjectName = ""
            frmNextTran.TxDate = StrTxdate
            frmNextTran.TxNum = strTxnum
            frmNextTran.BranchId = BranchId
            frmNextTran.TellerId = TellerId
            frmNextTran.BusDate = BusDate
            ' It is modal, so this call returns only after the next transaction form is closed.
            frmNextTran.ShowDialog()
        Else
            MessageBox.Show(mv_ResourceManager.GetString("frmTransact.CanNotShowNext"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Function CheckDate() As Boolean
        Dim strOutput As String
        Dim objOBJMsg As BDSDeliveryManagement
        Dim xmlDocResult As XmlDocument
        Dim xmlDocNodList As XmlNodeList
        Dim xmlNode As XmlNode
        Dim i As Integer
        Dim strFldname, strFldvalue As String
        Dim strTxDate As String
        Dim strSQL As String

        Try

            '------------------------------------------------------------------------------------------------------
            strSQL = "SELECT VARVALUE TXDATE FROM SYSVAR WHERE VARNAME = 'CURRDATE' AND GRNAME = 'SYSTEM' "
            strOutput = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SY.TLLOG", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            objOBJMsg = New BDSDeliveryManagement()
            objOBJMsg.Message(strOutput)
            xmlDocResult = New XmlDocument()
            xmlDocResult.LoadXml(strOutput)
            xmlDocNodList = xmlDocResult.SelectNodes("/ObjectMessage/ObjData")
            ' Only a single-row reply is read. With zero or several rows strTxDate stays Nothing,
            ' Trim turns it into "", and the check passes only if BusDate is blank too.
            If xmlDocNodList.Count = 1 Then

                For i = 0 To xmlDocNodList.Item(0).ChildNodes.Count - 1
                    xmlNode = xmlDocNodList.Item(0).ChildNodes.Item(i)
                    strFldvalue = xmlNode.InnerText
                    strFldname = CType(xmlNode.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                    Select Case Trim(strFldname)
                        Case "TXDATE" : strTxDate = Trim(strFldvalue)
                    End Select
                    xmlNode = Nothing
                Next
            End If

            ' This is a plain string comparison, so BusDate and CURRDATE must use the same text
            ' format.
            If Trim(BusDate) = Trim(strTxDate) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            ' Errors go back to the caller.
            Throw ex
        End Try
    End Function 'CheckDate

#Region " Report for Transaction "

    Private Sub PrintTransact(ByRef pv_VoucherID As String)
        Try
            ' ------------------------------------------------------------------------------------
            ' Purpose: Print Ticker
            ' 
            ' Input: pv_VoucherID: Id of ticker (Inortype + InorcdCode)
            ' Output: Show a ticker (using Crystal Report)
            ' ------------------------------------------------------------------------------------
            'Call all variable
            Dim rptDoc As New ReportDocument

            Dim strVoucherFilePath As String

            Dim blnReportExists As Boolean
            Dim strVoucherFileName As String

            Dim objCurrent As Control
            Dim strTLNAME, strOFFNAME, strTXTIME, strBRNAME As String
            Dim strStatus, strSQL, strOutput As String
            Dim xmlNode As XmlNode
            Dim xmlDocNodList As XmlNodeList
            Dim strFldname, strFldvalue As String

            Dim objOBJMsg As BDSDeliveryManagement
            Dim xmlDocument As XmlDocumentEx
            '-----------------------------------
            Dim i, j, index, k As Integer
            Dim strFormulaDef As String
            Dim strTOWORD As String
            ' for accounting
            Dim intAccountCount As Integer
            Dim strCurrentCulture As String

            'Drawing one voucher using Crystal Report
            Dim dtmTXDATE As Date
            Dim tmpFormulaFields As CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinitions
            Dim tmpFormulaField As CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinition

            Dim objDir As System.IO.DirectoryInfo
            Dim aFile As System.IO.FileInfo
            Dim arrFile() As System.IO.FileInfo
            Dim frmReportView As frmReportView
            ' 1. Find report and datasouce
            strVoucherFileName = pv_VoucherID & ".rpt"
            blnReportExists = False
            strStatus = String.Empty
            strSQL = String.Empty
            objOBJMsg = New BDSDeliveryManagement()
            xmlDocument = New XmlDocumentEx()
            dtmTXDATE = Date.MinValue

            strVoucherFilePath = GetReportDirectory()
            Dim strTempReportFolder As String = GetReportTempDirectory(strVoucherFilePath)


            objDir = New System.IO.DirectoryInfo(strVoucherFilePath)
            ' Only an exact match of the file name in the report folder lets printing go on;
            ' otherwise a message is shown and nothing prints.
            arrFile = objDir.GetFiles("*.rpt")
            For Each aFile In arrFile
                If aFile.Name = strVoucherFileName Then
                    blnReportExists = True
                    Exit For
                End If
            Next
            If blnReportExists = False Then
                MessageBox.Show(mv_ResourceManager.GetString("FileNotExists"), "FlexCustodian", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If
            ' 2. Create report and assign datasource
            strSQL = "select tllog.TLID,tlprofiles.TLFULLNAME TLNAME, tllog.txstatus STATUS from tllog, tlprofiles where txnum='" & Replace(TxNum, "'", "''") & "' and tllog.TLID=tlprofiles.tlid "
            strOutput = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SY.TLLOG", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            objOBJMsg.Message(strOutput)

            xmlDocument.LoadXml(strOutput)
            xmlDocNodList = xmlDocument.SelectNodes("/ObjectMessage/ObjData")
            For i = 0 To xmlDocNodList.Count - 1
                For j = 0 To xmlDocNodList.Item(i).ChildNodes.Count - 1
                    xmlNode = xmlDocNodList.Item(i).ChildNodes.Item(j)
                    strFldvalue = xmlNode.InnerText
                    strFldname = CType(xmlNode.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                    Select Case Trim(strFldname)
                        Case "TLNAME" : strTLNAME = strFldvalue.Trim
                        Case "STATUS" : strStatus = strFldvalue.Trim
                    End Select
                    xmlNode = Nothing
                Next
            Next

            ' The officer is joined through offid. When no officer row exists, OFFNAME and CHKTIME
            ' stay Nothing and print as an empty literal ''.
            strSQL = " select tllog.TLID,tlprofiles.TLFULLNAME OFFNAME, tllog.chktime  from tllog, tlprofiles where txnum='" & Replace(TxNum, "'", "''") & "' and tllog.offid =tlprofiles.tlid"
            strOutput = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SY.TLLOG", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            objOBJMsg.Message(strOutput)

            xmlDocument.LoadXml(strOutput)
            xmlDocNodList = xmlDocument.SelectNodes("/ObjectMessage/ObjData")
            For i = 0 To xmlDocNodList.Count - 1
                For j = 0 To xmlDocNodList.Item(i).ChildNodes.Count - 1
                    xmlNode = xmlDocNodList.Item(i).ChildNodes.Item(j)
                    strFldvalue = xmlNode.InnerText
                    strFldname = CType(xmlNode.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                    Select Case Trim(strFldname)
                        Case "OFFNAME" : strOFFNAME = strFldvalue.Trim
                        Case "CHKTIME" : strTXTIME = strFldvalue.Trim
                    End Select
                    xmlNode = Nothing
                Next
            Next


            strSQL = " select brname from brgrp where brid = '" & Replace(BranchId, "'", "''") & "'"
            strOutput = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SY.TLLOG", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            objOBJMsg.Message(strOutput)

            xmlDocument.LoadXml(strOutput)
            xmlDocNodList = xmlDocument.SelectNodes("/ObjectMessage/ObjData")
            For i = 0 To xmlDocNodList.Count - 1
                For j = 0 To xmlDocNodList.Item(i).ChildNodes.Count - 1
                    xmlNode = xmlDocNodList.Item(i).ChildNodes.Item(j)
                    strFldvalue = xmlNode.InnerText
                    strFldname = CType(xmlNode.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                    Select Case Trim(strFldname)
                        Case "BRNAME" : strBRNAME = strFldvalue.Trim
                    End Select
                    xmlNode = Nothing
                Next
            Next
            '------------------------------------------------------------------------------------------------
            rptDoc.Load(strVoucherFilePath & strVoucherFileName, OpenReportMethod.OpenReportByTempCopy)

            ' set up data
            strTOWORD = "Không đồng"
            ' This fills the branch fields and CreatedDate, which are read in the formula loop
            ' below, so it must run first.
            GetReportFormularValue()

            tmpFormulaFields = rptDoc.DataDefinition.FormulaFields
            For index = 0 To tmpFormulaFields.Count - 1
                tmpFormulaField = tmpFormulaFields.Item(index)
                strFormulaDef = tmpFormulaField.Name
                For k = 0 To mv_arrObjFields.Length - 1
                    Try
                        ' Only the formula name is upper-cased here, so PDefName must already be
                        ' upper case to match.
                        If strFormulaDef.ToUpper = mv_arrObjFields(k).PDefName Then
                            'Trim Text
                            For Each objCurrent In pnTransDetail.Controls
                                ' The control name is mapped to the field by stripping "mskData"
                                ' wherever it occurs, e.g. "mskDataAMT" becomes "AMT".
                                If Trim(Replace(objCurrent.Name, PREFIXED_MSKDATA, "")) = mv_arrObjFields(k).FieldName Then

                                    ' This comparison is case-sensitive, unlike the ToUpper match
                                    ' above. Only a formula named exactly "P_AMT" also produces
                                    ' the amount in words.
                                    If Not strFormulaDef.Equals("P_AMT") Then
                                        ' The value is wrapped as a Crystal string literal with
                                        ' embedded quotes doubled, e.g. O'Neil becomes 'O''Neil'.
                                        tmpFormulaField.Text = "'" & objCurrent.Text.Replace("'", "''") & "'"
                                    Else
                                        tmpFormulaField.Text = "'" & objCurrent.Text & "'"
                                        strTOWORD = NumberToText(objCurrent.Text)
                                    End If

                                End If
                            Next
                        End If
                        ' A formula named after the field plus "_2STRING" gets the number spelled
                        ' out, or an empty literal when the control text is not numeric.
                        If strFormulaDef.ToUpper = mv_arrObjFields(k).PDefName & "_2STRING" Then
                            For Each objCurrent In pnTransDetail.Controls
                                If Trim(Replace(objCurrent.Name, PREFIXED_MSKDATA, "")) = mv_arrObjFields(k).FieldName Then
                                    tmpFormulaField.Text = "'" & IIf(IsNumeric(objCurrent.Text), Num2Text(objCurrent.Text, False), "") & "'"
                                End If
                            Next
                        End If
                    Catch exp As Exception
                        LogError.Write("Error source: " & exp.Source & ControlChars.CrLf & _
                                    "Error code: System error!" & ControlChars.CrLf & _
                                    "Error message: " & exp.Message, EventLogEntryType.Error)
                    End Try
                Next

                ' Set account for transaction
                If Not mv_arrObjAccounts Is Nothing Then
                    ' When there is no accounts array, intAccountCount stays 0 and both account loops
                    ' below do nothing.
                    intAccountCount = mv_arrObjAccounts.GetLength(0)
                End If
                Select Case tmpFormulaField.Name.ToUpper()
                    Case "P_TOWORD"
                        ' P_TOWORD takes whatever strTOWORD holds when its formula is reached. It
                        ' reflects the amount only if P_AMT comes earlier in the report's formula
                        ' list; otherwise it keeps the "Không đồng" default.
                        tmpFormulaField.Text = "'" & strTOWORD & "'"
                    Case "P_DRGLACCOUNT"
                        ' The first non-Nothing debit entry wins. If none exists, the formula
                        ' keeps the text from the template.
                        For i = 0 To intAccountCount - 1
                            If Not Object.ReferenceEquals(mv_arrObjAccounts(i), Nothing) Then
                                If mv_arrObjAccounts(i).DORC.Trim = "D" Then
                                    tmpFormulaField.Text = "'" & mv_arrObjAccounts(i).ACCTNO & "'"
                                    Exit For
                                End If
                            End If
                        Next
                    Case "P_CRGLACCOUNT"
                        ' The first non-Nothing credit entry wins, as with the debit side.
                        For i = 0 To intAccountCount - 1
                            If Not Object.ReferenceEquals(mv_arrObjAccounts(i), Nothing) Then
                                If mv_arrObjAccounts(i).DORC.Trim = "C" Then
                                    tmpFormulaField.Text = "'" & mv_arrObjAccounts(i).ACCTNO & "'"
                                    Exit For
                                End If
                            End If
                        Next
                    Case "P_DATE"
                        tmpFormulaField.Text = "'" & TxDate & "'"
                    Case "P_BUSDATE"
                        tmpFormulaField.Text = "'" & mv_strTxBusDate & "'"
                    Case "P_TXNUM"
                        tmpFormulaField.Text = "'" & TxNum & "'"
                    Case "P_TLNAME"
                        tmpFormulaField.Text = "'" & strTLNAME & "'"
                    Case "P_OFFNAME"
                        tmpFormulaField.Text = "'" & strOFFNAME & "'"
                    Case "P_BRID"
                        tmpFormulaField.Text = "'" & BranchId & "'"
                    Case "P_BRNAME"
                        tmpFormulaField.Text = "'" & strBRNAME & "'"
                    Case "P_TXTIME"
                        tmpFormulaField.Text = "'" & strTXTIME & "'"
                    Case "P_STATUS"
                        tmpFormulaField.Text = "'" & strStatus & "'"
                    Case "F_HEADOFFICE"
                        tmpFormulaField.Text = "'" & HEADOFFICE & "'"
                    Case "F_COMPANY_NAME"
                        tmpFormulaField.Text = "'" & BranchName & "'"
                    Case "F_ADDRESS"
                        tmpFormulaField.Text = "'" & BranchAddress & "'"
                    Case "F_PHONE_FAX"
                        tmpFormulaField.Text = "'" & BranchPhoneFax & "'"
                    Case "F_REPORT_TITLE"
                        tmpFormulaField.Text = "'" & ReportTitle & "'"
                    Case "F_DEALINGCUSTODYCD"
                        tmpFormulaField.Text = "'" & DEALINGCUSTODYCD & "'"
                        ' Ngay lap
                    Case "F_CREATED_DATE"
                        tmpFormulaField.Text = "'" & CreatedDate & "'"
                        ' Nguoi lap
                    Case "F_CREATED_BY"
                        tmpFormulaField.Text = "'" & TellerId & "'"
                End Select
            Next


            ' 3. Print report
            strCurrentCulture = String.Empty
            ' SetCultureInfo returns the previous culture, which is kept so it can be restored
            ' after viewing.
            strCurrentCulture = SetCultureInfo("en-US")
            If rptDoc.IsLoaded Then
                ' The filled report is saved under the same name in the TEMP folder, replacing any
                ' earlier copy. The viewer opens that copy, so it shows the assigned formula
                ' values rather than the bare template.
                rptDoc.ExportToDisk(ExportFormatType.CrystalReport, strTempReportFolder & pv_VoucherID & ".rpt")
            End If

            frmReportView = New frmReportView()

            ' keep the current directory and restore it after viewing
            Dim strCurrentDirectory As String = Environment.CurrentDirectory
            frmReportView.RptFileName = strTempReportFolder & pv_VoucherID & ".rpt"
            frmReportView.RptName = pv_VoucherID
            frmReportView.ShowDialog()
            Environment.CurrentDirectory = strCurrentDirectory
            strCurrentCulture = SetCultureInfo(strCurrentCulture)
        Catch exp As Exception
            ' Any failure while building or showing the voucher is logged only; the user sees no
            ' message.
            LogError.Write("Error source: " & exp.Source & ControlChars.CrLf & _
                        "Error code: System error!" & ControlChars.CrLf & _
                        "Error message: " & exp.Message, EventLogEntryType.Error)
            Exit Sub
        End Try
    End Sub

    Private Sub GetReportFormularValue()
        Dim strOutput As String
        Dim strSQL As String
        Dim objOBJMsg As BDSRptDeliveryManagement
        Dim xmlDocument As XmlDocumentEx
        Dim xmlNode As XmlNode
        Dim strFldname As String 'Tu sy.tlog.Fld00
        Dim nodeRecords As Integer
        Dim i As Integer

        Try
            strSQL = "SELECT VARNAME, VARVALUE FROM SYSVAR WHERE GRNAME = 'SYSTEM' AND varname IN ('BRADDRESS','BRPHONEFAX','BRNAME', 'HEADOFFICE', 'DEALINGCUSTODYCD')"
            strOutput = String.Empty
            objOBJMsg = New BDSRptDeliveryManagement()
            strOutput = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "R", "", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            objOBJMsg.Message(strOutput)
            xmlDocument = New XmlDocumentEx()
            xmlDocument.LoadXml(strOutput)
            ' Records are read by position under the first element. Child 0 must be VARNAME and
            ' child 1 must be VARVALUE, matching the SELECT column order, so reordering the
            ' columns swaps names and values.
            nodeRecords = xmlDocument.FirstChild.ChildNodes.Count
            If nodeRecords > 0 Then
                xmlNode = xmlDocument.FirstChild
                For i = 0 To nodeRecords - 1
                    ' Names are upper-cased here, so the case of VARNAME in SYSVAR does not
                    ' matter.
                    strFldname = xmlNode.ChildNodes.Item(i).ChildNodes.Item(0).InnerText.Trim.ToUpper
                    Select Case strFldname
                        Case "HEADOFFICE"
                            HEADOFFICE = xmlNode.ChildNodes.Item(i).ChildNodes.Item(1).InnerText.Trim  '  Dia chi tru so chinh
                        Case "BRNAME" 'Ten chi nhanh
                            BranchName = xmlNode.ChildNodes.Item(i).ChildNodes.Item(1).InnerText.Trim
                        Case "BRADDRESS" 'Dia chi chi nhanh
                            BranchAddress = xmlNode.ChildNodes.Item(i).ChildNodes.Item(1).InnerText.Trim
                        Case "BRPHONEFAX" ' Dienthoai
                            BranchPhoneFax = xmlNode.ChildNodes.Item(i).ChildNodes.Item(1).InnerText.Trim
                        Case "DEALINGCUSTODYCD" 'Ma giao dich luu ky
                            DEALINGCUSTODYCD = xmlNode.ChildNodes.Item(i).ChildNodes.Item(1).InnerText.Trim
                    End Select
                Next
                ' BusDate is cut by position: characters 0-1 become the day, 3-4 the month and 6
                ' onward the year, so a "dd/MM/yyyy" value yields "Ngày dd tháng MM năm yyyy". A
                ' value shorter than 6 characters throws, and the error is logged and shown.
                CreatedDate = "Ngày " & BusDate.Substring(0, 2) & " tháng " & BusDate.Substring(3, 2) & " năm " & BusDate.Substring(6)
                CreatedDate_En = BusDate.Substring(0, 2) & " / " & BusDate.Substring(3, 2) & " / " & BusDate.Substring(6)
            Else
                ' With no rows, CreatedDate and ReportTitle keep their earlier values, and only
                ' these fields are cleared.
                BranchName = String.Empty
                BranchAddress = String.Empty
                BranchPhoneFax = String.Empty
                DEALINGCUSTODYCD = String.Empty
                HEADOFFICE = String.Empty
            End If
        Catch exp As Exception
            LogError.Write("Error source: " & exp.Source & ControlChars.CrLf & _
                        "Error code: System error!" & ControlChars.CrLf & _
                        "Error message: " & exp.Message, EventLogEntryType.Error)
            MsgBox(exp.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub 'GetReportFormularValue

    Private Function GetReportDirectory() As String
        Dim strOutput As String
        Dim strSQL As String
        Dim objOBJMsg As BDSRptDeliveryManagement
        Dim xmlDocument As XmlDocumentEx
        Dim xmlDocNodeList As XmlNodeList
        Dim xmlNode As XmlNode
        Dim strFldname As String
        Dim strFldvalue As String
        Dim strDirPath As String
        Dim i, j As Integer
        Dim o_objDirectoryInfo As System.IO.DirectoryInfo
        Dim strAppPath As String

        Try
            strSQL = String.Empty
            strOutput = String.Empty

            objOBJMsg = New BDSRptDeliveryManagement()
            xmlDocument = New XmlDocumentEx()
            strDirPath = String.Empty

            strSQL = "SELECT VARVALUE FROM SYSVAR WHERE GRNAME = 'SYSTEM' AND VARNAME = 'DIRRPTFILES'"
            strOutput = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            objOBJMsg.Message(strOutput)
            xmlDocument.LoadXml(strOutput)
            xmlDocNodeList = xmlDocument.SelectNodes("/ObjectMessage/ObjData")

            For i = 0 To xmlDocNodeList.Count - 1
                For j = 0 To xmlDocNodeList.Item(i).ChildNodes.Count - 1
                    xmlNode = xmlDocNodeList.Item(i).ChildNodes.Item(j)
                    strFldvalue = xmlNode.InnerText
                    strFldname = CType(xmlNode.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                    Select Case Trim(strFldname)
                        Case "VARVALUE" : strDirPath = strFldvalue.Trim
                    End Select
                    xmlNode = Nothing
                Next
            Next
            ' An empty DIRRPTFILES setting falls back to a REPORTS folder beside the executable.
            If strDirPath.Length <= 0 Then ' not configed
                strAppPath = System.IO.Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath)
                strDirPath = strAppPath & "\REPORTS\"
            End If

            ' Ensures exactly one trailing backslash, e.g. "C:\Reports" becomes "C:\Reports\",
            ' which GetReportTempDirectory and the file paths rely on.
            strDirPath = strDirPath.Trim & IIf(strDirPath.Trim.Substring(strDirPath.Trim.Length - 1) = "\", "", "\")

            ' Both the report folder and its TEMP subfolder are created if missing, because the
            ' export step writes into TEMP.
            o_objDirectoryInfo = New System.IO.DirectoryInfo(strDirPath)
            If Not o_objDirectoryInfo.Exists Then
                o_objDirectoryInfo.Create()
            End If

            o_objDirectoryInfo = New System.IO.DirectoryInfo(GetReportTempDirectory(strDirPath))
            If Not o_objDirectoryInfo.Exists Then
                o_objDirectoryInfo.Create()
            End If
            Return strDirPath
        Catch exp As Exception
            ' On failure the error is logged and shown, and the function returns Nothing.
            LogError.Write("Error source: " & exp.Source & ControlChars.CrLf & _
                        "Error code: System error!" & ControlChars.CrLf & _
                        "Error message: " & exp.Message, EventLogEntryType.Error)
            MsgBox(exp.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Function 'GetReportDirectory

    Private Function GetReportTempDirectory(ByVal pv_strReportDir As String) As String
        ' The caller must pass a path that ends in a backslash, or "TEMP" gets glued onto the last
        ' folder name.
        Return pv_strReportDir & "TEMP\"
    End Function

#End Region



#Region " Function "


    ''' <summary>
    ''' Maps CHKLEV to a message. "2" shows a critical box and returns True, "1" returns True only
    ''' if OK is pressed, and any other level shows an information box and returns False. Only the
    ''' exact code "EN" picks the English text.
    ''' </summary>
    Private Function ShowValMsg(ByVal pv_arrObjFldVal As CFieldVal, ByVal pv_strLanguage As String)
        If pv_strLanguage = "EN" Then
            If pv_arrObjFldVal.CHKLEV = "2" Then
                MsgBox(pv_arrObjFldVal.EN_ERRMSG, MsgBoxStyle.Critical, "FlexCustodian")
                Return True
            ElseIf pv_arrObjFldVal.CHKLEV = "1" Then
                If MsgBox(pv_arrObjFldVal.EN_ERRMSG, MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, "FlexCustodian") = MsgBoxResult.Ok Then
                    Return True
                Else
                    Return False
                End If
            Else
                MsgBox(pv_arrObjFldVal.EN_ERRMSG, MsgBoxStyle.Information, "FlexCustodian")
                Return False
            End If
        Else
            If pv_arrObjFldVal.CHKLEV = "2" Then
                MsgBox(pv_arrObjFldVal.ERRMSG, MsgBoxStyle.Critical, "FlexCustodian")
                Return True
            ElseIf pv_arrObjFldVal.CHKLEV = "1" Then
                If MsgBox(pv_arrObjFldVal.ERRMSG, MsgBoxStyle.OkCancel Or MsgBoxStyle.Critical, "FlexCustodian") = MsgBoxResult.Ok Then
                    Return True
                Else
                    Return False
                End If
            Else
                MsgBox(pv_arrObjFldVal.ERRMSG, MsgBoxStyle.Information, "FlexCustodian")
                Return False
            End If
        End If
    End Function
    Public Function GetDBFunction(ByVal pv_strFunctionName As String, _
                                  ByVal pv_strParameters As String) As String
        Try

            '-------------------------------------------------------------------------------------------------------
            Dim strOutput As String
            Dim xmlDocument As New XmlDocument
            Dim objOBJMsg As New BDSDeliveryManagement
            Dim xmlNodeAttrs As XmlAttributeCollection
            Dim strResult, strReference As String


            strResult = String.Empty
            strReference = String.Empty

            ' The function name goes in the statement slot and its parameters in the slot after
            ' it, sent as an "ExecDBFunction" call.
            strOutput = BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SY.AUTH", "INQUIRY", pv_strFunctionName, pv_strParameters, "ExecDBFunction", "", "", "", "", "", "T", "", "", "VN")

            objOBJMsg.Message(strOutput)
            xmlDocument.LoadXml(strOutput)
            xmlNodeAttrs = xmlDocument.DocumentElement.Attributes
            ' The result is the REFERENCE attribute of the reply's root element. If that attribute
            ' is missing, GetNamedItem returns Nothing and reading Value throws.
            strReference = (CType(xmlNodeAttrs.GetNamedItem("REFERENCE"), XmlAttribute)).Value
            Return strReference


        Catch ex As Exception
            Throw ex
        End Try
    End Function '' perform function of DB
#End Region


End Class
