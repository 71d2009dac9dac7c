' Stand-in for the application server of the teller / back-office system (the real server is not
' to be had). It takes the client's messages over HTTP, does what each asks against the bank's
' database (MariaDB in Oracle mode), and answers in the same document. What stands for another
' machine (the branch) is only recorded and answered with success.
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports MySqlConnector

Public Module AppServer
    ''' <summary>What the stand-ins for other machines were asked, one line an entry.</summary>
    Public ReadOnly Received As New List(Of String)

    Public Sub Main()
        Start()
        Console.WriteLine("AppServer listening on " & ConfigurationManager.AppSettings("ServerPrefix"))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Listens at the setting ServerPrefix and serves each message on a background thread.</summary>
    Public Sub Start()
        Dim v_listener As New HttpListener
        v_listener.Prefixes.Add(ConfigurationManager.AppSettings("ServerPrefix"))
        v_listener.Start()
        Dim v_thread As New Thread(Sub() Serve(v_listener))
        v_thread.IsBackground = True
        v_thread.Start()
    End Sub

    Private Sub Serve(ByVal pv_listener As HttpListener)
        Do
            Dim v_context As HttpListenerContext = pv_listener.GetContext()
            Try
                Dim v_strRequest As String
                Using v_reader As New StreamReader(v_context.Request.InputStream, Encoding.UTF8)
                    v_strRequest = v_reader.ReadToEnd()
                End Using
                Dim v_arrReply() As Byte = Encoding.UTF8.GetBytes(Handle(v_strRequest))
                v_context.Response.ContentType = "text/xml; charset=utf-8"
                v_context.Response.OutputStream.Write(v_arrReply, 0, v_arrReply.Length)
                v_context.Response.Close()
            Catch ex As Exception
                Console.WriteLine(ex.ToString())
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Does what the message asks and returns the reply: the same document with ERRCODE (and
    ''' ERRMSG / EN_ERRMSG on an error) on its root, and the rows as ObjData children.
    ''' </summary>
    Public Function Handle(ByVal pv_strRequest As String) As String
        Dim v_xmlDocument As New XmlDocument
        v_xmlDocument.LoadXml(pv_strRequest)
        Dim v_xmlRoot As XmlElement = v_xmlDocument.DocumentElement
        Try
            Dim v_strAction As String = v_xmlRoot.GetAttribute("ACTFLAG") & ":" & v_xmlRoot.GetAttribute("FUNCNAME")
            Select Case v_strAction
                Case "INQUIRY:"
                    AddRows(v_xmlDocument, InquirySQL(v_xmlRoot))
                    If v_xmlRoot.GetAttribute("OBJNAME") = "SA.FLDMASTER" Then AddComboRows(v_xmlDocument)
                Case "INQUIRY:GetInventory"
                    v_xmlRoot.SetAttribute("CLAUSE", NextInventory(v_xmlRoot.GetAttribute("CLAUSE")))
                Case "INQUIRY:ExecDBFunction"
                    v_xmlRoot.SetAttribute("REFERENCE", Scalar("SELECT " & Identifier(v_xmlRoot.GetAttribute("CMDINQUIRY")) & "(" & _
                                                               v_xmlRoot.GetAttribute("CLAUSE") & ") FROM DUAL"))
                Case "ADD:", "EDIT:", "DELETE:"
                    WriteData(v_xmlRoot)
                Case "ADHOC:RefreshCode"
                    For Each v_xmlEntry As XmlElement In v_xmlRoot.SelectNodes("fields/entry")
                        Record("RefreshCode " & v_xmlRoot.GetAttribute("BRID") & " " & v_xmlEntry.GetAttribute("MODCODE") & "." & _
                               v_xmlEntry.InnerText & " " & v_xmlEntry.GetAttribute("CMDINQUIRY"))
                    Next
                Case "ADHOC:RecoveryBranch"
                    Record("RecoveryBranch " & v_xmlRoot.GetAttribute("BRID"))
                Case Else
                    Throw New NotSupportedException("The server does not serve " & v_xmlRoot.GetAttribute("OBJNAME") & " " & v_strAction)
            End Select
            v_xmlRoot.SetAttribute("ERRCODE", "0")
        Catch ex As Exception
            v_xmlRoot.SetAttribute("ERRCODE", "-1")
            v_xmlRoot.SetAttribute("ERRSOURCE", v_xmlRoot.GetAttribute("OBJNAME"))
            v_xmlRoot.SetAttribute("ERRMSG", ex.Message)
            v_xmlRoot.SetAttribute("EN_ERRMSG", ex.Message)
        End Try
        Return v_xmlDocument.OuterXml
    End Function

    ''' <summary>
    ''' The query of an INQUIRY: its SQL, narrowed by its clause; with a clause alone, the object's
    ''' table ("MOD.OBJ" reads table OBJ) with that clause.
    ''' </summary>
    Private Function InquirySQL(ByVal pv_xmlRoot As XmlElement) As String
        Dim v_strSQL As String = pv_xmlRoot.GetAttribute("CMDINQUIRY")
        Dim v_strClause As String = pv_xmlRoot.GetAttribute("CLAUSE")
        If v_strClause = String.Empty Then Return v_strSQL
        If v_strSQL = String.Empty Then Return "SELECT * FROM " & TableOf(pv_xmlRoot) & " WHERE " & v_strClause
        Return v_strSQL & " AND " & v_strClause
    End Function

    ''' <summary>
    ''' A field-definition reply carries the rows of each combo field's list (LLIST), as
    ''' ObjDataRef elements named by the field.
    ''' </summary>
    Private Sub AddComboRows(ByVal pv_xmlDocument As XmlDocument)
        For Each v_xmlRow As XmlElement In pv_xmlDocument.SelectNodes("/*/ObjData[Entry[@fldname='CTLTYPE']='C' and Entry[@fldname='LLIST']!='']")
            Dim v_xmlList As New XmlDocument
            v_xmlList.LoadXml("<ObjectMessage/>")
            AddRows(v_xmlList, v_xmlRow.SelectSingleNode("Entry[@fldname='LLIST']").InnerText)
            Dim v_xmlRef As XmlElement = pv_xmlDocument.CreateElement("ObjDataRef")
            v_xmlRef.SetAttribute("fldname", v_xmlRow.SelectSingleNode("Entry[@fldname='FLDNAME']").InnerText)
            v_xmlRef.InnerXml = v_xmlList.DocumentElement.InnerXml
            pv_xmlDocument.DocumentElement.AppendChild(v_xmlRef)
        Next
    End Sub

    Private Function TableOf(ByVal pv_xmlRoot As XmlElement) As String
        Dim v_strObject As String = pv_xmlRoot.GetAttribute("OBJNAME")
        Return Identifier(v_strObject.Substring(v_strObject.IndexOf(".") + 1))
    End Function

    ''' <summary>A table, column or function name, refused unless it is a plain word.</summary>
    Private Function Identifier(ByVal pv_strName As String) As String
        If Not Text.RegularExpressions.Regex.IsMatch(pv_strName, "^[A-Za-z_][A-Za-z0-9_$#]*$") Then
            Throw New ArgumentException("Not a name: " & pv_strName)
        End If
        Return pv_strName
    End Function

    ''' <summary>The next number of the inventory the clause names, counted in INVENTORY.</summary>
    Private Function NextInventory(ByVal pv_strClause As String) As String
        Dim v_param As New MySqlParameter("@INVNAME", pv_strClause)
        Execute("INSERT INTO INVENTORY (INVNAME, LASTNUM) VALUES (@INVNAME, 1) ON DUPLICATE KEY UPDATE LASTNUM = LASTNUM + 1", v_param)
        Return Scalar("SELECT LASTNUM FROM INVENTORY WHERE INVNAME = @INVNAME", New MySqlParameter("@INVNAME", pv_strClause))
    End Function

    ''' <summary>
    ''' ADD, EDIT or DELETE of the object's table with the message's data row: ADD inserts it (with
    ''' the next AUTOID, returned as REFERENCE, where the object uses one), EDIT updates the record
    ''' of the key clause, DELETE removes the record whose columns equal the row's values.
    ''' </summary>
    Private Sub WriteData(ByVal pv_xmlRoot As XmlElement)
        Dim v_strTable As String = TableOf(pv_xmlRoot)
        Dim v_lstData As New List(Of KeyValuePair(Of String, Object))
        For Each v_xmlEntry As XmlElement In pv_xmlRoot.SelectNodes("ObjData/*[@fldname]")
            v_lstData.Add(New KeyValuePair(Of String, Object)(Identifier(v_xmlEntry.GetAttribute("fldname")), ValueOf(v_xmlEntry)))
        Next
        If pv_xmlRoot.GetAttribute("ACTFLAG") = "ADD" AndAlso pv_xmlRoot.GetAttribute("AUTOID") = "Y" Then
            Dim v_strAutoId As String = Scalar("SELECT NVL(MAX(AUTOID), 0) + 1 FROM " & v_strTable)
            v_lstData.RemoveAll(Function(d) d.Key = "AUTOID")
            v_lstData.Add(New KeyValuePair(Of String, Object)("AUTOID", v_strAutoId))
            pv_xmlRoot.SetAttribute("REFERENCE", v_strAutoId)
        End If
        Dim v_arrParameters() As MySqlParameter = v_lstData.Select(Function(d, i) New MySqlParameter("@P" & i, d.Value)).ToArray()
        Dim v_arrPairs() As String = v_lstData.Select(Function(d, i) d.Key & " = @P" & i).ToArray()
        Select Case pv_xmlRoot.GetAttribute("ACTFLAG")
            Case "ADD"
                Execute("INSERT INTO " & v_strTable & " (" & String.Join(", ", v_lstData.Select(Function(d) d.Key)) & ") VALUES (" & _
                        String.Join(", ", v_arrParameters.Select(Function(p) p.ParameterName)) & ")", v_arrParameters)
            Case "EDIT"
                Execute("UPDATE " & v_strTable & " SET " & String.Join(", ", v_arrPairs) & " WHERE " & pv_xmlRoot.GetAttribute("CLAUSE"), v_arrParameters)
            Case "DELETE"
                Execute("DELETE FROM " & v_strTable & " WHERE " & String.Join(" AND ", v_arrPairs), v_arrParameters)
        End Select
    End Sub

    ''' <summary>The value of a data entry by its fldtype: D is dd/MM/yyyy, N a number, empty is NULL.</summary>
    Private Function ValueOf(ByVal pv_xmlEntry As XmlElement) As Object
        Dim v_strValue As String = pv_xmlEntry.InnerText
        If v_strValue = String.Empty Then Return DBNull.Value
        Select Case pv_xmlEntry.GetAttribute("fldtype")
            Case "D"
                Return DateTime.ParseExact(v_strValue, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)
            Case "N"
                Return Decimal.Parse(v_strValue.Replace(",", ""), Globalization.CultureInfo.InvariantCulture)
        End Select
        Return v_strValue
    End Function

    Private Sub Execute(ByVal pv_strSQL As String, ByVal ParamArray pv_arrParameters() As MySqlParameter)
        Using v_connection As MySqlConnection = Connect(), v_command As New MySqlCommand(pv_strSQL, v_connection)
            v_command.Parameters.AddRange(pv_arrParameters)
            v_command.ExecuteNonQuery()
        End Using
    End Sub

    Private Function Scalar(ByVal pv_strSQL As String, ByVal ParamArray pv_arrParameters() As MySqlParameter) As String
        Using v_connection As MySqlConnection = Connect(), v_command As New MySqlCommand(pv_strSQL, v_connection)
            v_command.Parameters.AddRange(pv_arrParameters)
            Return Convert.ToString(v_command.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    Private Sub Record(ByVal pv_strLine As String)
        SyncLock Received
            Received.Add(pv_strLine)
        End SyncLock
        Console.WriteLine(pv_strLine)
    End Sub

    Private Function Connect() As MySqlConnection
        Dim v_connection As New MySqlConnection(ConfigurationManager.AppSettings("ConnectionString"))
        v_connection.Open()
        Return v_connection
    End Function

    ''' <summary>
    ''' Runs the query and appends each row as ObjData, one Entry a column (fldname in upper case,
    ''' as Oracle names it; dates as dd/MM/yyyy).
    ''' </summary>
    Private Sub AddRows(ByVal pv_xmlDocument As XmlDocument, ByVal pv_strSQL As String, Optional ByVal pv_arrParameters() As MySqlParameter = Nothing)
        Using v_connection As MySqlConnection = Connect(), v_command As New MySqlCommand(pv_strSQL, v_connection)
            If pv_arrParameters IsNot Nothing Then v_command.Parameters.AddRange(pv_arrParameters)
            Using v_reader As MySqlDataReader = v_command.ExecuteReader()
                Do While v_reader.Read()
                    Dim v_xmlRow As XmlElement = pv_xmlDocument.CreateElement("ObjData")
                    For i As Integer = 0 To v_reader.FieldCount - 1
                        Dim v_xmlEntry As XmlElement = pv_xmlDocument.CreateElement("Entry")
                        Dim v_objValue As Object = v_reader.GetValue(i)
                        v_xmlEntry.SetAttribute("fldname", v_reader.GetName(i).ToUpperInvariant())
                        If TypeOf v_objValue Is DateTime Then
                            v_xmlEntry.SetAttribute("fldtype", "D")
                            v_xmlEntry.InnerText = CType(v_objValue, DateTime).ToString("dd/MM/yyyy")
                        Else
                            v_xmlEntry.SetAttribute("fldtype", IIf(IsNumeric(v_objValue) AndAlso Not TypeOf v_objValue Is String, "N", "C"))
                            v_xmlEntry.InnerText = Convert.ToString(v_objValue, Globalization.CultureInfo.InvariantCulture)
                        End If
                        v_xmlRow.AppendChild(v_xmlEntry)
                    Next
                    pv_xmlDocument.DocumentElement.AppendChild(v_xmlRow)
                Loop
            End Using
        End Using
    End Sub
End Module
