' Loads one master record into a tabbed edit form, shows it, and reads the user's edits back.
' GetMasterData builds a WHERE clause from the key field and calls GetLogMaster first, which
' fetches any pending memo row and sets FlagLog. It then loads the record into mv_arrObjFields and
' snapshots those values into mv_dsOldInput. FillMasterData2Screen writes the field values to
' their controls, and CaptureMasterDataFromScreen reads them back into the same array. Each field
' finds its control by position, through tab page, group panel and control index, so the form
' layout and the field array must agree. LoadDetailData fills the grids on grid-type tabs through
' search-definition queries.
Imports System.Math
Imports Microsoft.Win32
Imports System.Xml
Imports System.Xml.XPath
Imports CommonLibrary
Imports CommonLibrary.modCommond
Imports System.Drawing.Printing
Imports Excel = Microsoft.Office.Interop.Excel
Imports ExcelLibrary
Imports System.Runtime.InteropServices
Imports SendFiles.modDeliveryClass

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

#Region " Declare variables "
    ''' <summary>
    ''' One entry per tab page, since LoadDetailData indexes it by the tab's position and records
    ''' the grid's key field and object name there after the grid loads.
    ''' </summary>
    Protected mv_arrObjGroups() As CGrpMaster

#Region " Declare Datatable"
    ''' <summary>
    ''' One-row snapshot of the record as loaded, built at the end of GetMasterData from
    ''' mv_arrObjFields after type conversion.
    ''' </summary>
    Protected mv_dsOldInput As DataSet
#End Region


#Region " LOG "
    ' Bo sung 20100916
    ' Khai bao cac bien phuc vu cho viec secure log
    Private mv_arrMemoHash As Hashtable
    ''' <summary>
    ''' Filled by GetLogMaster when exactly one pending or master row comes back, and set to Nothing
    ''' otherwise. mv_arrMemoHash maps each returned fldname to its raw text, and this dataset holds
    ''' the same values as one typed row.
    ''' </summary>
    Protected mv_dsMemoInput As DataSet
#End Region

#End Region


#Region " Private functions "
    ''' <summary>
    ''' Copies the current value of each field's control into its FieldValue, the reverse of
    ''' FillMasterData2Screen.
    ''' </summary>
    Private Sub CaptureMasterDataFromScreen()
        Dim i, j, intTabIndex, intControlIndex As Integer
        Dim lngErrCode As Long = 0
        Dim ctlControl As Control
        Dim strFieldValue As String
        Dim pnlDetail As Panel
        Dim intGroupIndex As Integer
        Dim strProcName As String = "AppCore.frmMaster." & ObjectName & ".CaptureMasterDataFromScreen"
        Try
            ' The loop stops at UBound minus one, so the array slot at the upper bound is not read
            ' here; the other loops over mv_arrObjFields in this file use the same bound.
            j = UBound(mv_arrObjFields)
            For i = 0 To j - 1
                intTabIndex = mv_arrObjFields(i).TabIndex
                intGroupIndex = mv_arrObjFields(i).GroupIndex
                ' The control is found purely by position: the tab page at TabIndex, the Panel at
                ' GroupIndex on that page, and then the control at ControlIndex inside the panel.
                ' If the element at GroupIndex is not a Panel, the cast throws, and reordering
                ' controls in the designer moves every mapping.
                pnlDetail = CType(tabMaster.TabPages(intTabIndex).Controls.Item(intGroupIndex), Panel)
                intControlIndex = mv_arrObjFields(i).ControlIndex
                ctlControl = pnlDetail.Controls.Item(intControlIndex)
                If TypeOf ctlControl Is TextBox Then
                    strFieldValue = CType(ctlControl, TextBox).Text
                    ' Masked character fields have their dots stripped before storing, so a typed
                    ' "12.345.678" is saved as "12345678".
                    If mv_arrObjFields(i).FieldType = "M" And mv_arrObjFields(i).DataType = "C" Then
                        strFieldValue = strFieldValue.Replace(".", String.Empty)
                    End If
                ElseIf TypeOf ctlControl Is FlexMaskEditBox Then
                    strFieldValue = CType(ctlControl, FlexMaskEditBox).Text
                    If mv_arrObjFields(i).FieldType = "M" And mv_arrObjFields(i).DataType = "C" Then
                        strFieldValue = strFieldValue.Replace(".", String.Empty)
                    End If
                ElseIf TypeOf ctlControl Is ComboBox Then
                    ' Combo boxes give their SelectedValue, meaning the bound value rather than
                    ' the displayed text.
                    strFieldValue = CStr(CType(ctlControl, ComboBox).SelectedValue)
                ElseIf TypeOf ctlControl Is ComboBoxEx Then
                    strFieldValue = CStr(CType(ctlControl, ComboBoxEx).SelectedValue)
                End If
                ' The value is stored back into the field array, which is the only place this
                ' method writes its result.
                mv_arrObjFields(i).FieldValue = strFieldValue
            Next
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Writes each field's value into its positionally located control, then enables or disables
    ''' tagged controls based on another field's value.
    ''' </summary>
    Private Sub FillMasterData2Screen()
        Dim i, j As Integer
        Dim lngErrCode As Long = 0
        Dim ctlControl As Control
        Dim strFieldValue As String
        Dim pnlDetail As Panel
        Dim intTabIndex, intControlIndex As Integer
        Dim intGroupIndex As Integer
        Dim strProcName As String = "AppCore.frmMaster." & ObjectName & ".FillMasterData2Screen"
        Dim strTagValue, strTagFieldValue As String
        Dim iPos As Integer
        Try

            j = UBound(mv_arrObjFields)
            For i = 0 To j - 1
                intTabIndex = mv_arrObjFields(i).TabIndex
                intGroupIndex = mv_arrObjFields(i).GroupIndex
                pnlDetail = CType(tabMaster.TabPages(intTabIndex).Controls.Item(intGroupIndex), Panel)
                intControlIndex = mv_arrObjFields(i).ControlIndex
                ctlControl = pnlDetail.Controls.Item(intControlIndex)
                ' ExeFlag 9 shows the pending memo values when GetLogMaster found a log action. A
                ' field missing from the memo row is shown blank rather than taking its loaded
                ' value.
                If ExeFlag = 9 Then
                    ' Log MOD 
                    If (FlagLog <> "NONE") And (Not (mv_arrMemoHash Is Nothing)) Then
                        If mv_arrMemoHash.ContainsKey(mv_arrObjFields(i).FieldName.Trim()) Then
                            strFieldValue = CStr(mv_arrMemoHash.Item(mv_arrObjFields(i).FieldName.Trim()))
                        Else
                            strFieldValue = ""
                        End If
                    Else
                        ' With no single pending row, the loaded value is shown.
                        strFieldValue = mv_arrObjFields(i).FieldValue.Trim()
                    End If

                Else

                    ' In other modes the loaded value wins, then the field's DefaultValue, then an
                    ' empty string.
                    If mv_arrObjFields(i).FieldValue.Length > 0 Then
                        strFieldValue = mv_arrObjFields(i).FieldValue.Trim()
                    ElseIf mv_arrObjFields(i).DefaultValue.Length > 0 Then
                        strFieldValue = mv_arrObjFields(i).DefaultValue.Trim()
                    Else
                        strFieldValue = String.Empty
                    End If
                End If

                ' Numeric data is re-formatted after assignment, so the control shows the display
                ' format and not the raw stored text.
                If TypeOf ctlControl Is TextBox Then
                    CType(ctlControl, TextBox).Text = strFieldValue
                    If mv_arrObjFields(i).DataType = "N" Then
                        FormatNumericTextbox(CType(ctlControl, TextBox))
                    End If
                ElseIf TypeOf ctlControl Is FlexMaskEditBox Then
                    CType(ctlControl, FlexMaskEditBox).Text = strFieldValue
                    If mv_arrObjFields(i).DataType = "N" Then
                        FormatNumericTextbox(CType(ctlControl, TextBox))
                    End If
                ElseIf TypeOf ctlControl Is ComboBox Then
                    ' Combo boxes are set through SelectedValue, so the text must equal one of the
                    ' bound values for an item to be selected.
                    CType(ctlControl, ComboBox).SelectedValue = strFieldValue
                ElseIf TypeOf ctlControl Is ComboBoxEx Then
                    CType(ctlControl, ComboBoxEx).SelectedValue = strFieldValue
                End If

                ' Gan trang thai enable cho control
                If Not (mv_arrObjFields(i).TagField.Trim().Length > 0) Then
                    Continue For
                End If

                ' Fields with a TagField take their enabled state from that other field. A
                ' TagValue starting with "[" is a bracketed list of the values that enable this
                ' control.
                strTagValue = mv_arrObjFields(i).TagValue.Trim()
                iPos = strTagValue.IndexOf("[")
                If iPos = 0 Then
                    strTagFieldValue = GetFieldValueByName(mv_arrObjFields(i).TagField)
                    ' The other field's current value is wrapped in brackets and searched for in
                    ' the list. With TagValue "[A][B]", a value of "B" finds "[B]" and enables the
                    ' control, while "C" disables it.
                    If mv_arrObjFields(i).TagValue.IndexOf("[" + strTagFieldValue + "]") >= 0 Then
                        ctlControl.Enabled = True
                    Else
                        ctlControl.Enabled = False
                    End If
                Else
                    ' When TagValue does not start with "[", the control's Enabled state is left
                    ' as it was.
                    strTagFieldValue = String.Empty
                End If

            Next
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Sub


    ' LOG MOD
    Private Sub GetLogMaster(ByVal v_strTableName As String, ByVal v_strRecordKey As String)
        ' Looks up the pending approval action for the record and loads the pending memo row, or
        ' else the master row, into mv_arrMemoHash and mv_dsMemoInput. v_strRecordKey is the full
        ' WHERE condition built by GetMasterData, not a bare key value.
        Dim xmlDocument As New XmlDocument()
        Dim nodeList As XmlNodeList
        Dim i, j As Integer
        Dim strMemoFldName As String
        Dim strMemoFldValue As String

        Dim strFieldName As String
        Dim strFieldType As String
        Dim strDataType As String
        Dim strFieldValue As String
        Dim strXMLOutput As String
        Dim ObjClass As BDSDeliveryManagement
        Dim drMemo As DataRow
        Dim strSQL As String
        ObjClass = New BDSDeliveryManagement()

        Try
            ' The WHERE condition is kept in mv_strRecordKey for use by other code of the form.
            mv_strRecordKey = v_strRecordKey
            ' A fresh hashtable is made on each call, so values from an earlier record never
            ' remain.
            mv_arrMemoHash = New Hashtable()
            '1. Goi ham DM de lay loai Action neu con KS
            strSQL = "SELECT DISTINCT ACTION_FLAG FROM APPRVEXEC WHERE STATUS='N' AND TABLE_NAME='" & v_strTableName & "' AND RECORD_KEY='" & v_strRecordKey.Replace("'", "''") & "'"
            ' Only pending rows (STATUS 'N') in APPRVEXEC are considered. If none exist, FlagLog
            ' becomes "NONE" at the end and no memo data is kept.
            strXMLOutput = BuildXMLObjMsg("", BranchId, "", TellerId, LocalObject, "O", ObjectName, "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
            ' Message takes the request XML in strXMLOutput, and the same variable is then parsed
            ' as the reply.
            ObjClass.Message(strXMLOutput)
            xmlDocument.LoadXml(strXMLOutput)
            nodeList = xmlDocument.SelectNodes("/ObjectMessage/ObjData")
            If nodeList.Count >= 1 Then
                Dim xChildNode, cNode As XmlNode
                For i = 0 To nodeList.Item(0).ChildNodes.Count - 1
                    xChildNode = nodeList.Item(0).ChildNodes(i)
                    ' Only the first ObjData row is read, so if several distinct action flags are
                    ' pending, FlagLog takes the first one returned.
                    If CType(xChildNode.Attributes.GetNamedItem("fldname"), Xml.XmlAttribute).Value = "ACTION_FLAG" Then
                        FlagLog = xChildNode.InnerText
                        Exit For
                    End If
                    xChildNode = Nothing
                Next
                '2.  Voi moi bang , lay xml, loc du cho vao hasstable
                If String.Compare(TableName, "BSIDTYPE") = 0 Then
                    strSQL = "SELECT * FROM AFIDTYPEMEMO WHERE " & v_strRecordKey
                ElseIf String.Compare(TableName, "SRMASTER") = 0 Then
                    strSQL = "SELECT * FROM PRMASTERMEMO WHERE " & v_strRecordKey
                ElseIf String.Compare(TableName, "CFOTHERACC_2") = 0 Then
                    strSQL = "SELECT * FROM CFOTHERACCMEMO WHERE " & v_strRecordKey
                Else
                    ' Reads the memo table's row, or the master row when no memo row exists,
                    ' keeping only one with rownum. The alias is placed directly before the WHERE
                    ' text, so a condition such as "CODE = 'X1'" becomes "mst.CODE = 'X1'", which
                    ' only works when the condition starts with a single column name.
                    strSQL = "SELECT * FROM (SELECT * FROM " & v_strTableName & "MEMO WHERE " & v_strRecordKey & _
                             " union all select * from " & v_strTableName & " mst where mst." & v_strRecordKey & _
                             " and not EXISTS (select * from " & v_strTableName & "MEMO mm where mm." & v_strRecordKey & _
                             "))where rownum <=1"
                End If
                strXMLOutput = BuildXMLObjMsg("", BranchId, "", TellerId, LocalObject, "O", ObjectName, "INQUIRY", strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
                ObjClass.Message(strXMLOutput)
                xmlDocument.LoadXml(strXMLOutput)
                nodeList = xmlDocument.SelectNodes("/ObjectMessage/ObjData")

                ' Exactly one returned row is required. Zero rows, or more than one, clear both
                ' the hash and the dataset even though FlagLog keeps its value.
                If nodeList.Count = 1 Then

                    j = UBound(mv_arrObjFields)


                    For i = 0 To nodeList.Item(0).ChildNodes.Count - 1
                        cNode = nodeList.Item(0).ChildNodes(i)
                        strMemoFldName = CType(cNode.Attributes.GetNamedItem("fldname"), Xml.XmlAttribute).Value

                        strMemoFldValue = cNode.InnerText
                        cNode = Nothing

                        ' Hashtable.Add throws on a duplicate key, so two columns with the same
                        ' fldname in the reply abort the whole load.
                        mv_arrMemoHash.Add(strMemoFldName, strMemoFldValue)

                    Next
                    '3. Loc du lieu xuong datarow
                    Call PrepareDataSet(mv_dsMemoInput)
                    ' PrepareDataSet builds the table schema, and one new row is filled column by
                    ' column from the hash.
                    drMemo = mv_dsMemoInput.Tables(0).NewRow()
                    j = UBound(mv_arrObjFields)
                    For Each dc As DataColumn In mv_dsMemoInput.Tables(0).Columns

                        For i = 0 To j - 1

                            ' Subfields match the dataset column by ColumnName and other fields
                            ' match by FieldName, and the same name is used as the hash key.
                            If mv_arrObjFields(i).SubField.Trim() = "Y" Then
                                If String.Compare(dc.ColumnName, mv_arrObjFields(i).ColumnName) = 0 Then
                                    '4. kiem tra neu duoc goi tu OD thi gan lai gia tri cho sau do.
                                    strFieldType = mv_arrObjFields(i).FieldType
                                    strDataType = mv_arrObjFields(i).DataType
                                    strFieldName = mv_arrObjFields(i).ColumnName
                                    strFieldValue = CStr(mv_arrMemoHash.Item(strFieldName))

                                    ' Conversion follows DataType: "N" has its thousands commas
                                    ' removed before gf_Cdbl, "D" goes through
                                    ' DDMMYYYY_SystemDate, and anything else is stored trimmed.
                                    If String.Compare(strDataType, "N") = 0 Then
                                        drMemo(strFieldName) = gf_Cdbl(strFieldValue.Replace(",", "").Trim())
                                    ElseIf String.Compare(strDataType, "D") = 0 Then
                                        drMemo(strFieldName) = DDMMYYYY_SystemDate(strFieldValue.Trim())
                                    Else
                                        drMemo(strFieldName) = strFieldValue.Trim()
                                    End If
                                    ' In mode 9 the pending value overwrites both FieldValue and
                                    ' DefaultValue. This is why GetMasterData skips copying the
                                    ' master row in that mode.
                                    If ExeFlag = 9 Then
                                        mv_arrObjFields(i).FieldValue = strFieldValue
                                        mv_arrObjFields(i).DefaultValue = strFieldValue
                                    End If
                                    ' Only the first matching field is used for each column.
                                    Exit For
                                End If

                            Else

                                ' Same conversion as the subfield branch, but keyed by FieldName.
                                If String.Compare(dc.ColumnName, mv_arrObjFields(i).FieldName) = 0 Then
                                    '4. kiem tra neu duoc goi tu OD thi gan lai gia tri cho sau do.
                                    strFieldType = mv_arrObjFields(i).FieldType
                                    strDataType = mv_arrObjFields(i).DataType
                                    strFieldName = mv_arrObjFields(i).FieldName
                                    strFieldValue = CStr(mv_arrMemoHash.Item(strFieldName))
                                    If String.Compare(strDataType, "N") = 0 Then
                                        drMemo(strFieldName) = gf_Cdbl(strFieldValue.Replace(",", "").Trim())
                                    ElseIf String.Compare(strDataType, "D") = 0 Then
                                        drMemo(strFieldName) = DDMMYYYY_SystemDate(strFieldValue.Trim())
                                    Else
                                        drMemo(strFieldName) = strFieldValue.Trim()
                                    End If
                                    If ExeFlag = 9 Then
                                        mv_arrObjFields(i).FieldValue = strFieldValue
                                        mv_arrObjFields(i).DefaultValue = strFieldValue
                                    End If
                                    Exit For
                                End If

                            End If

                        Next

                    Next

                    ' The dataset ends up with exactly one row.
                    mv_dsMemoInput.Tables(0).Rows.Add(drMemo)

                Else
                    mv_arrMemoHash = Nothing
                    mv_dsMemoInput = Nothing
                End If
            Else
                ' No pending approval row exists, so the memo state is cleared and
                ' FillMasterData2Screen falls back to the loaded values.
                FlagLog = "NONE"
                mv_arrMemoHash = Nothing
                mv_dsMemoInput = Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ObjClass = Nothing
            xmlDocument = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Loads the record identified by KeyFieldName and KeyFieldValue into mv_arrObjFields, resolves
    ''' lookup descriptions, and snapshots the result into mv_dsOldInput. pv_strSearchCodeTab is
    ''' used only for table CFSY02. Errors are logged and not rethrown.
    ''' </summary>
    Private Sub GetMasterData(Optional ByVal pv_strSearchCodeTab As String = "")
        Dim i, j, intLoop As Integer
        Dim lngErrCode As Long = 0
        Dim strWhere As String
        Dim nodeList As XmlNodeList
        Dim strSQLField As String
        Dim strDataType As String
        Dim strFieldName As String
        Dim strFieldType As String
        Dim strFieldValue As String
        Dim strXMLOutput As String
        Dim ObjClass As BDSDeliveryManagement
        Dim drOldInput As DataRow
        Dim strProcName As String = "AppCore.frmMaster." & ObjectName & ".GetMasterData"
        ObjClass = New BDSDeliveryManagement()
        Dim xmlDocument As New XmlDocument()

        Dim cNode As XmlNode
        Dim strNodeName As String
        Dim strNodeValue As String
        Dim strSearchSQL As String
        Try
            ' The WHERE clause is built according to the key's type and is reused both for the log
            ' lookup and for the main query.
            Select Case KeyFieldType

                Case "C"
                    ' Character keys are quoted, with embedded single quotes doubled, so O'Hara
                    ' becomes 'O''Hara'.
                    strWhere = KeyFieldName & " = '" & Replace(KeyFieldValue, "'", "''") & "'"
                Case "D"
                    ' Date keys must be given as dd/MM/yyyy text because they are wrapped in
                    ' TO_DATE with that format.
                    strWhere = KeyFieldName & " = " & "TO_DATE('" & Replace(KeyFieldValue, "'", "''") & "', 'dd/MM/yyyy')"
                Case "N"
                    Dim dblKeyValue As Double
                    ' Numeric keys are checked with invariant-culture parsing before being placed
                    ' in the SQL unquoted. Text such as "12a" raises ArgumentException, which the
                    ' Catch below logs.
                    If Not Double.TryParse(KeyFieldValue.ToString(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dblKeyValue) Then
                        Throw New ArgumentException("Invalid numeric key value.")
                    End If
                    strWhere = KeyFieldName & " = " & KeyFieldValue.ToString()
            End Select


            ' LOG MOD
            GetLogMaster(TableName, strWhere)
            ' end log

            ' 1. Get Field Output
            ' SUA THEM TRUONG HOP FORM XU LY ODMAST
            strSQLField = String.Empty
            ' Some table names are read from a different physical table, and CFSY02 takes its
            ' whole query from the SEARCH definition for the given search code.
            If String.Compare(TableName, "CFSY02") = 0 Then
                strSearchSQL = "SELECT SEARCHCMDSQL FROM SEARCH WHERE SEARCHCODE='" & Replace(pv_strSearchCodeTab, "'", "''") & "'"
                strXMLOutput = BuildXMLObjMsg("", BranchId, "", TellerId, LocalObject, "O", ObjectName, "INQUIRY", strSearchSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
                ObjClass.Message(strXMLOutput)
                xmlDocument.LoadXml(strXMLOutput)
                nodeList = xmlDocument.SelectNodes("/ObjectMessage/ObjData")
                If nodeList.Count > 0 Then
                    For j = 0 To nodeList.Count - 1
                        For i = 0 To nodeList.Item(j).ChildNodes.Count - 1
                            cNode = nodeList.Item(j).ChildNodes(i)

                            strNodeName = cNode.Attributes.GetNamedItem("fldname").Value
                            strNodeValue = Trim(cNode.InnerText)
                            Select Case strNodeName
                                Case "SEARCHCMDSQL"
                                    strSQLField = Trim(strNodeValue)
                                    ' The stored search SQL carries a <$KEYVAL> placeholder that
                                    ' is replaced by the quote-doubled key value. Exit For leaves
                                    ' only the inner loop.
                                    strSQLField = strSQLField.Replace("<$KEYVAL>", Replace(KeyFieldValue, "'", "''"))
                                    Exit For
                            End Select
                            cNode = Nothing
                        Next
                    Next
                End If
            ElseIf String.Compare(TableName, "ODMAST") = 0 Then
                ' ODMAST reads both the live and the history table, so the record is found
                ' wherever it currently resides.
                strSQLField = strSQLField & " SELECT * FROM ODMAST WHERE " & strWhere
                strSQLField = strSQLField & " UNION ALL "
                strSQLField = strSQLField & " SELECT * FROM ODMASTHIST WHERE " & strWhere
            ElseIf String.Compare(TableName, "BSIDTYPE") = 0 Then
                strSQLField = strSQLField & "SELECT * FROM AFIDTYPE WHERE " & strWhere
            ElseIf String.Compare(TableName, "SRMASTER") = 0 Then
                strSQLField = strSQLField & "SELECT * FROM PRMASTER WHERE " & strWhere
            ElseIf String.Compare(TableName, "CFOTHERACC_2") = 0 Then
                strSQLField = strSQLField & "SELECT * FROM CFOTHERACC WHERE " & strWhere
            ElseIf String.Compare(TableName, "SYROOM") = 0 Then
                ' SYROOM reads a derived list of distinct symbols, exposed as codeid, from active
                ' prsecmap rows, so the key field must be codeid for the WHERE clause to apply.
                strSQLField = strSQLField & "select * from (select DISTINCT symbol codeid from prsecmap where status='A' ) where  " & strWhere
            Else
                strSQLField = strSQLField & "SELECT * FROM " & TableName & " WHERE " & strWhere
            End If


            ' The prepared query goes through the same message round trip as the other lookups in
            ' this file.
            strXMLOutput = BuildXMLObjMsg("", BranchId, "", TellerId, LocalObject, "O", ObjectName, "INQUIRY", strSQLField, "", "", "", "", "", "", "", "T", "", "", "VN")
            ObjClass.Message(strXMLOutput)
            xmlDocument.LoadXml(strXMLOutput)
            nodeList = xmlDocument.SelectNodes("/ObjectMessage/ObjData")
            ' 3. Tra du lieu ve
            If nodeList.Count = 1 Then
                ' Values are only taken when exactly one row comes back. Otherwise the fields keep
                ' whatever they held before.
                j = UBound(mv_arrObjFields)
                ' lay du lieu trong Child node data gan xuong ds
                If Not (ExeFlag = 9 And (FlagLog <> "NONE")) Then
                    ' Lay du lieu gan xuong o cot then
                    For i = 0 To nodeList.Item(0).ChildNodes.Count - 1
                        ' Skipped in mode 9 with a pending action, because GetLogMaster has
                        ' already put the memo values into the fields and they must not be
                        ' replaced by the master row.
                        cNode = nodeList.Item(0).ChildNodes(i)

                        strFieldName = CType(cNode.Attributes.GetNamedItem("fldname"), Xml.XmlAttribute).Value
                        strFieldValue = cNode.InnerText
                        cNode = Nothing
                        For intLoop = 0 To j - 1
                            ' Each returned column is matched against every field, by ColumnName
                            ' for subfields and by FieldName otherwise. Each match sets both
                            ' FieldValue and DefaultValue.
                            If mv_arrObjFields(intLoop).SubField.Trim() = "Y" Then
                                If mv_arrObjFields(intLoop).ColumnName = Trim(strFieldName) Then
                                    mv_arrObjFields(intLoop).FieldValue = strFieldValue
                                    mv_arrObjFields(intLoop).DefaultValue = strFieldValue
                                End If
                            Else
                                If mv_arrObjFields(intLoop).FieldName = Trim(strFieldName) Then
                                    mv_arrObjFields(intLoop).FieldValue = strFieldValue
                                    mv_arrObjFields(intLoop).DefaultValue = strFieldValue

                                End If
                            End If
                        Next
                    Next
                End If
                ' 4. Lookup field if necessary
                For intLoop = 0 To j - 1

                    ' Lookup descriptions are resolved only for text ("T") and masked ("M")
                    ' controls. LookUp "Y" takes precedence over a SearchCode.
                    If mv_arrObjFields(intLoop).LookUp = "Y" And (mv_arrObjFields(intLoop).ControlType.Trim() = "T" Or mv_arrObjFields(intLoop).ControlType.Trim() = "M") Then
                        GetFieldLookUpDescByIndex(intLoop)
                    ElseIf mv_arrObjFields(intLoop).SearchCode.Trim().Length > 0 And (mv_arrObjFields(intLoop).ControlType.Trim() = "T" Or mv_arrObjFields(intLoop).ControlType.Trim() = "M") Then
                        GetFieldSearchCodeDescByIndex(intLoop)
                    End If
                Next
            End If


            '-------------------------------------------------------------------
            'tiep tuc 3a. Khoi tao dataset
            Call PrepareDataSet(mv_dsOldInput)
            ' The snapshot is built even when the record was not found, in which case it holds
            ' whatever the fields already contained. In mode 9 with a pending action, it holds the
            ' memo values.
            drOldInput = mv_dsOldInput.Tables(0).NewRow()
            'tiep tuc 3b. load du lieu tu mang mv_arrObjFields gan xuong  datasert
            j = UBound(mv_arrObjFields)
            ' Column by column, the first field whose name matches supplies the value, converted
            ' by DataType.
            For Each dc As DataColumn In mv_dsOldInput.Tables(0).Columns

                For intLoop = 0 To j - 1

                    If mv_arrObjFields(intLoop).SubField.Trim() = "Y" Then
                        If String.Compare(dc.ColumnName, mv_arrObjFields(intLoop).ColumnName) = 0 Then
                            '4. kiem tra neu duoc goi tu OD thi gan lai gia tri cho sau do.
                            strFieldType = mv_arrObjFields(intLoop).FieldType
                            strDataType = mv_arrObjFields(intLoop).DataType
                            strFieldValue = mv_arrObjFields(intLoop).FieldValue

                            strFieldName = mv_arrObjFields(intLoop).ColumnName
                            If String.Compare(strDataType, "N") = 0 Then
                                ' Numeric text has its commas removed first, so "1,250,000"
                                ' reaches gf_Cdbl as "1250000".
                                drOldInput(strFieldName) = gf_Cdbl(strFieldValue.Replace(",", "").Trim())
                            ElseIf String.Compare(strDataType, "D") = 0 Then
                                drOldInput(strFieldName) = DDMMYYYY_SystemDate(strFieldValue.Trim())
                            Else
                                drOldInput(strFieldName) = strFieldValue.Trim()
                            End If
                            Exit For
                        End If
                    Else

                        If String.Compare(dc.ColumnName, mv_arrObjFields(intLoop).FieldName) = 0 Then
                            '4. kiem tra neu duoc goi tu OD thi gan lai gia tri cho sau do.
                            strFieldType = mv_arrObjFields(intLoop).FieldType
                            strDataType = mv_arrObjFields(intLoop).DataType
                            strFieldValue = mv_arrObjFields(intLoop).FieldValue

                            strFieldName = mv_arrObjFields(intLoop).FieldName
                            If String.Compare(strDataType, "N") = 0 Then
                                drOldInput(strFieldName) = gf_Cdbl(strFieldValue.Replace(",", "").Trim())
                            ElseIf String.Compare(strDataType, "D") = 0 Then
                                drOldInput(strFieldName) = DDMMYYYY_SystemDate(strFieldValue.Trim())
                            Else
                                drOldInput(strFieldName) = strFieldValue.Trim()
                            End If
                            Exit For
                        End If

                    End If
                Next

            Next

            ' mv_dsOldInput ends up with a single row representing the values as loaded.
            mv_dsOldInput.Tables(0).Rows.Add(drOldInput)

        Catch ex As Exception
            ' strSearchSQL is set only in the CFSY02 branch, so for other tables this line is empty.
            Dim strMessage As String = "Error source: " & strProcName & vbNewLine & "Error code: " & lngErrCode.ToString() & vbNewLine & "Error message: " & ex.Message & vbNewLine & strSearchSQL
            ' Failures are written to the error log and swallowed, so callers continue with
            ' whatever state the fields reached.
            LogError.Write(strMessage, EventLogEntryType.Error)
        Finally
            ObjClass = Nothing
            xmlDocument = Nothing

        End Try

    End Sub


    ''' <summary>
    ''' Fills the grid on each grid-type tab, or only the tab named by pv_strRefeshTab when one is
    ''' given. It fetches the grid's search definition, substitutes placeholders into its SQL, and
    ''' loads the result.
    ''' </summary>
    Private Sub LoadDetailData(Optional ByVal pv_strRefeshTab As String = "")
        Dim i As Integer
        Dim ctlControl As System.Windows.Forms.Control
        Dim lngErrCode As Long = 0
        Dim strTabName As String
        Dim strProcName As String = "AppCore.frmMaster." & ObjectName & ".LoadDetailData"
        Dim strMessage As String
        Dim strObjName, strTabTag As String
        Dim strDefaultWhere As String
        Dim strTabType, strJoinWhere, strOrginWhere, strSqlSuffix As String
        Dim strSearchCode As String
        Dim strXMLOutput As String
        Dim strSQLField As String
        Dim ctlChild As System.Windows.Forms.Control
        Dim objdeliveryclass As BDSDeliveryManagement = New BDSDeliveryManagement()
        Dim xmlDocument As New XmlDocument()
        Try
            If tabMaster.TabPages.Count > 0 Then
                For i = 0 To tabMaster.TabPages.Count - 1
                    ' Kiem tra xem Tab nao co Khoi Group thi xu ly
                    strTabTag = CStr(tabMaster.TabPages(i).Tag)
                    strTabName = tabMaster.TabPages(i).Name
                    strTabType = strTabTag.Substring(0, 1)
                    strSearchCode = strTabTag.Substring(2)
                    strSearchCode = strSearchCode.Replace("]", String.Empty)
                    ' Tabs of type "N" are never loaded. An empty refresh name loads every other
                    ' tab, and otherwise only the tab whose Name matches is loaded.
                    If strTabType <> "N" And ((pv_strRefeshTab.Trim.Length = 0) Or (String.Compare(pv_strRefeshTab, strTabName) = 0)) Then

                        strDefaultWhere = "SELECT * " & _
                                                   "FROM V_SEARCHCD " & _
                                                   "WHERE 0=0 "
                        ' SEARCHCODE is uppercased in SQL but the tag's code is not, so the code
                        ' in the Tag must already be uppercase to match.
                        strJoinWhere = " UPPER(SEARCHCODE) = '" & strSearchCode.Replace("'", "''") & "' " & _
                                    "ORDER BY POSITION"

                        ' Requests the field definitions of the search code, ordered by POSITION.
                        ' The reply in strXMLOutput is what LoadGridExSchema reads.
                        strXMLOutput = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SY.SEARCHFLD", "INQUIRY", strDefaultWhere,
                                                       strJoinWhere, "", "", "", "", "", "", "T", "", "", "VN")

                        objdeliveryclass.Message(strXMLOutput)

                        ' Neu la nhom detail thi xu ly
                        For Each ctlControl In tabMaster.TabPages(i).Controls
                            ' The detail panel must be named "pn" followed by the tab's Name.
                            If ctlControl.Name = "pn" & strTabName Then Exit For
                        Next
                        ' Only type "G" tabs go on to load a grid, and only GridEx children of the
                        ' panel are filled.
                        If strTabType = "G" Then
                            For Each ctlChild In ctlControl.Controls
                                If TypeOf ctlChild Is GridEx Then
                                    ' LoadGridExSchema sets up the grid's columns from the
                                    ' definition reply. The object name, base SQL and suffix it
                                    ' leaves in the three variables drive the data query below.
                                    LoadGridExSchema(CType(ctlChild, GridEx), strXMLOutput, strObjName, strOrginWhere, strSqlSuffix)
                                    ' An empty base SQL means the grid is left without data.
                                    If strOrginWhere.Trim.Length > 0 Then
                                        strOrginWhere = strOrginWhere & vbNewLine & strSqlSuffix
                                        ' Placeholders are replaced in the SQL text: the
                                        ' quote-doubled key value, the object name, the module
                                        ' code and the parent module.
                                        strOrginWhere = strOrginWhere.Replace("<$KEYVAL>", Replace(KeyFieldValue, "'", "''"))
                                        strOrginWhere = strOrginWhere.Replace("<$OBJNAME>", ObjectName)
                                        strOrginWhere = strOrginWhere.Replace("<$MODCODE>", ModuleCode)
                                        strOrginWhere = strOrginWhere.Replace("<$PARENTMOD>", ParentModule)
                                        ' When both BranchId and TellerId are "0001", <$SUPERID>
                                        ' becomes "Y" and the branch and teller placeholders
                                        ' become "%". Every other user gets "N" and their own ids.
                                        If String.Compare(BranchId, "0001") = 0 And String.Compare(TellerId, "0001") = 0 Then
                                            strOrginWhere = strOrginWhere.Replace("<$SUPERID>", "Y")
                                            strOrginWhere = strOrginWhere.Replace("<$BRID>", "%")
                                            strOrginWhere = strOrginWhere.Replace("<$TLID>", "%")
                                        Else
                                            strOrginWhere = strOrginWhere.Replace("<$SUPERID>", "N")
                                            strOrginWhere = strOrginWhere.Replace("<$BRID>", BranchId)
                                            strOrginWhere = strOrginWhere.Replace("<$TLID>", TellerId)
                                        End If

                                        ' The finished SQL is sent as an inquiry, and its reply is
                                        ' passed straight to FillDataGrid.
                                        strXMLOutput = BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "SA.ALLCODE", "INQUIRY", strOrginWhere, "", "", "", "", "", "", "", "T", "", "", "VN")
                                        objdeliveryclass.Message(strXMLOutput)
                                        FillDataGrid(CType(ctlChild, GridEx), strXMLOutput, "", "", "", 0, 0, 0)
                                        ' The grid's Tag is stored as the group's key field, at
                                        ' the same index as the tab.
                                        mv_arrObjGroups(i).KEYFIELD = CStr(ctlChild.Tag)
                                        mv_arrObjGroups(i).OBJNAME = strObjName
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If

        Catch ex As Exception
            ' Errors are logged and not rethrown, so one failing tab stops the remaining tabs from
            ' loading.
            strMessage = "Error source: " & strProcName & vbNewLine & "Error code: " & lngErrCode.ToString() & vbNewLine & "Error message: " & ex.Message & vbNewLine & strSQLField
            LogError.Write(strMessage, EventLogEntryType.Error)
        Finally
            xmlDocument = Nothing
            objdeliveryclass = Nothing
        End Try
    End Sub
#End Region


End Class
