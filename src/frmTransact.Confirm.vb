' Builds the fee tab for a transaction code, loads a confirmed transaction message back into the
' form's field and posting state, and returns the form to its empty start. ShowFEEDetails sends an
' inquiry for the active fees mapped to the code and shows the answer in a grid on TabFEEDetails.
' DisplayConfirm walks the data controls in pnTransDetail, takes print-info values from the
' message's printinfo section and writes them both into mv_ fields and into replacement entries of
' the fields section, then locks each field in mv_arrObjFields. It then rebuilds mv_arrObjAccounts
' from the postmap section, or from screen controls through AutoCreatePostmap for codes 9904 and
' 9905, before DisplayScreen runs. ResetScreen empties the panels and the shared arrays so the
' next transaction code starts from nothing.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports Microsoft.Win32
Imports System.ComponentModel
Imports Microsoft.VisualBasic
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Xml
Imports CommonLibrary
Imports Xceed.Grid

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form
#Region "Declaration"

    'Define constant to display panel and height for for

    'Define for tab FEE

#End Region

#Region "Display function"
    ''' <summary>
    ''' Rebuilds the fee tab from scratch on every call: the page is put back if an earlier call
    ''' removed it, its old grid is dropped, and a new grid is filled from an inquiry on the fee
    ''' tables for pv_tltxcd.
    ''' </summary>
    Private Function ShowFEEDetails(ByVal pv_tltxcd As String)
        ' The Contains check keeps the page from being added twice when the previous code also had
        ' fees and the page is still present.
        If Not tabTransact.TabPages.Contains(TabFEEDetails) Then tabTransact.TabPages.Add(TabFEEDetails)
        ' Clearing first means only the grid built in this call is ever on the page, even after
        ' several codes in a row.
        TabFEEDetails.Controls.Clear()
        Dim v_grdFee As New GridEx()
        With v_grdFee
            v_grdFee.Dock = DockStyle.Fill
            Dim v_rowHeader As New Xceed.Grid.ColumnManagerRow
            ' The header colour has an alpha of 64, so it is drawn partly transparent over the
            ' grid background.
            v_rowHeader.BackColor = Color.FromArgb(64, 216, 84, 2)
            v_rowHeader.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
            v_grdFee.FixedHeaderRows.Add(v_rowHeader)

            'Build data columns
            v_grdFee.Columns.Add(New Column("FEECD", GetType(System.String)))
            ' These column keys are looked up again by name in the Title and alignment blocks
            ' below, so renaming a column here means renaming it in both places.
            v_grdFee.Columns.Add(New Column("FEENAME", GetType(System.String)))
            v_grdFee.Columns.Add(New Column("GLACCTNO", GetType(System.String)))
            v_grdFee.Columns.Add(New Column("FORP", GetType(System.String)))
            v_grdFee.Columns.Add(New Column("FEEAMT", GetType(System.Double)))
            v_grdFee.Columns.Add(New Column("FEERATE", GetType(System.Double)))
            v_grdFee.Columns.Add(New Column("MINVAL", GetType(System.Double)))
            v_grdFee.Columns.Add(New Column("MAXVAL", GetType(System.Double)))
            v_grdFee.Columns.Add(New Column("VATRATE", GetType(System.Double)))

            'Build tab FEE 
            TabFEEDetails.Text = mv_ResourceManager.GetString("FEEDETAIL_EN")
            ' Titles come from resource keys ending in _EN; ResourceManager.GetString returns
            ' Nothing for a missing key, so the column is then shown without a title.
            v_grdFee.Columns("FEECD").Title = mv_ResourceManager.GetString("FEECD_EN")
            v_grdFee.Columns("FEENAME").Title = mv_ResourceManager.GetString("FEENAME_EN")
            v_grdFee.Columns("GLACCTNO").Title = mv_ResourceManager.GetString("GLACCTNO_EN")
            v_grdFee.Columns("FORP").Title = mv_ResourceManager.GetString("FORP_EN")
            v_grdFee.Columns("FEEAMT").Title = mv_ResourceManager.GetString("FEEAMT_EN")
            v_grdFee.Columns("FEERATE").Title = mv_ResourceManager.GetString("FEERATE_EN")
            v_grdFee.Columns("MINVAL").Title = mv_ResourceManager.GetString("MINVAL_EN")
            v_grdFee.Columns("MAXVAL").Title = mv_ResourceManager.GetString("MAXVAL_EN")
            v_grdFee.Columns("VATRATE").Title = mv_ResourceManager.GetString("VATRATE_EN")

            ' Codes are centred, the name is left-aligned, and FORP is right-aligned together with
            ' the numeric amount, rate and limit columns.
            v_grdFee.Columns("FEECD").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
            v_grdFee.Columns("FEENAME").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Left
            v_grdFee.Columns("GLACCTNO").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Center
            v_grdFee.Columns("FORP").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
            v_grdFee.Columns("FEEAMT").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
            v_grdFee.Columns("MINVAL").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
            v_grdFee.Columns("MAXVAL").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
            v_grdFee.Columns("FEERATE").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right
            v_grdFee.Columns("VATRATE").HorizontalAlignment = Xceed.Grid.HorizontalAlignment.Right

            v_grdFee.DataRows.Clear()

            Dim v_strFeeMsg As String
            ' Selects FEEMASTER rows whose FEECD is mapped to this transaction code in FEEMAP and
            ' whose STATUS is 'Y'; single quotes in the code are doubled, so O'1 becomes O''1 and
            ' stays inside the SQL literal.
            Dim v_strFeeSQL As String = "SELECT * FROM FEEMASTER WHERE FEECD IN (SELECT FEECD FROM FEEMAP WHERE TLTXCD='" & Replace(pv_tltxcd, "'", "''") & "') AND STATUS='Y'"
            Dim v_bizBDS As New BDSDeliveryManagement()
            ' The SQL is not run here; it travels as the query text of an INQUIRY message built
            ' with the current BranchId and TellerId.
            v_strFeeMsg = BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "CF.AFMAST", "INQUIRY", v_strFeeSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            ' The same string variable is passed to Message and then to FillDataGrid, so the grid
            ' is filled from whatever the variable holds after the service call.
            v_bizBDS.Message(v_strFeeMsg)
            FillDataGrid(v_grdFee, v_strFeeMsg, "", "", "", 0, 0, 0)
            ' The grid is attached before the row check, so when the page is removed below the
            ' empty grid goes with it and is thrown away on the next call.
            TabFEEDetails.Controls.Add(v_grdFee)
            ' With no active fee for the code, the page is taken out of tabTransact until a
            ' code with fees puts it back.
            If v_grdFee.DataRows.Count = 0 Then
                tabTransact.TabPages.Remove(TabFEEDetails)
            End If
        End With
    End Function


    ''' <summary>
    ''' Returns True once the message has been shown; if any step throws, the error is logged and
    ''' shown and the function returns the Boolean default False. The passed XmlDocument is edited
    ''' in place, so the caller sees the replaced field entries afterwards.
    ''' </summary>
    Private Function DisplayConfirm(ByVal v_xmlDocument As System.Xml.XmlDocument) As Boolean
        Try
            Dim i As Integer
            Dim v_xmlAttribute, v_xmlAttribute1, v_xmlAttribute2 As System.Xml.XmlAttribute
            Dim oCtl As Windows.Forms.Control
            ' The transaction code is locked while a confirmed message is displayed, and
            ' ResetScreen enables it again.
            mskTransCode.Enabled = False

            'Begin backdate feature
            mv_isBackDate = False
            ' Only controls placed directly on pnTransDetail are visited; controls nested inside
            ' other containers are not reached.
            For Each oCtl In pnTransDetail.Controls
                ' The business-date control is skipped, so its value is not copied into
                ' mv_arrObjFields and it is not locked like the other fields.
                If oCtl.Name = "mskDataBUSDATE" Then Continue For
                ' InStr is 1-based and returns 0 when there is no match, so any control whose name
                ' contains PREFIXED_MSKDATA anywhere is treated as a data field.
                If InStr(oCtl.Name, PREFIXED_MSKDATA) > 0 Then
                    Dim v_strData As String = String.Empty
                    Dim i_Index As Integer
                    Dim v_strFieldName, v_strFieldType, v_strColName, v_strPrintInfo, v_strPrintInfoName As String
                    ' The control's Tag holds its index into mv_arrObjFields; a Tag that is not
                    ' numeric makes CInt throw, and the outer Catch ends the whole display with
                    ' False.
                    i_Index = CInt(oCtl.Tag)
                    v_strFieldName = Trim(mv_arrObjFields(i_Index).FieldName)
                    v_strColName = Trim(mv_arrObjFields(i_Index).ColumnName)
                    v_strFieldType = Trim(mv_arrObjFields(i_Index).DataType)
                    ' After every # is removed, the first two characters name a printinfo entry
                    ' and the rest names the kind of value; for example 05#CUSTNAME becomes
                    ' 05CUSTNAME, giving entry 05 and kind CUSTNAME.
                    v_strPrintInfo = Replace(mv_arrObjFields(i_Index).PrintInfo, "#", String.Empty) 'replace all # mark

                    If Len(v_strPrintInfo) > 0 Then
                        ' Mid from position 3 drops the two-character entry name and keeps only
                        ' the kind used by the Select below.
                        v_strPrintInfoName = Mid(v_strPrintInfo, 3)
                        ' Each case follows one pattern: read the attribute named after the kind
                        ' in lower case from the printinfo entry, keep it in an mv_ field, and
                        ' swap the fields entry whose defname is the kind for a new entry built
                        ' from this control's field definition.
                        Select Case v_strPrintInfoName
                            Case "CUSTNAME"
                                Dim entryNode, AddreNode, CustnameNode As System.Xml.XmlNode
                                ' If no printinfo entry has this fldname, entryNode is Nothing and
                                ' reading its Attributes throws, which ends the display through
                                ' the outer Catch.
                                entryNode = v_xmlDocument.SelectSingleNode("TransactMessage/printinfo/entry[@fldname='" & Mid(v_strPrintInfo, 1, 2) & "']")

                                'Edit data into current display
                                CustnameNode = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='CUSTNAME']")
                                ' A missing custname attribute also throws here; the value found
                                ' is kept in mv_strCustName for use outside this method.
                                v_strData = entryNode.Attributes("custname").Value
                                mv_strCustName = v_strData

                                'Edit Xml message
                                Dim NewNode As System.Xml.XmlNode
                                ' A new element is built instead of editing CustnameNode, so the
                                ' entry carries this control's fldname, fldtype and defname rather
                                ' than whatever the old entry had.
                                NewNode = v_xmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "entry", "")
                                v_xmlAttribute = v_xmlDocument.CreateAttribute("fldname")
                                v_xmlAttribute.Value = v_strFieldName
                                NewNode.Attributes.Append(v_xmlAttribute)
                                v_xmlAttribute1 = v_xmlDocument.CreateAttribute("fldtype")
                                v_xmlAttribute1.Value = v_strFieldType
                                NewNode.Attributes.Append(v_xmlAttribute1)
                                v_xmlAttribute2 = v_xmlDocument.CreateAttribute("defname")
                                v_xmlAttribute2.Value = v_strColName
                                NewNode.Attributes.Append(v_xmlAttribute2)
                                ' Single quotes are doubled only in the XML text, so O'Neil is
                                ' written as O''Neil while v_strData, and therefore the FieldValue
                                ' set below, keeps O'Neil.
                                NewNode.InnerText = Replace(v_strData, "'", "''")
                                ' ReplaceChild needs CustnameNode to be a direct child of the
                                ' first fields element; when no entry has defname CUSTNAME it is
                                ' Nothing and the call throws.
                                v_xmlDocument.DocumentElement.Item("fields").ReplaceChild(NewNode, CustnameNode)

                            ' Same steps as CUSTNAME, reading the address attribute into
                            ' mv_strAddress and replacing the entry with defname ADDRESS.
                            Case "ADDRESS"
                                Dim entryNode, AddreNode, CustnameNode As System.Xml.XmlNode
                                entryNode = v_xmlDocument.SelectSingleNode("TransactMessage/printinfo/entry[@fldname='" & Mid(v_strPrintInfo, 1, 2) & "']")

                                'Edit data into current display
                                AddreNode = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='ADDRESS']")
                                v_strData = entryNode.Attributes("address").Value
                                mv_strAddress = v_strData

                                'Edit Xml message
                                Dim NewNode As System.Xml.XmlNode
                                NewNode = v_xmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "entry", "")
                                v_xmlAttribute = v_xmlDocument.CreateAttribute("fldname")
                                v_xmlAttribute.Value = v_strFieldName
                                NewNode.Attributes.Append(v_xmlAttribute)
                                v_xmlAttribute1 = v_xmlDocument.CreateAttribute("fldtype")
                                v_xmlAttribute1.Value = v_strFieldType
                                NewNode.Attributes.Append(v_xmlAttribute1)
                                v_xmlAttribute2 = v_xmlDocument.CreateAttribute("defname")
                                v_xmlAttribute2.Value = v_strColName
                                NewNode.Attributes.Append(v_xmlAttribute2)
                                NewNode.InnerText = Replace(v_strData, "'", "''")
                                v_xmlDocument.DocumentElement.Item("fields").ReplaceChild(NewNode, AddreNode)

                            ' Same steps, reading the license attribute into mv_strLicense and
                            ' replacing the entry with defname LICENSE.
                            Case "LICENSE"
                                Dim entryNode, LicenseNode As System.Xml.XmlNode
                                entryNode = v_xmlDocument.SelectSingleNode("TransactMessage/printinfo/entry[@fldname='" & Mid(v_strPrintInfo, 1, 2) & "']")

                                'Edit data into current display
                                LicenseNode = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='LICENSE']")
                                v_strData = entryNode.Attributes("license").Value
                                mv_strLicense = v_strData

                                'Edit Xml message
                                Dim NewNode As System.Xml.XmlNode
                                NewNode = v_xmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "entry", "")
                                v_xmlAttribute = v_xmlDocument.CreateAttribute("fldname")
                                v_xmlAttribute.Value = v_strFieldName
                                NewNode.Attributes.Append(v_xmlAttribute)
                                v_xmlAttribute1 = v_xmlDocument.CreateAttribute("fldtype")
                                v_xmlAttribute1.Value = v_strFieldType
                                NewNode.Attributes.Append(v_xmlAttribute1)
                                v_xmlAttribute2 = v_xmlDocument.CreateAttribute("defname")
                                v_xmlAttribute2.Value = v_strColName
                                NewNode.Attributes.Append(v_xmlAttribute2)
                                NewNode.InnerText = Replace(v_strData, "'", "''")
                                v_xmlDocument.DocumentElement.Item("fields").ReplaceChild(NewNode, LicenseNode)

                            ' Same steps, reading the iddate attribute into mv_strIDDate as text
                            ' and replacing the entry with defname IDDATE.
                            Case "IDDATE"
                                Dim entryNode, IDDateNode As System.Xml.XmlNode
                                entryNode = v_xmlDocument.SelectSingleNode("TransactMessage/printinfo/entry[@fldname='" & Mid(v_strPrintInfo, 1, 2) & "']")

                                'Edit data into current display
                                IDDateNode = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='IDDATE']")
                                v_strData = entryNode.Attributes("iddate").Value
                                mv_strIDDate = v_strData

                                'Edit Xml message
                                Dim NewNode As System.Xml.XmlNode
                                NewNode = v_xmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "entry", "")
                                v_xmlAttribute = v_xmlDocument.CreateAttribute("fldname")
                                v_xmlAttribute.Value = v_strFieldName
                                NewNode.Attributes.Append(v_xmlAttribute)
                                v_xmlAttribute1 = v_xmlDocument.CreateAttribute("fldtype")
                                v_xmlAttribute1.Value = v_strFieldType
                                NewNode.Attributes.Append(v_xmlAttribute1)
                                v_xmlAttribute2 = v_xmlDocument.CreateAttribute("defname")
                                v_xmlAttribute2.Value = v_strColName
                                NewNode.Attributes.Append(v_xmlAttribute2)
                                NewNode.InnerText = Replace(v_strData, "'", "''")
                                v_xmlDocument.DocumentElement.Item("fields").ReplaceChild(NewNode, IDDateNode)

                            ' Same steps, reading the idplace attribute into mv_strIDPlace and
                            ' replacing the entry with defname IDPLACE.
                            Case "IDPLACE"
                                Dim entryNode, IDPlaceNode As System.Xml.XmlNode
                                entryNode = v_xmlDocument.SelectSingleNode("TransactMessage/printinfo/entry[@fldname='" & Mid(v_strPrintInfo, 1, 2) & "']")

                                'Edit data into current display
                                IDPlaceNode = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='IDPLACE']")
                                v_strData = entryNode.Attributes("idplace").Value
                                mv_strIDPlace = v_strData

                                'Edit Xml message
                                Dim NewNode As System.Xml.XmlNode
                                NewNode = v_xmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "entry", "")
                                v_xmlAttribute = v_xmlDocument.CreateAttribute("fldname")
                                v_xmlAttribute.Value = v_strFieldName
                                NewNode.Attributes.Append(v_xmlAttribute)
                                v_xmlAttribute1 = v_xmlDocument.CreateAttribute("fldtype")
                                v_xmlAttribute1.Value = v_strFieldType
                                NewNode.Attributes.Append(v_xmlAttribute1)
                                v_xmlAttribute2 = v_xmlDocument.CreateAttribute("defname")
                                v_xmlAttribute2.Value = v_strColName
                                NewNode.Attributes.Append(v_xmlAttribute2)
                                NewNode.InnerText = Replace(v_strData, "'", "''")
                                v_xmlDocument.DocumentElement.Item("fields").ReplaceChild(NewNode, IDPlaceNode)

                            ' Same steps, reading the bankacct attribute into mv_strBankAcct and
                            ' replacing the entry with defname BANKACCT.
                            Case "BANKACCT"
                                Dim entryNode, BankacctNode As System.Xml.XmlNode
                                entryNode = v_xmlDocument.SelectSingleNode("TransactMessage/printinfo/entry[@fldname='" & Mid(v_strPrintInfo, 1, 2) & "']")

                                'Edit data into current display
                                BankacctNode = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='BANKACCT']")
                                v_strData = entryNode.Attributes("bankacct").Value
                                mv_strBankAcct = v_strData

                                'Edit Xml message
                                Dim NewNode As System.Xml.XmlNode
                                NewNode = v_xmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "entry", "")
                                v_xmlAttribute = v_xmlDocument.CreateAttribute("fldname")
                                v_xmlAttribute.Value = v_strFieldName
                                NewNode.Attributes.Append(v_xmlAttribute)
                                v_xmlAttribute1 = v_xmlDocument.CreateAttribute("fldtype")
                                v_xmlAttribute1.Value = v_strFieldType
                                NewNode.Attributes.Append(v_xmlAttribute1)
                                v_xmlAttribute2 = v_xmlDocument.CreateAttribute("defname")
                                v_xmlAttribute2.Value = v_strColName
                                NewNode.Attributes.Append(v_xmlAttribute2)
                                NewNode.InnerText = Replace(v_strData, "'", "''")
                                v_xmlDocument.DocumentElement.Item("fields").ReplaceChild(NewNode, BankacctNode)

                            ' Same steps, reading the bankname attribute into mv_strBankname and
                            ' replacing the entry with defname BANKNAME.
                            Case "BANKNAME"
                                Dim entryNode, BanknameNode As System.Xml.XmlNode
                                entryNode = v_xmlDocument.SelectSingleNode("TransactMessage/printinfo/entry[@fldname='" & Mid(v_strPrintInfo, 1, 2) & "']")

                                'Edit data into current display
                                BanknameNode = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='BANKNAME']")
                                v_strData = entryNode.Attributes("bankname").Value
                                mv_strBankname = v_strData

                                'Edit Xml message
                                Dim NewNode As System.Xml.XmlNode
                                NewNode = v_xmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "entry", "")
                                v_xmlAttribute = v_xmlDocument.CreateAttribute("fldname")
                                v_xmlAttribute.Value = v_strFieldName
                                NewNode.Attributes.Append(v_xmlAttribute)
                                v_xmlAttribute1 = v_xmlDocument.CreateAttribute("fldtype")
                                v_xmlAttribute1.Value = v_strFieldType
                                NewNode.Attributes.Append(v_xmlAttribute1)
                                v_xmlAttribute2 = v_xmlDocument.CreateAttribute("defname")
                                v_xmlAttribute2.Value = v_strColName
                                NewNode.Attributes.Append(v_xmlAttribute2)
                                NewNode.InnerText = Replace(v_strData, "'", "''")
                                v_xmlDocument.DocumentElement.Item("fields").ReplaceChild(NewNode, BanknameNode)

                            ' Same steps, reading the bankque attribute into mv_strBankQue and
                            ' replacing the entry with defname BANKQUE.
                            Case "BANKQUE"
                                Dim entryNode, BankqueNode As System.Xml.XmlNode
                                entryNode = v_xmlDocument.SelectSingleNode("TransactMessage/printinfo/entry[@fldname='" & Mid(v_strPrintInfo, 1, 2) & "']")

                                'Edit data into current display
                                BankqueNode = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='BANKQUE']")
                                v_strData = entryNode.Attributes("bankque").Value
                                mv_strBankQue = v_strData

                                'Edit Xml message
                                Dim NewNode As System.Xml.XmlNode
                                NewNode = v_xmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "entry", "")
                                v_xmlAttribute = v_xmlDocument.CreateAttribute("fldname")
                                v_xmlAttribute.Value = v_strFieldName
                                NewNode.Attributes.Append(v_xmlAttribute)
                                v_xmlAttribute1 = v_xmlDocument.CreateAttribute("fldtype")
                                v_xmlAttribute1.Value = v_strFieldType
                                NewNode.Attributes.Append(v_xmlAttribute1)
                                v_xmlAttribute2 = v_xmlDocument.CreateAttribute("defname")
                                v_xmlAttribute2.Value = v_strColName
                                NewNode.Attributes.Append(v_xmlAttribute2)
                                NewNode.InnerText = Replace(v_strData, "'", "''")
                                v_xmlDocument.DocumentElement.Item("fields").ReplaceChild(NewNode, BankqueNode)
                            ' Same steps, reading the holdamt attribute into mv_strHoldAmt as text
                            ' and replacing the entry with defname HOLDAMT.
                            Case "HOLDAMT"
                                Dim entryNode, HoldamtNode As System.Xml.XmlNode
                                entryNode = v_xmlDocument.SelectSingleNode("TransactMessage/printinfo/entry[@fldname='" & Mid(v_strPrintInfo, 1, 2) & "']")

                                'Edit data into current display
                                HoldamtNode = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='HOLDAMT']")
                                v_strData = entryNode.Attributes("holdamt").Value
                                mv_strHoldAmt = v_strData

                                'Edit Xml message
                                Dim NewNode As System.Xml.XmlNode
                                NewNode = v_xmlDocument.CreateNode(System.Xml.XmlNodeType.Element, "entry", "")
                                v_xmlAttribute = v_xmlDocument.CreateAttribute("fldname")
                                v_xmlAttribute.Value = v_strFieldName
                                NewNode.Attributes.Append(v_xmlAttribute)
                                v_xmlAttribute1 = v_xmlDocument.CreateAttribute("fldtype")
                                v_xmlAttribute1.Value = v_strFieldType
                                NewNode.Attributes.Append(v_xmlAttribute1)
                                v_xmlAttribute2 = v_xmlDocument.CreateAttribute("defname")
                                v_xmlAttribute2.Value = v_strColName
                                NewNode.Attributes.Append(v_xmlAttribute2)
                                NewNode.InnerText = Replace(v_strData, "'", "''")
                                v_xmlDocument.DocumentElement.Item("fields").ReplaceChild(NewNode, HoldamtNode)
                            ' Any other kind leaves v_strData empty, so the field falls back to
                            ' the control's own value below.
                            Case Else
                        End Select
                    End If

                    ' A non-empty print-info value wins; an empty one, including an attribute that
                    ' exists but is blank, falls through to the control's value.
                    If Len(v_strData) > 0 Then
                        mv_arrObjFields(i_Index).FieldValue = v_strData
                    Else
                        ' For a ComboBoxEx the bound SelectedValue is stored, not the displayed
                        ' text; every other control gives its Text.
                        If TypeOf oCtl Is ComboBoxEx Then
                            mv_arrObjFields(i_Index).FieldValue = CType(oCtl, ComboBoxEx).SelectedValue
                        Else
                            mv_arrObjFields(i_Index).FieldValue = oCtl.Text

                        End If

                    End If

                    ' Every data field handled in this loop is made visible and read-only, so the
                    ' confirmation shows the values without letting them be edited.
                    mv_arrObjFields(i_Index).Visible = True
                    mv_arrObjFields(i_Index).Enabled = False
                End If
            Next

            ' For transaction code 6671 four balance results in the message overwrite the matching
            ' fields; if any of the four entries is missing, InnerText on Nothing throws and the
            ' display fails.
            If mskTransCode.Text = "6671" Then
                Dim TotalBal, AvlBal, HoldAmount, InqResult As Object
                TotalBal = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='TOTALBALANCE']").InnerText
                AvlBal = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='AVLBALANCE']").InnerText
                HoldAmount = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='HOLDAMOUNT']").InnerText
                InqResult = v_xmlDocument.SelectSingleNode("TransactMessage/fields/entry[@defname='INQRESULT']").InnerText
                Dim iCount As Integer
                ' The loop stops at GetLength(0) - 2, so the last element is never checked; with
                ' 10 elements, indexes 0 to 8 are visited.
                For iCount = 0 To mv_arrObjFields.GetLength(0) - 2
                    Select Case mv_arrObjFields(iCount).ColumnName
                        Case "TOTALBALANCE"
                            mv_arrObjFields(iCount).FieldValue = CStr(TotalBal)
                        Case "AVLBALANCE"
                            mv_arrObjFields(iCount).FieldValue = CStr(AvlBal)
                        Case "HOLDAMOUNT"
                            mv_arrObjFields(iCount).FieldValue = CStr(HoldAmount)
                        Case "INQRESULT"
                            mv_arrObjFields(iCount).FieldValue = CStr(InqResult)
                    End Select
                Next
            End If

            Dim dblAmount As Double
            Dim v_strAcctNo, v_strDorC, v_strCCYCD, v_SUBTXNO As String
            Dim objAccounts As CAccountEntry
            Dim strErrorCode As String
            ' The old posting list is dropped first, so when the message has no postmap and the
            ' code is neither 9904 nor 9905 the form is left with no entries at all.
            mv_arrObjAccounts = Nothing

            'display postmap
            Dim listEntryForTran As System.Xml.XmlNodeList
            Dim TmpNode As System.Xml.XmlNode
            ' The path is absolute from the document root, so only postmap entries directly under
            ' TransactMessage are counted.
            listEntryForTran = v_xmlDocument.SelectNodes("/TransactMessage/postmap/entry")
            If listEntryForTran.Count > 0 Then
                ' ReDim n creates n + 1 slots, so with 2 entries indexes 0 and 1 are filled and
                ' index 2 stays Nothing.
                ReDim mv_arrObjAccounts(listEntryForTran.Count)
                For i = 0 To listEntryForTran.Count - 1
                    TmpNode = listEntryForTran.Item(i)
                    ' GetNamedItem returns Nothing for a missing attribute, so an entry without
                    ' subtxno, dorc, ccycd or acctno throws when Value is read.
                    v_SUBTXNO = CType(TmpNode.Attributes.GetNamedItem("subtxno"), XmlAttribute).Value
                    v_strDorC = CType(TmpNode.Attributes.GetNamedItem("dorc"), XmlAttribute).Value
                    v_strCCYCD = CType(TmpNode.Attributes.GetNamedItem("ccycd"), XmlAttribute).Value
                    v_strAcctNo = CType(TmpNode.Attributes.GetNamedItem("acctno"), XmlAttribute).Value
                    ' The amount is the element's content converted with CDbl under the current
                    ' culture, so an empty or non-numeric value throws.
                    dblAmount = CDbl(TmpNode.InnerXml)
                    TmpNode = Nothing
                    objAccounts = New CAccountEntry
                    With objAccounts
                        .SUBTXNO = v_SUBTXNO
                        .CCYCD = v_strCCYCD
                        .DORC = v_strDorC
                        .ACCTNO = v_strAcctNo
                        .AMOUNT = dblAmount
                    End With
                    mv_arrObjAccounts(i) = objAccounts

                Next
                ReDim Preserve mv_arrObjAccounts(listEntryForTran.Count)
            Else
                ' Only these two codes get generated posting entries when the message carries
                ' none.
                If Trim(mskTransCode.Text) = "9904" Or Trim(mskTransCode.Text) = "9905" Then 'Tang tien moi gioi/huy tang tien moi gioi
                    AutoCreatePostmap()
                End If
            End If

            ' Called after fields and accounts are refreshed, so anything it draws from
            ' mv_arrObjFields and mv_arrObjAccounts reflects this message.
            DisplayScreen()
            ' AndAlso checks for Nothing first, so Trim is never called on a missing VoucherID.
            If Not VoucherID Is Nothing AndAlso VoucherID.Trim.Length > 0 Then
                btnVoucher.Visible = True
            End If
            ' The adjust button is shown after every successful display, whatever the transaction
            ' code.
            btnAdjust.Visible = True
            Return True

        Catch ex As Exception
            ' Both the message and the stack trace go to the log, but the user sees only the
            ' message; nothing is returned here, so the result is False.
            LogError.Write(ex.Message & vbNewLine & ex.StackTrace, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Function

    ''' <summary>
    ''' Builds three posting entries from fixed controls on pnTransDetail: amount from mskData10,
    ''' sub-transaction number from mskData97, side from mskData98, accounts from mskData02,
    ''' mskData03 and mskData04, and currency from mskData05.
    ''' </summary>
    Private Function AutoCreatePostmap()
        Dim PostMapCount = 2
        ' PostMapCount 2 gives slots 0 to 2, exactly the three entries filled below.
        ReDim mv_arrObjAccounts(PostMapCount)
        Dim oCtl As Windows.Forms.Control
        Dim dblAmount As Double
        Dim v_strAcctNo, v_strDorC, v_strCCYCD, v_SUBTXNO As String
        Dim objAccounts As CAccountEntry
        Dim v_AcctnoDR, v_AcctnoCR, v_strEnteredDorC, v_Refnum, v_strCurr As String
        For Each oCtl In pnTransDetail.Controls
            Select Case oCtl.Name
                Case "mskData10"
                    ' CDbl throws on empty or non-numeric text; with no Try here, the error
                    ' reaches DisplayConfirm's Catch.
                    dblAmount = CDbl(oCtl.Text)
                Case "mskData97"
                    v_SUBTXNO = oCtl.Text
                Case "mskData98"
                    v_strEnteredDorC = oCtl.Text
                Case "mskData02"
                    ' Both placeholders are replaced with BranchId in the control itself, so the
                    ' screen shows the result; with BranchId 0101, ####0001 becomes 01010001.
                    oCtl.Text = Replace(oCtl.Text, "####", BranchId)
                    oCtl.Text = Replace(oCtl.Text, "AAAA", BranchId)
                    v_AcctnoCR = oCtl.Text
                Case "mskData03"
                    oCtl.Text = Replace(oCtl.Text, "####", BranchId)
                    oCtl.Text = Replace(oCtl.Text, "AAAA", BranchId)
                    v_AcctnoDR = oCtl.Text
                Case "mskData04"
                    oCtl.Text = Replace(oCtl.Text, "####", BranchId)
                    oCtl.Text = Replace(oCtl.Text, "AAAA", BranchId)
                    v_Refnum = oCtl.Text
                Case "mskData05"
                    v_strCurr = oCtl.Text
                Case Else
            End Select

        Next
        ' Entry 0 uses the entered side on the mskData02 account; for D and 100 it posts D 100
        ' there.
        objAccounts = New CAccountEntry
        With objAccounts
            .SUBTXNO = v_SUBTXNO
            .CCYCD = v_strCurr
            .DORC = v_strEnteredDorC
            .ACCTNO = v_AcctnoCR
            .AMOUNT = dblAmount
        End With
        mv_arrObjAccounts(0) = objAccounts

        objAccounts = New CAccountEntry
        With objAccounts
            .SUBTXNO = v_SUBTXNO
            .CCYCD = v_strCurr
            ' Entry 1 takes the opposite side on the mskData03 account: D gives C, and any other
            ' value, including C or empty, gives D.
            .DORC = IIf(v_strEnteredDorC = "D", "C", "D")
            .ACCTNO = v_AcctnoDR
            .AMOUNT = dblAmount
        End With
        mv_arrObjAccounts(1) = objAccounts

        objAccounts = New CAccountEntry
        With objAccounts
            ' With Option Strict Off the string is converted to a number before the addition, so
            ' 01 gives 2 without its leading zero, and non-numeric text throws.
            .SUBTXNO = v_SUBTXNO + 1
            .CCYCD = v_strCurr
            ' Entry 2 repeats the entered side on the mskData04 account: D stays D, and anything
            ' else becomes C.
            .DORC = IIf(v_strEnteredDorC = "D", "D", "C")
            .ACCTNO = v_Refnum
            .AMOUNT = dblAmount
        End With
        mv_arrObjAccounts(2) = objAccounts
        ReDim Preserve mv_arrObjAccounts(PostMapCount)
        ' RetrievePostmap is called only after all three slots are filled.
        RetrievePostmap()
    End Function

    ''' <summary>
    ''' Passing False for pv_ResetPostmap keeps mv_arrObjAccounts through the reset, while the field
    ''' array and the message data are always cleared.
    ''' </summary>
    Public Sub ResetScreen(Optional ByVal pv_ResetPostmap As Boolean = True)
        'Remove all controls out of panel
        pnTransDetail.Controls.Clear()
        'Remove all controls out of tab account
        tabAccountEntry.Controls.Clear()
        'Re-enable transaction code
        mskTransCode.Enabled = True
        'Invisible tab and panel
        tabTransact.Visible = False
        pnTransDetail.Visible = False
        'Erase old information of transaction fields
        If pv_ResetPostmap = True Then mv_arrObjAccounts = Nothing
        ' Field definitions are dropped whatever pv_ResetPostmap is, so they must be rebuilt
        ' before DisplayConfirm can read them again.
        mv_arrObjFields = Nothing
        'Reset the height of from
        lblHelper.Top = PANEL_TOP
        ' The buttons line up with lblHelper at PANEL_TOP, and the form ends 40 pixels below them;
        ' with btnOK.Top at 100 and a height of 25, the form becomes 165 high.
        btnOK.Top = lblHelper.Top
        btnCANCEL.Top = lblHelper.Top
        ' Clears the stored message so data from the previous transaction is not reused.
        MessageData = Nothing
        Me.Height = btnOK.Top + btnOK.Height + 40
        stbMain.Visible = False
        ' Focus goes to the transaction code, which was enabled again above, so the user can type
        ' the next code at once.
        Me.ActiveControl = mskTransCode
        ' DisplayButton runs after all state is cleared, so the buttons it sets match the empty
        ' screen.
        DisplayButton()
    End Sub
#End Region
End Class
