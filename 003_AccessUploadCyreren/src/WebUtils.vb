''' <summary>
''' Classifies binary data as GIF, PNG, JPG or BMP by its leading signature bytes. GetFileSuffix
''' returns an uppercase tag or Nothing, and GetMimeType maps that tag to an image MIME type.
''' Unknown, empty or Nothing input falls back to application/octet-stream.
''' </summary>
Public Class WebUtils

    Public Shared Function GetMimeType(ByVal fileData As Byte()) As String
        Dim suffix As String = GetFileSuffix(fileData)
        Select Case suffix
            Case "JPG"
                Return "image/jpeg"
            Case "GIF"
                Return "image/gif"
            Case "PNG"
                Return "image/png"
            Case "BMP"
                Return "image/bmp"
            Case Else
                Return "application/octet-stream"
        End Select
    End Function

    Public Shared Function GetFileSuffix(ByVal fileData As Byte()) As String
        If fileData Is Nothing OrElse fileData.Length = 0 Then
            Return Nothing
        End If

        ' 判断后缀  
        If fileData.Length >= 3 AndAlso (fileData(0) = &H47 And fileData(1) = &H49 And fileData(2) = &H46) Then
            Return "GIF"
        ElseIf fileData.Length >= 4 AndAlso (fileData(1) = &H50 And fileData(2) = &H4E And fileData(3) = &H47) Then
            Return "PNG"
        ElseIf fileData.Length >= 10 AndAlso ((fileData(6) = &H4A And fileData(7) = &H46 And fileData(8) = &H49 And fileData(9) = &H46) OrElse (fileData(0) = &HFF And fileData(1) = &HD8 And fileData(2) = &HFF)) Then
            Return "JPG"
        ElseIf fileData.Length >= 2 AndAlso (fileData(0) = &H42 And fileData(1) = &H4D) Then
            Return "BMP"
        Else
            Return Nothing
        End If
    End Function
End Class
