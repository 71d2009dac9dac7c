' Handles the data-entry form's field events and lookup helpers, driven by the array of field
' definitions whose index each data control carries in its Tag. When a combo changes, the handler
' stores the value and re-enables, disables or recolours dependent controls. It also reloads child
' combos through lookup messages sent by BDSDeliveryManagement and refreshes description fields.
' Validation checks mandatory, numeric, date and lookup rules before focus may leave a control,
' and both handlers end by calling ExecFldval. FillDataCombo binds a combo from the VALUE/DISPLAY
' rows of an ObjectMessage, and GetInventoryValue builds a code from a format with placeholders
' and a server-issued sequence number.
Imports CommonLibrary
Imports System.Configuration
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine
Imports System.Drawing.Printing
Imports System.Text
Imports System.Xml
Imports SendFiles
Imports System.ComponentModel
Imports System.Resources

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Raised while a combo is filled in code; the change handler exits at once while it is set, so
    ''' a programmatic refill does not cascade into further dependent refills.
    ''' </summary>
    Dim mv_blnIsLoading As Boolean
    ''' <summary>
    ''' Field definitions, one per data control; a control's Tag holds its index here, and its name
    ''' is PREFIXED_MSKDATA followed by the field name.
    ''' </summary>
    Protected mv_arrObjFields() As CFieldMaster

    ''' <summary>
    ''' Last value chosen in the GLGRP combo, kept so a later CCYCD change can refill list views
    ''' with both values.
    ''' </summary>
    Dim mv_strGLGRP As String
    ''' <summary>
    ''' Last value chosen in the CCYCD combo, passed together with mv_strGLGRP whenever either of
    ''' them changes.
    ''' </summary>
    Dim mv_strCCYCD As String

#Region "The combo get focus"
    ''' <summary>
    ''' Reacts to a data combo's new selection. It records the value on the field definition, walks
    ''' the other fields to apply dependencies that point at this field, runs the DFTYPE/RRTYPE
    ''' cross checks and finally calls ExecFldval.
    ''' </summary>
    Private Sub cboData_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim intRow As Integer
            Dim blnSubAddress As Boolean
            Dim cbo As ComboBoxEx
            Dim arrLen As Integer
            Dim ctrlField As Control
            Dim intFieldIndex As Integer
            Dim strParentField As String
            Dim strCurFieldValue As String
            Dim strTagvalue As String
            Dim strTaglistData As String
            Dim strFieldname As String
            Dim strOriginvalue As String
            Dim strValuefield As String
            Dim obj As BDSDeliveryManagement
            Dim blnNeedFocusInControl As Boolean
            Dim strLookupValues As String
            Dim strFLDNAME As String
            Dim strFLDVALUE As String
            Dim strXML As String
            Dim xmlDOMObjData As XmlDocument
            Dim strLookupTag As String
            Dim strSearchCode As String
            Dim strObjMsg As String
            Dim strResult As String
            Dim strSearchXmlmsg As String


            blnNeedFocusInControl = False
            ' Programmatic refills set this flag around FillComboEx, so the change events they
            ' raise are ignored here.
            If mv_blnIsLoading Then Exit Sub
            obj = New BDSDeliveryManagement
            strValuefield = ""

            xmlDOMObjData = New XmlDocument

            ' Only data combos, named with PREFIXED_MSKDATA, take part in the lookup refresh; any
            ' other sender goes straight to the general combo logic.
            If InStr(CType(sender, Control).Name, PREFIXED_MSKDATA) > 0 And TypeOf sender Is ComboBoxEx Then
                intFieldIndex = CType(sender, Control).Tag
                If Not mv_arrObjFields(intFieldIndex) Is Nothing Then
                    strSearchCode = CType(sender, ComboBoxEx).SelectedValue


                    strFieldname = Mid(CType(sender, Control).Name, Len(PREFIXED_MSKDATA) + 1)
                    'IF THE DATA TYPE IS LOOKUP THEN FILLED THE LOOKUP DATA INSTEAD OF DEFINITION.DATA  
                    If mv_arrObjFields(intFieldIndex).LookUp = "Y" And InStr(Me.ActiveControl.Name, PREFIXED_MSKDATA) > 0 Then

                        strLookupTag = mv_arrObjFields(intFieldIndex).LookupList
                        ' For a lookup field, and only while focus sits on a data control, the
                        ' LookupList tag is sent as an SA.LOOKUP inquiry and the reply is handed
                        ' to FillLookupData with the selected code and the VALUE column.
                        strSearchXmlmsg = BuildXMLObjMsg("", BranchId, "", TellerId, "Y",
                                                                      "O", "SA.LOOKUP", "INQUIRY", strLookupTag, "", "", "", "", "", "", "", "T", "", "", "VN")
                        obj.Message(strSearchXmlmsg)

                        ' strSearchXmlmsg is read back after Message as the reply, so the same
                        ' variable carries both the request and the result.
                        strResult = strSearchXmlmsg
                        FillLookupData(strFieldname, strSearchCode, strResult, "VALUE")
                    End If


                End If

            End If

            If TypeOf sender Is ComboBoxEx Then
                cbo = CType(sender, ComboBoxEx)
                ' SelectedIndex -1 means nothing is chosen, so no value is stored and no
                ' dependents are touched.
                If cbo.SelectedIndex <> -1 Then
                    strValuefield = CType(cbo.SelectedValue, String).Trim
                    intFieldIndex = CType(sender, Control).Tag
                    strFieldname = mv_arrObjFields(intFieldIndex).FieldName
                    mv_arrObjFields(intFieldIndex).FieldValue = strValuefield
                    ' GLGRP and CCYCD are cached so that list views can be refilled with the
                    ' current pair, even when only one of them changed.
                    If strFieldname = "GLGRP" Then
                        mv_strGLGRP = strValuefield
                    ElseIf strFieldname = "CCYCD" Then
                        mv_strCCYCD = strValuefield
                    End If
                    arrLen = UBound(mv_arrObjFields)
                    For intRow = 0 To arrLen - 1
                        ctrlField = GetControlByIndex(intRow)
                        ' Every list-view field is refilled when either cached value changes; the
                        ' other cached value may still be unset if it was never chosen.
                        If strFieldname = "GLGRP" Or strFieldname = "CCYCD" Then
                            If mv_arrObjFields(intRow).ControlType = "L" Then
                                DoFillReturnValue(mv_strGLGRP, ModuleCode, CType(ctrlField, ListView), mv_strCCYCD)
                            End If
                        End If
                        ' Only fields whose TagField names the changed field are dependents; their
                        ' enabled state, colour and list data follow the new parent value.
                        If String.Compare(strFieldname, mv_arrObjFields(intRow).TagField) = 0 Then
                            'Tu dong an doi tuong con co thuoc tinh la TagField tuong ung
                            strTagvalue = mv_arrObjFields(intRow).TagValue.Trim
                            Dim intBracketPos As Integer
                            intBracketPos = mv_arrObjFields(intRow).TagValue.Trim().IndexOf("[")
                            ' A TagValue starting with a bracket lists the parent values that
                            ' enable the child. For example, TagValue "[A][B]" with parent value B
                            ' contains "[B]", so the child is enabled; with parent value C the
                            ' child is disabled and reset to its default.
                            If intBracketPos = 0 Then
                                If Not strTagvalue.IndexOf("[" & strValuefield & "]") < 0 Or strTagvalue.Trim.Length = 0 Then
                                    ' When ExeFlag is 2, a risk field stays disabled even if the
                                    ' parent value would enable it.
                                    If ExeFlag = 2 And mv_arrObjFields(intRow).RiskField = True Then
                                        ctrlField.Enabled = False
                                    Else
                                        ctrlField.Enabled = True
                                        ctrlField.BackColor = Color.White
                                    End If
                                    ' The colour marks how the field is filled: a search code is
                                    ' checked first, then a lookup list, and either one overrides
                                    ' the white set above.
                                    If Len(mv_arrObjFields(intRow).SearchCode) > 0 Then
                                        ctrlField.BackColor = Color.GreenYellow
                                    ElseIf Len(mv_arrObjFields(intRow).LookupList) > 0 Then
                                        ctrlField.BackColor = Color.Khaki
                                    End If
                                Else
                                    'Gan gia tri mac dinh
                                    ctrlField.Enabled = False
                                    ' A disabled child is greyed and given its DefaultValue, which
                                    ' is written back to FieldValue so the stored data matches
                                    ' what the control shows; with no default, the control keeps
                                    ' what it had.
                                    ctrlField.BackColor = Color.LightGray
                                    If (mv_arrObjFields(intRow).DefaultValue <> String.Empty) Then
                                        If (TypeOf ctrlField Is ComboBoxEx) Then
                                            CType(ctrlField, ComboBoxEx).SelectedValue = mv_arrObjFields(intRow).DefaultValue
                                            mv_arrObjFields(intRow).FieldValue = CType(ctrlField, ComboBoxEx).SelectedValue
                                        ElseIf (TypeOf ctrlField Is TextBox Or TypeOf ctrlField Is FlexMaskEditBox) Then
                                            ctrlField.Text = mv_arrObjFields(intRow).DefaultValue
                                            mv_arrObjFields(intRow).FieldValue = ctrlField.Text
                                        End If
                                    End If
                                End If
                            Else
                                ' Without a bracketed TagValue, including an empty one, the child
                                ' simply takes its configured Enabled flag.
                                ctrlField.Enabled = mv_arrObjFields(intRow).Enabled
                                ctrlField.BackColor = Color.White
                            End If
                            strTaglistData = mv_arrObjFields(intRow).TagListData.Trim
                            ' Only combo fields that have list data are refilled; when TagField is
                            ' set, the list is queried again from the server first.
                            If strTaglistData.Length > 0 And mv_arrObjFields(intRow).ControlType = "C" Then
                                'Muc dich: ho tro lookup
                                If mv_arrObjFields(intRow).TagField.Length > 0 Then
                                    ' <$TAGFIELD> is replaced with the parent field's current
                                    ' value and <$PARENTID> with ParentValue, so the inquiry is
                                    ' built for the new parent.
                                    strSearchCode = mv_arrObjFields(intRow).TagList.Trim.Replace("<$TAGFIELD>", GetFieldValueByName(mv_arrObjFields(intRow).TagField))
                                    strSearchCode = strSearchCode.Replace("<$PARENTID>", ParentValue)
                                    strSearchXmlmsg = BuildXMLObjMsg("", BranchId, "", TellerId, "N",
                                                                      "O", "SA.LOOKUP", "INQUIRY", strSearchCode, "", "", "", "", "", "", "", "T", "", "", "VN")
                                    obj.Message(strSearchXmlmsg)
                                    ' The reply replaces the cached TagListData, and FillComboEx
                                    ' then reads the new list from it.
                                    mv_arrObjFields(intRow).TagListData = strSearchXmlmsg
                                    strTaglistData = mv_arrObjFields(intRow).TagListData.Trim
                                End If

                                ' The flag suppresses this handler while the child combo is
                                ' repopulated; FillComboEx also receives the parent's value and
                                ' the user language.
                                mv_blnIsLoading = True
                                FillComboEx(strTaglistData, CType(ctrlField, ComboBoxEx), strValuefield, UserLanguage)
                                mv_blnIsLoading = False
                            End If
                        End If
                        ' A SubField marked Y whose PDefName is the changed field sets a flag, so
                        ' the first tab is switched once, after the loop, not once per field.
                        If mv_arrObjFields(intRow).SubField.Trim = "Y" And String.Compare(strFieldname, mv_arrObjFields(intRow).PDefName) = 0 Then
                            blnSubAddress = True
                        End If
                        'Relation definition - parent-child
                        If (mv_arrObjFields(intRow).DefDesc.Length > 0) Then
                            ' Fields with a DefDesc show a description rebuilt from their
                            ' definition, refreshed on every combo change whichever field changed.
                            ctrlField.Text = FillDefinitionDescription(intRow)
                        End If
                    Next intRow
                    If blnSubAddress Then
                        ToggleFirstTabBasicAdvancedShow(False)
                    End If
                End If
            End If
            ' When DFTYPE becomes L while RRTYPE shows the fixed text tested below, the user is
            ' told the RRTYPE value is invalid, and RRTYPE is focused and set to another fixed
            ' text; the caption language follows UserLanguage.
            If strFieldname = "DFTYPE" And strValuefield = "L" Then
                For intRow = 0 To arrLen - 1
                    If mv_arrObjFields(intRow).FieldName = "RRTYPE" Then
                        ctrlField = GetControlByIndex(intRow)
                        If ctrlField.Text.Trim() = "Giải ngân từ CI" Then
                            If UserLanguage = "EN" Then
                                MsgBox(Replace(ResourceManager.GetString("ERR_INVALID_VALUE"), "@", mv_arrObjFields(intRow).EnCaption), vbInformation, "FlexCustodian")
                            Else
                                MsgBox(Replace(ResourceManager.GetString("ERR_INVALID_VALUE"), "@", mv_arrObjFields(intRow).Caption), vbInformation, "FlexCustodian")
                            End If
                            ctrlField.Focus()
                            ctrlField.Text = "Nguồn công ty"
                        End If
                    End If
                Next
            End If

            ' Mirror of the DFTYPE check: when RRTYPE becomes O while DFTYPE shows the text tested
            ' below, DFTYPE is reported, focused and set to another fixed text.
            If strFieldname = "RRTYPE" And strValuefield = "O" Then
                For intRow = 0 To arrLen - 1
                    If mv_arrObjFields(intRow).FieldName = "DFTYPE" Then
                        ctrlField = GetControlByIndex(intRow)
                        If ctrlField.Text.Trim() = "Margin loan" Then
                            If UserLanguage = "EN" Then
                                MsgBox(Replace(ResourceManager.GetString("ERR_INVALID_VALUE"), "@", mv_arrObjFields(intRow).EnCaption), vbInformation, "FlexCustodian")
                            Else
                                MsgBox(Replace(ResourceManager.GetString("ERR_INVALID_VALUE"), "@", mv_arrObjFields(intRow).Caption), vbInformation, "FlexCustodian")
                            End If
                            ctrlField.Focus()
                            ctrlField.Text = "Forward on trading"
                        End If
                    End If
                Next
            End If


            ' The lookup refresh is repeated here, after the dependents and cross checks have been
            ' applied.
            If InStr(CType(sender, Control).Name, PREFIXED_MSKDATA) > 0 And TypeOf sender Is ComboBoxEx Then
                intFieldIndex = CType(sender, Control).Tag
                If Not mv_arrObjFields(intFieldIndex) Is Nothing Then
                    strSearchCode = CType(sender, ComboBoxEx).SelectedValue


                    strFieldname = Mid(CType(sender, Control).Name, Len(PREFIXED_MSKDATA) + 1)
                    'IF THE DATA TYPE IS LOOKUP THEN FILLED THE LOOKUP DATA INSTEAD OF DEFINITION.DATA  
                    If mv_arrObjFields(intFieldIndex).LookUp = "Y" And InStr(Me.ActiveControl.Name, PREFIXED_MSKDATA) > 0 Then

                        strLookupTag = mv_arrObjFields(intFieldIndex).LookupList
                        strSearchXmlmsg = BuildXMLObjMsg("", BranchId, "", TellerId, "Y",
                                                                      "O", "SA.LOOKUP", "INQUIRY", strLookupTag, "", "", "", "", "", "", "", "T", "", "", "VN")
                        obj.Message(strSearchXmlmsg)

                        strResult = strSearchXmlmsg
                        FillLookupData(strFieldname, strSearchCode, strResult, "VALUE")
                    End If


                End If

            End If
            ' ExecFldval runs last, after every value and dependent control above has been
            ' updated.
            ExecFldval()

        Catch ex As Exception
            ' Errors are shown to the user and not rethrown, so the form stays usable; a failed
            ' refill of a dependent combo does not leave the loading flag set.
            mv_blnIsLoading = False
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub
#End Region
#Region "The data get focus"

    ''' <summary>
    ''' Selects all the text on entry, so typing replaces the whole value; both masked and plain
    ''' text boxes are handled.
    ''' </summary>
    Public Overridable Sub mskData_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
            If TypeOf sender Is FlexMaskEditBox Then
                With CType(sender, FlexMaskEditBox)
                    .SelectionStart = 0
                    .SelectionLength = Len(.Text)
                End With
            ElseIf TypeOf sender Is TextBox Then
                With CType(sender, TextBox)
                    .SelectionStart = 0
                    .SelectionLength = Len(.Text)
                End With
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

#End Region

#Region "Validated"

    Public Overridable Sub mskData_Validated(ByVal sender As Object, ByVal e As System.EventArgs)
        Try
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

#End Region

#Region "Validating"

    ''' <summary>
    ''' Checks a data control before focus may leave it. The order is mandatory, then data type,
    ''' then search code or lookup; any failure shows a message in the user's language, sets
    ''' e.Cancel so focus stays, and returns before ExecFldval.
    ''' </summary>
    Public Overridable Sub mskData_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim intFieldIndex As Integer
        Dim strFieldname As String
        Dim blnIsLookup As Boolean = False
        Dim strInputVal As String
        Dim arrLen As Integer
        Dim ctrlField As Control
        Dim ind As Integer
        Dim strDataType As String

        'For form CA.CAMAST
        Dim strBegindate As String
        Dim strDefcode As String
        Dim strCATYPEDESCRIPTION As String

        Try
            'Validating lookup data
            If InStr(CType(sender, Control).Name, PREFIXED_MSKDATA) > 0 Then

                intFieldIndex = CType(sender, Control).Tag
                If Not mv_arrObjFields(intFieldIndex) Is Nothing Then

                    strInputVal = CType(sender, Control).Text
                    strFieldname = Mid(CType(sender, Control).Name, Len(PREFIXED_MSKDATA) + 1)
                    ' The mandatory check applies only when the active control is also a data
                    ' control; when focus moves to any other kind of control, an empty mandatory
                    ' field passes this check.
                    If mv_arrObjFields(intFieldIndex).Mandatory And Len(strInputVal) = 0 And InStr(Me.ActiveControl.Name, PREFIXED_MSKDATA) > 0 Then
                        If UserLanguage = "EN" Then
                            MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(intFieldIndex).EnCaption), vbInformation, "FlexCustodian")
                        Else
                            MsgBox(Replace(ResourceManager.GetString("ERR_MANDATORY_FIELD"), "@", mv_arrObjFields(intFieldIndex).Caption), vbInformation, "FlexCustodian")
                        End If

                        e.Cancel = True

                        Exit Sub
                    End If
                    ' Empty input skips the type checks, and the lookup checks below also need
                    ' non-empty input.
                    If Len(strInputVal) > 0 Then
                        strDataType = Trim(mv_arrObjFields(intFieldIndex).DataType)
                        Select Case strDataType
                            Case "N" 'Number
                                If Not IsNumeric(strInputVal) Then
                                    If UserLanguage = "EN" Then
                                        MsgBox(Replace(ResourceManager.GetString("ERR_NUMERIC_VALUE"), "@", mv_arrObjFields(intFieldIndex).EnCaption), vbInformation, "FlexCustodian")
                                    Else
                                        MsgBox(Replace(ResourceManager.GetString("ERR_NUMERIC_VALUE"), "@", mv_arrObjFields(intFieldIndex).Caption), vbInformation, "FlexCustodian")
                                    End If

                                    e.Cancel = True
                                    Exit Sub
                                Else
                                    ' The text is formatted first, but the 30-character limit is
                                    ' tested on the input captured before formatting.
                                    FormatNumericTextbox(sender)
                                    If Len(strInputVal) > 30 Then
                                        If UserLanguage = "EN" Then
                                            MsgBox(Replace(ResourceManager.GetString("ERR_OVER_DBL_VALUE"), "@", mv_arrObjFields(intFieldIndex).EnCaption), vbInformation, "FlexCustodian")
                                        Else
                                            MsgBox(Replace(ResourceManager.GetString("ERR_OVER_DBL_VALUE"), "@", mv_arrObjFields(intFieldIndex).Caption), vbInformation, "FlexCustodian")
                                        End If

                                        e.Cancel = True
                                        Exit Sub
                                    End If
                                End If
                            Case "D"
                                ' Dates are checked with IsDateValue; data types other than N and
                                ' D get no format check.
                                If Not IsDateValue(strInputVal) Then
                                    If UserLanguage = "EN" Then
                                        MsgBox(Replace(ResourceManager.GetString("ERR_DATE_VALUE"), "@", mv_arrObjFields(intFieldIndex).EnCaption), vbInformation, "FlexCustodian")
                                    Else
                                        MsgBox(Replace(ResourceManager.GetString("ERR_DATE_VALUE"), "@", mv_arrObjFields(intFieldIndex).Caption), vbInformation, "FlexCustodian")
                                    End If

                                    e.Cancel = True
                                    Exit Sub
                                End If
                        End Select
                    End If
                    'NOTE: HERE IS CODE FOR DOING VALIDATING THE LOOKUP SEARCHCODE AND LOOKUP DATA-SpecialFeaturesUnits on frmMaster
                    'IF SEARCHCODE ' <SHOULD BE PUT AFTER THE MANDATORY VALIDATING CODE BECAUSE IT WILL EXIT SUB FROM HERE
                    If Len(mv_arrObjFields(intFieldIndex).SearchCode) > 0 And Len(strInputVal) > 0 Then
                        ' A search code takes precedence over the LookUp flag, so only one of the
                        ' two lookups runs; a False result means the input matched nothing, and
                        ' focus is kept.
                        blnIsLookup = FillControlValueBySearchCode(sender, strInputVal, strFieldname)
                        If Not blnIsLookup Then
                            If UserLanguage = "EN" Then
                                MsgBox(Replace(ResourceManager.GetString("ERR_LOOKUP_VALUE"), "@", mv_arrObjFields(intFieldIndex).EnCaption), vbInformation, "FlexCustodian")
                            Else
                                MsgBox(Replace(ResourceManager.GetString("ERR_LOOKUP_VALUE"), "@", mv_arrObjFields(intFieldIndex).Caption), vbInformation, "FlexCustodian")
                            End If

                            e.Cancel = True
                            Exit Sub
                        End If
                    ElseIf mv_arrObjFields(intFieldIndex).LookUp = "Y" And Len(strInputVal) > 0 Then
                        ' Lookup fields are resolved through FillControlValueByLookup; a False
                        ' result rejects the input the same way.
                        blnIsLookup = FillControlValueByLookup(sender, strInputVal, strFieldname)
                        If Not blnIsLookup Then
                            If UserLanguage = "EN" Then
                                MsgBox(Replace(ResourceManager.GetString("ERR_LOOKUP_VALUE"), "@", mv_arrObjFields(intFieldIndex).EnCaption), vbInformation, "FlexCustodian")
                            Else
                                MsgBox(Replace(ResourceManager.GetString("ERR_LOOKUP_VALUE"), "@", mv_arrObjFields(intFieldIndex).Caption), vbInformation, "FlexCustodian")
                            End If

                            e.Cancel = True
                            Exit Sub
                        End If
                        'Relation definition - parent-child
                    Else
                        ' For plain fields, every description field whose DefParam mentions
                        ' PREFIXED_REFMASTER plus this field's name is rebuilt, so dependent
                        ' descriptions follow the new input.
                        arrLen = UBound(mv_arrObjFields)
                        For ind = 0 To arrLen - 1
                            If (mv_arrObjFields(ind).DefDesc.Length > 0 And mv_arrObjFields(ind).DefParam.IndexOf(PREFIXED_REFMASTER & mv_arrObjFields(intFieldIndex).FieldName) >= 0) Then
                                ctrlField = GetControlByIndex(ind)
                                ctrlField.Text = FillDefinitionDescription(ind)
                            End If
                        Next
                    End If

                    'For CA.CAMAST
                    If String.Compare(ObjectName, "CA.CAMAST") = 0 Then
                        ' For CA.CAMAST only: leaving 014FRDATETRANSFER copies its value into
                        ' 014BEGINDATE, and leaving an empty PURPOSEDESC fills it from the
                        ' description control named after the chosen CATYPE.
                        strBegindate = String.Empty
                        strDefcode = String.Empty
                        strCATYPEDESCRIPTION = String.Empty
                        If String.Compare(ObjectName, "CA.CAMAST") = 0 And String.Compare(mv_arrObjFields(intFieldIndex).FieldName, "014FRDATETRANSFER") = 0 Then
                            strBegindate = GetControlValueByName("014FRDATETRANSFER", "V")
                            ctrlField = GetControlByName("014BEGINDATE")
                            ctrlField.Text = strBegindate
                        End If
                        If String.Compare(ObjectName, "CA.CAMAST") = 0 And String.Compare(mv_arrObjFields(intFieldIndex).FieldName, "PURPOSEDESC") = 0 And Trim(GetControlValueByName("PURPOSEDESC", "V")).Length = 0 Then
                            strDefcode = GetControlValueByName("CATYPE", "V")
                            ' For example, CATYPE 010 reads the control named 010DESCRIPTION.
                            strCATYPEDESCRIPTION = strDefcode & "DESCRIPTION"
                            strBegindate = GetControlValueByName(strCATYPEDESCRIPTION, "V")
                            ctrlField = GetControlByName("PURPOSEDESC")
                            ctrlField.Text = strBegindate
                        End If
                    End If
                End If

            End If
            ' ExecFldval runs only when validation was not cancelled, because every failure above
            ' exits first.
            ExecFldval()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

#End Region


#Region "Fill value from XML to Combo control"
    ''' <summary>
    ''' Binds a combo to an ObjectMessage reply in which each ObjData row has child nodes with an
    ''' fldname attribute; VALUE and DISPLAY children give the item's key and text, and other
    ''' children are ignored.
    ''' </summary>
    Public Sub FillDataCombo(ByVal pv_strObjMsg As String, ByRef pv_cbo As System.Windows.Forms.ComboBox)
        Dim arrDisplay() As String
        Dim arrValue() As String
        Dim xmlDOMObjData As XmlDocument = New XmlDocument
        Try

            Dim intLen As Integer
            Dim strFieldValue As String
            Dim strFieldName As String
            Dim nodeAttrFieldName As XmlAttribute
            Dim xmlMemberList As XmlNodeList
            Dim xmlDOMChild As XmlNode
            Dim j, i As Integer
            intLen = 0
            xmlDOMObjData.LoadXml(pv_strObjMsg)

            xmlMemberList = xmlDOMObjData.SelectNodes("/ObjectMessage/ObjData")

            ' The arrays get Count+1 slots and rows fill from index 1, because intLen is raised
            ' before each row is read. With two ObjData rows, slots 1 and 2 are used and slot 0
            ' stays empty.
            ReDim arrValue(xmlMemberList.Count())
            ReDim arrDisplay(xmlMemberList.Count())

            For j = 0 To xmlMemberList.Count() - 1
                intLen = intLen + 1
                For i = 0 To xmlMemberList(j).ChildNodes.Count() - 1
                    xmlDOMChild = xmlMemberList(j).ChildNodes(i)

                    ' Get the field name
                    nodeAttrFieldName = xmlDOMChild.Attributes.GetNamedItem("fldname")

                    ' A child without an fldname attribute makes this line throw, and the rethrow
                    ' below passes the exception on to the caller.
                    strFieldName = nodeAttrFieldName.Value
                    strFieldValue = xmlDOMChild.InnerText.ToString()

                    Select Case Trim(strFieldName)
                        Case "VALUE"
                            arrValue(intLen) = Trim(strFieldValue)
                        Case "DISPLAY"
                            arrDisplay(intLen) = Trim(strFieldValue)
                    End Select

                    xmlDOMChild = Nothing
                Next i
            Next j
            ' The combo shows DISPLAY, and its SelectedValue is the row's VALUE.
            Dim v_lstItems As New ArrayList
            ' A row missing VALUE or DISPLAY still becomes an item, holding Nothing in that part;
            ' a reply with no rows binds an empty list.
            For j = 1 To intLen
                v_lstItems.Add(New DictionaryEntry(arrValue(j), arrDisplay(j)))
            Next j
            pv_cbo.DataSource = v_lstItems
            pv_cbo.DisplayMember = "Value"
            pv_cbo.ValueMember = "Key"
        Catch exc As Exception
            Throw exc
        Finally
            xmlDOMObjData = Nothing
        End Try


    End Sub
#End Region


    ''' <summary>
    ''' Builds a generated code from a format that holds a bracketed sequence mask and &lt;$...&gt;
    ''' placeholders. Placeholders are replaced by session or control values, the server supplies a
    ''' number through a GetInventory inquiry, and that number is left-padded to the mask width and
    ''' appended.
    ''' </summary>
    Private Function GetInventoryValue(ByVal v_strInvName As String, ByVal v_strInvFormat As String) As String
        Dim strResult As String
        Dim lngLastError As Long = 0
        Dim strProcedureName As String = "AppCore.frmMaster." & ObjectName & ".GetInventoryValue"
        Dim xmlDOMObjData As XmlDocument = New XmlDocument
        Dim obj As BDSDeliveryManagement = New BDSDeliveryManagement
        Try
            Dim intPosStart As Integer
            Dim intPosEnd As Integer
            ' With no bracket pair, IndexOf gives -1 and Substring throws; the error is logged and
            ' rethrown.
            intPosStart = v_strInvFormat.IndexOf("[")

            intPosEnd = v_strInvFormat.IndexOf("]")

            Dim strSequence As String
            ' For example, format "<$BRID>[0000]" gives sequence 0000 and the prefix <$BRID>.
            strSequence = v_strInvFormat.Substring(intPosStart + 1, intPosEnd - intPosStart - 1)

            Dim strWhere As String
            strWhere = v_strInvFormat.Replace("[" & strSequence & "]", String.Empty)

            ' Session values fill the fixed placeholders first; the custody-code placeholder gets
            ' the PrefixedCustodyCode app setting with C appended.
            strWhere = strWhere.Replace("<$BRID>", BranchId)
            strWhere = strWhere.Replace("<$TLID>", TellerId)
            strWhere = strWhere.Replace("<$BUSDATE>", BusDate)
            strWhere = strWhere.Replace("<$CUSTODYCD>", ConfigurationManager.AppSettings("PrefixedCustodyCode") & "C")

            Dim strTemp As String
            strTemp = strWhere
            intPosStart = 0
            ' Remaining <$NAME> tokens are found in strWhere but replaced in strTemp, so positions
            ' found in strWhere stay valid while text is substituted. A <$ with no closing > ends
            ' the scan.
            intPosEnd = strWhere.IndexOf("<$", intPosStart)
            Do While intPosEnd >= 0
                intPosStart = intPosEnd + 2
                intPosEnd = strWhere.IndexOf(">", intPosStart)
                If intPosEnd > 0 Then
                    'get the field name
                    Dim strFieldName As String
                    strFieldName = strWhere.Substring(intPosStart, intPosEnd - intPosStart)

                    'get the value
                    Dim strValue As String
                    ' BRANCHID is read from the BRID control; any other name is read from the
                    ' control of that field name, in value form V.
                    If String.Compare(strFieldName, "BRANCHID") = 0 Then
                        strValue = GetControlValueByName("BRID", "V")
                    Else
                        strValue = GetControlValueByName(strFieldName, "V")
                    End If

                    'replace it
                    strTemp = strTemp.Replace("<$" & strFieldName & ">", strValue)

                    intPosEnd = strWhere.IndexOf("<$", intPosStart)
                Else
                    intPosEnd = -1
                End If
            Loop

            strWhere = strTemp

            Dim strXML As String
            ' The built prefix is sent to the server as the where clause, together with the
            ' inventory name.
            strXML = BuildXMLObjMsg("",
                                      BranchId, "", TellerId, "N",
                                      "O", "SY.AUTH", "INQUIRY", "", v_strInvName, "GetInventory", "", "", strWhere, "", "", "T", "", "",
                                      "VN")
            obj.Message(strXML) 'build XML

            'get the value from ObjectMessage
            xmlDOMObjData.LoadXml(strXML)
            Dim strClause As String
            ' strXML now holds the reply, and its root element's CLAUSE attribute carries the
            ' number.
            strClause = xmlDOMObjData.DocumentElement.Attributes("CLAUSE").Value

            ' Padding example: with mask 0000 and clause 12, Right("000012", 4) gives 0012, and
            ' with branch 01 the result is 010012. A clause longer than the mask keeps only its
            ' rightmost digits.
            strClause = Strings.Right(strSequence.Trim() & strClause, strSequence.Trim().Length)
            strClause = strWhere & strClause
            Return strClause
        Catch exc As Exception
            ' The log entry names the object and the inventory, and the exception is rethrown so
            ' the caller still sees the failure.
            LogError.Write("Error source: " & strProcedureName & "-" & v_strInvName & vbCrLf _
                         & "Error code: " & vbCrLf _
                         & "Error message: " & exc.Message, EventLogEntryType.Error)
            Throw exc
        Finally
            xmlDOMObjData = Nothing
            obj = Nothing
        End Try
    End Function

End Class
