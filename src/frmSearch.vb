Imports System.Xml

''' <summary>
''' The search of a search code (TableName): lists the rows of its query (SEARCH.SEARCHCMDSQL with
''' the columns SEARCHFLD describes, read from V_SEARCHCD) and gives back the picked row: the key
''' column's value, the REFVALUE column's value, and all the rows listed. Cancel leaves ReturnValue
''' Nothing.
''' </summary>
Public Class frmSearch
    Inherits frmPickList

    Public Sub New(ByVal pv_strLanguage As String)
        MyBase.New(pv_strLanguage)
    End Sub

#Region "Properties"
    Public Property TableName As String
    Public Property ModuleCode As String
    Public Property BusDate As String
    Public Property BranchId As String
    Public Property TellerId As String
    Public Property LinkValue As String
    Public Property CMDTYPE As String
    Public Property IsLocalSearch As String
    ''' <summary>Kept for the callers; the rows are always listed when the dialog opens.</summary>
    Public Property SearchOnInit As Boolean
    Public Property AuthCode As String
    Public Property AuthString As String
    Public Property IsLookup As String
    Public Property SearchByTransact As Boolean
    ''' <summary>The picked row's key column value; Nothing on Cancel.</summary>
    Public Property ReturnValue As String
    ''' <summary>The picked row's value of the column marked REFVALUE = 'Y'.</summary>
    Public Property RefValue As String
    ''' <summary>The rows listed, as the reply (/ObjectMessage/ObjData).</summary>
    Public Property FULLDATA As String
    ''' <summary>The key column's name.</summary>
    Public Property KeyColumn As String
#End Region

    Private mv_strRefColumn As String

    ''' <summary>
    ''' Puts the screen's values into the search SQL: the linked key (&lt;$KEYVAL&gt;,
    ''' &lt;$KEYVALUE&gt;, quotes doubled), the business date, module and head-office branch, and the
    ''' branch and teller, which become "%" (and &lt;$SUPERID&gt; "Y") for branch 0001 teller 0001.
    ''' </summary>
    Public Shared Function ReplaceSearchParams(ByVal pv_strSQL As String, ByVal pv_strBranchId As String, ByVal pv_strTellerId As String, _
                                               ByVal pv_strBusDate As String, ByVal pv_strModuleCode As String, ByVal pv_strLinkValue As String) As String
        Dim v_blnSuper As Boolean = (pv_strBranchId = "0001" And pv_strTellerId = "0001")
        Dim v_strKey As String = Replace(pv_strLinkValue & String.Empty, "'", "''")
        pv_strSQL = pv_strSQL.Replace("<$KEYVAL>", v_strKey).Replace("<$KEYVALUE>", v_strKey)
        pv_strSQL = pv_strSQL.Replace("<$BUSDATE>", pv_strBusDate).Replace("<$MODCODE>", pv_strModuleCode).Replace("<$HO_BRID>", "0001")
        pv_strSQL = pv_strSQL.Replace("<$SUPERID>", IIf(v_blnSuper, "Y", "N"))
        pv_strSQL = pv_strSQL.Replace("<$BRID>", IIf(v_blnSuper, "%", pv_strBranchId))
        Return pv_strSQL.Replace("<$TLID>", IIf(v_blnSuper, "%", pv_strTellerId)).Replace("<$TELLERID>", IIf(v_blnSuper, "%", pv_strTellerId))
    End Function

    ''' <summary>Reads the search's definition, runs its query and lists the rows.</summary>
    Protected Overrides Sub LoadData()
        Dim v_xmlDocument As New XmlDocument
        Dim v_strMsg As String, v_strSQL As String = String.Empty, v_strOrderBy As String = String.Empty, v_strObjName As String = String.Empty
        Dim v_lstColumns As New List(Of String), v_lstCaptions As New List(Of String), v_lstWidths As New List(Of Integer)

        ReturnValue = Nothing
        RefValue = Nothing
        v_strMsg = BuildXMLObjMsg("", BranchId, "", TellerId, "Y", "O", "SY.SEARCHFLD", "INQUIRY", "SELECT * FROM V_SEARCHCD WHERE 0=0", _
                                  "UPPER(SEARCHCODE) = '" & UCase(TableName).Replace("'", "''") & "' ORDER BY POSITION", "", "", "", "", "", "", "T", "", "", "VN")
        SendMessage(v_strMsg)
        v_xmlDocument.LoadXml(v_strMsg)
        For Each v_xmlRow As XmlNode In v_xmlDocument.SelectNodes("/ObjectMessage/ObjData")
            v_strSQL = RowValue(v_xmlRow, "SEARCHCMDSQL")
            v_strOrderBy = RowValue(v_xmlRow, "ORDERBYCMDSQL")
            v_strObjName = RowValue(v_xmlRow, "OBJNAME")
            lblCaption.Text = RowValue(v_xmlRow, IIf(mv_strLanguage = "EN", "EN_SEARCHTITLE", "SEARCHTITLE"))
            If RowValue(v_xmlRow, "KEY") = "Y" Then KeyColumn = RowValue(v_xmlRow, "FIELDCODE")
            If RowValue(v_xmlRow, "REFVALUE") = "Y" Then mv_strRefColumn = RowValue(v_xmlRow, "FIELDCODE")
            If RowValue(v_xmlRow, "DISPLAY") <> "N" Then
                v_lstColumns.Add(RowValue(v_xmlRow, "FIELDCODE"))
                v_lstCaptions.Add(RowValue(v_xmlRow, IIf(mv_strLanguage = "EN", "EN_FIELDNAME", "FIELDNAME")))
                v_lstWidths.Add(CInt(Val(RowValue(v_xmlRow, "WIDTH"))))
            End If
        Next
        If v_strSQL.Length = 0 Then Exit Sub

        v_strSQL = ReplaceSearchParams(v_strSQL, BranchId, TellerId, BusDate, ModuleCode, LinkValue) & " " & v_strOrderBy
        v_strMsg = BuildXMLObjMsg("", BranchId, "", TellerId, IIf(IsLocalSearch = "Y", "Y", "N"), "O", v_strObjName, "INQUIRY", v_strSQL, _
                                  "", "", "", "", "", "", "", IIf(Len(CMDTYPE) > 0, CMDTYPE, "T"), "", "", "VN")
        SendMessage(v_strMsg)
        FULLDATA = v_strMsg
        ShowRows(v_strMsg, v_lstColumns.ToArray(), v_lstCaptions.ToArray(), v_lstWidths.ToArray())
    End Sub

    Protected Overrides Sub OnPick(ByVal pv_xmlRow As XmlNode)
        ReturnValue = RowValue(pv_xmlRow, KeyColumn)
        RefValue = IIf(Len(mv_strRefColumn) > 0, RowValue(pv_xmlRow, mv_strRefColumn), String.Empty)
    End Sub
End Class
