Imports System.Data
Imports System.Windows.Forms

''' <summary>
''' Fills the screens' combos from reply rows and asks the server for an account's balance.
''' </summary>
Public Module modCoreLib

#Region "Combos"
    ''' <summary>
    ''' Fills the combo with the reply's /ObjectMessage/ObjData rows: VALUE is the value, DISPLAY
    ''' (EN_DISPLAY for "EN", where the row has one) the text. A non-empty pv_strSelectedValue is
    ''' selected afterwards.
    ''' </summary>
    Public Sub FillComboEx(ByVal pv_strXML As String, ByVal pv_cboData As ComboBoxEx, Optional ByVal pv_strSelectedValue As String = "", _
                           Optional ByVal pv_strLanguage As String = "VN")
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strXML)
        FillRows(v_xmlDocument.SelectNodes("/ObjectMessage/ObjData"), pv_cboData, pv_strLanguage)
        If pv_strSelectedValue <> String.Empty Then pv_cboData.SelectedValue = pv_strSelectedValue
    End Sub

    ''' <summary>
    ''' Fills the combo with the rows that the field-definition reply carries for the field
    ''' (see ObjDataRef). A field with no rows there leaves the combo as it is.
    ''' </summary>
    Public Sub FillComboExRefData(ByVal pv_lstRefs As List(Of ObjDataRef), ByVal pv_cboData As ComboBoxEx, ByVal pv_strFieldName As String, _
                                  ByVal pv_strLanguage As String)
        Dim v_Ref As ObjDataRef = pv_lstRefs.Find(Function(r) r.FieldName = pv_strFieldName)
        If v_Ref IsNot Nothing Then FillRows(v_Ref.Rows, pv_cboData, pv_strLanguage)
    End Sub

    ''' <summary>As above, from the field-definition reply's text.</summary>
    Public Sub FillComboExRefData(ByVal pv_strXML As String, ByVal pv_cboData As ComboBoxEx, ByVal pv_strFieldName As String, _
                                  ByVal pv_strLanguage As String)
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strXML)
        FillComboExRefData(ObjectDataRefHelper.GetListObjDataRef(v_xmlDocument), pv_cboData, pv_strFieldName, pv_strLanguage)
    End Sub

    Private Sub FillRows(ByVal pv_xmlRows As XmlNodeList, ByVal pv_cboData As ComboBoxEx, ByVal pv_strLanguage As String)
        Dim v_dtItems As New DataTable()
        v_dtItems.Columns.Add("VALUE")
        v_dtItems.Columns.Add("DISPLAY")
        For Each v_xmlRow As XmlNode In pv_xmlRows
            Dim v_strDisplay As String = IIf(pv_strLanguage = "EN", RowValue(v_xmlRow, "EN_DISPLAY"), String.Empty)
            If v_strDisplay = String.Empty Then v_strDisplay = RowValue(v_xmlRow, "DISPLAY")
            v_dtItems.Rows.Add(RowValue(v_xmlRow, "VALUE"), v_strDisplay)
        Next
        pv_cboData.DataSource = Nothing
        pv_cboData.DisplayMember = "DISPLAY"
        pv_cboData.ValueMember = "VALUE"
        pv_cboData.DataSource = v_dtItems
    End Sub
#End Region

#Region "Server functions"
    ''' <summary>
    ''' Asks the server (function GetBankBalance, the account in CLAUSE) for the account's balance,
    ''' accrued amount and required minimum; the reply's REFERENCE holds them as "balance|accrued|minimum".
    ''' A reply with an error throws it.
    ''' </summary>
    Public Function GetBankBalance(ByVal pv_strAccount As String) As String
        Dim v_strMessage As String = BuildXMLObjMsg("", "", "", "", "N", "O", "SY.AUTH", "INQUIRY", "", pv_strAccount, "GetBankBalance", _
                                                    "", "", "", "", "", "T", "", "", "VN")
        If New BDSDeliveryManagement().Message(v_strMessage) <> 0 Then
            Dim v_strSource As String = String.Empty, v_lngCode As Long, v_strError As String = String.Empty
            GetErrorFromMessage(v_strMessage, v_strSource, v_lngCode, v_strError, "EN")
            Throw New ApplicationException(v_strError)
        End If
        Return ReplyRoot(v_strMessage).GetAttribute("REFERENCE")
    End Function
#End Region

End Module
