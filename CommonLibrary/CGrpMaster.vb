''' <summary>
''' One group (tab) of a master screen, as GRMASTER describes it, with where its panel and grid sit.
''' </summary>
Public Class CGrpMaster
    Public Property OBJNAME As String
    Public Property GRNAME As String
    Public Property GRTYPE As String
    Public Property SEARCHCODE As String
    Public Property GRBUTTONS As String
    Public Property CAREBYCHK As String
    ''' <summary>The grid column that identifies a detail row.</summary>
    Public Property KEYFIELD As String
    Public Property PANELIDX As Integer
    Public Property GRIDIDX As Integer
End Class
