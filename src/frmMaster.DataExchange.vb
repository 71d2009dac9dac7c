' Moves data between the master form's controls and an in-memory DataSet. On save, DoDataExchange
' captures the screen into the field array mv_arrObjFields, has PrepareDataSet rebuild mv_dsInput
' with one typed column per updatable field, fills one row from the array and stops the save when
' a mandatory visible field is empty; otherwise it pushes values back to the screen.
' GetControlValue walks a control tree recursively and copies tagged control values into a DataRow
' by column name. The field array is the shared state: each entry gives a field's names, type
' codes, flags and tab, group and control position. DoFillReturnValue fetches GL accounts through
' a lookup message and lists them in a ListView, optionally filtered by currency.
Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the input DataSet built on save; PrepareDataSet disposes and replaces it, so each save
    ''' starts from a fresh table named by TableName holding a single row.
    ''' </summary>
    Protected mv_dsInput As DataSet

    ''' <summary>
    ''' Method lay gia tri tu cac control tren form giao dien vao datarow
    ''' </summary>
    Private Sub GetControlValue(ByRef pv_dr As DataRow, ByVal pv_ds As DataSet, ByVal pv_ctrl As Control)
        ' Recursively copies values from tagged controls under pv_ctrl into pv_dr, matching each
        ' control's Tag to a column of the first table of pv_ds without regard to case. pv_dr must
        ' belong to a table with those columns, since values are written by Tag name; a control
        ' whose Tag matches no column is left out.
        Dim v_ctrlControl As Control
        Dim v_ctrlControl1 As Control
        Dim v_dtcFieldInTable As DataColumn
        Dim v_strFieldType As String
        Dim v_lngErrCode As Long = 0
        ' The error source joins the declaring type, ObjectName and method name, so the log line
        ' shows which form instance failed.
        Dim v_strERROR_SOURCE As String = System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName & "." & ObjectName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim v_DataType As String
        Dim v_iCount As Integer
        Try
            ' Tab controls and tab pages hold other controls rather than values, so the method
            ' recurses into each page; GroupBoxes are handled the same way further down.
            For Each v_ctrlControl In pv_ctrl.Controls
                If TypeOf v_ctrlControl Is TabControl Then
                    For Each v_ctrlControl1 In CType(v_ctrlControl, TabControl).TabPages
                        GetControlValue(pv_dr, pv_ds, v_ctrlControl1)
                    Next
                ElseIf TypeOf v_ctrlControl Is TabPage Then
                    GetControlValue(pv_dr, pv_ds, v_ctrlControl)
                Else
                    ' For a value control, columns are scanned until one matches its Tag; each
                    ' matching branch ends the scan with Exit For once the value is written, so a
                    ' control fills at most one column.
                    For Each v_dtcFieldInTable In pv_ds.Tables(0).Columns
                        If TypeOf v_ctrlControl Is System.Windows.Forms.TextBox Then
                            If UCase(v_dtcFieldInTable.ColumnName) = UCase(CType(v_ctrlControl, System.Windows.Forms.TextBox).Tag) Then
                                v_strFieldType = String.Empty
                                v_DataType = String.Empty
                                ' Looks up the field definition for this Tag to learn its field
                                ' type (T or M) and data type; if no entry matches, both stay
                                ' empty and no branch below writes the value.
                                For v_iCount = 0 To UBound(mv_arrObjFields) - 1
                                    If UCase(CType(v_ctrlControl, System.Windows.Forms.TextBox).Tag) = mv_arrObjFields(v_iCount).FieldName Then
                                        v_strFieldType = mv_arrObjFields(v_iCount).FieldType
                                        v_DataType = mv_arrObjFields(v_iCount).DataType
                                        Exit For
                                    End If
                                Next
                                ' A blank numeric text field is written as "0", so a column built
                                ' as Double for data type N receives a number rather than an empty
                                ' string.
                                If v_strFieldType = "T" And v_DataType = "N" Then
                                    If Trim(CType(v_ctrlControl, Windows.Forms.TextBox).Text) = "" Then
                                        pv_dr.Item(CType(v_ctrlControl, Windows.Forms.TextBox).Tag) = "0"
                                    Else
                                        pv_dr.Item(CType(v_ctrlControl, Windows.Forms.TextBox).Tag) = Trim(CType(v_ctrlControl, Windows.Forms.TextBox).Text)
                                    End If
                                ElseIf v_strFieldType = "T" And Not v_DataType = "N" Then
                                    pv_dr.Item(CType(v_ctrlControl, Windows.Forms.TextBox).Tag) = Trim(CType(v_ctrlControl, Windows.Forms.TextBox).Text)
                                ElseIf v_strFieldType = "M" And v_DataType = "N" Then
                                    ' Thousands separators are stripped from masked numeric input,
                                    ' e.g. "1,250,000" is written as "1250000".
                                    pv_dr.Item(CType(v_ctrlControl, FlexMaskEditBox).Tag) = Replace(CType(v_ctrlControl, FlexMaskEditBox).Text, ",", "").Trim()
                                ElseIf v_strFieldType = "M" Then
                                    pv_dr.Item(CType(v_ctrlControl, FlexMaskEditBox).Tag) = CType(v_ctrlControl, FlexMaskEditBox).Text.Trim()
                                End If
                                Exit For
                            End If
                        ElseIf TypeOf v_ctrlControl Is FlexMaskEditBox Then
                            If UCase(v_dtcFieldInTable.ColumnName) = UCase(CType(v_ctrlControl, FlexMaskEditBox).Tag) Then
                                pv_dr.Item(CType(v_ctrlControl, FlexMaskEditBox).Tag) = Trim(CType(v_ctrlControl, FlexMaskEditBox).Text)
                                Exit For
                            End If
                        ElseIf TypeOf v_ctrlControl Is DateTimePicker Then
                            If UCase(v_dtcFieldInTable.ColumnName) = UCase(CType(v_ctrlControl, DateTimePicker).Tag) Then
                                ' An unchecked picker writes a fixed early date instead of its
                                ' value, so the column always receives a date.
                                If CType(v_ctrlControl, DateTimePicker).Checked Then
                                    ' The checked value is written as text via CStr, leaving
                                    ' conversion to the column's type to the DataRow.
                                    pv_dr.Item(CType(v_ctrlControl, DateTimePicker).Tag) = Trim(CStr(CType(v_ctrlControl, DateTimePicker).Value))
                                Else
                                    pv_dr.Item(CType(v_ctrlControl, DateTimePicker).Tag) = CDate("01/01/1753")
                                End If
                                Exit For
                            End If
                        ElseIf TypeOf v_ctrlControl Is ComboBoxEx Then
                            If UCase(v_dtcFieldInTable.ColumnName) = UCase(CType(v_ctrlControl, ComboBoxEx).Tag) Then
                                ' The combo's SelectedValue, not its displayed text, is written;
                                ' CStr turns a Nothing selection into an empty string.
                                pv_dr.Item(CType(v_ctrlControl, ComboBoxEx).Tag) = Trim(CStr(CType(v_ctrlControl, ComboBoxEx).SelectedValue))
                                Exit For
                            End If
                        ElseIf TypeOf v_ctrlControl Is System.Windows.Forms.PictureBox Then
                            If UCase(v_dtcFieldInTable.ColumnName) = UCase(CType(v_ctrlControl, System.Windows.Forms.PictureBox).Tag) Then
                                ' Images are stored as the string that GetStringFromImage builds
                                ' from the PictureBox.
                                pv_dr.Item(CType(v_ctrlControl, System.Windows.Forms.PictureBox).Tag) = GetStringFromImage(CType(v_ctrlControl, System.Windows.Forms.PictureBox))
                                Exit For
                            End If
                        ElseIf TypeOf v_ctrlControl Is System.Windows.Forms.GroupBox Then
                            ' This check sits inside the column loop with no Exit For, so the
                            ' GroupBox's children are visited once for each column of the table,
                            ' writing the same values each time.
                            GetControlValue(pv_dr, pv_ds, v_ctrlControl)
                        End If
                    Next
                End If
            Next
        Catch ex As Exception
            ' Errors are logged and rethrown, so the caller does not take a partly filled row.
            CommonLibrary.LogError.Write("Error source: " & v_strERROR_SOURCE & "-" & pv_ctrl.Name & vbNewLine & "Error code: " & v_lngErrCode.ToString & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            ' Rethrowing ends the traversal at the first failing control; each enclosing recursion
            ' level also logs and rethrows, so one error can produce one log entry per nesting
            ' level.
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Method thuc hien khoi tao noi dung cua dataset truyen vao man hinh trung gian
    ''' </summary>
    Private Sub PrepareDataSet(ByRef pv_ds As DataSet)
        ' Rebuilds pv_ds from scratch as a DataSet named INPUT with a single table named
        ' TableName, adding one typed column per field whose TagUpdate is "Y". It is ByRef so the
        ' caller's variable, such as mv_dsInput, ends up pointing to the new DataSet.
        Dim v_lngErrCode As Long = 0
        Dim v_strERROR_SOURCE As String = System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName & "." & ObjectName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim v_dtcColum As DataColumn
        Dim v_iCount As Integer
        Dim v_strFieldName As String
        Try
            If Not pv_ds Is Nothing Then
                pv_ds.Dispose()
            End If
            pv_ds = New DataSet("INPUT")
            pv_ds.Tables.Add(TableName)
            For v_iCount = 0 To UBound(mv_arrObjFields) - 1
                If String.Compare(mv_arrObjFields(v_iCount).TagUpdate, "Y") = 0 Then
                    ' Sub-fields name their column by ColumnName and other fields by FieldName,
                    ' the same names DoDataExchange uses when it fills the row.
                    If mv_arrObjFields(v_iCount).SubField = "Y" Then
                        v_strFieldName = mv_arrObjFields(v_iCount).ColumnName
                    Else
                        v_strFieldName = mv_arrObjFields(v_iCount).FieldName
                    End If
                    ' Names already present are skipped, so when several fields map to one column
                    ' only the first decides its type.
                    If Not pv_ds.Tables(0).Columns.Contains(v_strFieldName.Trim) Then
                        v_dtcColum = New DataColumn(v_strFieldName)
                        ' Type codes map C to String, D to DateTime and N to Double; any other
                        ' code falls back to String.
                        Select Case mv_arrObjFields(v_iCount).DataType
                            Case "C" 'string
                                v_dtcColum.DataType = Type.GetType("System.String")
                            Case "D" 'date
                                v_dtcColum.DataType = Type.GetType("System.DateTime")
                            Case "N" 'numeric
                                v_dtcColum.DataType = Type.GetType("System.Double")
                            Case Else 'string
                                v_dtcColum.DataType = Type.GetType("System.String")
                        End Select
                        pv_ds.Tables(0).Columns.Add(v_dtcColum)
                    End If
                End If
            Next
        Catch ex As Exception
            ' Errors are only logged here, not rethrown, so the caller goes on with whatever state
            ' pv_ds had reached.
            CommonLibrary.LogError.Write("Error source: " & v_strERROR_SOURCE & vbNewLine & "Error code: " & v_lngErrCode.ToString & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
        End Try
    End Sub

    ''Hàm này thực hiện việc hiển thị giá trị lên giao diện
    ''Nếu pv_blnSaved=True thực hiện chuyển giá trị từ giao diện vào table
    ''Nếu pv_blnSaved=False thực hiện hiển thị giá trị lên giao diện
    Private Function DoDataExchange(Optional ByVal pv_blnSaved As Boolean = False) As Boolean
        Dim v_ctrlControl As Control
        Dim i, c As Integer
        Dim v_dtcColumn As DataColumn
        Dim v_dtrRow As DataRow
        Dim v_lngErrCode As Long = 0
        Dim v_pnlTab As Panel
        Dim v_intGroupIndex As Integer
        Dim v_strColName As String
        Dim v_strFieldType As String
        Dim v_strDataType As String
        Dim v_strFieldValue As String
        Dim v_strERROR_SOURCE As String = System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.FullName & "." & ObjectName & "." & System.Reflection.MethodBase.GetCurrentMethod.Name
        Dim v_TabIndex As Integer
        Try
            ' With pv_blnSaved True it fills one new row of mv_dsInput and returns False if a
            ' mandatory visible field is empty or an exception occurs; with False it only calls
            ' FillMasterData2Screen. True is returned otherwise.
            If pv_blnSaved Then
                ' Neu la save thi can input du lieu tu form vao dataset theo dang for...next
                '1. Copy tu man hinh len mang
                '2. Tao ra DataSet va mang se doc vao Dataset
                CaptureMasterDataFromScreen()
                ' The row below is filled from each entry's FieldValue in the array, not read from
                ' the controls, so the capture step must come first.
                PrepareDataSet(mv_dsInput)
                v_dtrRow = mv_dsInput.Tables(0).NewRow()
                c = UBound(mv_arrObjFields)
                ' For each column, the field array is scanned for the first entry that maps to it.
                For Each v_dtcColumn In mv_dsInput.Tables(0).Columns
                    For i = 0 To c - 1
                        v_TabIndex = mv_arrObjFields(i).TabIndex
                        v_intGroupIndex = mv_arrObjFields(i).GroupIndex
                        ' Locates the entry's control by position: the tab page at TabIndex, the
                        ' panel at GroupIndex within it, then ControlIndex within that panel. This
                        ' runs for every entry scanned, before the match test, so those indices
                        ' must be valid for all of them.
                        v_pnlTab = tabMaster.TabPages(v_TabIndex).Controls(v_intGroupIndex)
                        v_ctrlControl = v_pnlTab.Controls(mv_arrObjFields(i).ControlIndex)
                        ' A sub-field matches only when its ColumnName equals this column and the
                        ' value of its parent field PDefName joined with ColumnName equals its
                        ' FieldName, e.g. parent value "AB" and ColumnName "X" match FieldName
                        ' "ABX". Ordinary fields match on FieldName alone.
                        If (mv_arrObjFields(i).SubField = "Y" And String.Compare(GetFieldValueByName(mv_arrObjFields(i).PDefName) & mv_arrObjFields(i).ColumnName, mv_arrObjFields(i).FieldName) = 0 And String.Compare(v_dtcColumn.ColumnName, mv_arrObjFields(i).ColumnName) = 0) _
                        Or (Not mv_arrObjFields(i).SubField = "Y" And String.Compare(v_dtcColumn.ColumnName, mv_arrObjFields(i).FieldName) = 0) Then
                            v_strFieldType = mv_arrObjFields(i).FieldType
                            v_strDataType = mv_arrObjFields(i).DataType
                            v_strFieldValue = mv_arrObjFields(i).FieldValue
                            ' A missing FieldValue becomes an empty string, so the length and Trim
                            ' calls below do not fail on Nothing.
                            v_strFieldValue = CType(IIf(v_strFieldValue Is Nothing, "", v_strFieldValue), String)
                            If mv_arrObjFields(i).SubField = "Y" Then
                                v_strColName = mv_arrObjFields(i).ColumnName
                            Else
                                v_strColName = mv_arrObjFields(i).FieldName
                            End If
                            ' Mandatory checks apply only to visible fields: a ComboBox gets the
                            ' select-a-value message, other controls the general mandatory
                            ' message, with @ in the resource text replaced by the caption in the
                            ' user's language. Validation stops at the first empty field and no
                            ' row is added.
                            If mv_arrObjFields(i).Mandatory And TypeOf v_ctrlControl Is ComboBox And mv_arrObjFields(i).Visible And v_strFieldValue.Trim.Length = 0 Then
                                If UserLanguage = "EN" Then
                                    MsgBox(Replace(ResourceManager.GetString("ERR_COMBOBOX_SELECTVALUE"), "@", mv_arrObjFields(i).EnCaption), MsgBoxStyle.Information, "FlexCustodian")
                                Else
                                    MsgBox(Replace(ResourceManager.GetString("ERR_COMBOBOX_SELECTVALUE"), "@", mv_arrObjFields(i).Caption), MsgBoxStyle.Information, "FlexCustodian")
                                End If
                                DoDataExchange = False
                                Exit Function
                            ElseIf mv_arrObjFields(i).Mandatory And mv_arrObjFields(i).Visible And v_strFieldValue.Trim.Length = 0 Then
                                If UserLanguage = "EN" Then
                                    MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(i).EnCaption), MsgBoxStyle.Information, "FlexCustodian")
                                Else
                                    MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(i).Caption), MsgBoxStyle.Information, "FlexCustodian")
                                End If
                                DoDataExchange = False
                                Exit Function
                            ElseIf String.Compare(v_strDataType, "N") = 0 Then
                                ' Commas are removed before gf_Cdbl converts the value, e.g.
                                ' "1,234.5" becomes "1234.5".
                                v_dtrRow.Item(v_strColName) = CommonLibrary.modCommond.gf_Cdbl(v_strFieldValue.Replace(",", "").Trim())
                            ElseIf String.Compare(v_strDataType, "D") = 0 Then
                                ' An empty date falls back to BusDate; both paths pass through
                                ' DDMMYYYY_SystemDate before being stored.
                                If v_strFieldValue.Trim.Length = 0 Then
                                    v_dtrRow.Item(v_strColName) = CommonLibrary.modCommond.DDMMYYYY_SystemDate(BusDate)
                                Else
                                    v_dtrRow.Item(v_strColName) = CommonLibrary.modCommond.DDMMYYYY_SystemDate(v_strFieldValue.Trim)
                                End If
                            Else
                                v_dtrRow.Item(v_strColName) = v_strFieldValue.Trim
                            End If
                            ' Only the first matching entry fills the column; a column with no
                            ' matching entry keeps the new row's default value.
                            Exit For
                        End If
                    Next i
                Next
                ' The row is added only after every column is processed; an early return leaves
                ' mv_dsInput with an empty table.
                mv_dsInput.Tables(0).Rows.Add(v_dtrRow)
            Else
                FillMasterData2Screen()
            End If
            Return True
        Catch ex As Exception
            ' The message shows the array index and column name being processed when the exception
            ' occurred.
            MsgBox(ex.Message & vbNewLine & i & vbTab & v_strColName)
            Return False
        End Try
    End Function

    ''Dùng để thiết lập trạng thái của form
    Private Sub ShowScreenByStatus()
    End Sub


    ''Dùng để nạp danh sách tài khoản GL của phân hệ vào ListView
    Private Sub DoFillReturnValue(ByVal v_strGLGRP As String, ByVal v_strModCode As String, ByVal v_ctrlAccountEntries As ListView, Optional ByVal v_strCurrency As String = "")
        Dim v_columnAccountName As ColumnHeader
        Dim v_columnAccountNo As ColumnHeader
        Dim v_subItems() As String
        Dim v_item As ListViewItem
        Dim xmlNodeList As Xml.XmlNodeList
        Dim v_strAcctno As String
        Dim v_strAcname As String
        Dim v_strKeyName As String
        Dim v_strValueName As String
        Dim v_strSQLstr As String
        Dim v_request As String
        Dim v_objDelivery As BDSDeliveryManagement
        Dim xmlDoc As System.Xml.XmlDocument
        Dim v_i As Integer
        Dim v_j As Integer

        ' The caller's currency is kept in this copy because v_strCurrency itself is overwritten
        ' from the first account read; only this copy drives the filter.
        Dim v_Currency As String = v_strCurrency
        Try
            ' Builds a lookup query for the module and GL group and sends it as an inquiry
            ' message, then rebuilds the ListView with ACNAME and ACCTNO columns. Single quotes in
            ' both inputs are doubled so they stay inside the SQL string literals.
            v_strSQLstr = "SELECT ACNAME ,ACCTNO FROM GLREF WHERE APPTYPE='" & Replace(v_strModCode, "'", "''") & "' AND GLGRP ='" & Replace(v_strGLGRP, "'", "''") & "' ORDER BY ACNAME "
            v_request = CommonLibrary.modCommond.BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SA.LOOKUP", "INQUIRY", v_strSQLstr, "", "", "", "", "", "", "", "T", "", "", "VN")

            v_objDelivery = New BDSDeliveryManagement
            ' The rows are read below from v_request as it stands after this call returns.
            v_objDelivery.Message(v_request)
            xmlDoc = New System.Xml.XmlDocument
            xmlDoc.LoadXml(v_request)

            ' Clear removes both columns and items, so the two column headers are added again on
            ' each call.
            v_ctrlAccountEntries.Clear()
            v_columnAccountName = New ColumnHeader
            v_columnAccountName.Text = "ACNAME"
            v_columnAccountName.Width = BTN_WIDTH
            v_ctrlAccountEntries.Columns.Add(v_columnAccountName)

            v_columnAccountNo = New ColumnHeader
            v_columnAccountNo.Text = "ACCTNO"
            v_columnAccountNo.Width = 120
            v_ctrlAccountEntries.Columns.Add(v_columnAccountNo)

            ReDim v_subItems(2)
            v_ctrlAccountEntries.Items.Clear()
            xmlDoc.LoadXml(v_request)
            xmlNodeList = xmlDoc.SelectNodes("/ObjectMessage/ObjData")              'Dataset
            v_ctrlAccountEntries.Items.Clear()              'clear 
            For v_i = 0 To xmlNodeList.Count - 1
                v_strKeyName = Nothing
                ' Each ObjData node is one row; its children carry the column name in the fldname
                ' attribute and the value in their text.
                For v_j = 0 To xmlNodeList.Item(v_i).ChildNodes.Count - 1
                    With xmlNodeList.Item(v_i).ChildNodes.Item(v_j)
                        v_strValueName = Trim(.InnerText) 'Value
                        v_strKeyName = CType(.Attributes.GetNamedItem("fldname"), Xml.XmlAttribute).Value 'Key value
                        Select Case Trim(v_strKeyName)     'get account name and number in the Message
                            Case "ACNAME"
                                v_strAcname = v_strValueName
                            Case "ACCTNO"
                                v_strAcctno = v_strValueName
                                If v_i = 0 Then
                                    v_strCurrency = Mid(v_strAcctno, 5, 2)
                                End If

                        End Select
                    End With
                Next
                ' When a currency was passed, only accounts whose fifth and sixth characters equal
                ' it are listed; e.g. with "01", ACCTNO "1111010000" gives Mid = "01" and is kept.
                ' An empty currency lists every row.
                If v_Currency <> "" Then
                    If Mid(v_strAcctno, 5, 2) = v_Currency Then
                        v_subItems(0) = v_strAcname
                        v_subItems(1) = v_strAcctno
                        v_item = New ListViewItem(v_subItems)
                        v_ctrlAccountEntries.Items.Add(v_item)
                    End If
                Else
                    v_subItems(0) = v_strAcname
                    v_subItems(1) = v_strAcctno
                    v_item = New ListViewItem(v_subItems)
                    v_ctrlAccountEntries.Items.Add(v_item)
                End If

            Next v_i
        Catch ex As Exception
            ' On any failure the list is shown with whatever rows were loaded before the error,
            ' and the error is logged and shown.
            CommonLibrary.LogError.Write("Error source: AppCore.frmMaster." & ObjectName & ".DoFillReturnValue" & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
            v_ctrlAccountEntries.Visible = True
            Exit Sub
        End Try
    End Sub

End Class
