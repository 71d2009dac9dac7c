Imports System.Xml

''' <summary>
''' The clearing schedule (code 8873): lists the schedule rows handed in XmlObjData (AUTOID,
''' DUETYPE, ...) and gives back the picked row's AUTOID as RefValue; empty when none is picked.
''' </summary>
Public Class frmClearingSchedule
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
    ''' <summary>The AUTOID of the picked schedule row.</summary>
    Public Property RefValue As String
#End Region

    Protected Overrides Sub LoadData()
        RefValue = String.Empty
        lblCaption.Text = ObjectName
        ShowRows(XmlObjData)
    End Sub

    Protected Overrides Sub OnPick(ByVal pv_xmlRow As XmlNode)
        RefValue = Trim(RowValue(pv_xmlRow, "AUTOID"))
    End Sub
End Class
