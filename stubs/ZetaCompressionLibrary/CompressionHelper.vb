' Stands in for the compression library ZetaCompressionLibrary (not to be had): the same helper,
' on System.IO.Compression (GZip).
Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Compresses and restores byte arrays with GZip.
''' </summary>
Public Class CompressionHelper
    ''' <summary>Returns the GZip-compressed form of the bytes.</summary>
    Public Shared Function CompressBytes(ByVal pv_arrBytes() As Byte) As Byte()
        Using v_stream As New MemoryStream()
            Using v_zip As New GZipStream(v_stream, CompressionMode.Compress)
                v_zip.Write(pv_arrBytes, 0, pv_arrBytes.Length)
            End Using
            Return v_stream.ToArray()
        End Using
    End Function

    ''' <summary>Returns the bytes that CompressBytes compressed.</summary>
    Public Shared Function DecompressBytes(ByVal pv_arrBytes() As Byte) As Byte()
        Using v_zip As New GZipStream(New MemoryStream(pv_arrBytes), CompressionMode.Decompress), v_stream As New MemoryStream()
            v_zip.CopyTo(v_stream)
            Return v_stream.ToArray()
        End Using
    End Function
End Class
