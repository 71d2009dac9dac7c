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
                    AddRows(v_xmlDocument, v_xmlRoot.GetAttribute("CMDINQUIRY"))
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
