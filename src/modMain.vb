Imports System.Configuration

''' <summary>
''' Starts the screen that the command line names, with the settings of App.config:
''' "replicate" or "replicate recovery"; "master MOD.OBJ add", or "master MOD.OBJ edit|view|approve KEY";
''' "transact" (an empty code box) or "transact CODE"; "transact view DD/MM/YYYY TXNUM" (a posted
''' transaction, read-only) or "transact next" (the newest transaction waiting for approval).
''' </summary>
Public Module modMain
    Public Sub Main(ByVal pv_arrArgs() As String)
        Application.EnableVisualStyles()
        Application.Run(CreateForm(pv_arrArgs))
    End Sub

    ''' <summary>
    ''' Creates the screen the arguments name, as the caller of each screen gives it.
    ''' </summary>
    Public Function CreateForm(ByVal pv_arrArgs() As String) As Form
        Dim v_strLanguage As String = ConfigurationManager.AppSettings("UserLanguage")
        Select Case LCase(Arg(pv_arrArgs, 0))
            Case "replicate"
                Dim v_frmReplicate As New frmReplicate(v_strLanguage)
                v_frmReplicate.BranchId = ConfigurationManager.AppSettings("BranchId")
                v_frmReplicate.TellerId = ConfigurationManager.AppSettings("TellerId")
                v_frmReplicate.RecoveryMod = (LCase(Arg(pv_arrArgs, 1)) = "recovery")
                Return v_frmReplicate
            Case "master"
                ' As a search screen opens a record: the object's key is the key field of the
                ' object's search (SEARCHFLD), the business date is SYSVAR CURRDATE.
                Dim v_frmMaster As New frmMaster()
                v_frmMaster.ObjectName = UCase(Arg(pv_arrArgs, 1))
                v_frmMaster.ModuleCode = Split(v_frmMaster.ObjectName, ".")(0)
                v_frmMaster.TableName = Mid(v_frmMaster.ObjectName, InStr(v_frmMaster.ObjectName, ".") + 1)
                v_frmMaster.ExeFlag = Array.IndexOf(New String() {"view", "add", "edit", "", "", "", "", "", "", "approve"}, LCase(Arg(pv_arrArgs, 2)))
                v_frmMaster.KeyFieldValue = Arg(pv_arrArgs, 3)
                v_frmMaster.UserLanguage = v_strLanguage
                v_frmMaster.BranchId = ConfigurationManager.AppSettings("BranchId")
                v_frmMaster.TellerId = ConfigurationManager.AppSettings("TellerId")
                v_frmMaster.LocalObject = "N"
                v_frmMaster.BusDate = Inquiry("SELECT VARVALUE FROM SYSVAR WHERE VARNAME = 'CURRDATE' AND GRNAME = 'SYSTEM'")("VARVALUE")
                Dim v_hKey As Dictionary(Of String, String) = Inquiry("SELECT FIELDCODE, FIELDTYPE FROM SEARCHFLD WHERE SEARCHFLD.KEY = 'Y' AND SEARCHCODE = '" & _
                                                                      Replace(v_frmMaster.TableName, "'", "''") & "'")
                v_frmMaster.KeyFieldName = v_hKey("FIELDCODE")
                v_frmMaster.KeyFieldType = v_hKey("FIELDTYPE")
                Return v_frmMaster
            Case "transact"
                ' As a teller's menu opens a transaction: a given code is loaded as the screen loads.
                Dim v_frmTransact As New frmTransact(v_strLanguage)
                v_frmTransact.BranchId = ConfigurationManager.AppSettings("BranchId")
                v_frmTransact.TellerId = ConfigurationManager.AppSettings("TellerId")
                v_frmTransact.LocalObject = "N"
                v_frmTransact.BusDate = Inquiry("SELECT VARVALUE FROM SYSVAR WHERE VARNAME = 'CURRDATE' AND GRNAME = 'SYSTEM'")("VARVALUE")
                Select Case LCase(Arg(pv_arrArgs, 1))
                    Case "view"
                        ' As a transaction list opens one: the screen shows it as it loads.
                        v_frmTransact.TxDate = Arg(pv_arrArgs, 2)
                        v_frmTransact.TxNum = Arg(pv_arrArgs, 3)
                    Case "next"
                        ' As the approver's menu asks for it: the next one opens over this screen,
                        ' which closes with it.
                        AddHandler v_frmTransact.Shown, Sub()
                                                            v_frmTransact.ShowNextTran()
                                                            v_frmTransact.Close()
                                                        End Sub
                    Case Else
                        v_frmTransact.mskTransCode.Text = Arg(pv_arrArgs, 1)
                        v_frmTransact.AutoSubmitWhenExecute = (Arg(pv_arrArgs, 1) <> String.Empty)
                End Select
                Return v_frmTransact
        End Select
        Throw New ArgumentException("Usage: AppCore.exe replicate [recovery] | master MOD.OBJ add | master MOD.OBJ edit|view|approve KEY | transact [CODE | view DD/MM/YYYY TXNUM | next]")
    End Function

    ''' <summary>The first row of the query's reply, by column name.</summary>
    Private Function Inquiry(ByVal pv_strSQL As String) As Dictionary(Of String, String)
        Dim v_strMessage As String = CommonLibrary.BuildXMLObjMsg("", ConfigurationManager.AppSettings("BranchId"), "", ConfigurationManager.AppSettings("TellerId"), _
                                                                  "Y", "O", "SA.LOOKUP", "INQUIRY", pv_strSQL, "", "", "", "", "", "", "", "T", "", "", "VN")
        Dim v_hRow As New Dictionary(Of String, String)
        Call New CommonLibrary.BDSDeliveryManagement().Message(v_strMessage)
        Dim v_xmlDocument As New Xml.XmlDocument
        v_xmlDocument.LoadXml(v_strMessage)
        For Each v_xmlEntry As Xml.XmlElement In v_xmlDocument.SelectNodes("/ObjectMessage/ObjData[1]/Entry")
            v_hRow(v_xmlEntry.GetAttribute("fldname")) = v_xmlEntry.InnerText
        Next
        Return v_hRow
    End Function

    Private Function Arg(ByVal pv_arrArgs() As String, ByVal pv_intIndex As Integer) As String
        Return If(pv_intIndex < pv_arrArgs.Length, pv_arrArgs(pv_intIndex), String.Empty)
    End Function
End Module
