Imports System.Linq
Imports System.Xml

''' <summary>
''' The people of a contract (F9 on its field): the holder of account AFACCTNO and the customers
''' linked to the holder by REFCUSTID, either way. The picked person comes back in the mv_ret
''' fields; mv_retCUSTID stays Nothing when nobody is picked.
''' </summary>
Public Class frmContractInfo
    Inherits frmPickList

    Public Sub New(ByVal pv_strLanguage As String)
        MyBase.New(pv_strLanguage)
    End Sub

#Region "Properties and results"
    Public Property AFACCTNO As String
    Public Property BranchId As String
    Public Property TellerId As String
    Public Property BusDate As String
    Public Property TLTXCD As String
    ''' <summary>The maintenance screens of the contract's people, as the transaction screen holds them.</summary>
    Public Property v_frmCFAUTH As frmMaster
    Public Property v_frmCFMAST As frmMaster
    Public Property v_frmCFRELATION As frmMaster

    ''' <summary>The picked person's role: O the holder, R a linked customer.</summary>
    Public mv_retROLETYPE As String
    Public mv_retCUSTID As String
    Public mv_retCUSTNAME As String
    Public mv_retIDNUMBER As String
    Public mv_retIDDATE As String
    Public mv_retIDPLACE As String
    Public mv_retADDRESS As String
#End Region

    Protected Overrides Sub LoadData()
        Dim v_strMsg As String
        mv_retCUSTID = Nothing
        lblCaption.Text = AFACCTNO
        v_strMsg = BuildXMLObjMsg("", BranchId, "", TellerId, "N", "O", "CF.CFMAST", "INQUIRY", _
            "SELECT DECODE(C.CUSTID, H.CUSTID, 'O', 'R') ROLETYPE, C.CUSTID, C.FULLNAME, C.IDCODE, C.IDDATE, C.IDPLACE, C.ADDRESS " & _
            "FROM CUSTACCTX A, CUSTOMERX H, CUSTOMERX C WHERE A.ACCTNO = '" & Replace(Trim(AFACCTNO & String.Empty), "'", "''") & "' AND H.CUSTID = A.CUSTID " & _
            "AND (C.CUSTID = H.CUSTID OR C.REFCUSTID = H.CUSTID OR C.CUSTID = H.REFCUSTID) ORDER BY ROLETYPE, CUSTID", _
            "", "", "", "", "", "", "", "T", "", "", "VN")
        SendMessage(v_strMsg)
        ShowRows(v_strMsg, New String() {"ROLETYPE", "CUSTID", "FULLNAME", "IDCODE", "IDDATE", "IDPLACE", "ADDRESS"}, _
                 New String() {"ROLETYPE", "CUSTID", "FULLNAME", "IDCODE", "IDDATE", "IDPLACE", "ADDRESS"}.Select(Function(c) mv_resourceManager.GetString("frmContractInfo." & c)).ToArray(), _
                 New Integer() {50, 90, 160, 100, 80, 100, 200})
    End Sub

    Protected Overrides Sub OnPick(ByVal pv_xmlRow As XmlNode)
        mv_retROLETYPE = RowValue(pv_xmlRow, "ROLETYPE")
        mv_retCUSTID = RowValue(pv_xmlRow, "CUSTID")
        mv_retCUSTNAME = RowValue(pv_xmlRow, "FULLNAME")
        mv_retIDNUMBER = RowValue(pv_xmlRow, "IDCODE")
        mv_retIDDATE = RowValue(pv_xmlRow, "IDDATE")
        mv_retIDPLACE = RowValue(pv_xmlRow, "IDPLACE")
        mv_retADDRESS = RowValue(pv_xmlRow, "ADDRESS")
    End Sub
End Class
