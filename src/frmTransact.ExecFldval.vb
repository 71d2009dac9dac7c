' Fills the transaction detail panel from configured field-value rules, formats numeric text
' boxes, and handles the form's Enter key, load and resize events. ExecFldval walks the rules in
' mv_arrObjFldVals. Each rule points through IDXFLD into mv_arrObjFields, and that field's
' ControlIndex picks the control in pnTransDetail that receives the computed value. Numeric
' results then go through FormatNumericTextbox, which reads the field index back from the text box
' Tag to find its FieldFormat. On load, the dialog is set up and can submit itself. Enter on the
' transaction code loads that screen before moving focus on.
#Region "Imports Area"

Imports System.Xml
Imports System.Data.SqlClient
Imports CrystalDecisions.Shared
Imports CrystalDecisions.Windows.Forms
Imports CrystalDecisions.ReportSource
Imports CrystalDecisions.CrystalReports.Engine

Imports Microsoft.VisualBasic

Imports Xceed.Grid
Imports Xceed.SmartUI

Imports CommonLibrary
Imports CommonLibrary.CDBNull
Imports CommonLibrary.LangLib
Imports CommonLibrary.CConst
Imports CommonLibrary.DatabaseLayer
Imports CommonLibrary.CDataBinder
Imports Microsoft.Win32
Imports System.Web.HttpUtility
Imports System.Math
Imports CareSendFiles

#End Region

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

#Region "Function area"

    ''' <summary>
    ''' Runs every applicable rule in array order, so a later rule that targets the same control
    ''' overwrites an earlier one. "E" rules write values into controls and the loop goes on. "I"
    ''' rules with FX return the first non-zero database result. Returns 0 when no "I" rule gave a
    ''' value. pv_intFldIdx is the field whose change triggered the call; the RM and "I" rules only
    ''' fire when that field's name matches.
    ''' </summary>
    Private Function ExecFldval(ByVal v_xmlDocument As XmlDocument, ByRef pv_intFldIdx As Integer) As Long
        Dim v_sResults() As String
        Dim v_arrResults() As String
        Dim idx, i As Integer
        Dim v_dFMX, v_dFMY, v_dFMI As Double

        Dim v_dAvailBal As Double
        Dim v_dMinBalReq As Double
        Dim v_dAccruedBonus As Double

        Dim v_strTemp, v_strTemp2, v_strAvail, v_strBalance, v_strMinBal As String

        Dim v_dtDate_From As Date
        Dim v_dtDate_To As Date

        Dim v_Evaluator As New Evaluator

        v_dFMX = 0
        v_dFMY = 0
        v_dFMI = -1

        ' Makes sure the bank balance is fetched at most once per call, so several RM rules for
        ' balance, available and minimum all share one lookup.
        Dim v_blnRunningBalanceBooked As Boolean = False

        For idx = 0 To mv_arrObjFldVals.GetLength(0) - 1

            ' Empty slots in the rule array are skipped.
            If Not mv_arrObjFldVals(idx) Is Nothing Then

                With mv_arrObjFldVals(idx)
                    ' i is the control index of the rule's target field, which is not necessarily
                    ' the field in pv_intFldIdx.
                    i = mv_arrObjFields(.IDXFLD).ControlIndex

                    'support field transaction full reference (ex. TBAMT.AMOUNT, need to map to transaction document)
                    If .TAGVALUE.StartsWith("@") Then
                        ' An "@" prefix marks a literal reference; Trim("@"c) strips leading and
                        ' trailing @ signs, so "@TBAMT.AMOUNT" is compared as "TBAMT.AMOUNT"
                        ' without going through BuildAMTEXP.
                        v_strTemp = .TAGVALUE.Trim("@"c)
                    Else
                        v_strTemp = BuildAMTEXP(v_xmlDocument, .TAGVALUE)
                    End If

                    ' The rule fires when the tag field, resolved through BuildAMTEXP, equals the
                    ' tag value exactly (case-sensitive), or when no tag field is set.
                    If (String.Compare(BuildAMTEXP(v_xmlDocument, .TAGFIELD), v_strTemp) = 0) Or Trim(.TAGFIELD) = "" Then
                        If .VALTYPE = "E" Then
                            If mv_arrObjFields(.IDXFLD).DataType <> "D" Then

                                Select Case .OPERATOR
                                    Case "EX"
                                        v_strTemp = BuildAMTEXP(v_xmlDocument, .VALEXP)
                                        If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                            ' EX evaluates one built expression; for numeric
                                            ' fields the result goes through FRound with 0 and
                                            ' then the field's display format.
                                            pnTransDetail.Controls(i).Text = CType(FRound(v_Evaluator.Eval(v_strTemp), 0), String)
                                            FormatNumericTextbox(CType(pnTransDetail.Controls(i), TextBox))
                                        Else
                                            pnTransDetail.Controls(i).Text = v_Evaluator.Eval(v_strTemp)
                                        End If

                                    Case "MA"
                                        v_strTemp = BuildAMTEXP(v_xmlDocument, .VALEXP)
                                        v_strTemp2 = BuildAMTEXP(v_xmlDocument, .VALEXP2)

                                        If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                            ' MA and MI take the larger or smaller of two
                                            ' evaluated expressions; non-numeric fields get the
                                            ' plain ToString result.
                                            pnTransDetail.Controls(i).Text = CType(FRound(GetMax(v_Evaluator.Eval(v_strTemp), v_Evaluator.Eval(v_strTemp2)), 0), String)
                                            FormatNumericTextbox(CType(pnTransDetail.Controls(i), TextBox))
                                        Else
                                            pnTransDetail.Controls(i).Text = GetMax(v_Evaluator.Eval(v_strTemp), v_Evaluator.Eval(v_strTemp2)).ToString
                                        End If

                                    Case "MI"
                                        v_strTemp = BuildAMTEXP(v_xmlDocument, .VALEXP)
                                        v_strTemp2 = BuildAMTEXP(v_xmlDocument, .VALEXP2)

                                        If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                            pnTransDetail.Controls(i).Text = CType(FRound(GetMin(v_Evaluator.Eval(v_strTemp), v_Evaluator.Eval(v_strTemp2)), 0), String)
                                            FormatNumericTextbox(CType(pnTransDetail.Controls(i), TextBox))
                                        Else
                                            pnTransDetail.Controls(i).Text = GetMin(v_Evaluator.Eval(v_strTemp), v_Evaluator.Eval(v_strTemp2)).ToString
                                        End If


                                    Case "IP"
                                        ' IP and FM only write to numeric fields; for other data
                                        ' types these operators leave the control untouched.
                                        If mv_arrObjFields(.IDXFLD).DataType = "N" Then

                                            v_strTemp = BuildAMTEXP(v_xmlDocument, .VALEXP)
                                            v_strTemp2 = BuildAMTEXP(v_xmlDocument, .VALEXP2)

                                            pnTransDetail.Controls(i).Text = GetMinPositive(v_Evaluator.Eval(v_strTemp), v_Evaluator.Eval(v_strTemp2)).ToString
                                            FormatNumericTextbox(CType(pnTransDetail.Controls(i), TextBox))
                                        End If

                                    Case "FM"
                                        If mv_arrObjFields(.IDXFLD).DataType = "N" Then

                                            v_strTemp = BuildAMTEXP(v_xmlDocument, .VALEXP)
                                            v_strTemp2 = BuildAMTEXP(v_xmlDocument, .VALEXP2)
                                            ' FM floors the chosen value before formatting, so
                                            ' 12.7 shows as 12 and -2.5 as -3.
                                            pnTransDetail.Controls(i).Text = Math.Floor(GetMinPositive(v_Evaluator.Eval(v_strTemp), v_Evaluator.Eval(v_strTemp2))).ToString
                                            FormatNumericTextbox(CType(pnTransDetail.Controls(i), TextBox))
                                        End If

                                    Case "ES"
                                        v_strTemp = BuildAMTEXP(v_xmlDocument, .VALEXP)

                                        If InStr(v_strTemp, "M") > 0 Then

                                            ' "10M3" splits into "10" and "3"; any parts after a
                                            ' second M are ignored, and a part that is not numeric
                                            ' makes the Double conversion throw.
                                            v_sResults = v_strTemp.Split("M"c)
                                            v_dFMX = CType(v_sResults(0), Double)
                                            v_dFMY = CType(v_sResults(1), Double)

                                            ' Ceiling division on an "XMY" expression. For "10M3"
                                            ' the remainder 1 is above zero, so the field shows 10
                                            ' \ 3 + 1 = 4. For "9M3" it shows 9 / 3 = 3. A zero Y
                                            ' sets the remainder to 0 and shows 0.
                                            v_dFMI = IIf(v_dFMY <> 0, v_dFMX Mod v_dFMY, 0)

                                            pnTransDetail.Controls(i).Text = If(v_dFMI > 0, v_dFMX \ v_dFMY + 1, If(v_dFMY > 0, v_dFMX / v_dFMY, 0)).ToString
                                        End If

                                    Case "FX"
                                        ' FX passes the function name unchanged and only builds
                                        ' the parameter string from VALEXP2.
                                        v_strTemp = .VALEXP
                                        v_strTemp2 = BuildFUNCPARA(.VALEXP2)

                                        If TypeOf pnTransDetail.Controls(i) Is ComboBoxEx Then
                                            ' Combo boxes get the function result as
                                            ' SelectedValue, so it must match one of the item
                                            ' values; other controls get it as text.
                                            CType(pnTransDetail.Controls(i), ComboBoxEx).SelectedValue = GetDBFunction(v_strTemp, v_strTemp2)
                                        Else
                                            pnTransDetail.Controls(i).Text = GetDBFunction(v_strTemp, v_strTemp2)

                                            If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                                FormatNumericTextbox(CType(pnTransDetail.Controls(i), TextBox))
                                            End If
                                        End If

                                        'Added Running Balance Transaction in Transaction PAge
                                    Case "RM"
                                        v_strTemp = .VALEXP
                                        v_strTemp2 = .VALEXP2

                                        'field balcurrent => tbamt.amount
                                        If mv_arrObjFields(pv_intFldIdx).FieldName = v_strTemp Then

                                            If v_blnRunningBalanceBooked = False Then
                                                v_blnRunningBalanceBooked = True
                                                ' The lookup returns pipe-separated values: position
                                                ' 0 is the balance, 1 is the accrued bonus and 2 is
                                                ' the minimum balance required.
                                                v_arrResults = modCoreLib.GetBankBalance(BuildAMTEXP(v_xmlDocument, .VALEXP)).Split("|"c)

                                                v_dAccruedBonus = CDbl(v_arrResults(1))
                                                v_dMinBalReq = CDbl(v_arrResults(2))
                                                ' Available balance is balance minus minimum,
                                                ' floored at zero. For example, 5,000,000 with a
                                                ' 1,000,000 minimum gives 4,000,000, and 500 with a
                                                ' 1,000 minimum gives 0.
                                                v_dAvailBal = Math.Max(CDbl(v_arrResults(0)) - CDbl(v_arrResults(2)), 0)
                                            End If

                                            ' VALEXP2 chooses which figure goes in the control;
                                            ' any other value writes nothing.
                                            If v_strTemp2 = "AVLBAL" Then

                                                v_strAvail = v_dAvailBal.ToString("0,0", System.Globalization.CultureInfo.InvariantCulture)
                                                ' The digit grouping comes from ToString with "0,0"
                                                ' in invariant culture, for example 4000000 becomes
                                                ' "4,000,000"; String.Format gets a string here, so
                                                ' it passes that text through unchanged.
                                                pnTransDetail.Controls(i).Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0,0}", v_strAvail)
                                            ElseIf v_strTemp2 = "BALANCE" Then

                                                ' BALANCE reads the parts kept from the first lookup
                                                ' in this call, so it needs an earlier or same-rule
                                                ' booking to have filled v_arrResults.
                                                v_strBalance = CDbl(v_arrResults(0)).ToString("0,0", System.Globalization.CultureInfo.InvariantCulture)
                                                pnTransDetail.Controls(i).Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0,0}", v_strBalance)
                                            ElseIf v_strTemp2 = "MINBAL" Then

                                                v_strMinBal = v_dMinBalReq.ToString("0,0", System.Globalization.CultureInfo.InvariantCulture)
                                                pnTransDetail.Controls(i).Text = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0,0}", v_strMinBal)

                                            End If

                                        End If
                                End Select

                            ElseIf mv_arrObjFields(.IDXFLD).DataType = "D" Then

                                Select Case .OPERATOR
                                    Case "DF"

                                        ' With VALEXP "00", the start date is read from the first
                                        ' control in the panel, parsed as DD/MM/YYYY; VALEXP2 is
                                        ' resolved to the end date.
                                        If .VALEXP = "00" Then
                                            v_dtDate_From = DDMMYYYY_SystemDate(pnTransDetail.Controls(0).Text)   'valdate
                                        End If
                                        v_dtDate_To = DDMMYYYY_SystemDate(BuildAMTEXP(v_xmlDocument, .VALEXP2))   'effdate

                                        ' The count is in whole days, end minus start. From 01/03
                                        ' to 15/03 it gives 14, and an end date before the start
                                        ' gives a negative count.
                                        pnTransDetail.Controls(i).Text = DateDiff(Microsoft.VisualBasic.DateInterval.Day, v_dtDate_From, v_dtDate_To).ToString

                                    Case "FX"

                                        v_strTemp = .VALEXP 'function name
                                        v_strTemp2 = BuildFUNCPARA(.VALEXP2)  'contains _F.fieldname (transaction field) and _CTRLNAME.LookupCode (lookup value)

                                        If TypeOf pnTransDetail.Controls(i) Is ComboBoxEx Then
                                            CType(pnTransDetail.Controls(i), ComboBoxEx).SelectedValue = GetDBFunction(v_strTemp, v_strTemp2)
                                        Else
                                            pnTransDetail.Controls(i).Text = GetDBFunction(v_strTemp, v_strTemp2)

                                            If mv_arrObjFields(.IDXFLD).DataType = "N" Then
                                                FormatNumericTextbox(CType(pnTransDetail.Controls(i), TextBox))
                                            End If
                                        End If
                                End Select

                            End If

                        ElseIf .VALTYPE = "I" Then

                            ' "I" rules are checked only when the triggering field is the rule's
                            ' own field, compared by FLDNAME.
                            If mv_arrObjFields(pv_intFldIdx).FieldName = mv_arrObjFldVals(idx).FLDNAME Then

                                Select Case .OPERATOR
                                    Case "FX"

                                        v_strTemp = .VALEXP
                                        v_strTemp2 = BuildFUNCPARA(.VALEXP2)

                                        Dim v_iValue As Integer = 0
                                        ' The function result is stored as an Integer before the
                                        ' zero check.
                                        v_iValue = GetDBFunction(v_strTemp, v_strTemp2)
                                        If v_iValue <> 0 Then
                                            ' On the first non-zero result, pv_intFldIdx is overwritten
                                            ' with the index of the rule in mv_arrObjFldVals, not
                                            ' a field index, and the loop stops. Zero means no
                                            ' rule produced a value.
                                            pv_intFldIdx = idx
                                            Return v_iValue
                                        End If
                                End Select

                            End If
                        End If

                    End If
                End With
            End If
        Next

        ' Reached when no "I" rule returned a non-zero value.
        Return 0

    End Function

    ''' <summary>
    ''' Re-renders a numeric text box using the decimal count from its field's FieldFormat. The Tag
    ''' must hold the field's index in mv_arrObjFields. Text that is not numeric is left as it is.
    ''' </summary>
    Private Sub FormatNumericTextbox(ByVal pv_ctrl As TextBox)

        Dim v_strDec As String
        Dim v_fmtvar As String
        Dim v_tbIdx As Integer

        Try
            v_tbIdx = CType(pv_ctrl.Tag, Integer)
            v_fmtvar = mv_arrObjFields(v_tbIdx).FieldFormat
            If (v_fmtvar.Length > 0) Then
                If (v_fmtvar.IndexOf(".") <> -1) Then
                    ' IndexOf is zero-based and Mid is one-based, so +2 starts just after the dot.
                    ' "#,##0.00" has its dot at 5, Mid from 7 gives "00", which means two
                    ' decimals.
                    v_strDec = Mid(v_fmtvar, v_fmtvar.IndexOf(".") + 2).Length
                Else
                    v_strDec = 0
                End If
            Else
                v_strDec = 0
            End If

            If (IsNumeric(pv_ctrl.Text)) Then
                ' If formatting to the field's decimals gives the same number as FRound of the
                ' text with 0, the FRound value is formatted; otherwise the typed value is
                ' formatted directly. FormatNumber uses the default grouping of the current
                ' culture.
                If CDbl(FormatNumber(pv_ctrl.Text, CInt(v_strDec), , , )) = FRound(CDbl(pv_ctrl.Text), 0) Then
                    pv_ctrl.Text = FormatNumber(FRound(CDbl(pv_ctrl.Text), 0), CInt(v_strDec), , , )
                Else
                    pv_ctrl.Text = FormatNumber(pv_ctrl.Text, CInt(v_strDec), , , )
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region "Form Eventing"


    ''' <summary>
    ''' Enter on the transaction code box loads that transaction once exactly four characters are
    ''' typed. Enter in a masked data box only moves focus on.
    ''' </summary>
    Private Sub frmTransact_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        Select Case e.KeyCode
            Case Keys.Enter
                If Me.ActiveControl.Name = "mskTransCode" Then
                    ' Leading and trailing spaces are trimmed before the length check, so three
                    ' characters padded with spaces do not trigger a load.
                    If Len(Trim(mskTransCode.Text)) = 4 Then
                        mv_strTxDesc = String.Empty
                        LoadScreen(Trim(mskTransCode.Text), False, False, Nothing)
                        ' After loading, focus moves on to the next control as Tab would move it.
                        Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
                        ' Suppressing the key stops the Enter press from reaching the control that
                        ' now has focus.
                        e.SuppressKeyPress = True

                    End If
                ElseIf InStr(Me.ActiveControl.Name, PREFIXED_MSKDATA) > 0 Then
                    ' Enter acts as Tab for controls whose names contain PREFIXED_MSKDATA,
                    ' wrapping past the last control.
                    Me.SelectNextControl(Me.ActiveControl, True, True, True, True)
                    e.SuppressKeyPress = True
                End If


        End Select

    End Sub

    ''' <summary>
    ''' Sets up the dialog and its buttons before any auto-submit, since OnSubmit runs against that
    ''' state.
    ''' </summary>
    Private Sub frmTransact_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        InitDialog()
        DisplayButton()

        If AutoSubmitWhenExecute Then
            OnSubmit()
            ' The second OnSubmit runs only when the first one has left the transaction code box
            ' disabled.
            If Not mskTransCode.Enabled Then
                OnSubmit()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Every resize re-lays out the form through DoResizeForm.
    ''' </summary>
    Private Sub frmTransact_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        DoResizeForm()
    End Sub

#End Region

End Class
