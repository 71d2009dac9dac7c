' Computes derived field values on the master form from formula rows and writes them into the
' form's controls. It also holds helpers for finding controls, formatting numbers, turning
' pictures into text and placing the command buttons. ExecFldval walks mv_arrObjFldVals. For each
' row whose trigger matches, it either builds arithmetic text with BuildAMTEXP and evaluates it,
' or builds a quoted argument list with BuildFUNCPARA and asks the server for a function result
' through GetDBFunction. Controls are reached through mv_arrObjFields: TabIndex names a page of
' tabMaster, GroupIndex the Panel at that position in the page, and ControlIndex the control at
' that position in the Panel, so those indexes must follow the order in which controls were added.
' BuildAMTEXP, BuildFUNCPARA and BuildDATEEXP all read field values through GetControlValueByName.
#Region "Imports Region"

Imports System.Resources
Imports System.Xml
Imports Extension.Controls3D
Imports CommonLibrary.clsCommon
Imports CommonLibrary

#End Region

#Region "frmMaster Class"

Partial Public Class frmMaster
    Inherits System.Windows.Forms.Form

#Region "Constant Defination Region"

    ''' <summary>
    ''' Horizontal step between adjacent visible command buttons in DisplayButton; it also sets how
    ''' far left of tabMaster's right edge the first button starts.
    ''' </summary>
    Private Const BTN_WIDTH As Integer = 80

#End Region

#Region "Variables Defination Region"

    ''' <summary>
    ''' Text used for the TD token in BuildFUNCPARA, wrapped in TO_DATE with a dd/MM/yyyy pattern,
    ''' so it must hold a date in that form.
    ''' </summary>
    Private mv_strBusDate As String

    ''' <summary>
    ''' Command buttons laid out by DisplayButton, where only each button's Visible flag decides
    ''' whether it takes a slot.
    ''' </summary>
    Protected WithEvents btnApply As System.Windows.Forms.Button
    Protected WithEvents btnOK As System.Windows.Forms.Button
    Protected WithEvents btnCancel As System.Windows.Forms.Button
    Protected WithEvents btnExternal As System.Windows.Forms.Button
    Protected WithEvents btnApprove As System.Windows.Forms.Button
    Protected WithEvents btnReject As System.Windows.Forms.Button

#End Region
  
#Region "Execute DLL Object Script Processing Region"

    ''' <summary>
    ''' Handles each non-empty formula row once, in array order, and returns at once on an empty
    ''' array. The return value is never assigned, so its effect lies only in the controls it
    ''' updates. There is no handler here, so any exception from a row ends the loop and reaches the
    ''' caller.
    ''' </summary>
    Private Function ExecFldval() 'Formular Processing
        Dim i As Integer
        Dim l_ctrl As Control, l_ctrlHeader As Panel
        Dim l_strAMTEXP As String, l_strAMTEXP2 As String
        Dim l_intIDXFLD As Integer, l_intRowCount As Integer
        ' One evaluator is reused for every row and is handed the arithmetic text that BuildAMTEXP
        ' produces.
        Dim eval As Evaluator = New Evaluator()
        l_intRowCount = mv_arrObjFldVals.GetLength(0)
        If l_intRowCount <= 0 Then Exit Function
        For i = 0 To l_intRowCount - 1
            If mv_arrObjFldVals(i) Is Nothing = False Then
                With mv_arrObjFldVals(i)
                    l_intIDXFLD = .IDXFLD
                    ' A TAGVALUE starting with @ is literal. Trim removes every leading and
                    ' trailing @, so @Y@ and @Y both give Y. Otherwise TAGVALUE is a token string
                    ' that BuildAMTEXP resolves from current field values.
                    If .TAGVALUE.StartsWith("@") Then 'Hard Coding
                        l_strAMTEXP = .TAGVALUE.Trim("@")
                    Else
                        l_strAMTEXP = BuildAMTEXP(.TAGVALUE)
                    End If
                    ' The row applies only when VALTYPE is E and either TAGFIELD is blank or the
                    ' value built from TAGFIELD equals the tag value under a case-sensitive
                    ' compare. Example: if STATUS holds A, TAGFIELD STATUS with TAGVALUE @A fires
                    ' the row; if STATUS holds B, the row is skipped.
                    If (String.Compare(BuildAMTEXP(.TAGFIELD), l_strAMTEXP) = 0 Or _
                    Trim(.TAGFIELD) = "") AndAlso .VALTYPE = "E" Then
                        ' The CType to Panel throws if the control at GroupIndex is not a Panel,
                        ' and an index out of range also throws; either ends the whole loop.
                        Dim l_intTABIndex As Integer = mv_arrObjFields(l_intIDXFLD).TabIndex
                        Dim l_intPanelIndex As Integer = mv_arrObjFields(l_intIDXFLD).GroupIndex
                        l_ctrlHeader = CType(Me.tabMaster.TabPages(l_intTABIndex).Controls(l_intPanelIndex), Panel)
                        l_ctrl = l_ctrlHeader.Controls(mv_arrObjFields(l_intIDXFLD).ControlIndex)
                        ' Types other than D accept EX, MA, MI and FX, while date fields accept
                        ' only FX; any other operator leaves the control untouched.
                        If mv_arrObjFields(.IDXFLD).DataType <> "D" Then
                            Select Case .OPERATOR
                                ' EX builds arithmetic text from VALEXP and evaluates it. For
                                ' numeric fields, the result goes through FRound with 0 and then
                                ' FormatNumericTextbox, which needs the control to be a TextBox
                                ' whose Tag holds its field index.
                                Case "EX"
                                    l_strAMTEXP = BuildAMTEXP(.VALEXP)
                                    If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                        l_ctrl.Text = CStr(FRound(eval.Eval(l_strAMTEXP), 0))
                                        'Format Number Textbox
                                        FormatNumericTextbox(CType(l_ctrl, TextBox))
                                    Else
                                        l_ctrl.Text = CStr(eval.Eval(l_strAMTEXP))
                                    End If
                                ' MA evaluates both VALEXP and VALEXP2 and passes the two results
                                ' to GetMax; the numeric path then matches EX.
                                Case "MA"
                                    l_strAMTEXP = BuildAMTEXP(.VALEXP)
                                    l_strAMTEXP2 = BuildAMTEXP(.VALEXP2)
                                    If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                        l_ctrl.Text = CStr(FRound(GetMax(eval.Eval(l_strAMTEXP), eval.Eval(l_strAMTEXP2)), 0))
                                        'Format Number Textbox
                                        FormatNumericTextbox(CType(l_ctrl, TextBox))
                                    Else
                                        l_ctrl.Text = GetMax(eval.Eval(l_strAMTEXP), eval.Eval(l_strAMTEXP2)).ToString
                                    End If
                                ' MI follows MA step by step but combines the two results with
                                ' GetMin.
                                Case "MI"
                                    l_strAMTEXP = BuildAMTEXP(.VALEXP)
                                    l_strAMTEXP2 = BuildAMTEXP(.VALEXP2)
                                    If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                        l_ctrl.Text = CStr(FRound(GetMin(eval.Eval(l_strAMTEXP), eval.Eval(l_strAMTEXP2)), 0))
                                        'Format Number Textbox
                                        FormatNumericTextbox(CType(l_ctrl, TextBox))
                                    Else
                                        l_ctrl.Text = GetMin(eval.Eval(l_strAMTEXP), eval.Eval(l_strAMTEXP2)).ToString
                                    End If
                                ' FX uses VALEXP unchanged as the server function name and turns
                                ' VALEXP2, a ##-separated token list, into quoted arguments. A
                                ' result of Nothing compares equal to an empty string in Visual
                                ' Basic, so when any field read yields Nothing, or the list is
                                ' empty, the row is skipped.
                                Case "FX"
                                    l_strAMTEXP = .VALEXP
                                    l_strAMTEXP2 = String.Empty
                                    l_strAMTEXP2 = BuildFUNCPARA(.VALEXP2, l_ctrlHeader)
                                    If l_strAMTEXP2 = String.Empty Then GoTo NextVal
                                    ' A ComboBoxEx receives the function result as its
                                    ' SelectedValue rather than as its Text.
                                    If TypeOf l_ctrl Is ComboBoxEx Then
                                        CType(l_ctrl, ComboBoxEx).SelectedValue = GetDBFunction(l_strAMTEXP, l_strAMTEXP2).ToString
                                    Else
                                        l_ctrl.Text = GetDBFunction(l_strAMTEXP, l_strAMTEXP2).ToString
                                        If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                            FormatNumericTextbox(CType(l_ctrl, TextBox))
                                        End If
                                    End If
                            End Select
                        Else
                            ' Date fields take the same FX path as above, with the returned text
                            ' written into the control.
                            If mv_arrObjFields(.IDXFLD).DataType = "D" Then
                                Select Case .OPERATOR
                                    Case "FX"
                                        l_strAMTEXP = .VALEXP
                                        l_strAMTEXP2 = String.Empty
                                        l_strAMTEXP2 = BuildFUNCPARA(.VALEXP2, l_ctrlHeader)
                                        If l_strAMTEXP2 = String.Empty Then GoTo NextVal
                                        If TypeOf l_ctrl Is ComboBoxEx Then
                                            CType(l_ctrl, ComboBoxEx).SelectedValue = GetDBFunction(l_strAMTEXP, l_strAMTEXP2).ToString
                                        Else
                                            l_ctrl.Text = GetDBFunction(l_strAMTEXP, l_strAMTEXP2).ToString
                                            If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                                FormatNumericTextbox(CType(l_ctrl, TextBox))
                                            End If
                                        End If
                                End Select
                            End If
                        End If
                    End If
' Target of the GoTo jumps that abandon the current row without touching its control.
NextVal:
                End With
            End If
        Next i
    End Function

    Private Function BuildFUNCPARA(ByVal strAMTEXP As String, ByVal v_panel As Panel) As String
        Dim l_ctrl As Control
        Dim l_intIDX As Long
        Dim l_lngSTART As Long
        Dim l_strAMTEXT As String, l_strAMTPART As String, l_strVAL As String
        Try
            'build AMTEXP
            l_strAMTEXT = Nothing
            l_intIDX = 1
            l_lngSTART = 0
            ' Each pass cuts off one token plus the two separator characters after it. The comma
            ' is added only when a separator was found, so the last token gets none. A # at
            ' position 0 or 1 does not split, and the whole remainder becomes one token, so a
            ' token before a separator needs at least two characters.
            While strAMTEXP.Length > 0
                l_lngSTART = strAMTEXP.IndexOf("#")
                If l_lngSTART > 1 Then
                    l_strAMTPART = strAMTEXP.Substring(0, l_lngSTART)
                    strAMTEXP = strAMTEXP.Substring(l_lngSTART + 2)
                Else
                    l_strAMTPART = strAMTEXP
                    strAMTEXP = ""
                End If
                Select Case l_strAMTPART
                    ' Matches only when the entire remainder is exactly ##, and then adds a comma
                    ' in its place.
                    Case "##" '## sign 
                        l_strAMTEXT += ","
                    Case "BD" 'Bussiness Date
                        ' If no control in this panel has that name, no date is appended, but the
                        ' separator comma still is.
                        For Each l_ctrl In v_panel.Controls
                            If l_ctrl.Name = "mskDataBUSDATE" Then
                                l_strAMTEXT += "TO_DATE('" & l_ctrl.Text.Replace("'", "''") & "','dd/MM/yyyy')"
                                Exit For
                            End If
                        Next
                    Case "TD" 'System Date
                        l_strAMTEXT += "TO_DATE('" & Replace(mv_strBusDate, "'", "''") & "','dd/MM/yyyy')"
                    Case "BR" 'Branch ID
                        l_strAMTEXT += "'" & Replace(Me.BranchId, "'", "''") & "'"
                    Case Else
                        If l_strAMTPART.StartsWith("@") Then
                            l_strVAL = l_strAMTPART.Trim("@")
                        Else
                            l_strVAL = GetControlValueByName(l_strAMTPART, "V")
                        End If
                        ' A value of Nothing jumps past the assignment of the result, so the
                        ' function returns Nothing and ExecFldval skips the row.
                        If l_strVAL Is Nothing Then GoTo NextField
                        l_strVAL = "'" & l_strVAL.Replace("'", "''") & "'"
                        l_strAMTEXT += l_strVAL
                End Select
                If l_lngSTART > 1 Then
                    l_strAMTEXT += ","
                End If
            End While
            BuildFUNCPARA = l_strAMTEXT
            Exit Function

        Catch ex As Exception
            ' Logs and rethrows, so a failure here stops ExecFldval's loop at this row.
            LogError.Write("Error source: " & ex.Source & ControlChars.NewLine & _
                "Error code: System error!" & ControlChars.NewLine & _
                "Error message: " & ex.Message, EventLogEntryType.Error)
            Throw ex
        End Try

NextField:
    End Function

    ''' <summary>
    ''' Asks the server to run a named database function through BDSDeliveryManagement and returns
    ''' the REFERENCE attribute of the root element as text. The message is built from the function
    ''' name, the pre-quoted argument list from BuildFUNCPARA, and fixed values such as SY.AUTH,
    ''' INQUIRY and ExecDBFunction.
    ''' </summary>
    Public Function GetDBFunction(pv_strFunctionName As String, pv_strParameters As String) As String
        Try
            Dim l_xmlRootAttributes As XmlAttributeCollection
            Dim l_RetXMLDoc As New XmlDocument
           
            Dim l_strInMsg As String
            Dim l_objBDSDelv As BDSDeliveryManagement

            l_objBDSDelv = New BDSDeliveryManagement()

            l_strInMsg = BuildXMLObjMsg(String.Empty, BranchId, String.Empty, TellerId, "N", "O", "SY.AUTH", "INQUIRY", pv_strFunctionName, pv_strParameters, "ExecDBFunction", "", "", "", "", "", "T", "", "", "VN")

            l_objBDSDelv.Message(l_strInMsg)

            ' The same string handed to Message is parsed here, so the value read is whatever that
            ' string holds after the call.
            l_RetXMLDoc.LoadXml(l_strInMsg)

            l_xmlRootAttributes = l_RetXMLDoc.DocumentElement.Attributes

            ' GetNamedItem returns Nothing when REFERENCE is absent, so .Value then throws and the
            ' exception goes to the caller.
            Return l_xmlRootAttributes.GetNamedItem("REFERENCE").Value
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Linear search of mv_arrObjFields by field name. It returns the first match's DataType, or an
    ''' empty string when no entry has that name.
    ''' </summary>
    Private Function GetFieldDataType(pv_strFLDNAME As String) As String
        Try
            Dim l_strFLDTYPE As String = String.Empty
            Dim I As Integer
            For I = 0 To Me.mv_arrObjFields.Length - 1
                If mv_arrObjFields(I).FieldName = pv_strFLDNAME Then
                    l_strFLDTYPE = mv_arrObjFields(I).DataType
                    Exit For
                End If
            Next
            Return (l_strFLDTYPE)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Resolves a date source to a DateTime through DDMMYYYY_SystemDate. An @ prefix marks literal
    ''' text, in which &lt;$BUSDATE&gt; is replaced by BusDate; anything else is read as a field's
    ''' value. On failure it logs, shows a message box and returns DateTime's default value, since
    ''' no Return runs.
    ''' </summary>
    Private Function BuildDATEEXP(ByVal strDATEEXP As String) As DateTime
        Dim l_strDATEEXP As String
        Try

            If Mid(strDATEEXP, 1, 1) = "@" Then 'Hard Coding
                l_strDATEEXP = Mid(strDATEEXP, 2)
                l_strDATEEXP = Replace(l_strDATEEXP, "<$BUSDATE>", BusDate)
                Return DDMMYYYY_SystemDate(l_strDATEEXP)
            Else
                Return DDMMYYYY_SystemDate(GetControlValueByName(strDATEEXP, "V"))
            End If
        Catch ex As Exception
            LogError.Write("Error source: " & ex.Source & ControlChars.NewLine & _
                           "Error code: System error!" & ControlChars.NewLine & _
                           "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, vbCritical, "FlexCustodian")
        End Try
       
    End Function

    Private Function BuildAMTEXP(ByVal strAMTEXP As String) As String
        Dim L_lngSTART As Long = 0
        Dim FUNC_NAME As String = "AppCore.frmMaster." & ObjectName & ".BuildAMTEXP"
        Dim l_strFLDVAL As String, l_strAMTPART As String
        Dim l_strAMTEXT As String, l_arrPARA() As String, l_intLOOP As Integer
        Try
            l_strAMTEXT = Nothing
            ' Tokens are joined with no spaces between them. An empty input still splits into one
            ' empty token, which goes to the field lookup.
            l_arrPARA = strAMTEXP.Split("|")
            For l_intLOOP = 0 To l_arrPARA.Length - 1
                l_strAMTPART = l_arrPARA(l_intLOOP)
                If Mid(l_strAMTPART, 1, 1) = "@" Then 'For Hard Coding
                    l_strAMTEXT += Mid(l_strAMTPART, 2)
                Else
                    Select Case l_strAMTPART
                        Case "++", "--", "**", "//", "((", "))"
                            l_strAMTEXT += Mid(l_strAMTPART, 1, 1)
                        Case Else
                            l_strFLDVAL = GetControlValueByName(l_strAMTPART, "V")
                            l_strAMTEXT += l_strFLDVAL
                    End Select
                End If
            Next
            BuildAMTEXP = l_strAMTEXT
        Catch ex As Exception
            LogError.Write("Error source: " & FUNC_NAME & ControlChars.NewLine & _
                                "Error code: " & strAMTEXP & ControlChars.NewLine & _
                                "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, vbCritical, "FlexCustodian")
        End Try
    End Function

    ''' <summary>
    ''' For each entry in mv_arrObjFields whose name matches exactly, focuses that entry's tab page
    ''' and then its control, found through GetControlByName. The scan stops at UBound - 1 and has
    ''' no Exit For, so the last match it reaches ends with focus.
    ''' </summary>
    Private Sub SetControlFocusByName(ByVal pv_strFLDNAME As String)
        Dim l_lngERRNUM As Long = 0
        Dim PROCEDURE_NAME As String = "AppCore.frmMaster." & ObjectName & ".SetControlFocusByName"
        Dim I As Integer, l_intUBOUND As Integer, l_ctrl As Control
        Dim l_strTABID As String, l_intTABIDX As Integer
        Try
            l_strTABID = String.Empty
            l_intUBOUND = UBound(mv_arrObjFields)
            For I = 0 To l_intUBOUND - 1
                If String.Compare(mv_arrObjFields(I).FieldName, pv_strFLDNAME) = 0 Then
                    l_ctrl = GetControlByName(mv_arrObjFields(I).FieldName)
                    l_intTABIDX = mv_arrObjFields(I).TabIndex
                    tabMaster.TabPages(l_intTABIDX).Focus()
                    l_ctrl.Focus()
                End If
            Next I
        Catch ex As Exception
            Throw ex
        Finally
            
        End Try
    End Sub

    ''' <summary>
    ''' The TextBox's Tag must hold its index in mv_arrObjFields. Precision is the number of
    ''' characters after the first dot in that field's FieldFormat, or 0 when there is no format or
    ''' no dot. Example: #,##0.00 has its dot at zero-based position 5, Mid from 7 gives 00, so
    ''' precision is 2.
    ''' </summary>
    Private Sub FormatNumericTextbox(ByVal pv_ctrl As TextBox)
        Try
            'Format number formatted fields
            Dim l_intRefIdx As Integer
            Dim l_strFldFMT As String, l_strPrecision As String
            l_intRefIdx = CInt(pv_ctrl.Tag)
            l_strFldFMT = mv_arrObjFields(l_intRefIdx).FieldFormat
            If l_strFldFMT.Length > 0 Then
                If l_strFldFMT.IndexOf(".") <> -1 Then
                    l_strPrecision = Mid(l_strFldFMT, l_strFldFMT.IndexOf(".") + 2).Length()
                Else
                    l_strPrecision = 0
                End If
            Else
                l_strPrecision = 0
            End If
            ' Non-numeric text is left unchanged. When the text formatted at this precision
            ' compares equal to FRound of the value with 0, Math.Floor of the value is formatted
            ' instead; otherwise the value itself is formatted.
            If IsNumeric(pv_ctrl.Text) Then
                If FormatNumber(pv_ctrl.Text, CInt(l_strPrecision)) = FRound(CDbl(pv_ctrl.Text), 0) Then
                    pv_ctrl.Text = FormatNumber(Math.Floor(CDbl(pv_ctrl.Text)), CInt(l_strPrecision))
                Else
                    pv_ctrl.Text = FormatNumber(pv_ctrl.Text, CInt(l_strPrecision))
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Turns a PictureBox image into text. The image is saved in its own raw format into memory,
    ''' compressed with ZetaCompressionLibrary and then base64-encoded with TestBase64. No image
    ''' gives an empty string, and GetImageFromString reverses these steps.
    ''' </summary>
    Private Function GetStringFromImage(ByVal pv_PicBox As System.Windows.Forms.PictureBox) As String
        Dim l_memStream As System.IO.MemoryStream
        Dim l_sbytArray() As Byte
        Dim l_sbytCompressArray() As Byte
        Dim l_strReturn As String = String.Empty
        If pv_PicBox.Image Is Nothing Then Return ""
        l_memStream = New System.IO.MemoryStream
        'Embed the photo
        pv_PicBox.Image.Save(l_memStream, pv_PicBox.Image.RawFormat)
        l_sbytArray = l_memStream.GetBuffer()
        l_memStream.Close()
        l_sbytCompressArray = ZetaCompressionLibrary.CompressionHelper.CompressBytes(l_sbytArray)
        Dim l_base64Encoder As New TestBase64.Base64Encoder(l_sbytCompressArray)
        Dim l_carOutput As Char() = l_base64Encoder.GetEncoded()
        l_strReturn = l_strReturn & New String(l_carOutput)
        Return l_strReturn
    End Function

    ''' <summary>
    ''' Reverses GetStringFromImage by decoding the base64 text, decompressing it and loading a
    ''' Bitmap. An empty value returns Nothing. There is no handler, so text that does not decode
    ''' and decompress throws to the caller.
    ''' </summary>
    Private Function GetImageFromString(ByVal pv_strFLDVAL As Object) As System.Drawing.Bitmap

        Dim l_strImage As String
        Dim l_ImgDecoder As TestBase64.Base64Decoder
        Dim l_bytImage As Byte()
        Dim l_bytDecompressArray As Byte()
        Dim l_Picture As Bitmap

        If pv_strFLDVAL = "" Then
            Return Nothing
        End If
        l_strImage = Trim(CStr(pv_strFLDVAL))
        l_ImgDecoder = New TestBase64.Base64Decoder(CType(l_strImage, Char()))
        l_bytImage = l_ImgDecoder.GetDecoded()
        l_bytDecompressArray = ZetaCompressionLibrary.CompressionHelper.DecompressBytes(l_bytImage)
        ' The MemoryStream is left open, since a Bitmap created from a stream reads from it during
        ' the image's lifetime.
        l_Picture = New Bitmap(New System.IO.MemoryStream(l_bytDecompressArray))
        Return (l_Picture)
    End Function

    ''' <summary>
    ''' Recursively searches a container for a control whose name matches regardless of case, since
    ''' both sides are upper-cased. TabControls are searched page by page and GroupBoxes
    ''' recursively. Only GridEx, TextBox, FlexMaskEditBox, DateTimePicker and ComboBoxEx can match.
    ''' The first match ends the search, and no match or an error gives Nothing.
    ''' </summary>
    Private Function GetControlByCtlName(ByVal pv_strCTLNAME As String, ByVal pv_ctrl As Control) As Control
        Dim l_ctrl As Control
        Dim l_lngERRNUM As Long = 0
        Dim PROCEDURE_NAME As String = "AppCore.frmMaster." & ObjectName & ".GetControlValueByName"
        Try
            pv_strCTLNAME = UCase$(pv_strCTLNAME)
            For Each l_ctrl In pv_ctrl.Controls()
                If TypeOf l_ctrl Is TabControl Then
                    For Each l_ctrlChld As Control In l_ctrl.Controls
                        If TypeOf l_ctrlChld Is TabPage Then
                            GetControlByCtlName = GetControlByCtlName(pv_strCTLNAME, l_ctrlChld)
                            If Not (GetControlByCtlName Is Nothing) Then
                                Exit For
                            End If
                        End If
                    Next
                ElseIf TypeOf l_ctrl Is Panel Then
                    ' A Panel met inside the container is entered only for its child Panels.
                    ' Controls sitting directly in it are checked only when that Panel is itself
                    ' the container passed in.
                    For Each l_ctrlChld As Control In l_ctrl.Controls
                        If TypeOf l_ctrlChld Is Panel Then
                            GetControlByCtlName = GetControlByCtlName(pv_strCTLNAME, l_ctrlChld)
                            If Not (GetControlByCtlName Is Nothing) Then
                                Exit For
                            End If
                        End If
                    Next
                ElseIf TypeOf l_ctrl Is GroupBox Then
                    GetControlByCtlName = GetControlByCtlName(pv_strCTLNAME, l_ctrl)
                    If Not (GetControlByCtlName Is Nothing) Then Exit For
                ElseIf TypeOf l_ctrl Is GridEx Then
                    If UCase$(l_ctrl.Name) = pv_strCTLNAME Then
                        GetControlByCtlName = l_ctrl
                    End If
                ElseIf TypeOf l_ctrl Is TextBox Then
                    If UCase$(l_ctrl.Name) = pv_strCTLNAME Then
                        GetControlByCtlName = l_ctrl
                    End If
                ElseIf TypeOf l_ctrl Is FlexMaskEditBox Then
                    If UCase$(l_ctrl.Name) = pv_strCTLNAME Then
                        GetControlByCtlName = l_ctrl
                    End If
                ElseIf TypeOf l_ctrl Is DateTimePicker Then
                    If UCase$(l_ctrl.Name) = pv_strCTLNAME Then
                        GetControlByCtlName = l_ctrl
                    End If
                ElseIf TypeOf l_ctrl Is ComboBoxEx Then
                    If UCase$(l_ctrl.Name) = pv_strCTLNAME Then
                        GetControlByCtlName = l_ctrl
                    End If
                End If
                ' The inner Exit For statements leave only the child loop, so this check stops the
                ' outer loop once any branch has set the result.
                If Not (GetControlByCtlName Is Nothing) Then
                    Exit For
                End If
            Next
            Return GetControlByCtlName
        Catch ex As Exception
            LogError.Write("Error source: " & PROCEDURE_NAME & ControlChars.NewLine & _
                            "Error code: " & CStr(l_lngERRNUM) & ControlChars.NewLine & _
                            "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, vbCritical, "FlexCustodian")
            GetControlByCtlName = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps a field name to its control by exact match in mv_arrObjFields, then follows TabIndex,
    ''' GroupIndex and ControlIndex through tabMaster. The scan stops at UBound - 1, and if no entry
    ''' matches the result is Nothing.
    ''' </summary>
    Private Function GetControlByName(ByVal pv_strFLDNAME As String) As Control
        Dim l_lngERRNUM As Long = 0
        Dim PROCEDURE_NAME As String = "AppCore.frmMaster." & ObjectName & ".GetControlValueByName"
        Dim I As Integer, l_intUBOUND As Integer, l_ctrl As Control
        Dim l_ctrlHeader As Panel, l_intIDX As Integer
        Dim l_strTABID As String, l_intTABIDX As Integer
        Try
            l_strTABID = String.Empty
            l_intUBOUND = UBound(mv_arrObjFields)
            For I = 0 To l_intUBOUND - 1
                If String.Compare(mv_arrObjFields(I).FieldName, pv_strFLDNAME) = 0 Then
                    l_intTABIDX = mv_arrObjFields(I).TabIndex
                    l_intIDX = mv_arrObjFields(I).GroupIndex
                    l_ctrlHeader = CType(Me.tabMaster.TabPages(l_intTABIDX).Controls(l_intIDX), Panel)
                    l_ctrl = l_ctrlHeader.Controls(mv_arrObjFields(I).ControlIndex)
                    GetControlByName = l_ctrl
                    Exit For
                End If
            Next I
        Catch ex As Exception
            Throw ex
        Finally
            
        End Try
    End Function

#End Region

#Region "Common Objects Processing Region"

    ''' <summary>
    ''' Right-aligns the visible buttons along tabMaster's right edge: Cancel outermost, then OK,
    ''' Apply, Approve, Reject and External, each BTN_WIDTH further left. Hidden buttons keep their
    ''' Left and take no slot. Example: with tabMaster at Left 10 and Width 600, Cancel goes to 530,
    ''' and if OK is hidden, Apply goes to 450.
    ''' </summary>
    Private Sub DisplayButton()
        'Display button
        Dim l_intCNT As Integer
        Dim l_ctlButtons() As Button = New Button() {btnCancel, btnOK, btnApply, btnApprove, btnReject, btnExternal}
        Dim l_intLeft As Integer

        l_intLeft = Me.tabMaster.Left + Me.tabMaster.Width - BTN_WIDTH
        For l_intCNT = 0 To 5
            With l_ctlButtons(l_intCNT)
                If .Visible Then
                    .Left = l_intLeft
                    l_intLeft = l_intLeft - BTN_WIDTH
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Follows the same index path as GetControlByName, but starts from a position in
    ''' mv_arrObjFields. A position at or above UBound, or an empty entry, gives Nothing, and a
    ''' negative position throws to the caller.
    ''' </summary>
    Private Function GetControlByIndex(ByVal pv_intIDX As Integer) As Control
        Dim l_lngERRNUM As Long = 0
        Dim PROCEDURE_NAME As String = "AppCore.frmMaster." & ObjectName & ".GetControlValueByName"
        Dim I As Integer, l_intUBOUND As Integer, l_ctrl As Control
        Dim l_ctrlHeader As Panel, l_intIDX As Integer
        Dim l_intTABIDX As Integer
        Try
            l_intUBOUND = UBound(mv_arrObjFields)
            If pv_intIDX >= l_intUBOUND Then Return Nothing
            I = pv_intIDX
            If mv_arrObjFields(I) Is Nothing = False Then
                l_intTABIDX = mv_arrObjFields(I).TabIndex
                l_intIDX = mv_arrObjFields(I).GroupIndex
                l_ctrlHeader = CType(Me.tabMaster.TabPages(l_intTABIDX).Controls(l_intIDX), Panel)
                l_ctrl = l_ctrlHeader.Controls(mv_arrObjFields(I).ControlIndex)
                GetControlByIndex = l_ctrl
            End If
        Catch ex As Exception
            Throw ex
        Finally
            
        End Try
    End Function

#End Region

End Class
#End Region
