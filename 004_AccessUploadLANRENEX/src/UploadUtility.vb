' Sends form-style POST requests and wraps upload files. POSTData adds a relative path to the
' shared URL prefix, takes "body" out of the parameter dictionary to send as the request body, and
' passes the other pairs to HttpWebResponseUtility. It keeps the raw response in the shared
' ResultJSON and returns the text only on HTTP 200. FileItem holds either a file on disk or bytes
' in memory, loads file content lazily and works out a MIME type from leading bytes through
' WebUtils.
Imports System.Net
Imports System.IO
Imports System.Collections.Generic
Imports System.Text
Public Class FileItem
    Private mFileName As String
    Private mMimeType As String
    Private mContent As Byte()
    Private mFileInfo As FileInfo

    ''' <summary>
    ''' The file has to exist when the object is built, but its bytes are read only on the first
    ''' GetContent call.
    ''' </summary>
    Public Sub New(finfo As FileInfo)
        If finfo Is Nothing OrElse Not finfo.Exists Then
            Throw New ArgumentException("fileInfo is null or not exists!")
        End If

        mFileInfo = finfo
    End Sub

    Public Sub New(filePath As String)
        Me.New(New FileInfo(filePath))
    End Sub
    Public Sub New(fileName As String, content As Byte())
        If String.IsNullOrEmpty(fileName) Then
            Throw New ArgumentNullException("fileName")
        End If
        If content Is Nothing OrElse content.Length = 0 Then
            Throw New ArgumentNullException("content")
        End If

        mFileName = fileName
        mContent = content
    End Sub

    Public Sub New(fileName As String, content As Byte(), mimeType As String)
        Me.New(fileName, content)

        If String.IsNullOrEmpty(mimeType) Then
            Throw New ArgumentNullException("mimeType")
        End If

        mMimeType = mimeType
    End Sub

    Public Sub SetFileName(fileName As String)
        mFileName = fileName
    End Sub

    Public Function GetFileName() As String
        ' An explicit name wins. Without one, an item built from a FileInfo returns the full path
        ' while the file exists and an empty string otherwise.
        Return If(mFileName Is Nothing And mFileInfo IsNot Nothing, If(mFileInfo.Exists, mFileInfo.FullName, String.Empty), mFileName)
    End Function

    Public Function GetMimeType() As String
        If mMimeType Is Nothing Then
            ' The result is cached on first use. Content that is Nothing makes GetFileSuffix
            ' return Nothing, which gives "application/octet-stream".
            mMimeType = WebUtils.GetMimeType(GetContent)
        End If

        Return mMimeType
    End Function

    Public Function GetContent() As Byte()
        If mContent Is Nothing And mFileInfo IsNot Nothing Then
            ' Refresh checks for the file again. A missing file returns Nothing without caching,
            ' so a later call tries again.
            mFileInfo.Refresh()
            If mFileInfo.Exists Then
                Using stream As FileStream = mFileInfo.OpenRead()
                    ' The upper bound is Length - 1, so the array holds exactly Length bytes; a
                    ' zero-byte file gives an empty array.
                    ReDim mContent(stream.Length - 1)
                    stream.Read(mContent, 0, stream.Length)
                End Using
            Else
                Return Nothing
            End If
        End If

        Return mContent
    End Function
End Class
Public Class UploadUtility
    ''' <summary>
    ''' 建设局上传的地址
    ''' </summary>
    ''' <remarks></remarks>
    Public Const WEBAddr As String = "http://203.0.113.10:9101/"
    ''' <summary>
    ''' 建设局上传的地址
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared URL As String
    Public Shared ResultJSON As String
    ''' <summary>
    ''' 把key/value做成Post数据
    ''' </summary>
    ''' <param name="sURL"></param>
    ''' <param name="par"></param>
    ''' <param name="iTimeout"></param>
    ''' <returns></returns>
    Public Shared Function POSTData(ByVal sURL As String, ByVal par As IDictionary(Of String, String), Optional ByVal iTimeout As Integer = 15000) As String
        ' Cleared first so a failed call does not leave the previous response in ResultJSON.
        ResultJSON = String.Empty
        sURL = URL & sURL
        ' This lookup runs outside the Try, so a dictionary without "body" throws
        ' KeyNotFoundException to the caller. Remove changes the caller's dictionary, so "body" is
        ' not sent as a parameter.
        Dim sBody As String = par("body")
        par.Remove("body")
        If sBody = "{}" Then
            sBody = String.Empty
        End If
        Try
            Dim res As HttpWebResponse = HttpWebResponseUtility.CreatePostHttpResponse(sURL, iTimeout, String.Empty, par, sBody, Encoding.UTF8, Nothing)
            Dim sReturn As String
            Using res
                sReturn = HttpWebResponseUtility.GetResponseAsString(res, HttpWebResponseUtility.GetResponseEncoding(res))
                ResultJSON = sReturn
                ' ResultJSON keeps the response text even when the status is not OK, though the
                ' method then returns Nothing.
                If res.StatusCode = HttpStatusCode.OK Then
                    Return sReturn
                Else
                    Return Nothing
                End If

            End Using
        Catch ex As Exception
            ' Any exception gives Nothing, and ResultJSON stays empty if it happened before the
            ' response was read.
            Return Nothing
        End Try
    End Function

End Class

Public Class WebUtils
    ''' <summary>
    ''' Maps the detected type to a MIME string; Nothing or an unknown type falls back to
    ''' "application/octet-stream".
    ''' </summary>
    Public Shared Function GetMimeType(fileData As Byte()) As String
        Select Case GetFileSuffix(fileData)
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

    ''' <summary>
    ''' Signatures are read at fixed offsets up to index 9. Each signature is checked only when
    ''' the input is long enough to hold it.
    ''' </summary>
    Public Shared Function GetFileSuffix(fileData As Byte()) As String
        If fileData Is Nothing OrElse fileData.Length = 0 Then
            Return Nothing
        End If

        ' Tests run in order: GIF at bytes 0 to 2, PNG at bytes 1 to 3 (byte 0 is skipped), JFIF
        ' or Exif at 6 to 9 for JPG, then BM at 0 to 1. And binds tighter than OrElse, so the JPG
        ' test is either four-byte group. A 3-byte "BMx" fails GIF, is too short for PNG and JPG,
        ' and returns "BMP".
        If fileData.Length >= 3 AndAlso (fileData(0) = Asc("G") And fileData(1) = Asc("I") And fileData(2) = Asc("F")) Then
            Return "GIF"
        ElseIf fileData.Length >= 4 AndAlso (fileData(1) = Asc("P") And fileData(2) = Asc("N") And fileData(3) = Asc("G")) Then
            Return "PNG"
        ElseIf fileData.Length >= 10 AndAlso (fileData(6) = Asc("J") And fileData(7) = Asc("F") And fileData(8) = Asc("I") And fileData(9) = Asc("F") OrElse fileData(6) = Asc("E") And fileData(7) = Asc("x") And fileData(8) = Asc("i") And fileData(9) = Asc("f")) Then
            Return "JPG"
        ElseIf fileData.Length >= 2 AndAlso (fileData(0) = Asc("B") And fileData(1) = Asc("M")) Then
            Return "BMP"
        Else
            Return Nothing
        End If
    End Function
End Class
