' Turns compact two-character code strings into text built from values on the transaction detail
' panel: an arithmetic expression, a SQL-style argument list, or a plain concatenation. Each of
' the three builders walks its input in fixed two-character steps from position 1. Each maps
' special codes to literals or built-in values. For any other code it looks up the first control
' in pnTransDetail whose name contains PREFIXED_MSKDATA followed by that code. Combo boxes
' contribute their SelectedValue and other controls their Text, and any failure is written to
' LogError and rethrown to the caller.
#Region "Imports"

Imports CommonLibrary
Imports System.Xml

#End Region

Partial Public Class frmTransact

    Inherits System.Windows.Forms.Form

#Region "Constants"

#End Region

#Region "Class level variable(s) declaration"

#End Region

#Region "Support functions"

    ''' <summary>
    ''' Builds an expression string from strAMTEXP, taking fee and VAT from the FEEAMT and VATAMT
    ''' attributes of the root element of pv_xmlDocument. For example, with FEEAMT 10 and VATAMT 1,
    ''' "FF++VV" becomes "10+1".
    ''' </summary>
    Private Function BuildAMTEXP(ByVal pv_xmlDocument As Xml.XmlDocument, ByVal strAMTEXP As String) As String

        Dim objControl As Control
        Dim strControlValue As String
        Dim strResult As String
        Dim lngId As Long

        Try
            Dim strVatAmt As String
            Dim strExpression As String
            Dim strFeeAmt As String
            Dim strVar As String

            ' Without a root element both amounts default to 0. With one, both attributes are
            ' read, so both must be present.
            If pv_xmlDocument.DocumentElement IsNot Nothing Then
                strFeeAmt = pv_xmlDocument.DocumentElement.Attributes("FEEAMT").Value
            Else
                strFeeAmt = 0
            End If

            If pv_xmlDocument.DocumentElement IsNot Nothing Then
                strVatAmt = pv_xmlDocument.DocumentElement.Attributes("VATAMT").Value
            Else
                strVatAmt = 0
            End If

            ' Non-numeric attribute text is replaced by 0 so the built expression stays numeric.
            If Not IsNumeric(strFeeAmt) Then
                strFeeAmt = 0
            End If

            If Not IsNumeric(strVatAmt) Then
                strVatAmt = 0
            End If

            strExpression = Nothing
            lngId = 1

            ' A leading @ marks an already literal expression: everything after it is returned
            ' unchanged and no codes are decoded.
            If Mid(strAMTEXP, 1, 1) = "@" Then
                strExpression = Mid(strAMTEXP, 2)
            Else
                ' Mid is 1-based, so pairs are read at positions 1, 3, 5 and so on. The loop stops
                ' once lngId reaches the length, so a trailing odd character is dropped; "FF+"
                ' yields only the fee.
                Do While lngId < Len(strAMTEXP)
                    strVar = Mid(strAMTEXP, lngId, 2)

                    Select Case strVar

                        'Fee amount
                        Case Is = "FF"
                            strExpression = strExpression & strFeeAmt

                            'VAT amount
                        Case Is = "VV"
                            strExpression = strExpression & strVatAmt

                            'Operators
                        Case Is = "++", "--", "**", "//"
                            ' Operators and brackets are written doubled so every token is two
                            ' characters, and only one copy is emitted; "((FF++VV))" becomes
                            ' "(10+1)".
                            strExpression = strExpression & Mid(strVar, 1, 1)

                            'Brackets
                        Case Is = "((", "))"
                            strExpression = strExpression & Mid(strVar, 1, 1)

                            '@1 = 1
                        Case Is = "@1"
                            strExpression = strExpression & "1"

                            'MD is taken as M
                        Case Is = "MD"
                            strExpression = strExpression & "M"

                            'BD is taken as current business date
                        Case Is = "BD"
                            ' The business date text is inserted as it stands, without quotes.
                            strExpression = strExpression & BusDate

                            'Values of the entered fields
                        Case Else
                            ' A code that matches no control adds nothing.
                            strControlValue = Nothing
                            For Each objControl In pnTransDetail.Controls
                                ' InStr matches by containment, so the first control in panel
                                ' order whose name contains the prefix plus the code wins, even
                                ' when its name is longer.
                                If InStr(objControl.Name, (PREFIXED_MSKDATA & strVar)) > 0 Then

                                    If (TypeOf objControl Is ComboBoxEx) Then
                                        'Take the value from the dropdown list
                                        strControlValue = TryCast(objControl, ComboBoxEx).SelectedValue
                                    Else
                                        ' Thousands separators are stripped, so "1,250" becomes
                                        ' "1250" and reads as one number in the expression.
                                        strControlValue = Replace(objControl.Text, ",", "")
                                    End If

                                    ' An empty or missing value becomes 0, so no gap is left
                                    ' between two operators.
                                    If strControlValue Is Nothing Or Len(strControlValue) = 0 Then
                                        strControlValue = "0"
                                    End If
                                    Exit For

                                End If
                            Next
                            strExpression = strExpression & strControlValue
                    End Select
                    lngId = lngId + 2
                Loop
            End If

            strResult = strExpression

        Catch ex As Exception
            LogError.Write("Error source: " & ex.Source & vbCrLf & "Error code: System error!" & vbCrLf & "Error message: " & ex.Message, EventLogEntryType.Error)
            Throw ex
        End Try

        Return strResult
    End Function

    'Support function
    Private Function BuildFUNCPARA(ByVal strAMTEXP As String) As String

        Dim objControl As Control
        Dim strControlValue As String
        Dim strVar As String
        Dim strResult As String
        Dim lngId As Long
        Dim lngIndex As Long

        Try
            ' Builds a comma-separated argument list in SQL literal form. ## becomes a comma, BD a
            ' TO_DATE of the BUSDATE control, TD a TO_DATE of mv_strBusDate and BR the quoted
            ' BranchId. Other codes become field values, quoted or converted according to their
            ' field metadata. For example, "AA##@5" with a numeric field AA holding 12 gives
            ' "12,5". When no pair adds text the result is Nothing rather than an empty string.
            strResult = Nothing
            lngId = 1

            'Functions or tables
            Do While lngId < Len(strAMTEXP)

                strVar = Mid(strAMTEXP, lngId, 2)

                Select Case strVar

                    'Paramters separators
                    Case "##"
                        strResult = strResult & ","

                        'BuiltIn Function, (Business Date)
                    Case "BD"
                        For Each objControl In pnTransDetail.Controls
                            If objControl.Name = "mskDataBUSDATE" Then
                                ' Single quotes in the text are doubled to keep the TO_DATE
                                ' literal intact. The control must match this exact name, and if
                                ' none does, BD adds nothing.
                                strResult = strResult & "TO_DATE('" & objControl.Text.Replace("'", "''") & "','dd/MM/yyyy')"
                                Exit For
                            End If
                        Next

                        'BuiltIn Function, (Tran Date)
                    Case "TD"
                        ' TD takes mv_strBusDate rather than a control value, and it is inserted
                        ' without doubling quotes.
                        strResult = strResult & "TO_DATE('" & mv_strBusDate & "','dd/MM/yyyy')"

                        'BUILTIN Function, (Branch)
                    Case "BR"
                        strResult = strResult & "'" & BranchId & "'"

                        'All others
                    Case Else
                        ' An @ code carries one literal character, its second, added without
                        ' quotes. Unlike in BuildAMTEXP, @ here does not make the rest of the
                        ' input literal.
                        If (strVar.StartsWith("@")) Then
                            strControlValue = strVar.Substring(1)
                        Else
                            'Get value from control; a code that matches no control adds nothing
                            strControlValue = Nothing
                            For Each objControl In pnTransDetail.Controls
                                If InStr(objControl.Name, PREFIXED_MSKDATA + strVar) > 0 Then
                                    If TypeOf objControl Is ComboBoxEx Then
                                        ' An unset combo gives an empty string, which a text field
                                        ' then turns into ''.
                                        If TryCast(objControl, ComboBoxEx).SelectedValue Is Nothing Then
                                            strControlValue = ""
                                        Else
                                            Dim strDisplayText = TryCast(objControl, ComboBoxEx).Text
                                            ' When SelectedValue is empty, the item whose text
                                            ' exactly matches the displayed text is selected again
                                            ' so its value can be read. This changes the combo's
                                            ' selection on the form as a side effect.
                                            If (TryCast(objControl, ComboBoxEx).SelectedValue = "") Then
                                                TryCast(objControl, ComboBoxEx).SelectedIndex = TryCast(objControl, ComboBoxEx).FindStringExact(strDisplayText)
                                            End If
                                            strControlValue = TryCast(objControl, ComboBoxEx).SelectedValue
                                        End If
                                    Else
                                        strControlValue = objControl.Text
                                    End If

                                    'Convert control value according to DB field type
                                    lngIndex = CType(objControl.Tag, Int64)
                                    ' A field without metadata is quoted as text, with inner quotes
                                    ' doubled.
                                    If mv_arrObjFields(lngIndex) Is Nothing Then
                                        strControlValue = "'" & strControlValue.Replace("'", "''") & "'"
                                        Exit For
                                    End If

                                    ' Character, date and other values are quoted with inner quotes
                                    ' doubled. Numeric values are parsed as Double, and text that
                                    ' is not a number makes the conversion throw, which is logged
                                    ' and rethrown.
                                    If mv_arrObjFields(lngIndex).DataType = "C" Then
                                        strControlValue = "'" & strControlValue.Replace("'", "''") & "'"
                                    ElseIf mv_arrObjFields(lngIndex).DataType = "D" Then
                                        strControlValue = "'" & strControlValue.Replace("'", "''") & "'"
                                    ElseIf mv_arrObjFields(lngIndex).DataType = "N" Then
                                        ' The parsed Double is written back unquoted with
                                        ' ToString, so leading zeros and trailing decimal zeros
                                        ' are lost; "007.50" becomes "7.5".
                                        strControlValue = CType(strControlValue, Double).ToString
                                    Else
                                        strControlValue = "'" & strControlValue.Replace("'", "''") & "'"
                                    End If
                                    Exit For

                                End If
                            Next
                        End If
                        strResult = strResult & strControlValue
                End Select
                lngId = lngId + 2
            Loop

            Return strResult

        Catch ex As Exception
            LogError.Write("Error source: " & ex.Source & vbCrLf & "Error code: System error!" & vbCrLf & "Error message: " & ex.Message, EventLogEntryType.Error)
            Throw ex
        End Try
    End Function

    'Support function
    Private Function BuildCONCAT(ByVal strAMTEXP As String) As String

        Dim objControl As Control
        Dim strControlValue As String
        Dim strVar As String
        Dim strResult As String
        Dim lngId As Long

        Try
            ' Joins the values of the coded fields with no separator and no quoting. && pairs are
            ' skipped, so "AA&&BB" with AA holding "X" and BB holding "Y" gives "XY". Codes with
            ' no matching control add nothing, and an input with no codes returns Nothing.
            strResult = Nothing
            lngId = 1

            Do While lngId < Len(strAMTEXP)

                strVar = Mid(strAMTEXP, lngId, 2)

                Select Case strVar

                    'Paramters separators
                    Case "&&"

                        'All others
                    Case Else
                        'Get value from control; a code that matches no control adds nothing
                        strControlValue = Nothing
                        For Each objControl In pnTransDetail.Controls
                            If InStr(objControl.Name, PREFIXED_MSKDATA + strVar) > 0 Then
                                If TypeOf objControl Is ComboBoxEx Then
                                    Dim strDisplayText = TryCast(objControl, ComboBoxEx).Text
                                    ' This runs the same reselect-by-display-text step as
                                    ' BuildFUNCPARA, so reading a combo's value here can change
                                    ' its selection too.
                                    If (TryCast(objControl, ComboBoxEx).SelectedValue = "") Then
                                        TryCast(objControl, ComboBoxEx).SelectedIndex = TryCast(objControl, ComboBoxEx).FindStringExact(strDisplayText)
                                    End If
                                    strControlValue = TryCast(objControl, ComboBoxEx).SelectedValue
                                Else
                                    ' Text is taken as it stands, commas included, unlike
                                    ' BuildAMTEXP, which strips them.
                                    strControlValue = objControl.Text
                                End If
                                Exit For
                            End If
                        Next

                        strResult = strResult & strControlValue
                End Select
                lngId = lngId + 2
            Loop

            Return strResult

        Catch ex As Exception
            LogError.Write("Error source: " & ex.Source & vbCrLf & "Error code: System error!" & vbCrLf & "Error message: " & ex.Message, EventLogEntryType.Error)
            Throw ex
        End Try
    End Function


#End Region

End Class
