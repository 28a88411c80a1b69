' Converts between text and gzip-compressed Base64 text. It uses the gb2312 code page on both
' sides, so ZIPCompress followed by ZIPDecompress returns the original string for characters that
' code page can represent. Empty input gives an empty string in either direction.
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Module ModZIP
    ''' <summary>
    ''' ZIP字符串，返回Base64文本
    ''' </summary>
    ''' <param name="sText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ZIPCompress(ByVal sText As String) As String
        If String.IsNullOrEmpty(sText) Then
            Return String.Empty
        End If

        Dim data As Byte() = System.Text.Encoding.GetEncoding("gb2312").GetBytes(sText)
        Try
            Dim ms As New System.IO.MemoryStream()
            Dim zipStream As New GZipStream(ms, CompressionMode.Compress, True)
            zipStream.Write(data, 0, data.Length)
            ' Closing the gzip stream flushes its final block; leaveOpen True keeps ms usable, so
            ' the compressed bytes can still be copied out afterwards.
            zipStream.Close()
            Dim outBuffer As Byte() = New Byte(CInt(ms.Length) - 1) {}
            ms.Position = 0
            ms.Read(outBuffer, 0, outBuffer.Length)
            ms.Close()

            sText = Convert.ToBase64String(outBuffer)
            Return sText
        Catch ex As Exception

            Return String.Empty
        End Try
    End Function

    Public Function ZIPDecompress(ByVal sBase64 As String) As String
        If String.IsNullOrEmpty(sBase64) Then
            Return String.Empty
        End If

        Dim inputData() As Byte
        Try
            ' Invalid Base64 yields an empty string, but gzip errors in the decompression below
            ' are not caught and reach the caller.
            inputData = Convert.FromBase64String(sBase64)
        Catch ex As Exception
            Return String.Empty
        End Try

        '解压zip
        Dim ms1 As New MemoryStream(inputData)
        Dim zipStream1 As New GZipStream(ms1, CompressionMode.Decompress, True)
        Dim ms2 As New MemoryStream()
        Dim data1 As Byte() = New Byte(4096) {}

        Do
            Dim i1 As Integer = zipStream1.Read(data1, 0, data1.Length)
            If i1 <= 0 Then
                Exit Do
            End If

            ms2.Write(data1, 0, i1)
        Loop

        zipStream1.Close()
        ms1.Close()
        ms2.Position = 0
        inputData = ms2.ToArray()
        ms2.Close()
        Return System.Text.Encoding.GetEncoding("gb2312").GetString(inputData)
    End Function

End Module
