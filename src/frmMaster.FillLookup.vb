Imports System.Xml
Imports System.Resources
Imports CommonLibrary
Imports CommonLibrary.CommonLocalizeLib
Imports CommonLibrary.LogError


Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Marker searched for in each DefParam entry; an entry containing it is resolved by
    ''' GetControlValueByName with mode "T" rather than by placeholder substitution.
    ''' </summary>
    Private Const PREFIXED_REFMASTER As String = "$REF_"
    ''' <summary>
    ''' Tab control holding the master form's pages; FillLookupData reaches a field's control as
    ''' TabPages(TabIndex).Controls(GroupIndex).Controls(ControlIndex).
    ''' </summary>
    Friend WithEvents tabMaster As System.Windows.Forms.TabControl
#Region " Local Variables"
#End Region
#Region " Properties"
    ''' <summary>
    ''' Checks a search-code field's value against the search definition stored for it and shows the
    ''' matching reference text in the field's label. The result is True when the value was found or
    ''' the check was skipped. It is False when the data query returns no rows, when the control has
    ''' no parent panel, or on an error.
    ''' </summary>
    Private Function FillControlValueBySearchCode(ByVal v_ctrl As Control, ByVal v_strFieldValue As String, ByVal strFLDNAME As String) As Boolean
        Dim strFuncName As String = "AppCore.frmMaster." & ObjectName & ".FillControlValueBySearchCode"
        Dim intRow As Integer
        Dim v_ID As Long = 0
        Dim ctrl As Control
        Dim nodList As XmlNodeList
        Dim nod As XmlNode
        Dim tblTBL As DataTable
        Dim BdsDeliMng As BDSDeliveryManagement
        Dim dsTmp As DataSet
        Dim strMess, strKeyValue, strVAL, strSearchCode, strXMLKey, strXMLVal, strSearchCmd, strLeftLookupName, strFieldName, strObjName As String
        Dim blnflag As Boolean
        Dim oXmlDomKey As XmlDocument
        Dim objCtrl As System.Windows.Forms.Control
        Dim pnl As Panel
        Dim i, j As Integer
        Dim strSQL As String
        oXmlDomKey = New XmlDocument
        BdsDeliMng = New BDSDeliveryManagement
        Try
            ' Tag holds the field's index in mv_arrObjFields, and every descriptor lookup below
            ' uses it.
            intRow = v_ctrl.Tag
            ' A parent that is not a Panel throws here and is handled by the Catch; a missing
            ' parent leaves via Exit Try, which skips the True assignment, so the function returns
            ' its default False.
            pnl = CType(v_ctrl.Parent, Panel)
            If pnl Is Nothing Then Exit Try
            ' The field's input control is fetched from the same panel by ControlIndex, so the
            ' blank test reads that control rather than v_ctrl.
            ctrl = pnl.Controls.Item(mv_arrObjFields(intRow).ControlIndex)
            ' The field is skipped only when it is optional and its input is blank; a mandatory
            ' field, or any field holding text, goes through the two-step lookup below.
            If Not (mv_arrObjFields(intRow).Mandatory = False And ctrl.Text.Trim.Length = 0) Then
                strSearchCode = mv_arrObjFields(intRow).SearchCode
                ' Dots are removed so that formatted and unformatted keys compare equal, e.g.
                ' "001.234.5" becomes "0012345"; the second query strips dots from the key column
                ' in the same way.
                strKeyValue = (Replace(v_strFieldValue, ".", ""))
                ' The first query reads the search definition for this field's search code: its
                ' key field, the SQL of the search command and the field code flagged as the
                ' reference value. That reference value is the text shown beside the input.
                strSQL = "SELECT SEARCH.OBJNAME, SEARCHFLD.FIELDCODE KEYNAME, SEARCH.SEARCHCMDSQL, SEFLD.FIELDCODE FROM SEARCHFLD,SEARCH, SEARCHFLD SEFLD " & vbCrLf & _
                " WHERE SEARCH.SEARCHCODE = SEARCHFLD.SEARCHCODE " & vbCrLf & _
                " AND SEARCHFLD.KEY ='Y' AND SEARCHFLD.SEARCHCODE ='" & strSearchCode & "' " & vbCrLf & _
                " AND SEFLD.SEARCHCODE = SEARCH.SEARCHCODE AND SEFLD.REFVALUE = 'Y' "
                strMess = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
                ' The reply is parsed out of strMess right after this call, so Message is expected
                ' to write the response back into the string it was given.
                BdsDeliMng.Message(strMess)
                oXmlDomKey.LoadXml(strMess)
                nodList = oXmlDomKey.SelectNodes("/ObjectMessage/ObjData")
                If nodList.Count > 0 Then
                    ' When several definition rows come back, each column keeps the value from the
                    ' last row read.
                    For i = 0 To nodList.Count - 1
                        For j = 0 To nodList.Item(i).ChildNodes.Count - 1
                            nod = nodList(i).ChildNodes(j)
                            strXMLKey = CType(nod.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                            strXMLVal = Trim(nod.InnerText)
                            Select Case strXMLKey
                                Case "KEYNAME"
                                    strLeftLookupName = Trim(strXMLVal)
                                Case "SEARCHCMDSQL"
                                    strSearchCmd = Trim(strXMLVal)
                                Case "OBJNAME"
                                    strObjName = Trim(strXMLVal)
                                Case "FIELDCODE"
                                    strFieldName = Trim(strXMLVal)
                            End Select
                            nod = Nothing
                        Next
                    Next
                    'build the query command to get data from database
                    strSQL = "SELECT *  FROM  (" & strSearchCmd & ") WHERE REPLACE(" & strLeftLookupName & ",'.','')='" & Replace(strKeyValue, "'", "''") & "'"
                    ' Placeholders are substituted after wrapping, so they may appear anywhere
                    ' inside the stored search command.
                    strSQL = strSQL.Replace("<$BRID>", BranchId)
                    strSQL = strSQL.Replace("<$HO_BRID>", "0001")
                    strSQL = strSQL.Replace("<$BUSDATE>", BusDate)
                    strSQL = strSQL.Replace("<$TLID>", TellerId)
                    strSQL = strSQL.Replace("<$TELLERID>", TellerId)
                    strSQL = strSQL.Replace("<$PARENTID>", ParentValue)
                    strSQL = strSQL.Replace("<$PARENTOBJ>", ParentObject)
                    strSQL = strSQL.Replace("<$PARENTMOD>", ParentModule)
                    strSQL = strSQL.Replace("<$KEYVALUE>", KeyFieldValue)
                    strSQL = strSQL.Replace("<$OBJNAME>", ObjectName)
                    strSQL = strSQL.Replace("<$MODCODE>", ModuleCode)
                    strMess = BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.SYSVAR", "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
                    BdsDeliMng.Message(strMess)
                    oXmlDomKey.LoadXml(strMess)
                    nodList = oXmlDomKey.SelectNodes("/ObjectMessage/ObjData")
                    ' An empty result from the first query skips this whole branch, and the
                    ' function still returns True without touching the label.
                    If nodList.Count > 0 Then
                        For i = 0 To nodList.Count - 1
                            For j = 0 To nodList.Item(i).ChildNodes.Count - 1
                                nod = nodList(i).ChildNodes(j)
                                strXMLKey = CType(nod.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                strXMLVal = Trim(nod.InnerText)
                                Select Case strXMLKey
                                    ' The case value is the field code read by the first query, so
                                    ' only that column is kept; with several rows, the last row's
                                    ' value is shown.
                                    Case strFieldName
                                        strVAL = strXMLVal
                                End Select
                                nod = Nothing
                            Next
                        Next
                        'Search value of descrition with search condition
                        objCtrl = pnl.Controls.Item(mv_arrObjFields(intRow).LabelIndex)
                        ' The label is moved to the input's vertical position before it is shown.
                        objCtrl.Top = ctrl.Top
                        objCtrl.Text = strVAL
                        objCtrl.Visible = True
                        ' The key column name is passed as the row key, so FillLookupData finds
                        ' the row by the search key instead of its default VALUE column.
                        Call FillLookupData(strFLDNAME, v_strFieldValue, strMess, strLeftLookupName)
                    Else
                        ' No matching record: the label keeps its previous text and dependent
                        ' fields are not refilled.
                        Return False
                    End If
                End If
            End If
            FillControlValueBySearchCode = True
        Catch objError As Exception
            ' After logging and showing the message, the function falls out with its default value
            ' of False.
            LogError.Write("Error source: " & strFuncName & vbCrLf & "Error code: " & vbCrLf & "Error message: " & objError.Message, EventLogEntryType.Error)
            MsgBox(objError.Message, MsgBoxStyle.Critical, "FlexCustodian")
        Finally
            oXmlDomKey = Nothing
            BdsDeliMng = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Validates a lookup-list field by running its LookupList SQL, finding the row whose VALUE
    ''' equals the entered value, and showing that row's DISPLAY text in the field's label. It then
    ''' lets FillLookupData update the dependent fields. It returns True only on a match. It returns
    ''' False when no row matches, when an optional field is blank, when there is no panel, or on an
    ''' error.
    ''' </summary>
    Private Function FillControlValueByLookup(ByVal v_ctrl As Control, ByVal v_strFieldValue As String, ByVal strFLDNAME As String) As Boolean
        Dim strFuncName As String = "AppCore.frmMaster." & ObjectName & ".FillControlValueByLookup"
        Dim intIndex As Integer
        Dim v_ID As Long = 0
        Dim ctrl As Control
        Dim nodList As XmlNodeList
        Dim nod As XmlNode
        Dim tblTBL As DataTable
        Dim BdsDeliMng As BDSDeliveryManagement
        Dim dsTmp As DataSet
        Dim strMess, strKeyNam, strVAL, strDisplay, strXMLVal, strLookupCmd, strLeftLookupName, strTagFieldValue As String
        Dim blnflag As Boolean
        Dim oXmlDomKey As XmlDocument
        Dim objCtrl As System.Windows.Forms.Control
        Dim pnl As Panel
        Dim i, j, k As Integer
        oXmlDomKey = New XmlDocument
        BdsDeliMng = New BDSDeliveryManagement
        Try
            intIndex = v_ctrl.Tag
            pnl = CType(v_ctrl.Parent, Panel)
            If pnl Is Nothing Then Exit Try
            ctrl = pnl.Controls.Item(mv_arrObjFields(intIndex).ControlIndex)
            ' When the field depends on another field, that field's value ("V" mode) is
            ' substituted for <$TAGFIELD>, so the list can be narrowed by, for example, the
            ' selected branch or type.
            If mv_arrObjFields(intIndex).TagField.Trim.Length > 0 Then
                strTagFieldValue = GetControlValueByName(mv_arrObjFields(intIndex).TagField, "V")
            Else
                strTagFieldValue = String.Empty
            End If
            If Not (mv_arrObjFields(intIndex).Mandatory = False And ctrl.Text.Trim.Length = 0) Then
                strLookupCmd = mv_arrObjFields(intIndex).LookupList
                ' Only the tag value is user-supplied text, so only it has its single quotes
                ' doubled before going into the SQL.
                strLookupCmd = strLookupCmd.Replace("<$TAGFIELD>", Replace(strTagFieldValue, "'", "''"))
                strLookupCmd = strLookupCmd.Replace("<$BRID>", BranchId)
                strLookupCmd = strLookupCmd.Replace("<$TLID>", TellerId)
                strLookupCmd = strLookupCmd.Replace("<$BUSDATE>", BusDate)
                strLookupCmd = strLookupCmd.Replace("<$PARENTID>", ParentValue)
                strLookupCmd = strLookupCmd.Replace("<$PARENTOBJ>", ParentObject)
                strLookupCmd = strLookupCmd.Replace("<$PARENTMOD>", ParentModule)
                strLookupCmd = strLookupCmd.Replace("<$KEYVALUE>", KeyFieldValue)
                strLookupCmd = strLookupCmd.Replace("<$OBJNAME>", ObjectName)
                strLookupCmd = strLookupCmd.Replace("<$MODCODE>", ModuleCode)
                ' Session placeholders are filled in, so the stored LookupList can refer to the
                ' current branch, teller, business date, parent record and module.
                strLookupCmd = strLookupCmd.Replace("<$HO_BRID>", "0001")
                strMess = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", strLookupCmd, "", "", "", "", "", "", "", "T", "", "", "VN")
                BdsDeliMng.Message(strMess)
                oXmlDomKey.LoadXml(strMess)
                nodList = oXmlDomKey.SelectNodes("/ObjectMessage/ObjData")
                For i = 0 To nodList.Count - 1
                    For j = 0 To nodList.Item(i).ChildNodes.Count - 1
                        nod = nodList(i).ChildNodes(j)
                        ' The comparison is exact and case-sensitive: the XML text is trimmed but
                        ' v_strFieldValue is not, so an input with trailing spaces finds no row.
                        If CType(nod.Attributes.GetNamedItem("fldname"), XmlAttribute).Value = "VALUE" Then
                            strXMLVal = Trim(nod.InnerText.ToString)
                            If v_strFieldValue = strXMLVal Then
                                ' Once the VALUE matches, the same row is scanned again from its
                                ' first column to pick up DISPLAY, whatever the column order.
                                For k = 0 To nodList.Item(i).ChildNodes.Count - 1
                                    nod = nodList(i).ChildNodes(k)
                                    If CType(nod.Attributes.GetNamedItem("fldname"), XmlAttribute).Value = "DISPLAY" Then
                                        strDisplay = Trim(nod.InnerText.ToString)
                                    End If
                                    nod = Nothing
                                Next
                                'Search value of descrition with search condition
                                objCtrl = pnl.Controls.Item(mv_arrObjFields(intIndex).LabelIndex)
                                objCtrl.Top = v_ctrl.Top
                                objCtrl.Text = strDisplay
                                objCtrl.Visible = True
                                Call FillLookupData(strFLDNAME, v_strFieldValue, strMess)
                                ' The first matching row ends the search, so duplicate VALUE rows
                                ' after it are ignored.
                                Return True
                            End If
                        End If
                        nod = Nothing
                    Next
                Next
            End If
            ' Reached when no row matches and also when an optional blank field is skipped, so
            ' callers see False in both cases.
            Return False
        Catch objError As Exception
            LogError.Write("Error source: " & strFuncName & vbCrLf & "Error code: " & vbCrLf & "Error message: " & objError.Message, EventLogEntryType.Error)
            MsgBox(objError.Message, MsgBoxStyle.Critical, "FlexCustodian")
        Finally
            oXmlDomKey = Nothing
            BdsDeliMng = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Builds a field's descriptive text by using DefDesc as a String.Format pattern and filling
    ''' its slots from the comma-separated DefParam list. Whole-token placeholders become session
    ''' values, and $REF_ entries become other controls' values. For example, DefDesc "Branch {0} /
    ''' {1}" with DefParam "&lt;$BRID&gt;, $REF_X" produces the branch id and control X's text. It
    ''' returns an empty string when the field or its DefDesc is blank. It returns Nothing after an
    ''' error.
    ''' </summary>
    Private Function FillDefinitionDescription(ByVal v_intIDXFIELD As Integer) As String
        Try
            Dim strResult As String = String.Empty
            If Not mv_arrObjFields(v_intIDXFIELD) Is Nothing Then
                If mv_arrObjFields(v_intIDXFIELD).DefDesc.Trim.Length > 0 Then
                    Dim strSampleStr As String = mv_arrObjFields(v_intIDXFIELD).DefDesc
                    Dim strValParamS As String
                    Dim objArrParam() As String
                    Dim i As Integer
                    'Add Process for Parameter Return
                    Dim intTotalParam As Integer = modCommond.CharCount(mv_arrObjFields(v_intIDXFIELD).DefParam, ",")
                    If intTotalParam >= 0 Then
                        objArrParam = mv_arrObjFields(v_intIDXFIELD).DefParam.Split(",")
                        For i = 0 To intTotalParam
                            If Not objArrParam(i) Is Nothing Then
                                strValParamS = objArrParam(i).ToString.Trim
                                ' Each entry is compared whole after trimming, so a placeholder
                                ' embedded in longer text is left unchanged here, unlike the
                                ' Replace calls in the lookup methods.
                                If String.Compare(strValParamS, "<$BRID>") = 0 Then strValParamS = BranchId
                                If String.Compare(strValParamS, "<$TLID>") = 0 Then strValParamS = TellerId
                                If String.Compare(strValParamS, "<$BUSDATE>") = 0 Then strValParamS = BusDate
                                If String.Compare(strValParamS, "<$PARENTID>") = 0 Then strValParamS = ParentValue
                                If String.Compare(strValParamS, "<$PARENTOBJ>") = 0 Then strValParamS = ParentObject
                                If String.Compare(strValParamS, "<$PARENTMOD>") = 0 Then strValParamS = ParentModule
                                If String.Compare(strValParamS, "<$KEYVALUE>") = 0 Then strValParamS = KeyFieldValue
                                If String.Compare(strValParamS, "<$OBJNAME>") = 0 Then strValParamS = ObjectName
                                If String.Compare(strValParamS, "<$MODCODE>") = 0 Then strValParamS = ModuleCode
                                If String.Compare(strValParamS, "<$COMPANYCD>") = 0 Then strValParamS = CompanyCode
                                ' The $REF_ check runs last, so it applies to the trimmed entry
                                ' and replaces it with the named control's value.
                                If strValParamS.IndexOf(PREFIXED_REFMASTER) >= 0 Then strValParamS = GetControlValueByName(strValParamS, "T")
                                objArrParam(i) = strValParamS
                            End If
                        Next
                        ' Too few parameters for the pattern's highest slot make Format throw, and
                        ' the Catch then logs and returns Nothing.
                        strResult = String.Format(strSampleStr, objArrParam)
                        Return strResult
                    End If
                End If
            End If
            Return strResult
        Catch ex As Exception
            LogError.Write("Error source: AppCore.frmMaster." & ObjectName & ".FillDefinitionDescription" & vbCrLf & "Error code: " & vbCrLf & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Fill Value to Controls On Form by list result of return
    ''' </summary>
    ''' <param name="v_strFLDNAME">Tag field name of other control</param>
    ''' <param name="v_strVALUE">Value of Tag field name of other control</param>
    ''' <param name="v_strFULLDATA">List result of return</param>
    ''' <param name="v_strFieldKey">Field name to find data field row. This field name constains v_strVALUE. Default value is VALUE</param>
    Private Sub FillLookupData(ByVal v_strFLDNAME As String, ByVal v_strVALUE As String, ByVal v_strFULLDATA As String, Optional ByVal v_strFieldKey As String = "VALUE")
        ' The found row is located first; fields are then updated in the loop that follows.
        Dim xmlDocData As New XmlDocument
        Dim Index As Integer
        Dim j, c As Integer
        Dim Index2 As Integer
        Dim intFoundRow As Integer
        Dim Ctlselect As System.Windows.Forms.Control
        Dim objCtrl As System.Windows.Forms.Control
        Dim strQuerySelect As String
        Dim strLookupName As String
        Dim strTbl As String
        Dim blnEnable As Boolean
        Dim IndexTmp As Integer
        Dim strRQ As String
        Dim strCLQ1 As String
        Dim strCLQ2 As String
        Dim strLookupSQL As String
        Dim defFL As String
        Dim defVN As String
        Dim defRQ As String
        Dim defTP As String
        Dim defMK As String
        Dim defLN As String
        Dim defPM As String
        Dim defDV As String
        Dim defDF As String
        Dim defMN As String
        Dim intIndexS As Integer
        Dim xStr As String
        Dim FL_index As Integer
        Dim V_index As Integer
        Dim VL_VALUE, VL_DISPVALUE As String
        Dim strTagFieldValue, strFieldName, strFieldValue, strSearchCode, strTagValueColumn As String
        Dim strVAL, strMess, strXMLKey As String
        Dim dr As DataRow
        Dim strSearchCmd As String
        Dim tblSearhResult As DataTable
        Dim BdsDeliMng As BDSDeliveryManagement
        Dim dsSearch As DataSet
        strTagFieldValue = String.Empty
        strTagValueColumn = String.Empty
        BdsDeliMng = New BDSDeliveryManagement
        Try
            're-fill value with defined combo codemaster
            xmlDocData.LoadXml(v_strFULLDATA)
            ' With an empty descriptor array nothing happens; the reply is parsed but no control
            ' changes.
            intIndexS = mv_arrObjFields.GetLength(0)
            Dim intCValIndex As Integer = -1
            Dim intNValIndex As Integer = -1
            If intIndexS > 0 Then
                Dim nodList As XmlNodeList
                Dim nod As XmlNode
                nodList = xmlDocData.SelectNodes("/ObjectMessage/ObjData")
                For Index = 0 To nodList.Count - 1
                    For c = 0 To nodList.Item(Index).ChildNodes.Count - 1
                        nod = nodList(Index).ChildNodes(c)
                        ' Exit For leaves only the inner column loop, so later rows are still
                        ' scanned, and the last row matching key and value becomes intFoundRow;
                        ' with no match it stays 0, so the first row is used.
                        If v_strFieldKey = CType(nod.Attributes.GetNamedItem("fldname"), XmlAttribute).Value And v_strVALUE = Trim(nod.InnerText.ToString) Then
                            intFoundRow = Index
                            Exit For
                        End If
                        nod = Nothing
                    Next
                Next
                ' GLGRP and CCYCD are remembered in form fields so that list views can be refilled
                ' with both current values whenever either one changes.
                strFieldName = v_strFLDNAME
                If strFieldName = "GLGRP" Then
                    mv_strGLGRP = v_strVALUE
                ElseIf strFieldName = "CCYCD" Then
                    mv_strCCYCD = v_strVALUE
                End If

                ' Each descriptor is visited once; for each, the steps below run in order:
                ' dependent enable, LookupName copy or TagList refill, then DefDesc recomputation.
                For Index = 0 To intIndexS - 1
                    If Not mv_arrObjFields(Index) Is Nothing Then
                        Ctlselect = GetControlByIndex(Index)
                        ' For SA.EXTREFVAL the CVAL and NVAL positions are recorded here, for the
                        ' DEFNAME handling after the loop; both must be found for that handling to
                        ' run.
                        If String.Compare(ObjectName, "SA.EXTREFVAL") = 0 Then
                            If String.Compare(mv_arrObjFields(Index).FieldName, "CVAL") = 0 Then
                                intCValIndex = Index
                            ElseIf String.Compare(mv_arrObjFields(Index).FieldName, "NVAL") = 0 Then
                                intNValIndex = Index
                            End If
                        End If
                        If strFieldName = "GLGRP" Or (strFieldName = "CCYCD") Then
                            ' ExeFlag 1 and 2 are the only modes in which dependent controls are
                            ' refilled or re-enabled; other modes leave them as loaded.
                            If (ExeFlag = 2 Or ExeFlag = 1) Then
                                If mv_arrObjFields(Index).ControlType = "L" Then
                                    DoFillReturnValue(mv_strGLGRP, ModuleCode, CType(Ctlselect, ListView), mv_strCCYCD)
                                End If
                            End If
                        End If
                        ' In mode 2, fields flagged as RiskField keep their enabled state; in mode
                        ' 1 every field that depends on the changed field is re-evaluated.
                        If ((ExeFlag = 2 And mv_arrObjFields(Index).RiskField = False) Or ExeFlag = 1) _
                           AndAlso String.Compare(mv_arrObjFields(Index).TagField, v_strFLDNAME) = 0 Then
                            strTagFieldValue = String.Empty
                            ' TagValue has the form "COL[A][B]" or "[A][B]"; text before the first
                            ' bracket names a column of the found row, and without it the value is
                            ' read from the tag field's own control.
                            c = Trim(mv_arrObjFields(Index).TagValue).IndexOf("[")
                            If c > 0 Then
                                strTagValueColumn = Trim(mv_arrObjFields(Index).TagValue).Substring(0, c)
                                ' For example, TagValue "TYPE[C][D]" reads the TYPE column of the
                                ' found row.
                                For j = 0 To nodList.Item(intFoundRow).ChildNodes.Count - 1
                                    nod = nodList(intFoundRow).ChildNodes(j)
                                    If strTagValueColumn = CType(nod.Attributes.GetNamedItem("fldname"), XmlAttribute).Value Then
                                        strTagFieldValue = Trim(nod.InnerText.ToString)
                                    End If
                                    nod = Nothing
                                Next
                            ElseIf Not mv_arrObjFields Is Nothing Then
                                For j = 0 To UBound(mv_arrObjFields) - 1
                                    If String.Compare(mv_arrObjFields(j).FieldName, mv_arrObjFields(Index).TagField) = 0 Then
                                        strFieldValue = mv_arrObjFields(j).FieldValue
                                        ' Combo boxes supply their SelectedValue, not their
                                        ' displayed text, so codes are compared rather than
                                        ' captions.
                                        If mv_arrObjFields(j).ControlType = "C" Then
                                            strTagFieldValue = CType(GetControlByName(mv_arrObjFields(j).FieldName), ComboBoxEx).SelectedValue
                                        Else
                                            strTagFieldValue = GetControlByName(mv_arrObjFields(j).FieldName).Text
                                        End If
                                    End If
                                Next
                            End If
                            If mv_arrObjFields(Index).TagValue.Trim.Length > 0 Then
                                ' The control is enabled only when the current value appears
                                ' bracketed in TagValue; in the "TYPE[C][D]" example, TYPE = "C"
                                ' enables it and "E" disables it.
                                If mv_arrObjFields(Index).TagValue.IndexOf("[" & strTagFieldValue & "]") >= 0 Then
                                    blnEnable = True
                                Else
                                    blnEnable = False
                                End If
                                Ctlselect.Enabled = blnEnable
                            End If
                        End If
                        ' LookupName takes precedence over TagList: a field with both is only
                        ' filled from the found row's column.
                        If Trim(mv_arrObjFields(Index).LookupName).Length > 0 And (ExeFlag = 1 Or ExeFlag = 2) Then
                            If String.Compare(mv_arrObjFields(Index).TagField, v_strFLDNAME) = 0 Then
                                strSearchCode = mv_arrObjFields(Index).LookupName.Trim
                                ' The column named by LookupName in the found row is copied into
                                ' the dependent control, and numeric fields are reformatted after
                                ' the copy.
                                For j = 0 To nodList.Item(intFoundRow).ChildNodes.Count - 1
                                    nod = nodList(intFoundRow).ChildNodes(j)
                                    If strSearchCode = CType(nod.Attributes.GetNamedItem("fldname"), XmlAttribute).Value Then
                                        strFieldValue = Trim(nod.InnerText.ToString)
                                        If TypeOf (Ctlselect) Is TextBox Then
                                            CType(Ctlselect, TextBox).Text = strFieldValue
                                            If mv_arrObjFields(Index).DataType = "N" Then
                                                Call FormatNumericTextbox(CType(Ctlselect, TextBox))
                                            End If
                                        ElseIf TypeOf (Ctlselect) Is FlexMaskEditBox Then
                                            CType(Ctlselect, FlexMaskEditBox).Text = strFieldValue
                                            If mv_arrObjFields(Index).DataType = "N" Then
                                                Call FormatNumericTextbox(CType(Ctlselect, TextBox))
                                            End If
                                        ElseIf TypeOf (Ctlselect) Is System.Windows.Forms.ComboBox Or TypeOf (Ctlselect) Is ComboBoxEx Then
                                            ' A plain ComboBox that is not a ComboBoxEx would fail
                                            ' this cast and end in the Catch.
                                            CType(Ctlselect, ComboBoxEx).SelectedValue = strFieldValue
                                        End If
                                    End If
                                    nod = Nothing
                                Next
                            End If
                        ElseIf (Trim(mv_arrObjFields(Index).TagList).Length > 0) Then
                            If (String.Compare(mv_arrObjFields(Index).TagField, v_strFLDNAME) = 0) _
                               AndAlso mv_arrObjFields(Index).ControlType = "C" Then

                                strVAL = mv_arrObjFields(Index).TagList
                                ' The new value of the changed field replaces <$TAGFIELD>, so the
                                ' dependent combo lists only entries belonging to it.
                                strVAL = strVAL.Replace("<$TAGFIELD>", Replace(v_strVALUE, "'", "''"))

                                strMess = modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.LOOKUP", "INQUIRY", strVAL, "", "", "", "", "", "", "", "T", "", "", "VN")
                                'Call the component from Plug-in New to get data
                                BdsDeliMng.Message(strMess)

                                ' The flag stays raised only while the combo is refilled and its
                                ' selection is restored.
                                mv_blnIsLoading = True
                                modCoreLib.FillComboEx(strMess, CType(Ctlselect, ComboBoxEx), , UserLanguage)
                                ' The field's DefaultValue is selected first; if that leaves
                                ' nothing selected and the list has items, the first item is
                                ' chosen so the combo never stays empty.
                                If Trim(mv_arrObjFields(Index).DefaultValue).Length > 0 Then
                                    CType(Ctlselect, ComboBoxEx).SelectedValue = mv_arrObjFields(Index).DefaultValue
                                End If
                                If CType(Ctlselect, ComboBoxEx).Items.Count > 0 Then
                                    If CType(Ctlselect, ComboBoxEx).SelectedIndex = -1 Then
                                        CType(Ctlselect, ComboBoxEx).SelectedIndex = 0
                                    End If
                                End If
                                mv_blnIsLoading = False
                            End If
                        End If
                        ' Descriptions are recomputed for every field that has a DefDesc on each
                        ' call, whichever field changed, since parameters may refer to any
                        ' control.
                        If (mv_arrObjFields(Index).DefDesc.Length > 0) Then
                            Ctlselect.Text = FillDefinitionDescription(Index)
                        End If
                    End If
                Next
                ' When the definition name changes on SA.EXTREFVAL, the chosen definition row
                ' decides whether the value is entered in NVAL (numeric) or CVAL (text).
                If String.Compare(ObjectName, "SA.EXTREFVAL") = 0 And String.Compare(v_strFLDNAME, "DEFNAME") = 0 And Not (intCValIndex = -1) And Not (intNValIndex = -1) Then
                    Dim strControlType As String
                    Dim strDefVal, strDataType As String
                    Dim strLookupCode As String
                    Dim strFldMask, strFldFormat, strMandatory, strFldLen As String
                    Dim strLookup As String

                    ' Attributes missing from the reply stay Nothing; a missing DATATYPE fails the
                    ' "N" test and leads to the text branch.
                    For Index = 0 To nodList.Item(intFoundRow).ChildNodes.Count - 1
                        nod = nodList(intFoundRow).ChildNodes(Index)
                        strXMLKey = CType(nod.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                        Select Case strXMLKey
                            Case "DEFVAL"
                                strDefVal = nod.InnerText.ToString.Trim
                            Case "MANDARTORY"
                                strMandatory = nod.InnerText.ToString.Trim
                            Case "DATATYPE"
                                strDataType = nod.InnerText.ToString.Trim
                            Case "FLDMASK"
                                strFldMask = nod.InnerText.ToString.Trim
                            Case "FLDFORMAT"
                                strFldFormat = nod.InnerText.ToString.Trim
                            Case "FLDLEN"
                                strFldLen = nod.InnerText.ToString.Trim
                            Case "CTLTYPE"
                                strControlType = nod.InnerText.ToString.Trim
                            Case "LOOKUP"
                                strLookup = nod.InnerText.ToString.Trim
                            Case "SEARCHCODE"
                                strLookupCode = nod.InnerText.ToString.Trim
                            Case "LOOKUPNAME"
                                strLookupName = nod.InnerText.ToString.Trim
                        End Select
                        nod = Nothing
                    Next
                    ' Numeric definition: NVAL is enabled with the default when it is numeric,
                    ' otherwise "0". CVAL is disabled, cleared and stripped of its lookup, so it
                    ' is no longer validated against a list.
                    If String.Compare(strDataType, "N") = 0 Then
                        IndexTmp = mv_arrObjFields(intNValIndex).TabIndex
                        Index2 = mv_arrObjFields(intNValIndex).GroupIndex
                        objCtrl = tabMaster.TabPages(IndexTmp).Controls(Index2)
                        Ctlselect = objCtrl.Controls(mv_arrObjFields(intNValIndex).ControlIndex)
                        Ctlselect.Enabled = True
                        If IsNumeric(strDefVal) Then
                            Ctlselect.Text = strDefVal
                        Else
                            Ctlselect.Text = "0"
                        End If
                        mv_arrObjFields(intCValIndex).LookUp = "N"
                        mv_arrObjFields(intCValIndex).LookupList = String.Empty
                        IndexTmp = mv_arrObjFields(intCValIndex).TabIndex
                        Index2 = mv_arrObjFields(intCValIndex).GroupIndex
                        objCtrl = tabMaster.TabPages(IndexTmp).Controls(Index2)
                        Ctlselect = objCtrl.Controls(mv_arrObjFields(intCValIndex).ControlIndex)
                        Ctlselect.Enabled = False
                        Ctlselect.Text = String.Empty
                        Ctlselect.BackColor = Color.White
                    Else
                        IndexTmp = mv_arrObjFields(intNValIndex).TabIndex
                        Index2 = mv_arrObjFields(intNValIndex).GroupIndex
                        objCtrl = tabMaster.TabPages(IndexTmp).Controls(Index2)
                        Ctlselect = objCtrl.Controls(mv_arrObjFields(intNValIndex).ControlIndex)
                        Ctlselect.Enabled = False
                        Ctlselect.Text = "0"
                        IndexTmp = mv_arrObjFields(intCValIndex).TabIndex
                        Index2 = mv_arrObjFields(intCValIndex).GroupIndex
                        objCtrl = tabMaster.TabPages(IndexTmp).Controls(Index2)
                        Ctlselect = objCtrl.Controls(mv_arrObjFields(intCValIndex).ControlIndex)
                        Ctlselect.Enabled = True
                        strDefVal = strDefVal.Replace("<$BUSDATE>", BusDate)
                        strDefVal = strDefVal.Replace("<$BRID>", BranchId)
                        strDefVal = strDefVal.Replace("<$TLID>", TellerId)
                        strDefVal = strDefVal.Replace("<$PARENTOBJ>", ParentObject)
                        strDefVal = strDefVal.Replace("<$PARENTID>", ParentValue)
                        strDefVal = strDefVal.Replace("<$KEYVALUE>", KeyFieldValue)
                        Ctlselect.Text = strDefVal
                        'Lookup condition
                        If (String.Compare(strLookup, "Y") = 0) And (strLookupCode.Trim.Length > 0 And strLookupName.Trim.Length > 0) Then
                            ' CVAL's lookup list is rebuilt from ALLCODE for the definition's code
                            ' type and name, in list order, and has the same VALUE and DISPLAY
                            ' columns that FillControlValueByLookup expects.
                            strLookupSQL = "SELECT CDVAL VALUECD, CDVAL VALUE, CDCONTENT DISPLAY, EN_CDCONTENT EN_DISPLAY, CDCONTENT DESCRIPTION FROM ALLCODE WHERE CDTYPE ='" & strLookupCode & "' AND CDNAME='" & strLookupName & "' ORDER BY LSTODR"
                            mv_arrObjFields(intCValIndex).LookUp = "Y"
                            mv_arrObjFields(intCValIndex).LookupList = strLookupSQL
                            Ctlselect.BackColor = Color.Khaki
                        Else
                            mv_arrObjFields(intCValIndex).LookUp = "N"
                            mv_arrObjFields(intCValIndex).LookupList = String.Empty
                            Ctlselect.BackColor = Color.White
                        End If
                    End If
                End If
            End If
        Catch objError As Exception
            ' A failed refill of a dependent combo does not leave the loading flag set.
            mv_blnIsLoading = False
            ' The exception is passed on to the caller after the flag is reset, so the calling
            ' lookup method's own Catch logs it and shows the message.
            Throw objError
        Finally
            ' The XML document and delivery object references are dropped on every path, including
            ' the rethrow.
            xmlDocData = Nothing
            BdsDeliMng = Nothing
        End Try
    End Sub
#End Region

End Class
