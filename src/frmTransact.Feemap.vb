' Computes the fees and VAT for a transaction and writes them into the transaction's XML message.
' It collects the fee codes entered in the detail panel and sends an inquiry through
' BDSDeliveryManagement for active fee definitions mapped to the transaction code. For each
' returned row whose reference code matches the value of its linked field, it evaluates the amount
' expression, derives the fee and VAT, and appends an entry under a new feemap element. The summed
' fee and VAT then overwrite the root's FEEAMT and VATAMT attributes, and mv_strListOfTXFeeCode is
' left holding the quoted list of entered codes.
Imports System.Data.oledb
Imports System.Data.SqlClient
Imports CommonLibrary
Imports System.Xml
Imports SendFiles.FileTransfer
Imports Microsoft.Win32
Imports DevExpress.XtraReports.UI

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Results go only into pv_xmlDocument. Its root must already carry TLTXCD, FEEAMT and VATAMT
    ''' attributes, because they are read and overwritten through the attribute indexer without
    ''' being created.
    ''' </summary>
    Private Function CreateFeemap(ByRef pv_xmlDocument As XmlDocument) As Object
        Dim dblFeeRate, dblFeeAmt, dblMaxVal, dblMinVal, dblVatRate As Double
        Dim strAmtExp, strFeeCd, strForP, strGLAcctNo, strRefCode, strRefField, strValue As String
        Dim i, j As Integer
        Dim strTLTXCD As String = pv_xmlDocument.DocumentElement.Attributes("TLTXCD").InnerXml
        Dim ctl As Control
        Dim dblFeeAmount, dblTotalFee, dblTotalVAT, dblTxAmt, dblVatAmt As Double
        Dim entryNode As XmlNode
        Dim feemapElement As XmlElement
        Dim intIndex As Integer
        Dim nodeList As XmlNodeList
        Dim evaluator As New Evaluator
        Dim strFeeCode, strFieldName, strObjMsg, strRefValue, strSQL, strExpression As String
        Dim ws As BDSDeliveryManagement
        Dim xmlDocument As New XmlDocument
        ws = New BDSDeliveryManagement
        ' Cleared so codes gathered by an earlier call do not end up in this call's IN list.
        mv_strListOfTXFeeCode = String.Empty

        Dim ctrl As Control
        ' Fee-code fields are those whose column name contains PREFIXED_FLDNAME_FEECODE. Each
        ' non-empty value is wrapped in quotes, with embedded quotes doubled, so it can go
        ' straight into the SQL IN list.
        For Each ctrl In pnTransDetail.Controls
            If InStr(ctrl.Name, PREFIXED_MSKDATA) > 0 Then
                intIndex = CInt(ctrl.Tag)
                strFieldName = mv_arrObjFields(intIndex).ColumnName
                If strFieldName.IndexOf(PREFIXED_FLDNAME_FEECODE) <> -1 Then
                    strFeeCode = ctrl.Text.Trim()
                    If strFeeCode.Length > 0 Then
                        strFeeCode = "'" & strFeeCode.Replace("'", "''") & "'"
                        If mv_strListOfTXFeeCode.IndexOf(strFeeCode) <= 0 Then
                            If mv_strListOfTXFeeCode.Length = 0 Then
                                mv_strListOfTXFeeCode = strFeeCode
                            Else
                                ' New codes are prepended, so entering A and then B yields
                                ' 'B','A'.
                                mv_strListOfTXFeeCode = strFeeCode & "," & mv_strListOfTXFeeCode
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Dim attrFeeRate, attrFeeAmt, attrFeeCd, attrGLAcctNo, attrTxAmt, attrVatAmt, attrVatRate As XmlAttribute
        ' When no fee code was entered, every active fee mapped to the transaction code is fetched
        ' rather than none.
        If mv_strListOfTXFeeCode.Length > 0 Then
            strSQL = "SELECT FEEMASTER.*, FEEMAP.AMTEXP, FEEMAP.REFFIELD FROM FEEMAP,FEEMASTER WHERE FEEMASTER.STATUS='Y' AND FEEMASTER.FEECD=FEEMAP.FEECD AND FEEMAP.TLTXCD='" & strTLTXCD.Replace("'", "''") & "' AND FEEMASTER.FEECD IN (" & mv_strListOfTXFeeCode & ") ORDER BY FEEMASTER.REFCODE"
        Else
            strSQL = "SELECT FEEMASTER.*, FEEMAP.AMTEXP, FEEMAP.REFFIELD FROM FEEMAP,FEEMASTER WHERE FEEMASTER.STATUS='Y' AND FEEMASTER.FEECD=FEEMAP.FEECD AND FEEMAP.TLTXCD='" & strTLTXCD.Replace("'", "''") & "' ORDER BY FEEMASTER.REFCODE"
        End If
        strObjMsg = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.TLTX", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
        ' The rows are read back from strObjMsg after this call, so the service reply is expected
        ' in that same string.
        ws.Message(strObjMsg)
        xmlDocument.LoadXml(strObjMsg)
        nodeList = xmlDocument.SelectNodes("/ObjectMessage/ObjData")
        feemapElement = pv_xmlDocument.CreateElement(CStr(1), "feemap", "")
        dblTotalFee = 0
        dblTotalVAT = 0
        ' Each ObjData node is one fee row, and its children are matched by their fldname
        ' attribute. A field missing from a row is not reset, so it keeps the previous row's
        ' value.
        For i = 0 To nodeList.Count - 1
            For j = 0 To nodeList.Item(i).ChildNodes.Count - 1
                Dim childNode As XmlNode = nodeList.Item(i).ChildNodes(j)
                strValue = childNode.InnerText
                strFieldName = CType(childNode.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                Select Case Trim(strFieldName)
                    Case "FEECD"
                        strFeeCd = strValue
                    Case "REFFIELD"
                        strRefField = strValue
                    Case "REFCODE"
                        strRefCode = strValue
                    Case "GLACCTNO"
                        strGLAcctNo = strValue
                    Case "FORP"
                        strForP = strValue
                    Case "AMTEXP"
                        strAmtExp = strValue
                    Case "FEEAMT"
                        dblFeeAmt = CDbl(strValue)
                    Case "FEERATE"
                        dblFeeRate = CDbl(strValue)
                    Case "VATRATE"
                        dblVatRate = CDbl(strValue)
                    Case "MINVAL"
                        dblMinVal = CDbl(strValue)
                    Case "MAXVAL"
                        dblMaxVal = CDbl(strValue)
                End Select
                childNode = Nothing
            Next

            strRefValue = String.Empty
            ' A row with a REFCODE applies only when the control named after its REFFIELD holds
            ' the same value. Text controls are normalized through Double, so "05" becomes "5",
            ' and an empty value counts as "0".
            If strRefCode.Trim().Length > 0 Then
                For Each ctl In pnTransDetail.Controls
                    If InStr(ctl.Name, PREFIXED_MSKDATA & strRefField) > 0 Then
                        If TypeOf ctl Is ComboBoxEx Then
                            strRefValue = CStr(CType(ctl, ComboBoxEx).SelectedValue)
                        Else
                            strRefValue = Convert.ToDouble(ctl.Text).ToString()
                        End If
                        If strRefValue Is Nothing Or Len(strRefValue) = 0 Then
                            strRefValue = "0"
                        End If
                        Exit For
                    End If
                Next
            End If

            ' When REFCODE is empty, strRefValue also stays empty and the row matches.
            If String.Compare(strRefValue, strRefCode) = 0 Then
                strExpression = BuildAMTEXP(pv_xmlDocument, strAmtExp)
                dblTxAmt = CDbl(evaluator.Eval(strExpression))
                ' "F" selects the flat FEEAMT. Otherwise the fee is a percentage of the evaluated
                ' amount, raised to MINVAL and then capped at MAXVAL, so MAXVAL wins if the two
                ' overlap. For example, a rate of 0.5 on 1,000,000 gives 5,000, which is lifted to
                ' 10,000 when MINVAL is 10,000. A zero or negative amount gives no fee.
                If strForP = "F" Then
                    dblFeeAmount = dblFeeAmt
                ElseIf dblTxAmt > 0 Then
                    dblFeeAmount = dblFeeRate * dblTxAmt / 100
                    If dblFeeAmount < dblMinVal Then
                        dblFeeAmount = dblMinVal
                    End If
                    If dblFeeAmount > dblMaxVal Then
                        dblFeeAmount = dblMaxVal
                    End If
                Else
                    dblFeeAmount = 0
                End If
                ' VAT is a percentage of the final fee: 10,000 at a VATRATE of 10 gives 1,000.
                dblVatAmt = dblFeeAmount * dblVatRate / 100

                entryNode = pv_xmlDocument.CreateNode(XmlNodeType.Element, "entry", "")

                attrFeeCd = pv_xmlDocument.CreateAttribute("feecd")
                attrFeeCd.Value = strFeeCd
                entryNode.Attributes.Append(attrFeeCd)

                attrGLAcctNo = pv_xmlDocument.CreateAttribute("glacctno")
                attrGLAcctNo.Value = strGLAcctNo
                entryNode.Attributes.Append(attrGLAcctNo)

                attrFeeAmt = pv_xmlDocument.CreateAttribute("feeamt")
                attrFeeAmt.Value = CStr(dblFeeAmount)
                entryNode.Attributes.Append(attrFeeAmt)

                attrVatAmt = pv_xmlDocument.CreateAttribute("vatamt")
                attrVatAmt.Value = CStr(dblVatAmt)
                entryNode.Attributes.Append(attrVatAmt)

                attrVatRate = pv_xmlDocument.CreateAttribute("vatrate")
                attrVatRate.Value = CStr(dblVatRate)
                entryNode.Attributes.Append(attrVatRate)

                attrTxAmt = pv_xmlDocument.CreateAttribute("txamt")
                attrTxAmt.Value = CStr(dblTxAmt)
                entryNode.Attributes.Append(attrTxAmt)

                attrFeeRate = pv_xmlDocument.CreateAttribute("feerate")
                attrFeeRate.Value = CStr(dblFeeRate)
                entryNode.Attributes.Append(attrFeeRate)

                ' The fee appears both as the feeamt attribute and as the entry's text.
                entryNode.InnerText = CStr(dblFeeAmount)
                feemapElement.AppendChild(entryNode)
                dblTotalFee += dblFeeAmount
                dblTotalVAT += dblVatAmt
            End If
        Next

        ' The totals cover only matched rows. If nothing matched, an empty feemap is still
        ' appended and both totals become 0.
        pv_xmlDocument.DocumentElement.AppendChild(feemapElement)
        pv_xmlDocument.DocumentElement.Attributes("FEEAMT").InnerXml = CStr(dblTotalFee)
        pv_xmlDocument.DocumentElement.Attributes("VATAMT").InnerXml = CStr(dblTotalVAT)
    End Function

End Class
