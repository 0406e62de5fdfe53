' Stand-in for the outside BWZip compression component, which can't be had here. It holds only the
' members that ZENTARELShared calls; System.IO.Compression's GZip does the work, and strings
' travel as UTF-8 both ways. The Integer results are non-zero on success and 0 on failure.
Imports System.IO
Imports System.IO.Compression

Public Class CManagedZip
    Public Function ReadAndZip(ByVal asFileName As String, ByRef abCompressed() As Byte) As Integer
        Try
            abCompressed = Compress(File.ReadAllBytes(asFileName))
            Return 1
        Catch
            Return 0
        End Try
    End Function

    Public Sub ZipBuffer(ByRef asSrc As String, ByRef abCompressed() As Byte)
        abCompressed = Compress(System.Text.Encoding.UTF8.GetBytes(asSrc))
    End Sub

    Public Function UnZipBuffer(ByRef abCompressed() As Byte, ByRef asDeCompressed As String) As Integer
        Try
            asDeCompressed = System.Text.Encoding.UTF8.GetString(Decompress(abCompressed))
            Return 1
        Catch
            Return 0
        End Try
    End Function

    Public Function UnZipAndWrite(ByRef abCompressed() As Byte, ByVal asFileName As String) As Integer
        Try
            File.WriteAllBytes(asFileName, Decompress(abCompressed))
            Return 1
        Catch
            Return 0
        End Try
    End Function

    Private Shared Function Compress(ByVal abData() As Byte) As Byte()
        Dim loOut As New MemoryStream
        Using loZip As New GZipStream(loOut, CompressionLevel.Optimal)
            loZip.Write(abData, 0, abData.Length)
        End Using
        Return loOut.ToArray()
    End Function

    Private Shared Function Decompress(ByVal abData() As Byte) As Byte()
        Dim loOut As New MemoryStream
        Using loZip As New GZipStream(New MemoryStream(abData), CompressionMode.Decompress)
            loZip.CopyTo(loOut)
        End Using
        Return loOut.ToArray()
    End Function
End Class
