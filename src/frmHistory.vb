''' <summary>
''' The answer of a history transaction: lists the rows the server returned (XmlObjData) for the
''' request kept in HISTRORYCOMMAND.
''' </summary>
Public Class frmHistory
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
    Public Property BusDate As String
    Public Property XmlObjData As String
    ''' <summary>The request that was sent (its reply is XmlObjData).</summary>
    Public Property HISTRORYCOMMAND As String
#End Region

    Protected Overrides Sub LoadData()
        lblCaption.Text = ObjectName & "  " & BusDate
        ShowRows(XmlObjData)
    End Sub
End Class
