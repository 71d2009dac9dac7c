' Stands in for the Base64 helper library TestBase64 (not to be had): the same encoder and
' decoder classes, on System.Convert.

''' <summary>
''' Encodes bytes as Base64 characters.
''' </summary>
Public Class Base64Encoder
    Private ReadOnly mv_arrSource() As Byte

    Public Sub New(ByVal pv_arrSource() As Byte)
        mv_arrSource = pv_arrSource
    End Sub

    ''' <summary>Returns the Base64 text of the bytes given to the constructor.</summary>
    Public Function GetEncoded() As Char()
        Return Convert.ToBase64String(mv_arrSource).ToCharArray()
    End Function
End Class

''' <summary>
''' Decodes Base64 characters back into bytes.
''' </summary>
Public Class Base64Decoder
    Private ReadOnly mv_arrSource() As Char

    Public Sub New(ByVal pv_arrSource() As Char)
        mv_arrSource = pv_arrSource
    End Sub

    ''' <summary>Returns the bytes that the characters given to the constructor encode.</summary>
    Public Function GetDecoded() As Byte()
        Return Convert.FromBase64CharArray(mv_arrSource, 0, mv_arrSource.Length)
    End Function
End Class
