Imports System.Xml

''' <summary>
''' The pick list of a lookup: the rows of SQLCMD (columns VALUE and DISPLAY, with EN_DISPLAY in
''' English; or VALUECD, VALUE, DISPLAY, DESCRIPTION), or of the reply handed in AFtypeData. Gives
''' back "VALUE" &amp; Tab &amp; "DISPLAY" of the picked row, Nothing on Cancel, and the rows.
''' </summary>
Public Class frmLookUp
    Inherits frmPickList

    Public Sub New(ByVal pv_strLanguage As String)
        MyBase.New(pv_strLanguage)
    End Sub

#Region "Properties"
    Public Property SQLCMD As String
    Public Property IsLocalSearch As String
    ''' <summary>A whole reply to list instead of running SQLCMD.</summary>
    Public Property AFtypeData As String
    ''' <summary>VALUE, a Tab and the shown text of the picked row; Nothing on Cancel.</summary>
    Public Property RETURNDATA As String
    ''' <summary>The rows listed, as the reply (/ObjectMessage/ObjData).</summary>
    Public Property FULLDATA As String
#End Region

    Private mv_strDisplayColumn As String

    Protected Overrides Sub LoadData()
        Dim v_strMsg As String = AFtypeData
        RETURNDATA = Nothing
        If Len(v_strMsg) = 0 Then
            v_strMsg = BuildXMLObjMsg("", "", "", "", IIf(IsLocalSearch = "Y", "Y", "N"), "O", "SA.LOOKUP", "INQUIRY", SQLCMD, "", "", "", "", "", "", "", "T", "", "", "VN")
                SendMessage(v_strMsg)
        End If
        FULLDATA = v_strMsg
        mv_strDisplayColumn = IIf(mv_strLanguage = "EN" And v_strMsg.Contains("fldname=""EN_DISPLAY"""), "EN_DISPLAY", "DISPLAY")
        ShowRows(v_strMsg, New String() {"VALUE", mv_strDisplayColumn}, _
                 New String() {mv_resourceManager.GetString("frmLookUp.VALUE"), mv_resourceManager.GetString("frmLookUp.DISPLAY")}, New Integer() {120, 380})
    End Sub

    Protected Overrides Sub OnPick(ByVal pv_xmlRow As XmlNode)
        RETURNDATA = RowValue(pv_xmlRow, "VALUE") & vbTab & RowValue(pv_xmlRow, mv_strDisplayColumn)
    End Sub
End Class
