''' <summary>
''' Guesses an image type from a file's leading bytes. GetFileSuffix compares fixed byte values at
''' fixed offsets and returns GIF, PNG, JPG or BMP, or Nothing for empty or unmatched data.
''' GetMimeType maps that suffix to a MIME string, falling back to application/octet-stream. The
''' checks run in the order GIF, PNG, JPG, BMP, and the first match wins. Each check is guarded by a
''' length test, so short arrays are not indexed past their end. JPG accepts either of two four-byte
''' markers at offsets 6 to 9.
''' </summary>
Public Class WebUtils

    ''' <summary>
    ''' 根据文件内容获取 MIME 类型
    ''' </summary>
    Public Shared Function GetMimeType(ByVal fileData As Byte()) As String
        Dim fileSuffix As String = GetFileSuffix(fileData)
        If fileSuffix = "JPG" Then Return "image/jpeg"
        If fileSuffix = "GIF" Then Return "image/gif"
        If fileSuffix = "PNG" Then Return "image/png"
        If fileSuffix = "BMP" Then Return "image/bmp"
        Return "application/octet-stream"
    End Function

    ''' <summary>
    ''' 获取一个文件的后缀，只识别 JPG/GIF/PNG/BMP
    ''' </summary>
    ''' <param name="fileData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFileSuffix(ByVal fileData As Byte()) As String
        If fileData Is Nothing OrElse fileData.Length = 0 Then
            Return Nothing
        Else

            If fileData.Length >= 3 AndAlso (fileData(0) = 71 And fileData(1) = 73 And fileData(2) = 70) Then
                Return "GIF"
            End If
            If fileData.Length >= 4 AndAlso (fileData(1) = 80 And fileData(2) = 78 And fileData(3) = 71) Then
                Return "PNG"
            End If
            If fileData.Length >= 10 AndAlso ((fileData(6) = 74 And fileData(7) = 70 And fileData(8) = 73 And fileData(9) = 70) OrElse (fileData(6) = 69 And fileData(7) = 120 And fileData(8) = 105 And fileData(9) = 102)) Then
                Return "JPG"
            End If
            If fileData.Length >= 2 AndAlso (fileData(0) = 66 And fileData(1) = 77) Then
                '66 77
                Return "BMP"
            End If

            Return Nothing
        End If
    End Function

End Class
