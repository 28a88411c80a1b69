Imports System.IO
Imports System.IO.Compression
Imports System.Text

Module ModZIP

    Public Function ZIPCompress(sText As String) As String

        ' Both empty input and any compression failure return an empty string, so a caller cannot
        ' tell them apart.
        If String.IsNullOrEmpty(sText) Then
            Return String.Empty
        End If

        Dim bData As Byte()
        bData = Encoding.GetEncoding("gb2312").GetBytes(sText)

        Try

            Dim oMS As New MemoryStream()
            ' leaveOpen is True so that closing the gzip stream flushes the compressed data while
            ' oMS stays readable.
            Dim oStream As New GZipStream(oMS, CompressionMode.Compress, True)

            oStream.Write(bData, 0, bData.Length)
            oStream.Close()

            ' The array bound is Length - 1 because VB array declarations take the upper index,
            ' which gives exactly Length bytes.
            Dim bZip(oMS.Length - 1) As Byte
            oMS.Position = 0
            oMS.Read(bZip, 0, bZip.Length)
            oMS.Close()

            sText = Convert.ToBase64String(bZip)

            Return sText

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Function ZIPDecompress(sBase64 As String) As String

        If String.IsNullOrEmpty(sBase64) Then
            Return String.Empty
        End If

        Dim bData As Byte()

        Try
            ' Bad Base64 returns an empty string, but a valid Base64 string that is not gzip data
            ' throws from the read loop below.
            bData = Convert.FromBase64String(sBase64)
        Catch ex As Exception
            Return String.Empty
        End Try


        Dim oMS As New MemoryStream(bData)

        Dim oStream As New GZipStream(oMS, CompressionMode.Decompress, True)
        Dim oMSDecompress As New MemoryStream()

        Dim intRead As Integer
        ' A VB bound of 4096 gives a 4097-byte buffer; the loop copies only the count each Read
        ' returns.
        Dim bByte(4096) As Byte

        Do While (True)

            intRead = oStream.Read(bByte, 0, bByte.Length)
            If intRead <= 0 Then
                Exit Do
            End If
            oMSDecompress.Write(bByte, 0, intRead)

        Loop

        oStream.Close()
        oMS.Close()

        oMSDecompress.Position = 0
        bData = oMSDecompress.ToArray()
        oMSDecompress.Close()

        ' The text must be decoded with the same gb2312 encoding used in ZIPCompress.
        Return Encoding.GetEncoding("gb2312").GetString(bData)
    End Function

End Module
