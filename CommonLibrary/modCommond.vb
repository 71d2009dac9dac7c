Imports System.Data
Imports System.Globalization
Imports System.Threading

''' <summary>
''' Builds the messages the screens send through BDSDeliveryManagement, reads the replies, and
''' holds the number, date, text and grid helpers the screens share.
''' </summary>
Public Module modCommond

#Region "Message Building"
    ''' <summary>
    ''' Builds the ObjectMessage request. Each argument becomes an attribute of the root element,
    ''' in this order; the server answers in the same document, with its rows as ObjData children.
    ''' </summary>
    Public Function BuildXMLObjMsg(ByVal pv_strTXDATE As String, ByVal pv_strBRID As String, ByVal pv_strTXTIME As String, _
                                   ByVal pv_strTLID As String, ByVal pv_strLOCAL As String, ByVal pv_strMSGTYPE As String, _
                                   ByVal pv_strOBJNAME As String, ByVal pv_strACTFLAG As String, ByVal pv_strCMDINQUIRY As String, _
                                   ByVal pv_strCLAUSE As String, ByVal pv_strFUNCNAME As String, ByVal pv_strAUTOID As String, _
                                   ByVal pv_strREFERENCE As String, ByVal pv_strRESERVER As String, ByVal pv_strWSNAME As String, _
                                   ByVal pv_strIPADDRESS As String, ByVal pv_strCMDTYPE As String, ByVal pv_strPARENTOBJNAME As String, _
                                   ByVal pv_strPARENTCLAUSE As String, ByVal pv_strLANGUAGE As String) As String
        Dim v_xmlDocument As New XmlDocument
        Dim v_xmlRoot As XmlElement = v_xmlDocument.CreateElement("ObjectMessage")
        Dim v_arrName() As String = {"TXDATE", "BRID", "TXTIME", "TLID", "LOCAL", "MSGTYPE", "OBJNAME", "ACTFLAG", "CMDINQUIRY", "CLAUSE", _
                                     "FUNCNAME", "AUTOID", "REFERENCE", "RESERVER", "WSNAME", "IPADDRESS", "CMDTYPE", "PARENTOBJNAME", _
                                     "PARENTCLAUSE", "LANGUAGE"}
        Dim v_arrValue() As String = {pv_strTXDATE, pv_strBRID, pv_strTXTIME, pv_strTLID, pv_strLOCAL, pv_strMSGTYPE, pv_strOBJNAME, _
                                      pv_strACTFLAG, pv_strCMDINQUIRY, pv_strCLAUSE, pv_strFUNCNAME, pv_strAUTOID, pv_strREFERENCE, _
                                      pv_strRESERVER, pv_strWSNAME, pv_strIPADDRESS, pv_strCMDTYPE, pv_strPARENTOBJNAME, _
                                      pv_strPARENTCLAUSE, pv_strLANGUAGE}
        For i As Integer = 0 To v_arrName.Length - 1
            v_xmlRoot.SetAttribute(v_arrName(i), v_arrValue(i))
        Next
        v_xmlDocument.AppendChild(v_xmlRoot)
        Return v_xmlDocument.OuterXml
    End Function

    ''' <summary>
    ''' Appends to the ObjectMessage one ObjData holding the first row of the DataSet's first
    ''' table: an Entry per column with fldname, fldtype (C, N or D), oldval and the value as text
    ''' (dates dd/MM/yyyy, numbers invariant). With mode 2 (edit) oldval is the column's value in
    ''' pv_dsOld, otherwise it is empty.
    ''' </summary>
    Public Sub BuildXMLObjData(ByVal pv_ds As DataSet, ByRef pv_strMsg As String, ByVal pv_dsOld As DataSet, ByVal pv_intMode As Integer)
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strMsg)
        Dim v_xmlData As XmlElement = v_xmlDocument.CreateElement("ObjData")
        Dim v_dtData As DataTable = pv_ds.Tables(0)
        For Each v_dcColumn As DataColumn In v_dtData.Columns
            Dim v_xmlEntry As XmlElement = v_xmlDocument.CreateElement("Entry")
            v_xmlEntry.SetAttribute("fldname", v_dcColumn.ColumnName)
            v_xmlEntry.SetAttribute("fldtype", IIf(v_dcColumn.DataType Is GetType(DateTime), "D", IIf(v_dcColumn.DataType Is GetType(String), "C", "N")))
            If pv_intMode = 2 Then
                v_xmlEntry.SetAttribute("oldval", ValueText(pv_dsOld.Tables(0).Rows(0)(v_dcColumn.ColumnName)))
            Else
                v_xmlEntry.SetAttribute("oldval", String.Empty)
            End If
            v_xmlEntry.InnerText = ValueText(v_dtData.Rows(0)(v_dcColumn))
            v_xmlData.AppendChild(v_xmlEntry)
        Next
        v_xmlDocument.DocumentElement.AppendChild(v_xmlData)
        pv_strMsg = v_xmlDocument.OuterXml
    End Sub

    Private Function ValueText(ByVal pv_objValue As Object) As String
        If TypeOf pv_objValue Is DateTime Then Return CType(pv_objValue, DateTime).ToString("dd/MM/yyyy")
        Return Convert.ToString(pv_objValue, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds the TransactMessage of a transaction: each argument becomes an attribute of the root,
    ''' in this order. The screen adds its fields, postings, VAT vouchers and fees as children and
    ''' may set BUSDATE, FEEAMT and VATAMT; the server answers in the same document, with TXNUM,
    ''' TXDATE, NOSUBMIT and LATE set.
    ''' </summary>
    Public Function BuildXMLTxMsg(ByVal pv_strMSGTYPE As String, ByVal pv_strLOCAL As String, ByVal pv_strTLTXCD As String, _
                                  ByVal pv_strBRID As String, ByVal pv_strTLID As String, ByVal pv_strIPADDRESS As String, _
                                  ByVal pv_strWSNAME As String, ByVal pv_strTXDATE As String, ByVal pv_strTXNUM As String, _
                                  ByVal pv_strTXSTATUS As String, ByVal pv_strDELTD As String, ByVal pv_strBUSDATE As String, _
                                  ByVal pv_strTXTIME As String, ByVal pv_strOFFID As String, ByVal pv_strCHKID As String, _
                                  ByVal pv_strOFFTIME As String, ByVal pv_strCHKTIME As String, ByVal pv_strOVRRQD As String, _
                                  ByVal pv_strTXDESC As String, ByVal pv_strMSGACCT As String, ByVal pv_strMSGAMT As String, _
                                  ByVal pv_strFEEAMT As String, ByVal pv_strVATAMT As String, ByVal pv_strREFTXNUM As String, _
                                  ByVal pv_strCCYCD As String, ByVal pv_strBACKDATE As String, ByVal pv_strNOSUBMIT As String, _
                                  ByVal pv_strLATE As String, ByVal pv_strDIRECT As String, ByVal pv_strONLINE As String, _
                                  ByVal pv_strNOTE As String, ByVal pv_strBATCHNAME As String) As String
        Dim v_xmlDocument As New XmlDocument
        Dim v_xmlRoot As XmlElement = v_xmlDocument.CreateElement("TransactMessage")
        Dim v_arrName() As String = {"MSGTYPE", "LOCAL", "TLTXCD", "BRID", "TLID", "IPADDRESS", "WSNAME", "TXDATE", "TXNUM", "TXSTATUS", _
                                     "DELTD", "BUSDATE", "TXTIME", "OFFID", "CHKID", "OFFTIME", "CHKTIME", "OVRRQD", "TXDESC", "MSGACCT", _
                                     "MSGAMT", "FEEAMT", "VATAMT", "REFTXNUM", "CCYCD", "BACKDATE", "NOSUBMIT", "LATE", "DIRECT", "ONLINE", _
                                     "NOTE", "BATCHNAME"}
        Dim v_arrValue() As String = {pv_strMSGTYPE, pv_strLOCAL, pv_strTLTXCD, pv_strBRID, pv_strTLID, pv_strIPADDRESS, pv_strWSNAME, _
                                      pv_strTXDATE, pv_strTXNUM, pv_strTXSTATUS, pv_strDELTD, pv_strBUSDATE, pv_strTXTIME, pv_strOFFID, _
                                      pv_strCHKID, pv_strOFFTIME, pv_strCHKTIME, pv_strOVRRQD, pv_strTXDESC, pv_strMSGACCT, pv_strMSGAMT, _
                                      pv_strFEEAMT, pv_strVATAMT, pv_strREFTXNUM, pv_strCCYCD, pv_strBACKDATE, pv_strNOSUBMIT, pv_strLATE, _
                                      pv_strDIRECT, pv_strONLINE, pv_strNOTE, pv_strBATCHNAME}
        For i As Integer = 0 To v_arrName.Length - 1
            v_xmlRoot.SetAttribute(v_arrName(i), v_arrValue(i))
        Next
        v_xmlDocument.AppendChild(v_xmlRoot)
        Return v_xmlDocument.OuterXml
    End Function
#End Region

#Region "Reply Reading"
    ''' <summary>
    ''' Reads the error of a reply: ERRCODE (0 when the reply has none), ERRSOURCE, and the text in
    ''' the user's language (EN_ERRMSG for "EN", else ERRMSG).
    ''' </summary>
    Public Sub GetErrorFromMessage(ByVal pv_strMessage As String, ByRef pv_strErrorSource As String, ByRef pv_lngErrorCode As Long, _
                                   ByRef pv_strErrorMessage As String, ByVal pv_strLanguage As String)
        Dim v_xmlRoot As XmlElement = ReplyRoot(pv_strMessage)
        pv_strErrorSource = v_xmlRoot.GetAttribute("ERRSOURCE")
        pv_lngErrorCode = IIf(v_xmlRoot.GetAttribute("ERRCODE") = String.Empty, 0, CLng(Val(v_xmlRoot.GetAttribute("ERRCODE"))))
        pv_strErrorMessage = v_xmlRoot.GetAttribute(IIf(pv_strLanguage = "EN", "EN_ERRMSG", "ERRMSG"))
        If pv_strErrorMessage = String.Empty Then pv_strErrorMessage = v_xmlRoot.GetAttribute("ERRMSG")
    End Sub

    ''' <summary>
    ''' Reads what a reply warns of, whatever its error code: WARNMSG, a warning the user may go on
    ''' from, and WARNERRMSG, a note to show first. Each is empty when the reply has none.
    ''' </summary>
    Public Sub GetWarningFromMessage(ByVal pv_strMessage As String, ByRef pv_strWarning As String, ByRef pv_strErrorMessage As String)
        Dim v_xmlRoot As XmlElement = ReplyRoot(pv_strMessage)
        pv_strWarning = v_xmlRoot.GetAttribute("WARNMSG")
        pv_strErrorMessage = v_xmlRoot.GetAttribute("WARNERRMSG")
    End Sub

    ''' <summary>
    ''' Reads why the server held a transaction it accepted (error codes -100010 and -100011):
    ''' REASON, or EN_REASON for "EN".
    ''' </summary>
    Public Sub GetReasonFromMessage(ByVal pv_strMessage As String, ByRef pv_strReason As String, ByVal pv_strLanguage As String)
        pv_strReason = ReplyRoot(pv_strMessage).GetAttribute(IIf(pv_strLanguage = "EN", "EN_REASON", "REASON"))
    End Sub

    Friend Function ReplyRoot(ByVal pv_strMessage As String) As XmlElement
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strMessage)
        Return v_xmlDocument.DocumentElement
    End Function

    ''' <summary>The text of the row's entry for the column, or "" when the row has none.</summary>
    Friend Function RowValue(ByVal pv_xmlRow As XmlNode, ByVal pv_strColumn As String) As String
        Dim v_xmlEntry As XmlNode = pv_xmlRow.SelectSingleNode("*[@fldname='" & pv_strColumn & "']")
        Return If(v_xmlEntry Is Nothing, String.Empty, v_xmlEntry.InnerText)
    End Function
#End Region

#Region "Numbers and Dates"
    ''' <summary>The number the text holds; 0 for blank or non-numeric text.</summary>
    Public Function gf_Cdbl(ByVal pv_strValue As String) As Double
        Return If(IsNumeric(pv_strValue), CDbl(pv_strValue), 0)
    End Function

    ''' <summary>Whether the text is a number or blank (which gf_Cdbl reads as 0).</summary>
    Public Function gf_Numberic(ByVal pv_strValue As String) As Boolean
        Return Trim(pv_strValue) = String.Empty OrElse IsNumeric(pv_strValue)
    End Function

    ''' <summary>Rounds half away from zero to the given number of decimals.</summary>
    Public Function FRound(ByVal pv_dblValue As Double, ByVal pv_intDigits As Integer) As Double
        Return Math.Round(pv_dblValue, pv_intDigits, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>The value rounded as FRound does, as text.</summary>
    Public Function gf_RoundNumber(ByVal pv_dblValue As Double, ByVal pv_intDigits As Integer) As String
        Return CStr(FRound(pv_dblValue, pv_intDigits))
    End Function

    Public Function GetMax(ByVal pv_dblValue1 As Double, ByVal pv_dblValue2 As Double) As Double
        Return Math.Max(pv_dblValue1, pv_dblValue2)
    End Function

    Public Function GetMin(ByVal pv_dblValue1 As Double, ByVal pv_dblValue2 As Double) As Double
        Return Math.Min(pv_dblValue1, pv_dblValue2)
    End Function

    ''' <summary>The smaller of the positive values; 0 when neither is positive.</summary>
    Public Function GetMinPositive(ByVal pv_dblValue1 As Double, ByVal pv_dblValue2 As Double) As Double
        If pv_dblValue1 <= 0 Then Return Math.Max(pv_dblValue2, 0)
        If pv_dblValue2 <= 0 Then Return pv_dblValue1
        Return Math.Min(pv_dblValue1, pv_dblValue2)
    End Function

    ''' <summary>Reads a dd/MM/yyyy date (one-digit day and month accepted); throws on anything else.</summary>
    Public Function DDMMYYYY_SystemDate(ByVal pv_strDate As String) As Date
        Return Date.ParseExact(Trim(pv_strDate), "d/M/yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Whether the text is a dd/MM/yyyy date that DDMMYYYY_SystemDate reads.</summary>
    Public Function IsDateValue(ByVal pv_strDate As String) As Boolean
        Dim v_datValue As Date
        Return Date.TryParseExact(Trim(pv_strDate), "d/M/yyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, v_datValue)
    End Function

    ''' <summary>Sets the thread's culture (e.g. "en-US") and returns the name of the one before.</summary>
    Public Function SetCultureInfo(ByVal pv_strCultureName As String) As String
        Dim v_strPrevious As String = Thread.CurrentThread.CurrentCulture.Name
        Thread.CurrentThread.CurrentCulture = New CultureInfo(pv_strCultureName)
        Return v_strPrevious
    End Function
#End Region

#Region "Text"
    ''' <summary>How many times the character occurs in the text.</summary>
    Public Function CharCount(ByVal pv_strText As String, ByVal pv_chrChar As Char) As Integer
        Return pv_strText.Split(pv_chrChar).Length - 1
    End Function

    Private ReadOnly mv_arrDigitWords() As String = {"không", "một", "hai", "ba", "bốn", "năm", "sáu", "bảy", "tám", "chín"}
    Private ReadOnly mv_arrGroupWords() As String = {"", " nghìn", " triệu"}

    ''' <summary>An amount in Vietnamese words with its currency, e.g. "Một trăm linh năm đồng".</summary>
    Public Function NumberToText(ByVal pv_strAmount As String) As String
        Return Num2Text(pv_strAmount, True)
    End Function

    ''' <summary>
    ''' The whole part of the number in Vietnamese words, capitalised ("1,021" gives "Một nghìn
    ''' không trăm hai mươi mốt"), with " đồng" after it when pv_blnCurrency is True.
    ''' </summary>
    Public Function Num2Text(ByVal pv_strNumber As String, ByVal pv_blnCurrency As Boolean) As String
        Dim v_decNumber As Decimal = Decimal.Parse(pv_strNumber.Replace(",", ""), CultureInfo.InvariantCulture)
        Dim v_strText As String = NumberWords(Decimal.Truncate(Math.Abs(v_decNumber)))
        If v_decNumber <= -1 Then v_strText = "âm " & v_strText
        Return UCase(Left(v_strText, 1)) & Mid(v_strText, 2) & IIf(pv_blnCurrency, " đồng", String.Empty)
    End Function

    ''' <summary>Words for a whole number: groups of three digits with nghìn / triệu, and tỷ above.</summary>
    Private Function NumberWords(ByVal pv_decNumber As Decimal) As String
        Dim v_decBillions As Decimal = Decimal.Truncate(pv_decNumber / 1000000000D)
        Dim v_decRest As Decimal = pv_decNumber Mod 1000000000D
        Dim v_strText As String = String.Empty
        If v_decBillions > 0 Then v_strText = NumberWords(v_decBillions) & " tỷ"
        For v_intGroup As Integer = 2 To 0 Step -1
            Dim v_intTriple As Integer = CInt(Decimal.Truncate(v_decRest / CDec(10 ^ (3 * v_intGroup)))) Mod 1000
            If v_intTriple > 0 Then v_strText &= " " & TripleWords(v_intTriple, v_strText <> String.Empty) & mv_arrGroupWords(v_intGroup)
        Next
        Return IIf(v_strText = String.Empty, mv_arrDigitWords(0), Trim(v_strText))
    End Function

    ''' <summary>Words for 1..999; pv_blnInner reads the hundreds even when 0 ("không trăm linh năm").</summary>
    Private Function TripleWords(ByVal pv_intTriple As Integer, ByVal pv_blnInner As Boolean) As String
        Dim v_intHundreds As Integer = pv_intTriple \ 100, v_intTens As Integer = (pv_intTriple \ 10) Mod 10, v_intUnits As Integer = pv_intTriple Mod 10
        Dim v_strText As String = String.Empty
        If v_intHundreds > 0 OrElse pv_blnInner Then v_strText = mv_arrDigitWords(v_intHundreds) & " trăm"
        If v_intTens = 0 AndAlso v_intUnits > 0 AndAlso v_strText <> String.Empty Then v_strText &= " linh"
        If v_intTens = 1 Then v_strText &= " mười"
        If v_intTens > 1 Then v_strText &= " " & mv_arrDigitWords(v_intTens) & " mươi"
        If v_intUnits = 1 AndAlso v_intTens > 1 Then
            v_strText &= " mốt"
        ElseIf v_intUnits = 5 AndAlso v_intTens > 0 Then
            v_strText &= " lăm"
        ElseIf v_intUnits > 0 Then
            v_strText &= " " & mv_arrDigitWords(v_intUnits)
        End If
        Return Trim(v_strText)
    End Function
#End Region

#Region "Grids"
    ''' <summary>
    ''' Adds a grid row for each /ObjectMessage/ObjData row of the reply, putting each entry into
    ''' the column of its fldname (converted to the column's type; dates from dd/MM/yyyy). Entries
    ''' without such a column, and empty values, are left out. The six last arguments are not read:
    ''' the screens pass "", "", "", 0, 0, 0.
    ''' </summary>
    Public Sub FillDataGrid(ByVal pv_Grid As GridEx, ByVal pv_strXML As String, ByVal pv_strReserved1 As String, ByVal pv_strReserved2 As String, _
                            ByVal pv_strReserved3 As String, ByVal pv_intReserved1 As Integer, ByVal pv_intReserved2 As Integer, ByVal pv_intReserved3 As Integer)
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strXML)
        For Each v_xmlRow As XmlNode In v_xmlDocument.SelectNodes("/ObjectMessage/ObjData")
            Dim v_Row As Xceed.Grid.DataRow = pv_Grid.DataRows.AddNew()
            For Each v_xmlEntry As XmlElement In v_xmlRow.SelectNodes("*[@fldname]")
                Dim v_Column As Xceed.Grid.Column = pv_Grid.Columns(v_xmlEntry.GetAttribute("fldname"))
                If v_Column IsNot Nothing AndAlso v_xmlEntry.InnerText <> String.Empty Then
                    Dim v_objValue As Object = v_xmlEntry.InnerText
                    If v_Column.DataType Is GetType(Date) Then v_objValue = DDMMYYYY_SystemDate(v_xmlEntry.InnerText)
                    v_Row.Cells(v_Column.FieldName).Value = v_objValue
                End If
            Next
            v_Row.EndEdit()
        Next
    End Sub

    ''' <summary>
    ''' Reads a grid's search definition, the reply to SELECT * FROM V_SEARCHCD for one search code
    ''' ordered by POSITION, one row a column. Sets the search SQL (SEARCHCMDSQL, as pv_strCmdSQL
    ''' and as pv_strWhereClause), the object (OBJNAME), the order clause (ORDERBYCMDSQL), the key
    ''' column (FIELDCODE of the row with KEY = "Y"), the number of columns, and the arrays 1..n of
    ''' FIELDCODE, caption (FIELDNAME, or EN_FIELDNAME for "EN"), FIELDTYPE, FORMAT, DISPLAY
    ''' ("N" hides) and WIDTH. The other outputs are left as they are and the last nine inputs are
    ''' not read: no screen uses them.
    ''' </summary>
    Public Sub PrepareSearchParams(ByVal pv_strLanguage As String, ByVal pv_strObjMsg As String, _
            ByRef pv_strCmdSQL As String, ByRef pv_strFromClause As String, ByRef pv_strWhereClause As String, ByRef pv_strTableName As String, _
            ByRef pv_strLastChange As String, ByRef pv_arrFieldNames() As String, ByRef pv_arrCaptions() As String, ByRef pv_arrFieldTypes() As String, _
            ByRef pv_arrLabels() As String, ByRef pv_arrDataTypes() As String, ByRef pv_arrControlTypes() As String, ByRef pv_arrFormats() As String, _
            ByRef pv_arrVisibility() As String, ByRef pv_arrWidths() As Integer, ByRef pv_arrLookUpData() As String, ByRef pv_arrLookUpMember() As String, _
            ByRef pv_arrLookUpSource() As String, ByRef pv_arrLookUpDataFields() As String, ByRef pv_arrValueList() As String, _
            ByRef pv_strMainKeyFields As String, ByRef pv_strApplGroup As String, ByRef pv_intNumFields As Integer, ByRef pv_strDateOper As String, _
            ByRef pv_strStart As String, ByRef pv_strOrderBy As String, ByRef pv_strGroupBy As String, _
            ByVal pv_strReserved1 As String, ByVal pv_strReserved2 As String, ByVal pv_intReserved As Integer, ByVal pv_strReserved3 As String, _
            ByVal pv_strReserved4 As String, ByVal pv_strReserved5 As String, ByVal pv_strReserved6 As String, ByVal pv_strReserved7 As String, _
            ByVal pv_strReserved8 As String)
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strObjMsg)
        Dim v_xmlRows As XmlNodeList = v_xmlDocument.SelectNodes("/ObjectMessage/ObjData")
        pv_intNumFields = v_xmlRows.Count
        ReDim pv_arrFieldNames(pv_intNumFields), pv_arrCaptions(pv_intNumFields), pv_arrFieldTypes(pv_intNumFields), _
              pv_arrFormats(pv_intNumFields), pv_arrVisibility(pv_intNumFields), pv_arrWidths(pv_intNumFields)
        For i As Integer = 1 To pv_intNumFields
            Dim v_xmlRow As XmlNode = v_xmlRows(i - 1)
            pv_strCmdSQL = RowValue(v_xmlRow, "SEARCHCMDSQL")
            pv_strWhereClause = pv_strCmdSQL
            pv_strTableName = RowValue(v_xmlRow, "OBJNAME")
            pv_strOrderBy = RowValue(v_xmlRow, "ORDERBYCMDSQL")
            pv_arrFieldNames(i) = RowValue(v_xmlRow, "FIELDCODE")
            pv_arrCaptions(i) = RowValue(v_xmlRow, IIf(pv_strLanguage = "EN", "EN_FIELDNAME", "FIELDNAME"))
            pv_arrFieldTypes(i) = RowValue(v_xmlRow, "FIELDTYPE")
            pv_arrFormats(i) = RowValue(v_xmlRow, "FORMAT")
            pv_arrVisibility(i) = RowValue(v_xmlRow, "DISPLAY")
            pv_arrWidths(i) = CInt(Val(RowValue(v_xmlRow, "WIDTH")))
            If RowValue(v_xmlRow, "KEY") = "Y" Then pv_strMainKeyFields = pv_arrFieldNames(i)
        Next
    End Sub
#End Region

End Module
