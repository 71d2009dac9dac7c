''' <summary>
''' The XML document the screens load replies into.
''' </summary>
Public Class XmlDocumentEx
    Inherits XmlDocument
End Class
