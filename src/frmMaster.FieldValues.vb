' Reads field values for the master form from two places: the live controls on its tab pages, and
' the FieldValue stored in the mv_arrObjFields metadata array, with a separate reference array for
' prefixed names. Lookup descriptions and validation rules come from inquiry messages built with
' BuildXMLObjMsg and handed to BDSDeliveryManagement.Message. Each reply is parsed as rows under
' /ObjectMessage/ObjData, whose child nodes carry a fldname attribute. Results are written back
' into shared state: TagLookUpDesc on a field entry, or the mv_arrObjFldVals rule array.
' mv_arrObjFields must be filled before any of these run, because every path searches it or
' indexes into it.
Imports System.Xml
Imports CommonLibrary

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form


#Region " Member Variables "

    'Form Field Values

    'Form Field Values

    'form reference field temp
    Private mv_arrRefObjFields() As CommonLibrary.CFieldMaster

#End Region

#Region " Read data and mapping to control "
    ''' <summary>
    ''' Get value of a control by field name
    ''' </summary>
    ''' <returns>Control's value in string</returns>
    Private Function GetControlValueByName(ByVal pv_strFLDNAME As String, Optional ByVal pv_strValOrText As String = "V") As String
        'Get value in controls
        Dim l_intPageIndex, l_intGroupIndex As Integer
        Dim l_intLoop As Integer
        Dim l_strCtrlVal As String
        Dim l_ctrlControl As Control
        Dim l_intUBound As Integer

        Dim c_ProcName As String = "AppCore.frmMaster." & ObjectName & ".GetControlValueByName"

        Dim lc_error As Long

        lc_error = 0
        Try
            ' Names may arrive with the reference prefix, so it is stripped to match plain entries
            ' in mv_arrObjFields. A name that is blank after stripping yields an empty string.
            pv_strFLDNAME = pv_strFLDNAME.Replace(PREFIXED_REFMASTER, String.Empty)
            If pv_strFLDNAME.Trim = "" Then
                Return ""
            End If
            l_strCtrlVal = String.Empty
            ' The loop stops at UBound - 1, so the final slot of mv_arrObjFields is never
            ' compared. A name with no match falls through to Exit Function and returns Nothing
            ' rather than an empty string.
            l_intUBound = UBound(mv_arrObjFields)
            'Check against fields array
            For l_intLoop = 0 To l_intUBound - 1
                ' String.Compare with no options is case-sensitive, so the name must match the
                ' metadata spelling exactly.
                If String.Compare(mv_arrObjFields(l_intLoop).FieldName, pv_strFLDNAME) = 0 Then
                    l_intPageIndex = mv_arrObjFields(l_intLoop).TabIndex
                    l_intGroupIndex = mv_arrObjFields(l_intLoop).GroupIndex

                    Dim l_grpControl As Panel
                    ' Controls are located by position, not by name. TabIndex picks the tab page,
                    ' GroupIndex the panel on it, and ControlIndex the control in that panel, so
                    ' these indexes must stay in step with the Controls collections.
                    l_grpControl = CType(tabMaster.TabPages(l_intPageIndex).Controls(l_intGroupIndex), Panel)
                    l_ctrlControl = l_grpControl.Controls(mv_arrObjFields(l_intLoop).ControlIndex)

                    'Value in control
                    Select Case mv_arrObjFields(l_intLoop).ControlType
                        ' Only text boxes (T), masked edit boxes (M) and combo boxes (C) are read.
                        ' Any other ControlType returns the empty string set before the loop.
                        Case "T"
                            l_strCtrlVal = CType(l_ctrlControl, TextBox).Text
                        Case "M"
                            l_strCtrlVal = CType(l_ctrlControl, FlexMaskEditBox).Text
                        Case "C"
                            ' With the default "V" the combo's SelectedValue is returned; any
                            ' other argument returns the displayed text.
                            If pv_strValOrText = "V" Then
                                l_strCtrlVal = CType(l_ctrlControl, ComboBox).SelectedValue
                            Else
                                l_strCtrlVal = CType(l_ctrlControl, ComboBox).Text
                            End If
                    End Select

                    'Check if field is numeric and location of , in format
                    If (mv_arrObjFields(l_intLoop).DataType = "N" _
                            And InStr(mv_arrObjFields(l_intLoop).FieldFormat, ",")) Then
                        'Remove , in amount
                        l_strCtrlVal = Replace(l_strCtrlVal, ",", "")
                    End If

                    ' By this point a numeric field whose format contains a comma has had its
                    ' separators removed, so "1,234,500" comes back as "1234500". Errors are not
                    ' handled here; they reach the caller.
                    Return l_strCtrlVal
                End If
            Next
            Exit Function
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Looks up a stored value in mv_arrRefObjFields for a name that carries the reference prefix,
    ''' one character after it and one trailing character.
    ''' </summary>
    Private Function GetRefFieldValueByName(ByVal pv_strREFFLDNAME As String, Optional ByVal pv_strValOrText As String = "V") As String
        'Check against fields array
        Dim l_strFLDNAME As String
        Dim c_ProcName As String = "AppCore.frmMaster." & ObjectName & ".GetFieldValueByName"

        Dim lc_error As Long

        Dim l_intLoop1, l_intUBound1 As Integer
        Dim l_strFldVal As String

        lc_error = 0
        Try
            ' Drops the prefix, the character after it and the last character. For a 20-character
            ' input with a 5-character prefix, Substring(6, 13) keeps characters 6 through 18.
            ' Inputs shorter than the prefix length plus two make Substring throw, and that error
            ' is rethrown.
            l_strFLDNAME = pv_strREFFLDNAME.Substring(Len(PREFIXED_REFMASTER) + 1, pv_strREFFLDNAME.Length - Len(PREFIXED_REFMASTER) - 2)
            l_strFldVal = String.Empty

            ' A missing reference array gives an empty string. A name not found returns Nothing,
            ' and as elsewhere the last slot is not searched.
            If Not mv_arrRefObjFields Is Nothing Then
                l_intUBound1 = UBound(mv_arrRefObjFields)
                For l_intLoop1 = 0 To l_intUBound1 - 1
                    If String.Compare(mv_arrRefObjFields(l_intLoop1).FieldName, l_strFLDNAME) = 0 Then
                        l_strFldVal = mv_arrRefObjFields(l_intLoop1).FieldValue
                        Return l_strFldVal
                    End If
                Next
            Else
                Return String.Empty
            End If

            Exit Function
        Catch ex As Exception
            Throw ex
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Get field value of mv_arrObjFields by field name 
    ''' that may not be filled control value yet
    ''' </summary>
    ''' <returns>Field value in string</returns>
    Private Function GetFieldValueByName(ByVal pv_strFLDNAME As String) As String
        'Check against fields array
        Dim c_ProcName As String = "AppCore.frmMaster." & ObjectName & ".GetFieldValueByName"

        Dim lc_error As Long

        Dim l_intLoop1, l_intUBound1 As Integer
        Dim l_strFldVal As String


        lc_error = 0
        Try
            l_strFldVal = String.Empty

            ' Reads the stored FieldValue rather than the control, so the result can differ from
            ' what is on screen. The match is the same case-sensitive one, the last slot is
            ' skipped, and Nothing is returned when the name is not found.
            l_intUBound1 = UBound(mv_arrObjFields)
            For l_intLoop1 = 0 To l_intUBound1 - 1
                If String.Compare(mv_arrObjFields(l_intLoop1).FieldName, pv_strFLDNAME) = 0 Then
                    l_strFldVal = mv_arrObjFields(l_intLoop1).FieldValue
                    Return l_strFldVal
                End If
            Next

            Exit Function
        Catch ex As Exception
            Throw ex
        Finally
        End Try
        
    End Function

    ''' <summary>
    ''' Get Lookup Code and Description of control by control index 
    ''' </summary>
    ''' <param name="v_intIndex" type="Integer">
    '''     <para>
    ''' Return value in mv_arrObjFields "TagLookupDesc" field
    '''     </para>
    ''' </param>
    ''' <remarks>
    ''' Run a select statement to get code and description
    ''' </remarks>

    Private Sub GetFieldSearchCodeDescByIndex(ByVal v_intIndex As Integer)
        Dim c_ProcName As String = "AppCore.frmMaster." & ObjectName & ".GetFieldSearchCodeDescByIndex"

        Dim lc_error As Long

        Dim l_strReturnDesc As String

        Dim l_strFieldValue As String
        Dim l_predefinedSQL As String
        Dim l_strMsgBack As String
        Dim l_strKeyName As String
        Dim l_strFieldCode As String, _
            l_strXMLFieldName As String, l_strXMLFieldValue As String
        Dim l_intLoop1 As Integer, l_intLoop2 As Integer

        Dim l_nodeTemp As Xml.XmlNode
        Dim l_nodelstTemp As XmlNodeList

        Dim l_xmlDomStream As XmlDocument
        Dim l_bizXML As BDSDeliveryManagement

        Const l_SearchDataSource As String = "SA.LOOKUP"
        Const l_CAMASTDataSource As String = "CA.CAMAST"
        Dim l_StoredSql As String
        Dim l_strSearchCode As String

        lc_error = 0
        ' The XML document and the delivery object are created before the Try so that the Finally
        ' can release them. Clearing XmlResolver stops LoadXml from resolving external resources.
        l_xmlDomStream = New XmlDocument
        l_xmlDomStream.XmlResolver = Nothing
        l_bizXML = New BDSDeliveryManagement
        Try
            l_strSearchCode = mv_arrObjFields(v_intIndex).SearchCode
            l_strFieldValue = mv_arrObjFields(v_intIndex).FieldValue


            ' Dots are removed here, and the second query removes them from the key column as
            ' well, so "12.345" and "123.45" both compare as "12345".
            l_strFieldValue = Replace(l_strFieldValue, ".", "")
            l_strReturnDesc = String.Empty

            ' An empty or blank value skips both queries and leaves TagLookUpDesc empty.
            If Not l_strFieldValue Is Nothing _
                    AndAlso l_strFieldValue.Trim.Length > 0 Then
                ' Reads the search definition: its stored SQL, the column flagged REFVALUE='Y'
                ' (whose value becomes the description) and the column flagged KEY='Y' (the one
                ' matched against the field value). Quotes in the search code are doubled to keep
                ' the literal intact.
                l_predefinedSQL = "SELECT SEARCHCMDSQL,SE.SEARCHCODE,SEFLD.FIELDCODE, " & _
                "SEARCHFLD.FIELDCODE KEYNAME FROM SEARCH SE,SEARCHFLD SEFLD,SEARCHFLD " & _
                "WHERE SE.SEARCHCODE=SEFLD.SEARCHCODE" & vbCrLf & _
                    "AND SE.SEARCHCODE=SEARCHFLD.SEARCHCODE" & " AND SE.SEARCHCODE='" & Replace(l_strSearchCode, "'", "''") _
                    & "' AND SEFLD.REFVALUE='Y' AND SEARCHFLD.KEY='Y'"

                ' The branch placeholder takes the teller's branch and the head-office one "0001".
                l_predefinedSQL = l_predefinedSQL.Replace("<$BRID>", BranchId)
                l_predefinedSQL = l_predefinedSQL.Replace("<$HO_BRID>", "0001")
                l_predefinedSQL = l_predefinedSQL.Replace("<$BUSDATE>", BusDate)

                ' After Message, the same string is parsed as the reply, so the result rows must
                ' come back in l_strMsgBack.
                l_strMsgBack = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", _
                                          l_SearchDataSource, "INQUIRY", l_predefinedSQL, "", "", "", "", "", "", "", "T", _
                                          "", "", "VN")

                l_bizXML.Message(l_strMsgBack)
                l_xmlDomStream.LoadXml(l_strMsgBack)

                l_nodelstTemp = l_xmlDomStream.SelectNodes("/ObjectMessage/ObjData")

                If l_nodelstTemp.Count > 0 Then
                    ' Each row overwrites the three values, so if the join returns several rows,
                    ' the last one read wins.
                    For l_intLoop1 = 0 To l_nodelstTemp.Count - 1
                        For l_intLoop2 = 0 To l_nodelstTemp.Item(l_intLoop1).ChildNodes.Count - 1
                            l_nodeTemp = l_nodelstTemp.Item(l_intLoop1).ChildNodes(l_intLoop2)
                            l_strXMLFieldName = CType(l_nodeTemp.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                            l_strXMLFieldValue = Trim(l_nodeTemp.InnerText)
                            Select Case l_strXMLFieldName
                                Case "KEYNAME"
                                    l_strKeyName = Trim(l_strXMLFieldValue)
                                Case "FIELDCODE"
                                    l_strFieldCode = Trim(l_strXMLFieldValue)
                                Case "SEARCHCMDSQL"
                                    l_StoredSql = Trim(l_strXMLFieldValue)
                            End Select
                            l_nodeTemp = Nothing
                        Next
                    Next

                    ' The stored SQL becomes a subquery filtered on the key column with its dots
                    ' removed. For key column K, code column F and value 0012 this gives SELECT F
                    ' FROM (stored) WHERE REPLACE(K,'.','')='0012'.
                    l_predefinedSQL = "SELECT " & l_strFieldCode & " FROM  (" & l_StoredSql & ") WHERE " & _
                                                "REPLACE(" & l_strKeyName & ",'.','')='" & l_strFieldValue.Replace("'", "''") & "'"
                    ' The stored search SQL may hold the same placeholders, so they are filled
                    ' again on the combined query.
                    l_predefinedSQL = l_predefinedSQL.Replace("<$BRID>", BranchId)
                    l_predefinedSQL = l_predefinedSQL.Replace("<$HO_BRID>", "0001")
                    l_predefinedSQL = l_predefinedSQL.Replace("<$BUSDATE>", BusDate)

                    ' This second request targets CA.CAMAST, and its fifth argument is "N" where
                    ' the first request used "Y".
                    l_strMsgBack = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "N", "O", _
                                          l_CAMASTDataSource, "INQUIRY", l_predefinedSQL, "", "", "", "", "", "", "", "T", _
                                          "", "", "VN")

                    l_bizXML.Message(l_strMsgBack)
                    l_xmlDomStream.LoadXml(l_strMsgBack)
                    l_nodelstTemp = l_xmlDomStream.SelectNodes("/ObjectMessage/ObjData")
                    If l_nodelstTemp.Count > 0 Then
                        For l_intLoop1 = 0 To l_nodelstTemp.Count - 1
                            For l_intLoop2 = 0 To l_nodelstTemp.Item(l_intLoop1).ChildNodes.Count - 1
                                l_nodeTemp = l_nodelstTemp.Item(l_intLoop1).ChildNodes(l_intLoop2)
                                l_strXMLFieldName = CType(l_nodeTemp.Attributes.GetNamedItem("fldname"), XmlAttribute).Value
                                l_strXMLFieldValue = Trim(l_nodeTemp.InnerText)
                                Select Case l_strXMLFieldName
                                    ' Matches the column named by the search definition; if
                                    ' several rows come back, the last row's value is kept.
                                    Case l_strFieldCode
                                        l_strReturnDesc = Trim(l_strXMLFieldValue)
                                End Select
                                l_nodeTemp = Nothing
                            Next
                        Next
                    End If
                End If
            End If

            ' Reached on every path without an error, so an empty value or a lookup with no rows
            ' clears any earlier description. An error rethrows before this line and leaves the
            ' old value in place.
            mv_arrObjFields(v_intIndex).TagLookUpDesc = l_strReturnDesc
            Exit Sub
        Catch ex As Exception
            Throw ex
        Finally
            l_xmlDomStream = Nothing
            l_bizXML = Nothing
        End Try


    End Sub
    ''' <summary>
    ''' Get Lookup Code and Description of control by control index 
    ''' </summary>
    ''' <param name="v_intIndex" type="Integer">
    '''     <para>
    ''' Return value in mv_arrObjFields "TagLookupDesc" field
    '''     </para>
    ''' </param>
    ''' <remarks>
    ''' Run a select statement to get code and description
    ''' </remarks>

    Private Sub GetFieldLookUpDescByIndex(ByVal v_intIndex As Integer)
        Dim c_ProcName As String = "AppCore.frmMaster." & ObjectName & ".GetFieldLookUpDescByName"

        Dim lc_error As Long

        Dim l_strKeyLookUp, l_strFldVal As String
        Dim l_strSql, l_strReturnCode, l_strReturnDesc As String
        Dim l_strBizXml As String
        Dim l_intLoop1, l_intLoop2, l_intLoop3 As Integer

        Dim l_nodeTemp As Xml.XmlNode
        Dim l_nodelstTemp As XmlNodeList

        Dim l_xmlDomStream As XmlDocument
        Dim l_bizXML As BDSDeliveryManagement

        lc_error = 0
        l_xmlDomStream = New XmlDocument
        l_xmlDomStream.XmlResolver = Nothing
        l_bizXML = New BDSDeliveryManagement
        Try
            'Get value of TagField and replace into TagValue
            If mv_arrObjFields(v_intIndex).TagField.Trim.Length > 0 Then
                ' The tag field's stored value, not its control text, fills the <$TAGFIELD>
                ' placeholder, so one field's lookup list can depend on another field.
                l_strKeyLookUp = GetFieldValueByName(mv_arrObjFields(v_intIndex).TagField)
            Else
                l_strKeyLookUp = String.Empty
            End If

            ' The stored value is preferred and the default is used next, so a field not yet
            ' loaded still gets a description. For example, FieldValue " " with DefaultValue "A"
            ' looks up "A".
            If mv_arrObjFields(v_intIndex).FieldValue.Trim.Length > 0 Then
                l_strFldVal = mv_arrObjFields(v_intIndex).FieldValue.Trim
            ElseIf mv_arrObjFields(v_intIndex).DefaultValue.Trim.Length > 0 Then
                l_strFldVal = mv_arrObjFields(v_intIndex).DefaultValue.Trim
            Else
                l_strFldVal = String.Empty
            End If

            ' Cleared before querying, so an empty value, a value with no match or a failed query
            ' leaves no stale description.
            mv_arrObjFields(v_intIndex).TagLookUpDesc = String.Empty

            If l_strFldVal.Length > 0 Then
                ' The LookupList SQL must return columns named VALUE, DISPLAY and EN_DISPLAY; the
                ' parsing below looks only for those.
                l_strSql = mv_arrObjFields(v_intIndex).LookupList

                l_strSql = l_strSql.Replace("<$BRID>", BranchId)
                l_strSql = l_strSql.Replace("<$HO_BRID>", "0001")
                l_strSql = l_strSql.Replace("<$BUSDATE>", BusDate)
                ' Quotes in the tag value are doubled because it is spliced into a string literal
                ' in the SQL.
                l_strSql = l_strSql.Replace("<$TAGFIELD>", Replace(l_strKeyLookUp, "'", "''"))

                l_strBizXml = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", _
                                      "SA.LOOKUP", "INQUIRY", l_strSql, "", "", "", "", "", "", "", "T", _
                                      "", "", "VN")
                l_bizXML.Message(l_strBizXml)
                l_xmlDomStream.LoadXml(l_strBizXml)

                l_nodelstTemp = l_xmlDomStream.SelectNodes("/ObjectMessage/ObjData")

                ' Finds the row whose trimmed VALUE equals the field value exactly
                ' (case-sensitive). It takes DISPLAY when UserLanguage is VN and EN_DISPLAY when
                ' it is EN, and the first hit ends the method. Any other language, or a matching
                ' row without the needed column, leaves the description empty.
                For l_intLoop1 = 0 To l_nodelstTemp.Count - 1
                    For l_intLoop2 = 0 To l_nodelstTemp.Item(l_intLoop1).ChildNodes.Count - 1
                        l_nodeTemp = l_nodelstTemp.Item(l_intLoop1).ChildNodes(l_intLoop2)
                        If CType(l_nodeTemp.Attributes.GetNamedItem("fldname"), XmlAttribute).Value = "VALUE" Then
                            l_strReturnCode = Trim(l_nodeTemp.InnerText.ToString)
                            If l_strFldVal = l_strReturnCode Then
                                For l_intLoop3 = 0 To l_nodelstTemp.Item(l_intLoop1).ChildNodes.Count - 1
                                    l_nodeTemp = l_nodelstTemp.Item(l_intLoop1).ChildNodes(l_intLoop3)
                                    If CType(l_nodeTemp.Attributes.GetNamedItem("fldname"), XmlAttribute).Value = "DISPLAY" And Me.UserLanguage = "VN" Then
                                        l_strReturnDesc = Trim(l_nodeTemp.InnerText.ToString)
                                        mv_arrObjFields(v_intIndex).TagLookUpDesc = l_strReturnDesc
                                        Exit Sub
                                    ElseIf CType(l_nodeTemp.Attributes.GetNamedItem("fldname"), XmlAttribute).Value = "EN_DISPLAY" And Me.UserLanguage = "EN" Then
                                        l_strReturnDesc = Trim(l_nodeTemp.InnerText.ToString)
                                        mv_arrObjFields(v_intIndex).TagLookUpDesc = l_strReturnDesc
                                        Exit Sub
                                    End If
                                    l_nodeTemp = Nothing
                                Next
                            End If
                        End If
                        l_nodeTemp = Nothing
                    Next
                Next
                Exit Sub
            End If
            Exit Sub
        Catch ex As Exception
            ' Unlike the other lookups, errors are only logged and not rethrown. A failed query
            ' therefore leaves TagLookUpDesc empty and the form carries on.
            LogError.Write("Error source: " & c_ProcName _
                              & vbNewLine & "Error code: " _
                              & vbNewLine & "Error message: " & ex.Message _
                              , EventLogEntryType.Error)
        Finally
            l_xmlDomStream = Nothing
            l_bizXML = Nothing
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Loads the current object's validation rules from FLDVAL into mv_arrObjFldVals, one CFieldVal
    ''' per result row, each linked to its field's position in mv_arrObjFields.
    ''' </summary>
    Private Sub LoadObjectFieldValidateRules()

        Dim c_ProcName As String = "AppCore.frmMaster." & ObjectName & ".LoadObjectFieldValidateRules"

        Dim l_bizXML As New BDSDeliveryManagement
        Dim lc_error As Long
        Dim l_intIndex As Integer
        Dim l_strSqlString, l_strResponseXml, l_strFldValue, l_strXMLFieldName, l_strBizXML As String
        Dim l_xmlDomStream As New XmlDocument
        Dim l_nodeTemp As Xml.XmlNode
        Dim l_nodelstTemp As XmlNodeList
        Dim l_objFldVal As CFieldVal
        Dim i, j As Integer
        Dim ERROR_LEVEL, FLDNAME, [OPERATOR], VALTYPE, VALEXP, ERRMSG, VALEXP2, EN_ERRMSG, TAGFIELD, TAGVALUE As String
        lc_error = 0
        l_xmlDomStream.XmlResolver = Nothing
        Try
            ' Load object's field validation rules
            l_strSqlString = "SELECT FLDNAME, VALTYPE, OPERATOR, VALEXP, VALEXP2, ERRMSG, EN_ERRMSG, TAGFIELD,TAGVALUE,CHKLEV FROM FLDVAL" _
                & " WHERE upper(OBJNAME) = '" & Replace(ObjectName, "'", "''") & "' ORDER BY VALTYPE, ODRNUM"
            ' upper(OBJNAME) is compared with ObjectName exactly as given, so rules are found only
            ' when ObjectName is already upper case. Rows come sorted by VALTYPE and then ODRNUM,
            ' and the array keeps that order.
            l_strBizXML = BuildXMLObjMsg("", Me.BranchId, "", Me.TellerId, "Y", "O", _
                                         "SA.FLDVAL", "INQUIRY", l_strSqlString, "", "", "", "", "", "", "", "T", _
                                         "", "", "VN")
            l_bizXML.Message(l_strBizXML)

            l_xmlDomStream.LoadXml(l_strBizXML)
            l_nodelstTemp = l_xmlDomStream.SelectNodes("/ObjectMessage/ObjData")

            ' ReDim with the row count creates Count + 1 slots. Rows fill slots 0 to Count - 1 and
            ' the last slot stays Nothing; with no rows the array has a single empty slot.
            ReDim mv_arrObjFldVals(l_nodelstTemp.Count)

            For i = 0 To l_nodelstTemp.Count - 1
                For j = 0 To l_nodelstTemp.Item(i).ChildNodes.Count - 1
                    l_nodeTemp = l_nodelstTemp.Item(i).ChildNodes.Item(j)
                    l_strFldValue = l_nodeTemp.InnerText.ToString()
                    l_strXMLFieldName = CType(l_nodeTemp.Attributes.GetNamedItem("fldname"), XmlAttribute).Value

                    ' Column names are trimmed before matching, and CHKLEV is stored as the rule's
                    ' error level.
                    Select Case Trim(l_strXMLFieldName)
                        Case "FLDNAME"
                            FLDNAME = Trim(l_strFldValue)
                        Case "VALTYPE"
                            VALTYPE = Trim(l_strFldValue)
                        Case "OPERATOR"
                            [OPERATOR] = Trim(l_strFldValue)
                        Case "VALEXP"
                            VALEXP = Trim(l_strFldValue)
                        Case "VALEXP2"
                            VALEXP2 = Trim(l_strFldValue)
                        Case "ERRMSG"
                            ERRMSG = Trim(l_strFldValue)
                        Case "EN_ERRMSG"
                            EN_ERRMSG = Trim(l_strFldValue)
                        Case "CHKLEV"
                            ERROR_LEVEL = Trim(l_strFldValue)
                        Case "TAGFIELD"
                            TAGFIELD = Trim(l_strFldValue)
                        Case "TAGVALUE"
                            TAGVALUE = Trim(l_strFldValue)

                    End Select
                    l_nodeTemp = Nothing
                Next
                Dim k As Integer
                l_intIndex = -1
                ' Links the rule to its field by trimmed name, skipping Nothing slots. A rule for
                ' a field not in mv_arrObjFields keeps IDXFLD = -1, so any code using IDXFLD must
                ' allow for that.
                For k = 0 To mv_arrObjFields.GetLength(0) - 1
                    If Not mv_arrObjFields(k) Is Nothing AndAlso Trim(mv_arrObjFields(k).FieldName) = Trim(FLDNAME) Then
                        l_intIndex = k

                        Exit For
                    End If
                Next

                l_objFldVal = New CFieldVal

                With l_objFldVal
                    .OBJNAME = ObjectName
                    .FLDNAME = FLDNAME
                    .VALTYPE = VALTYPE
                    .OPERATOR = [OPERATOR]
                    .VALEXP = VALEXP
                    .VALEXP2 = VALEXP2
                    .ERRMSG = ERRMSG
                    .EN_ERRMSG = EN_ERRMSG
                    .CHKLEV = ERROR_LEVEL
                    .TAGFIELD = TAGFIELD
                    .TAGVALUE = TAGVALUE
                    .IDXFLD = l_intIndex   '-- Chi so cua field
                End With
                mv_arrObjFldVals(i) = l_objFldVal
            Next
            ReDim Preserve mv_arrObjFldVals(l_nodelstTemp.Count)
        Catch ex As Exception

            ' Errors are logged and rethrown, so the screen is not used with missing rules.
            LogError.Write("Error source: " & c_ProcName _
                             & vbNewLine & "Error code: " & lc_error.ToString _
                             & vbNewLine & "Error message: " & ex.Message _
                             & vbNewLine & l_strResponseXml _
                             , EventLogEntryType.Error)
            Throw ex
        Finally
            l_xmlDomStream = Nothing
            l_bizXML = Nothing


        End Try

    End Sub


End Class
