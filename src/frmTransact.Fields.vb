Imports System.Reflection
Imports System.Resources
Imports System.Xml
Imports CommonLibrary

Partial Public Class frmTransact
    Inherits System.Windows.Forms.Form

#Region "Init Dialog"
    ''' <summary>
    ''' Loads the texts of the user's language and starts with the code box alone; a caller that
    ''' set TxDate and TxNum gets that transaction shown instead.
    ''' </summary>
    Private Sub InitDialog()
        Try
            mv_ResourceManager = New ResourceManager(c_ResourceManager & UserLanguage, [Assembly].GetExecutingAssembly())
            LoadResource(Me)
            ResetScreen(True)
            If TxDate.Length > 0 AndAlso TxNum.Length > 0 Then
                ViewMessage(TxDate, TxNum)
                ' The code box, made active by ResetScreen, is now disabled: keys go to Cancel.
                Me.ActiveControl = btnCANCEL
                ' A viewed transaction is not entered: it has no entry rules (FLDVAL), and its
                ' fields, checked again as the form closes, meet none.
                mv_arrObjFldVals = New CFieldVal() {}
            End If
        Catch ex As Exception
            LogError.Write("Error source: AppCore.frmTransact.InitDialog" & vbNewLine & "Error message: " & ex.Message, EventLogEntryType.Error)
            MsgBox(ex.Message, MsgBoxStyle.Critical, "FlexCustodian")
        End Try
    End Sub

    ''' <summary>A fresh search screen for the F5 search of a field (the caller disposes it).</summary>
    Private Sub SetLookUpDataForm()
        mv_frmSearchScreen = New frmSearch(UserLanguage)
        mv_frmSearchScreen.BusDate = BusDate
    End Sub
#End Region

#Region "Field values"
    ''' <summary>The field's definition by its name (e.g. "03"), or Nothing.</summary>
    Private Function GetFieldByName(ByVal pv_strFLDNAME As String) As CFieldMaster
        If mv_arrObjFields Is Nothing Then Return Nothing
        Return mv_arrObjFields.FirstOrDefault(Function(f) f IsNot Nothing AndAlso f.FieldName = pv_strFLDNAME)
    End Function

    ''' <summary>The value held in the field's definition, which may not be on its control yet; "" for no such field.</summary>
    Private Function GetFieldValueByName(ByVal pv_strFLDNAME As String) As String
        Dim v_field As CFieldMaster = GetFieldByName(pv_strFLDNAME)
        Return If(v_field Is Nothing, String.Empty, v_field.FieldValue)
    End Function

    ''' <summary>The field's resolved default (LoadScreen); "" for no such field.</summary>
    Private Function GetDefaultValueByName(ByVal pv_strFLDNAME As String) As String
        Dim v_field As CFieldMaster = GetFieldByName(pv_strFLDNAME)
        Return If(v_field Is Nothing OrElse v_field.DefaultValue Is Nothing, String.Empty, v_field.DefaultValue)
    End Function

    ''' <summary>What the field's control holds: a combo's SelectedValue, any other control's text; "" for no such field.</summary>
    Private Function GetControlValueByName(ByVal pv_strFLDNAME As String) As String
        Dim v_field As CFieldMaster = GetFieldByName(pv_strFLDNAME)
        If v_field Is Nothing Then Return String.Empty
        Dim v_ctl As Control = pnTransDetail.Controls(v_field.ControlIndex)
        If TypeOf v_ctl Is ComboBoxEx Then Return CStr(CType(v_ctl, ComboBoxEx).SelectedValue)
        Return v_ctl.Text
    End Function

    ''' <summary>
    ''' Fills the fields that take their value from field v_strFLDNAME (TAGFIELD) with the
    ''' LOOKUPNAME column of the row of v_strFULLDATA (a reply's /ObjectMessage/ObjData rows) whose
    ''' v_strFieldKey column equals v_strVALUE.
    ''' </summary>
    Private Sub FillLookupData(ByVal v_strFLDNAME As String, ByVal v_strVALUE As String, ByVal v_strFULLDATA As String, Optional ByVal v_strFieldKey As String = "VALUE")
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(v_strFULLDATA)
        Dim v_xmlRow As XmlNode = Nothing
        For Each v_xmlData As XmlNode In v_xmlDocument.SelectNodes("/ObjectMessage/ObjData")
            Dim v_xmlKey As XmlNode = v_xmlData.SelectSingleNode("*[@fldname='" & v_strFieldKey & "']")
            If v_xmlKey IsNot Nothing AndAlso Trim(v_xmlKey.InnerText) = Trim(v_strVALUE) Then
                v_xmlRow = v_xmlData
                Exit For
            End If
        Next
        If v_xmlRow Is Nothing Then Exit Sub
        For Each v_field As CFieldMaster In mv_arrObjFields
            If v_field IsNot Nothing AndAlso v_field.TagField = v_strFLDNAME AndAlso Len(v_field.LookupName) > 0 Then
                Dim v_xmlValue As XmlNode = v_xmlRow.SelectSingleNode("*[@fldname='" & v_field.LookupName & "']")
                Dim v_ctl As Control = pnTransDetail.Controls(v_field.ControlIndex)
                If v_xmlValue Is Nothing Then
                ElseIf TypeOf v_ctl Is ComboBoxEx Then
                    CType(v_ctl, ComboBoxEx).SelectedValue = v_xmlValue.InnerText
                Else
                    v_ctl.Text = v_xmlValue.InnerText
                    If v_field.DataType = "N" Then FormatNumericTextbox(CType(v_ctl, TextBox))
                End If
            End If
        Next
    End Sub
#End Region

End Class
