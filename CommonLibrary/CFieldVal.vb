''' <summary>
''' One rule of FLDVAL on a field: what it checks or computes (VALTYPE, OPERATOR, VALEXP, VALEXP2),
''' when it applies (TAGFIELD, TAGVALUE), and the message and level it fails with.
''' </summary>
Public Class CFieldVal
    Public Property OBJNAME As String
    Public Property FLDNAME As String
    ''' <summary>Index of the field in the screen's field array.</summary>
    Public Property IDXFLD As Integer
    Public Property VALTYPE As String
    Public Property [OPERATOR] As String
    Public Property VALEXP As String
    Public Property VALEXP2 As String
    Public Property ERRMSG As String
    Public Property EN_ERRMSG As String
    Public Property CHKLEV As String
    Public Property TAGFIELD As String
    Public Property TAGVALUE As String
End Class
