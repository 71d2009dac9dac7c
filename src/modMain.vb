Imports System.Configuration

''' <summary>
''' Starts the screen that the command line names, with the settings of App.config:
''' "replicate" or "replicate recovery".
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
        End Select
        Throw New ArgumentException("Usage: AppCore.exe replicate [recovery]")
    End Function

    Private Function Arg(ByVal pv_arrArgs() As String, ByVal pv_intIndex As Integer) As String
        Return If(pv_intIndex < pv_arrArgs.Length, pv_arrArgs(pv_intIndex), String.Empty)
    End Function
End Module
