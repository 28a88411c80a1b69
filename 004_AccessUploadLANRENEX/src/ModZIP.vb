' Converts text to and from GZip-compressed Base64 strings, using the GB2312 code page on both
' sides, so ZIPDecompress reverses ZIPCompress only when both use that encoding. Empty input
' yields an empty string.
Imports System, System.IO
Imports System.IO.Compression
Imports System.Text
Module ModZIP

    Public Function ZIPCompress(ByVal sText As String) As String
        Dim sRet As String = String.Empty
        If String.IsNullOrEmpty(sText) Then Return sRet
        Dim buffer As Byte() = System.Text.Encoding.GetEncoding("gb2312").GetBytes(sText)
        Dim ms2 As MemoryStream = Nothing
        Dim zipStream2 As GZipStream = Nothing

        Try
            ms2 = New MemoryStream
            zipStream2 = New GZipStream(ms2, CompressionMode.Compress, True)
            zipStream2.Write(buffer, 0, buffer.Length)
            ' Closing the GZip stream flushes its final block, while the True passed at
            ' construction leaves ms2 open so it can still be read.
            zipStream2.Close()

            Dim readBuffer As Byte() = New Byte(CInt(ms2.Length) - 1) {}

            ms2.Position = 0
            ms2.Read(readBuffer, 0, readBuffer.Length)
            ms2.Close()

            sText = Convert.ToBase64String(readBuffer)
            Return sText
        Catch ex As Exception
            ' Any failure during compression returns an empty string, which cannot be told apart
            ' from empty input.
            Return String.Empty
        End Try
    End Function

    Public Function ZIPDecompress(ByVal sBase64 As String) As String
        If String.IsNullOrEmpty(sBase64) Then Return String.Empty
        Dim bs As Byte()
        Try
            ' Input that is not valid Base64 returns an empty string; corrupt GZip data past this
            ' point is not caught and throws.
            bs = Convert.FromBase64String(sBase64)
        Catch ex As Exception
            Return String.Empty
        End Try

        Dim ms As New MemoryStream(bs)
        Dim zipStream As New GZipStream(ms, CompressionMode.Decompress, True)
        Dim resultStream As New MemoryStream
        Dim buffer As Byte() = New Byte(4096) {}

        While True
            Dim size As Integer = zipStream.Read(buffer, 0, buffer.Length)
            If size <= 0 Then Exit While
            resultStream.Write(buffer, 0, size)
        End While

        zipStream.Close()
        ms.Close()
        resultStream.Position = 0
        bs = resultStream.ToArray()
        resultStream.Close()
        Return System.Text.Encoding.GetEncoding("gb2312").GetString(bs)
    End Function
End Module
