Imports System.IO
Imports System.IO.Compression

Module ModZIP
    ''' <summary>
    ''' 压缩字符串，仅用于缩小字符串长度
    ''' </summary>
    ''' <param name="sText"></param>
    ''' <returns></returns>
    ''' <remarks>时间比较长，会员字符串压缩为10K大小大概用6秒多</remarks>
    Public Function ZIPCompress(ByVal sText As String) As String
        ' Null or empty input returns an empty string, and ZIPDecompress maps that back to an
        ' empty string, so the round trip holds.
        If String.IsNullOrEmpty(sText) Then
            Return String.Empty
        End If
        ' ZIPDecompress decodes with the same gb2312 encoding; both sides must match for the text
        ' to come back unchanged.
        Dim sou() As Byte = System.Text.Encoding.GetEncoding("gb2312").GetBytes(sText)
        Try
            Dim mStream As New MemoryStream()
            ' leaveOpen True keeps mStream usable after mZip.Close(). Closing must come before
            ' reading the length so the gzip trailer is flushed into the stream.
            Dim mZip As New Compression.GZipStream(mStream, Compression.CompressionMode.Compress, True)
            mZip.Write(sou, 0, sou.Length)
            mZip.Close()

            '注意，不预分配，而是按内存流的长度分配
            Dim dGZip() As Byte = New Byte(CInt(mStream.Length) - 1) {}
            ' Writing left the position at the end, so the stream is rewound before copying out
            ' its bytes.
            mStream.Position = 0
            mStream.Read(dGZip, 0, dGZip.Length)
            mStream.Close()
            ' Base64 turns the binary gzip output into storable text. For very short input, the
            ' gzip header and Base64 growth can make the result longer than the original.
            sText = Convert.ToBase64String(dGZip)
            Return sText
        Catch ex As Exception
            ' Any failure returns an empty string, which looks the same as the result for empty
            ' input.
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' 解压缩字符串
    ''' </summary>
    ''' <param name="sBase64"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ZIPDecompress(ByVal sBase64 As String) As String
        If String.IsNullOrEmpty(sBase64) Then
            Return String.Empty
        End If
        Dim by() As Byte = Nothing
        Try
            by = Convert.FromBase64String(sBase64)
        Catch ex As Exception
            ' Text that is not valid Base64 gives an empty string. Errors while reading the gzip
            ' data below are not caught here and reach the caller.
            Return String.Empty
        End Try

        Dim ms As New MemoryStream(by)
        Dim gzs As New Compression.GZipStream(ms, _
                            Compression.CompressionMode.Decompress, True)
        Dim WriteData() As Byte = New Byte(4096) {}
        Dim msreader As New MemoryStream()

        While True
            ' Read returns 0 only at the end of the decompressed data, which ends the loop.
            Dim size As Integer = gzs.Read(WriteData, 0, WriteData.Length)
            If size > 0 Then
                '不能用msreader.Write(WriteData, 0, WriteData.Length);这样会有多的空字符串
                msreader.Write(WriteData, 0, size)
            Else
                Exit While
            End If
        End While

        gzs.Close()
        ms.Close()
        msreader.Position = 0
        ' ToArray copies the whole stream content whatever the position, so the Position reset
        ' above does not affect the result.
        by = msreader.ToArray()
        msreader.Close()
        Return System.Text.Encoding.GetEncoding("gb2312").GetString(by)
    End Function

End Module
