''' <summary>
''' The grid the screens show detail, posting, VAT and fee rows in.
''' </summary>
Public Class GridEx
    Inherits Xceed.Grid.GridControl
End Class
