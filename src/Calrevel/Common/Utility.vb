Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace Calrevel.Common
    Public Class Utility

        ''' <summary>
        ''' UTF-8 text, GZip, Base64. Returns "" when it fails.
        ''' </summary>
        Public Function CompressString(ByVal text As String) As String
            Try
                Dim oBuffer As New MemoryStream()
                ' The buffer is read only after this Using ends, because disposing the GZipStream
                ' writes the last block and the GZip footer, and ToArray still works on the closed
                ' MemoryStream.
                Using oZip As New GZipStream(oBuffer, CompressionMode.Compress)
                    ' A Nothing text makes GetBytes throw, so it also ends in the Catch.
                    Dim bytes() As Byte = Encoding.UTF8.GetBytes(text)
                    oZip.Write(bytes, 0, bytes.Length)
                End Using
                Return Convert.ToBase64String(oBuffer.ToArray())
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Base64, GZip, UTF-8 text: the reverse of CompressString. Returns "" when it fails.
        ''' </summary>
        Public Function DecompressString(ByVal text As String) As String
            Try
                ' Text that is not Base64, or bytes that are not GZip, throws here or while
                ' reading and ends in the Catch.
                Using oZip As New GZipStream(New MemoryStream(Convert.FromBase64String(text)), CompressionMode.Decompress)
                    Using oReader As New StreamReader(oZip, Encoding.UTF8)
                        Return oReader.ReadToEnd()
                    End Using
                End Using
            Catch ex As Exception
                Return ""
            End Try
        End Function

    End Class
End Namespace
