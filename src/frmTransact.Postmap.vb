' Moves a transaction's accounting entries and VAT voucher lines between in-memory arrays, Xceed
' grids on the form's tabs and an XML request document. RetrievePostmap and RetrieveVATVoucher
' clear their tab, build a grid from mv_arrObjAccounts or mv_arrObjVAT, position the tab strip and
' buttons, and resize the form. CreatePostmap and CreateVATVoucher later read the first control of
' those same tabs back as a grid and append postmap, mitran and vatvoucher sections under the
' document's root element. The Create methods therefore depend on the Retrieve methods having run
' first, because they cast tab control 0 to GridEx. LoadResource fills control captions from
' mv_ResourceManager, and getTransBGColor maps a numeric status code to a background colour.
Imports System.Xml
Imports Xceed.Grid.Editors
Imports Xceed.Grid
Imports Xceed.Editors
Imports Xceed.Utils.Format
Imports Xceed.Grid.Collections
Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Appends a postmap element with one entry per account-entry grid row, then a mitran element
    ''' with one entry per mv_arrObjIEFMIS item. The result is written into pv_xmlDocument itself
    ''' and the function returns nothing. Each section is added only when its source exists, so the
    ''' document can end up with neither section, one of them or both.
    ''' </summary>
    Private Function CreatePostmap(ByRef pv_xmlDocument As XmlDocument)
        Dim dblSUBTXNO, dblAMOUNT As Double
        Dim rowIndex As Integer
        Dim varXMLSubnode As XmlNode
        Dim xmlMainNode As XmlElement
        ' The tab holds a control only after RetrievePostmap has added its grid. RetrievePostmap
        ' clears the tab first, so that grid is the only control, and item 0 is cast to GridEx on
        ' that basis.
        If tabAccountEntry.Controls.Count > 0 Then
            Dim grdAccountEntry As GridEx = tabAccountEntry.Controls.Item(0)
            Dim varACCTNO, varCCYCD, varDORC As String
            xmlMainNode = pv_xmlDocument.CreateElement(XmlNodeType.Element, "postmap", "")
            ' Cells are read by field name, so the grid must carry the columns RetrievePostmap
            ' creates, including the hidden DORC and AMOUNT ones. A DBNull cell makes the CType
            ' conversions throw, while a Nothing cell becomes 0 for the Doubles and Nothing for
            ' the strings.
            For Each grdRw As Xceed.Grid.DataRow In grdAccountEntry.DataRows
                dblSUBTXNO = CType(grdRw.Cells("SUBTXNO").Value, Double)
                varCCYCD = CType(grdRw.Cells("CCYCD").Value, String)
                varDORC = CType(grdRw.Cells("DORC").Value, String)
                varACCTNO = CType(grdRw.Cells("ACCTNO").Value, String)
                ' AMOUNT holds the text that RetrievePostmap wrote with "#,##0", so this line
                ' relies on VB's string-to-Double conversion of grouped digits. That text was
                ' already rounded to whole units, so 1234.56 in the source array reaches the XML
                ' as 1235.
                dblAMOUNT = CType(grdRw.Cells("AMOUNT").Value, Double)
                'Append User Nodes
                varXMLSubnode = pv_xmlDocument.CreateNode(XmlNodeType.Element, "entry", "")
                Dim varSUBTXNO As XmlAttribute = pv_xmlDocument.CreateAttribute("subtxno")
                ' Assigning a Double to the String Value converts it with the current culture. For
                ' example, 3 becomes "3", and a fractional value uses the culture's decimal
                ' separator.
                varSUBTXNO.Value = dblSUBTXNO
                varXMLSubnode.Attributes.Append(varSUBTXNO)
                Dim varDORC1 As XmlAttribute = pv_xmlDocument.CreateAttribute("dorc")
                varDORC1.Value = varDORC
                varXMLSubnode.Attributes.Append(varDORC1)
                Dim varCCYCD1 As XmlAttribute = pv_xmlDocument.CreateAttribute("ccycd")
                varCCYCD1.Value = varCCYCD
                varXMLSubnode.Attributes.Append(varCCYCD1)
                Dim varACCTNO1 As XmlAttribute = pv_xmlDocument.CreateAttribute("acctno")
                varACCTNO1.Value = varACCTNO
                varXMLSubnode.Attributes.Append(varACCTNO1)
                ' The amount becomes the element's text rather than an attribute. For example,
                ' subtxno 1 with amount 1500000 gives an entry with four attributes and the text
                ' 1500000.
                varXMLSubnode.InnerText = dblAMOUNT
                xmlMainNode.AppendChild(varXMLSubnode)

            Next
            ' DocumentElement is Nothing when the document has no root, so callers must pass a
            ' document that already has a root element.
            pv_xmlDocument.DocumentElement.AppendChild(xmlMainNode)
        End If
        ' The members of each array item are read without a Nothing check, so every element of
        ' mv_arrObjIEFMIS must be set. An array of length zero still appends an empty mitran
        ' element.
        If mv_arrObjIEFMIS IsNot Nothing Then
            xmlMainNode = pv_xmlDocument.CreateElement(XmlNodeType.Element, "mitran", "")

            For rowIndex = 0 To mv_arrObjIEFMIS.Length - 1
                Dim objTranInfo As CommonLibrary.CIEFMISEntry
                objTranInfo = mv_arrObjIEFMIS(rowIndex)
                Dim dblSUBTXNO1 As Double
                Dim varDORC1, varACCTNO1, varCUSTID, varCUSTNAME, varTASKCD, varDEPTCD, varMICD, varDESCRIPTION1 As String

                dblSUBTXNO1 = objTranInfo.SUBTXNO
                varDORC1 = objTranInfo.DORC
                varACCTNO1 = objTranInfo.ACCTNO
                varCUSTID = objTranInfo.CUSTID
                varCUSTNAME = objTranInfo.CUSTNAME
                varTASKCD = objTranInfo.TASKCD
                varDEPTCD = objTranInfo.DEPTCD
                varMICD = objTranInfo.MICD
                varDESCRIPTION1 = objTranInfo.DESCRIPTION
                varXMLSubnode = pv_xmlDocument.CreateNode(XmlNodeType.Element, "entry", "")
                Dim varSUBTXNO1 As XmlAttribute = pv_xmlDocument.CreateAttribute("subtxno")
                varSUBTXNO1.Value = dblSUBTXNO1
                varXMLSubnode.Attributes.Append(varSUBTXNO1)
                Dim varDORC2 As XmlAttribute = pv_xmlDocument.CreateAttribute("dorc")
                varDORC2.Value = varDORC1
                varXMLSubnode.Attributes.Append(varDORC2)
                Dim varACCTNO2 As XmlAttribute = pv_xmlDocument.CreateAttribute("acctno")
                varACCTNO2.Value = varACCTNO1
                varXMLSubnode.Attributes.Append(varACCTNO2)
                Dim varCUSTID1 As XmlAttribute = pv_xmlDocument.CreateAttribute("custid")
                varCUSTID1.Value = varCUSTID
                varXMLSubnode.Attributes.Append(varCUSTID1)
                Dim varCUSTNAME1 As XmlAttribute = pv_xmlDocument.CreateAttribute("custname")
                varCUSTNAME1.Value = varCUSTNAME
                varXMLSubnode.Attributes.Append(varCUSTNAME1)
                Dim varTASKCD1 As XmlAttribute = pv_xmlDocument.CreateAttribute("taskcd")
                varTASKCD1.Value = varTASKCD
                varXMLSubnode.Attributes.Append(varTASKCD1)
                Dim varDEPTCD1 As XmlAttribute = pv_xmlDocument.CreateAttribute("deptcd")
                varDEPTCD1.Value = varDEPTCD
                varXMLSubnode.Attributes.Append(varDEPTCD1)
                Dim varMICD1 As XmlAttribute = pv_xmlDocument.CreateAttribute("micd")
                varMICD1.Value = varMICD
                varXMLSubnode.Attributes.Append(varMICD1)
                Dim varDESCRIPTION2 As XmlAttribute = pv_xmlDocument.CreateAttribute("description")
                varDESCRIPTION2.Value = varDESCRIPTION1
                varXMLSubnode.Attributes.Append(varDESCRIPTION2)
                ' The fixed text MITRAN takes the place that the amount has in postmap entries;
                ' all the data for these entries is carried in the attributes.
                varXMLSubnode.InnerText = "MITRAN"
                xmlMainNode.AppendChild(varXMLSubnode)
                ' This only clears the local reference; the item itself stays in mv_arrObjIEFMIS.
                objTranInfo = Nothing
            Next rowIndex
            pv_xmlDocument.DocumentElement.AppendChild(xmlMainNode)
        End If

    End Function

    ''' <summary>
    ''' Appends a vatvoucher element with one entry per row of the VAT grid built by
    ''' RetrieveVATVoucher, writing into pv_xmlDocument and returning nothing. The rows include any
    ''' edits the user made, because that grid leaves most of its columns editable.
    ''' </summary>
    Private Function CreateVATVoucher(ByRef pv_xmlDocument As XmlDocument)
        ' This has the same precondition as the account tab: RetrieveVATVoucher clears the tab and
        ' adds its grid as the only control, and nothing is appended when that has not happened.
        If tabVATVoucher.Controls.Count > 0 Then
            Dim grdVATVoucher As GridEx = tabVATVoucher.Controls.Item(0)
            Dim varXMLSubnode As XmlNode
            Dim xmlMainNode As XmlElement
            Dim varVOUCHERNO, varVOUCHERTYPE, varSERIENO, varCUSTID, varCUSTNAME, varADDRESS, varCONTENTS, varDESCRIPTION, varTAXCODE, varVOUCHERDATE As String
            Dim dblQTTY, dblPRICE, dblVATRATE As Double
            xmlMainNode = pv_xmlDocument.CreateElement(XmlNodeType.Element, "vatvoucher", "")
            For Each grdRw As Xceed.Grid.DataRow In grdVATVoucher.DataRows
                varVOUCHERNO = CType(grdRw.Cells("VOUCHERNO").Value, String)
                varVOUCHERTYPE = CType(grdRw.Cells("VOUCHERTYPE").Value, String)
                varSERIENO = CType(grdRw.Cells("SERIENO").Value, String)
                ' The VOUCHERDATE column is Date-typed, so this turns it back into day, month and
                ' four-digit-year text. "/" in a custom format is the current culture's date
                ' separator, so the output separator can differ from a slash.
                varVOUCHERDATE = Format(grdRw.Cells("VOUCHERDATE").Value, "dd/MM/yyyy")
                varCUSTID = CType(grdRw.Cells("CUSTID").Value, String)
                varTAXCODE = CType(grdRw.Cells("TAXCODE").Value, String)
                varCUSTNAME = CType(grdRw.Cells("CUSTNAME").Value, String)
                varADDRESS = CType(grdRw.Cells("ADDRESS").Value, String)
                varCONTENTS = CType(grdRw.Cells("CONTENTS").Value, String)
                varDESCRIPTION = CType(grdRw.Cells("DESCRIPTION").Value, String)
                ' QTTY, PRICE and VATRATE are Double columns. A Nothing cell converts to 0, while
                ' a DBNull cell makes CType throw.
                dblQTTY = CType(grdRw.Cells("QTTY").Value, Double)
                dblPRICE = CType(grdRw.Cells("PRICE").Value, Double)
                dblVATRATE = CType(grdRw.Cells("VATRATE").Value, Double)
                'Append User Nodes
                varXMLSubnode = pv_xmlDocument.CreateNode(XmlNodeType.Element, "entry", "")
                Dim varVOUCHERNO1 As XmlAttribute = pv_xmlDocument.CreateAttribute("voucherno")
                varVOUCHERNO1.Value = varVOUCHERNO
                varXMLSubnode.Attributes.Append(varVOUCHERNO1)
                Dim varVOUCHERTYPE1 As XmlAttribute = pv_xmlDocument.CreateAttribute("vouchertype")
                varVOUCHERTYPE1.Value = varVOUCHERTYPE
                varXMLSubnode.Attributes.Append(varVOUCHERTYPE1)
                Dim varSERIENO1 As XmlAttribute = pv_xmlDocument.CreateAttribute("serieno")
                varSERIENO1.Value = varSERIENO
                varXMLSubnode.Attributes.Append(varSERIENO1)
                Dim varVOUCHERDATE1 As XmlAttribute = pv_xmlDocument.CreateAttribute("voucherdate")
                varVOUCHERDATE1.Value = varVOUCHERDATE
                varXMLSubnode.Attributes.Append(varVOUCHERDATE1)
                Dim varCUSTID1 As XmlAttribute = pv_xmlDocument.CreateAttribute("custid")
                varCUSTID1.Value = varCUSTID
                varXMLSubnode.Attributes.Append(varCUSTID1)
                Dim varTAXCODE1 As XmlAttribute = pv_xmlDocument.CreateAttribute("taxcode")
                varTAXCODE1.Value = varTAXCODE
                varXMLSubnode.Attributes.Append(varTAXCODE1)
                Dim varCUSTNAME1 As XmlAttribute = pv_xmlDocument.CreateAttribute("custname")
                varCUSTNAME1.Value = varCUSTNAME
                varXMLSubnode.Attributes.Append(varCUSTNAME1)
                Dim varADDRESS1 As XmlAttribute = pv_xmlDocument.CreateAttribute("address")
                varADDRESS1.Value = varADDRESS
                varXMLSubnode.Attributes.Append(varADDRESS1)
                Dim varCONTENTS1 As XmlAttribute = pv_xmlDocument.CreateAttribute("contents")
                varCONTENTS1.Value = varCONTENTS
                varXMLSubnode.Attributes.Append(varCONTENTS1)
                Dim varDESCRIPTION1 As XmlAttribute = pv_xmlDocument.CreateAttribute("description")
                varDESCRIPTION1.Value = varDESCRIPTION
                varXMLSubnode.Attributes.Append(varDESCRIPTION1)
                Dim varQTTY As XmlAttribute = pv_xmlDocument.CreateAttribute("qtty")
                ' This uses the same culture-based Double-to-String conversion as CreatePostmap,
                ' so a price of 1500.5 is written without grouping, as "1500.5" in a culture that
                ' uses a dot.
                varQTTY.Value = dblQTTY
                varXMLSubnode.Attributes.Append(varQTTY)
                Dim varPRICE As XmlAttribute = pv_xmlDocument.CreateAttribute("price")
                varPRICE.Value = dblPRICE
                varXMLSubnode.Attributes.Append(varPRICE)
                Dim varTAXRATE As XmlAttribute = pv_xmlDocument.CreateAttribute("vatrate")
                varTAXRATE.Value = dblVATRATE
                varXMLSubnode.Attributes.Append(varTAXRATE)
                ' The VAT rate is written both as the vatrate attribute and as the element text.
                varXMLSubnode.InnerText = dblVATRATE
                xmlMainNode.AppendChild(varXMLSubnode)

            Next
            pv_xmlDocument.DocumentElement.AppendChild(xmlMainNode)
        End If
    End Function
    ''' <summary>
    ''' Rebuilds the account-entry tab from mv_arrObjAccounts, moves the tab strip, helper label and
    ''' buttons to match, then resizes the form. When the array is Nothing, the tab is left empty
    ''' and the layout is unchanged. When the array has zero length, the tabs are hidden and the
    ''' buttons move up under the detail panel.
    ''' </summary>
    Private Function RetrievePostmap()

        Dim rowIdx, cntTotalRows As Integer

        ' Clearing first keeps the new grid as tab control 0, which CreatePostmap relies on.
        tabAccountEntry.Controls.Clear()

        If mv_arrObjAccounts IsNot Nothing Then
            ' GetLength(0) counts every slot, including ones that are Nothing. Those are skipped
            ' below, so a positive count can still produce an empty grid.
            cntTotalRows = mv_arrObjAccounts.GetLength(0)

            If cntTotalRows > 0 Then

                Dim grdAccountEntry As New GridEx

                With grdAccountEntry

                    grdAccountEntry.Dock = DockStyle.Fill

                    Dim rowHDRRow As New ColumnManagerRow()

                    ' The first argument of FromArgb is alpha, so a value of 64 out of 255 makes
                    ' the header tint mostly see-through.
                    rowHDRRow.BackColor = System.Drawing.Color.FromArgb(64, 216, 84, 2)
                    rowHDRRow.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)

                    grdAccountEntry.FixedHeaderRows.Add(rowHDRRow)

                    ' AMOUNT, DRAMT and CRAMT are String columns because they store preformatted
                    ' text, not numbers.
                    grdAccountEntry.Columns.Add(New Column("SUBTXNO", GetType(Integer)))
                    grdAccountEntry.Columns.Add(New Column("CCYCD", GetType(String)))
                    grdAccountEntry.Columns.Add(New Column("DORC", GetType(String)))
                    grdAccountEntry.Columns.Add(New Column("ACCTNO", GetType(String)))
                    grdAccountEntry.Columns.Add(New Column("AMOUNT", GetType(String)))
                    grdAccountEntry.Columns.Add(New Column("DRAMT", GetType(String)))
                    grdAccountEntry.Columns.Add(New Column("CRAMT", GetType(String)))
                    'Update Captions to grid 
                    Dim strResource As String = mv_ResourceManager.GetString("")

                    tabAccountEntry.Text = mv_ResourceManager.GetString("ACCOUNTENTRY_EN")
                    grdAccountEntry.Columns("SUBTXNO").Title = mv_ResourceManager.GetString("SUBTXNO_EN")
                    grdAccountEntry.Columns("CCYCD").Title = mv_ResourceManager.GetString("CCYCD_EN")
                    grdAccountEntry.Columns("DORC").Title = mv_ResourceManager.GetString("DORC_EN")
                    grdAccountEntry.Columns("ACCTNO").Title = mv_ResourceManager.GetString("ACCOUNT_EN")
                    grdAccountEntry.Columns("AMOUNT").Title = mv_ResourceManager.GetString("AMOUNT_EN")
                    grdAccountEntry.Columns("DRAMT").Title = mv_ResourceManager.GetString("DRAMT_EN")
                    grdAccountEntry.Columns("CRAMT").Title = mv_ResourceManager.GetString("CRAMT_EN")
                    grdAccountEntry.Columns("SUBTXNO").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdAccountEntry.Columns("CCYCD").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdAccountEntry.Columns("DORC").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdAccountEntry.Columns("ACCTNO").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Left
                    grdAccountEntry.Columns("AMOUNT").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
                    grdAccountEntry.Columns("DRAMT").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
                    grdAccountEntry.Columns("CRAMT").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right

                    grdAccountEntry.DataRows.Clear()
                    Dim grdDataRow As Xceed.Grid.DataRow
                    ' Rows are added between BeginInit and EndInit, the grid's
                    ' batch-initialisation pair, so EndInit must still be reached after the loop.
                    grdAccountEntry.BeginInit()

                    For rowIdx = 0 To (cntTotalRows - 1)

                        ' Nothing slots are skipped, so grid row positions need not match array
                        ' indexes.
                        If mv_arrObjAccounts(rowIdx) IsNot Nothing Then

                            grdDataRow = grdAccountEntry.DataRows.AddNew
                            grdDataRow.Cells("SUBTXNO").Value = mv_arrObjAccounts(rowIdx).SUBTXNO
                            grdDataRow.Cells("CCYCD").Value = mv_arrObjAccounts(rowIdx).CCYCD
                            grdDataRow.Cells("DORC").Value = mv_arrObjAccounts(rowIdx).DORC
                            grdDataRow.Cells("ACCTNO").Value = mv_arrObjAccounts(rowIdx).ACCTNO
                            ' "#,##0" groups thousands and rounds away decimals, so 1234.56
                            ' becomes "1,235".
                            grdDataRow.Cells("AMOUNT").Value = Format(mv_arrObjAccounts(rowIdx).AMOUNT, "#,##0")

                            ' Trim lets a padded code such as "D " count as a debit; any other
                            ' value, including a lowercase "d", is treated as a credit. DORC must
                            ' not be Nothing, or Trim throws. For example, AMOUNT 1500000 with
                            ' DORC "D" gives DRAMT "1,500,000" and CRAMT "0".
                            If (mv_arrObjAccounts(rowIdx).DORC.Trim() = "D") Then
                                grdDataRow.Cells("DRAMT").Value = Format(mv_arrObjAccounts(rowIdx).AMOUNT, "#,##0")
                                grdDataRow.Cells("CRAMT").Value = "0"
                            Else
                                grdDataRow.Cells("DRAMT").Value = "0"
                                grdDataRow.Cells("CRAMT").Value = Format(mv_arrObjAccounts(rowIdx).AMOUNT, "#,##0")
                            End If
                            ' Commits the cell values of the row just created by AddNew.
                            grdDataRow.EndEdit()
                        End If
                    Next

                    grdAccountEntry.EndInit()
                    ' Widths are set after the docked grid is placed in the tab, so they are
                    ' fractions of whatever width the grid has at that moment.
                    tabAccountEntry.Controls.Add(grdAccountEntry)

                    ' "/" is floating-point division, and the result is converted to the column
                    ' width. With a grid width of 800, the visible columns get 80, 120, 200, 160
                    ' and 160, which is 90% of the grid. DORC and AMOUNT stay in the grid but
                    ' hidden, so CreatePostmap can still read them.
                    grdAccountEntry.Columns("SUBTXNO").Width = grdAccountEntry.Width / 10
                    grdAccountEntry.Columns("CCYCD").Width = (grdAccountEntry.Width * 15 / 100)
                    grdAccountEntry.Columns("DORC").Visible = False
                    grdAccountEntry.Columns("ACCTNO").Width = (grdAccountEntry.Width * 25 / 100)
                    grdAccountEntry.Columns("AMOUNT").Visible = False
                    grdAccountEntry.Columns("DRAMT").Width = (grdAccountEntry.Width * 20 / 100)
                    grdAccountEntry.Columns("CRAMT").Width = (grdAccountEntry.Width * 20 / 100)
                    tabTransact.Visible = True
                    ' The tab strip sits 10 pixels below the transaction detail panel at
                    ' TABS_HEIGHT. The helper label and the eight action buttons share one row 10
                    ' pixels below the tab strip.
                    tabTransact.Top = (pnTransDetail.Top + pnTransDetail.Height + 10)
                    tabTransact.Height = TABS_HEIGHT
                    lblHelper.Top = tabTransact.Top + tabTransact.Height + 10
                    btnOK.Top = lblHelper.Top
                    btnVoucher.Top = lblHelper.Top
                    btnCANCEL.Top = lblHelper.Top
                    btnAdjust.Top = lblHelper.Top
                    btnEntries.Top = lblHelper.Top
                    btnReject.Top = lblHelper.Top
                    btnApprove.Top = lblHelper.Top
                    btnRefuse.Top = lblHelper.Top
                End With
            Else
                'Make Enquiry Tabs Invisible

                tabTransact.Visible = False
                tabAccountEntry.Visible = False
                ' With no rows, the button row moves to 10 pixels under the detail panel, into the
                ' space the tabs would otherwise occupy.
                lblHelper.Top = pnTransDetail.Top + pnTransDetail.Height + 10
                btnOK.Top = lblHelper.Top
                btnVoucher.Top = lblHelper.Top
                btnCANCEL.Top = lblHelper.Top
                btnAdjust.Top = lblHelper.Top
                btnEntries.Top = lblHelper.Top
                btnReject.Top = lblHelper.Top
                btnApprove.Top = lblHelper.Top
                btnRefuse.Top = lblHelper.Top

            End If

        End If
        ' This runs on every path, even when mv_arrObjAccounts is Nothing and nothing moved. The
        ' form therefore ends CONTROL_HEIGHT plus 10 pixels below the bottom of btnOK.
        Me.Height = btnOK.Top + btnOK.Height + CONTROL_HEIGHT + 10
    End Function
    ''' <summary>
    ''' Rebuilds the VAT voucher tab from mv_arrObjVAT as an editable grid and lays out the form the
    ''' same way RetrievePostmap does. Its column field names are the ones CreateVATVoucher reads
    ''' back, so the two methods must change together.
    ''' </summary>
    Private Function RetrieveVATVoucher()
        Dim cntRows As Integer
        Dim cntTotalRows As Integer
        tabVATVoucher.Controls.Clear()
        Dim grdData As GridEx
        If mv_arrObjVAT IsNot Nothing Then
            ' As with the accounts, this count includes Nothing slots, which are skipped when rows
            ' are added.
            cntTotalRows = mv_arrObjVAT.GetLength(0)
            If cntTotalRows > 0 Then
                tabVATVoucher.Text = VATVOUCHER_EN

                Dim grdDataRow As Xceed.Grid.DataRow
                grdData = New GridEx
                With grdData
                    'Fill Data Grid
                    grdData.Dock = DockStyle.Fill

                    'Set Grid Properties (to Enquriy)

                    Dim rowHdrScr1 As New ColumnManagerRow()
                    Dim I As Integer
                    rowHdrScr1.BackColor = System.Drawing.Color.FromArgb(64, 216, 84, 2)

                    rowHdrScr1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)

                    grdData.FixedHeaderRows.Add(rowHdrScr1)

                    grdData.Columns.Add(New Column("VOUCHERNO", GetType(String)))
                    ' Every column except VOUCHERTYPE is left editable, so values typed into these
                    ' columns are what CreateVATVoucher sends.
                    grdData.Columns("VOUCHERNO").ReadOnly = False

                    grdData.Columns.Add(New Column("VOUCHERTYPE", GetType(String)))
                    grdData.Columns("VOUCHERTYPE").ReadOnly = True

                    grdData.Columns.Add(New Column("SERIENO", GetType(String)))
                    grdData.Columns("SERIENO").ReadOnly = False

                    ' VOUCHERDATE is typed as Date and displayed as dd/MM/yyyy; CreateVATVoucher
                    ' formats it back to text with the same pattern.
                    grdData.Columns.Add(New Column("VOUCHERDATE", GetType(Date)))
                    grdData.Columns("VOUCHERDATE").FormatSpecifier = "dd/MM/yyyy"
                    grdData.Columns("VOUCHERDATE").ReadOnly = False

                    grdData.Columns.Add(New Column("CUSTID", GetType(String)))
                    grdData.Columns("CUSTID").ReadOnly = False

                    grdData.Columns.Add(New Column("TAXCODE", GetType(String)))
                    grdData.Columns("TAXCODE").ReadOnly = False

                    grdData.Columns.Add(New Column("CUSTNAME", GetType(String)))
                    grdData.Columns("CUSTNAME").ReadOnly = False

                    grdData.Columns.Add(New Column("ADDRESS", GetType(String)))
                    grdData.Columns("ADDRESS").ReadOnly = False

                    grdData.Columns.Add(New Column("CONTENTS", GetType(String)))
                    grdData.Columns("CONTENTS").ReadOnly = False

                    grdData.Columns.Add(New Column("QTTY", GetType(Double)))
                    grdData.Columns("QTTY").ReadOnly = False

                    grdData.Columns.Add(New Column("PRICE", GetType(Double)))
                    grdData.Columns("PRICE").ReadOnly = False

                    grdData.Columns.Add(New Column("VATRATE", GetType(Double)))
                    grdData.Columns("VATRATE").ReadOnly = False

                    grdData.Columns.Add(New Column("DESCRIPTION", GetType(String)))
                    grdData.Columns("DESCRIPTION").ReadOnly = False

                    ' Captions come from resource keys built as "frmPostmap." plus the field name,
                    ' such as "frmPostmap.VOUCHERNO". ResourceManager returns Nothing for a
                    ' missing key, so any new column needs a matching key.
                    For I = 0 To .Columns.Count - 1
                        .Columns(I).Title = mv_ResourceManager.GetString("frmPostmap." & .Columns(I).FieldName)
                    Next

                    grdData.Columns("VOUCHERNO").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdData.Columns("VOUCHERNO").Width = 70

                    grdData.Columns("VOUCHERTYPE").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdData.Columns("VOUCHERTYPE").Width = 60

                    grdData.Columns("SERIENO").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdData.Columns("SERIENO").Width = 100

                    grdData.Columns("VOUCHERDATE").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdData.Columns("VOUCHERDATE").Width = 100

                    grdData.Columns("CUSTID").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Left
                    grdData.Columns("CUSTID").Width = 70
                    grdData.Columns("CUSTID").FormatSpecifier = "####.######"


                    grdData.Columns("TAXCODE").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdData.Columns("TAXCODE").Width = 100

                    grdData.Columns("CUSTNAME").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdData.Columns("CUSTNAME").Width = 100

                    grdData.Columns("ADDRESS").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdData.Columns("ADDRESS").Width = 100

                    grdData.Columns("CONTENTS").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
                    grdData.Columns("CONTENTS").Width = 100

                    grdData.Columns("QTTY").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
                    grdData.Columns("QTTY").Width = 100
                    grdData.Columns("QTTY").FormatSpecifier = "#,##0"

                    grdData.Columns("PRICE").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
                    grdData.Columns("PRICE").Width = 100
                    grdData.Columns("PRICE").FormatSpecifier = "#,##0.00"

                    grdData.Columns("VATRATE").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
                    grdData.Columns("VATRATE").Width = 100
                    grdData.Columns("VATRATE").FormatSpecifier = "#,##0.00"

                    grdData.Columns("DESCRIPTION").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Left
                    grdData.Columns("DESCRIPTION").Width = LBLCAPTION_WIDTH

                    ' Unlike the account grid, this grid is added to the tab before its rows are
                    ' filled, and its column widths are fixed pixel values rather than fractions
                    ' of the grid width.
                    tabVATVoucher.Controls.Add(grdData)
                    If mv_arrObjVAT IsNot Nothing Then
                        'Fill Data To Data Grid
                        cntTotalRows = mv_arrObjVAT.GetLength(0)

                        If cntTotalRows > 0 Then
                            grdData.BeginInit()

                            For cntRows = 0 To cntTotalRows - 1
                                If mv_arrObjVAT(cntRows) IsNot Nothing Then
                                    grdDataRow = grdData.DataRows.AddNew
                                    grdDataRow.Cells("VOUCHERNO").Value = mv_arrObjVAT(cntRows).VOUCHERNO
                                    grdDataRow.Cells("VOUCHERTYPE").Value = mv_arrObjVAT(cntRows).VOUCHERTYPE
                                    grdDataRow.Cells("SERIENO").Value = mv_arrObjVAT(cntRows).SERIENO
                                    ' The cell receives whatever
                                    ' CommonLibrary.modCommond.DDMMYYYY_SystemDate returns for the
                                    ' stored VOUCHERDATE, and that value must be accepted by the
                                    ' Date-typed column.
                                    grdDataRow.Cells("VOUCHERDATE").Value = CommonLibrary.modCommond.DDMMYYYY_SystemDate(mv_arrObjVAT(cntRows).VOUCHERDATE)
                                    grdDataRow.Cells("CUSTID").Value = mv_arrObjVAT(cntRows).CUSTID
                                    grdDataRow.Cells("TAXCODE").Value = mv_arrObjVAT(cntRows).TAXCODE
                                    grdDataRow.Cells("CUSTNAME").Value = mv_arrObjVAT(cntRows).CUSTNAME
                                    grdDataRow.Cells("ADDRESS").Value = mv_arrObjVAT(cntRows).ADDRESS
                                    grdDataRow.Cells("CONTENTS").Value = mv_arrObjVAT(cntRows).CONTENTS
                                    grdDataRow.Cells("QTTY").Value = mv_arrObjVAT(cntRows).QTTY
                                    grdDataRow.Cells("PRICE").Value = mv_arrObjVAT(cntRows).PRICE
                                    grdDataRow.Cells("VATRATE").Value = mv_arrObjVAT(cntRows).VATRATE
                                    grdDataRow.Cells("DESCRIPTION").Value = mv_arrObjVAT(cntRows).DESCRIPTION
                                    grdDataRow.EndEdit()
                                End If
                            Next

                            grdData.EndInit()
                        End If
                    End If

                    ' Uses the same layout as the account tab: the tabs go under the detail panel,
                    ' and the buttons go 10 pixels below the tabs.
                    tabTransact.Visible = True
                    tabTransact.Top = (pnTransDetail.Top + pnTransDetail.Height + 10)
                    tabTransact.Height = TABS_HEIGHT
                    lblHelper.Top = tabTransact.Top + tabTransact.Height + 10
                    btnOK.Top = lblHelper.Top
                    btnVoucher.Top = lblHelper.Top
                    btnCANCEL.Top = lblHelper.Top
                    btnAdjust.Top = lblHelper.Top
                    btnEntries.Top = lblHelper.Top
                    btnReject.Top = lblHelper.Top
                    btnApprove.Top = lblHelper.Top
                    btnRefuse.Top = lblHelper.Top
                End With
            Else

                ' With zero rows, only this tab is hidden; the tab strip and the button positions
                ' are left as they were.
                tabVATVoucher.Visible = False

            End If
        End If
        ' As in RetrievePostmap, the height is recomputed on every path from btnOK's current
        ' position.
        Me.Height = btnOK.Top + btnOK.Height + CONTROL_HEIGHT + 10
    End Function
    Private Sub DoResizeForm()
    End Sub
    ''' <summary>
    ''' Sets the captions of labels, group boxes and buttons from resource keys built as
    ''' "frmTransact." plus the control name. It descends only into group boxes and panels, so
    ''' children of other containers keep their text. It then sets dtpValidateField's format and the
    ''' form and tab captions.
    ''' </summary>
    Private Sub LoadResource(ByRef pv_ctrl As Control)
        Dim ctr As Control
        ' Each recursive call also runs the steps after this loop. Those steps therefore repeat
        ' once per nested group box or panel, with the same result each time.
        For Each ctr In pv_ctrl.Controls
            If TypeOf (ctr) Is Label Then
                CType(ctr, Label).Text = mv_ResourceManager.GetString("frmTransact." & ctr.Name)
            ElseIf TypeOf (ctr) Is GroupBox Then
                CType(ctr, GroupBox).Text = mv_ResourceManager.GetString("frmTransact." & ctr.Name)
                LoadResource(ctr)
            ElseIf TypeOf (ctr) Is Button Then
                CType(ctr, Button).Text = mv_ResourceManager.GetString("frmTransact." & ctr.Name)
            ElseIf TypeOf (ctr) Is Panel Then
                LoadResource(ctr)
            End If
        Next
        ' The custom format shows day, month and four-digit year, matching the dd/MM/yyyy text
        ' used for voucher dates.
        dtpValidateField.Format = DateTimePickerFormat.Custom
        dtpValidateField.CustomFormat = "dd/MM/yyyy"

        'Doc tu ngon ngu de load chuoi

        Me.Text = mv_ResourceManager.GetString("frmTransact")
        ' These tab captions can be replaced later, because RetrievePostmap sets tabAccountEntry's
        ' text from ACCOUNTENTRY_EN and RetrieveVATVoucher sets tabVATVoucher's text from
        ' VATVOUCHER_EN. The final caption therefore depends on which method ran last.
        Me.tabAccountEntry.Text = mv_ResourceManager.GetString("tabAccountEntry")
        Me.tabVATVoucher.Text = mv_ResourceManager.GetString("tabVATVoucher")
    End Sub
    ''' <summary>
    ''' Maps a status code from 0 to 8 to a background colour. Any other code returns New Color(),
    ''' which equals Color.Empty.
    ''' </summary>
    Private Function getTransBGColor(ByVal pv_intColor As Integer) As Color
        Dim retVal As Color
        ' This default Color is what comes out of the Select when no Case matches.
        retVal = New Color()
        Select Case pv_intColor
            Case 0
                'Mau xam
                retVal = SystemColors.Control
            Case 1
                ''Nhap (PENDING, edit, delete in modFile)
                'Mau xanh da troi 
                retVal = Color.Honeydew
            Case 2
                ''Modify, Delete (PENDING, modify in modFile)
                'Mau xanh toi
                retVal = Color.LightGreen
            Case 3
                ''Approve (APPROVED)
                retVal = Color.DarkKhaki
            Case 4
                ''Kiem toan (MODIFIED)
                retVal = Color.Aquamarine
            Case 5
                ''Sua sai tren kiem toan(ADJAUSTED)
                retVal = Color.SkyBlue
            Case 6
                'Sua sai tren giao dich(ADJAUSTED_2)
                retVal = Color.Violet
            Case 7
                'Tu choi phe duyet(REJECT)
                retVal = Color.LightPink
            Case 8
                'Tu choi kiem toan(REFUSE)
                retVal = Color.LightSalmon
        End Select
        ' Assigning to the function name sets the value the function returns.
        getTransBGColor = retVal
    End Function
End Class
