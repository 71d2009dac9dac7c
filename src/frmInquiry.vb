Imports System.Xml

''' <summary>
''' The answer of an inquiry transaction: lists the rows of the reply handed in XmlObjData. A row
''' that names a follow-on transaction (its TLTXCD column) gives that code back in TLTXCD when the
''' user picks it; otherwise TLTXCD stays empty.
''' </summary>
Public Class frmInquiry
    Inherits frmPickList

    Public Sub New(ByVal pv_strLanguage As String)
        MyBase.New(pv_strLanguage)
    End Sub

#Region "Properties"
    Public Property ObjectName As String
    Public Property ModuleCode As String
    Public Property LocalObject As String
    Public Property BranchId As String
    Public Property TellerId As String
    Public Property IpAddress As String
    Public Property WsName As String
    Public Property XmlObjData As String
    ''' <summary>The follow-on transaction code of the picked row; empty when none.</summary>
    Public Property TLTXCD As String
#End Region

    Protected Overrides Sub LoadData()
        TLTXCD = String.Empty
        lblCaption.Text = ObjectName
        ShowRows(XmlObjData)
    End Sub

    Protected Overrides Sub OnPick(ByVal pv_xmlRow As XmlNode)
        TLTXCD = Trim(RowValue(pv_xmlRow, "TLTXCD"))
    End Sub
End Class
