''' <summary>
''' One field of a screen, as FLDMASTER describes it.
''' </summary>
Public Class CFieldMaster
End Class
