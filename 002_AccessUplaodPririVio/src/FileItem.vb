' Wraps one file to send: a file on disk given as a FileInfo or path, or a name plus in-memory
' bytes with an optional MIME type. Content and MIME type are resolved lazily and cached.
' GetContent reads the disk file on its first call, and GetMimeType sniffs those bytes through
' WebUtils.GetMimeType when no type was supplied. GetFileName falls back to the disk file's full
' path until SetFileName gives an explicit name.
Imports System.IO

''' <summary>
''' 文件对象
''' </summary>
Public Class FileItem
    Private mFileName As String
    Private mMimeType As String
    Private mContent As Byte()
    Private mFileInfo As FileInfo


    ''' <summary>
    ''' A missing file is rejected here, so a disk-backed item always starts from a file that
    ''' existed at construction.
    ''' </summary>
    Public Sub New(ByVal finfo As FileInfo)
        If finfo Is Nothing OrElse finfo.Exists = False Then
            Throw New ArgumentException("fileInfo is null or not exists!")
        End If

        mFileInfo = finfo
    End Sub

    Public Sub New(ByVal filePath As String)
        Me.New(New FileInfo(filePath))
    End Sub

    ''' <summary>
    ''' Both arguments are required, and an empty array counts as missing: it throws
    ''' ArgumentNullException just as Nothing does.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal content As Byte())
        If String.IsNullOrEmpty(fileName) Then Throw New ArgumentNullException("fileName")
        If content Is Nothing OrElse content.Length = 0 Then Throw New ArgumentNullException("content")

        Me.mFileName = fileName
        Me.mContent = content

    End Sub

    Public Sub New(ByVal fileName As String, ByVal content As Byte(), ByVal mimeType As String)
        Me.New(fileName, content)
        If String.IsNullOrEmpty(mimeType) Then Throw New ArgumentNullException("mimeType")
        Me.mMimeType = mimeType
    End Sub

    ''' <summary>
    ''' 设置文件名，主要用于修改文件名，和移动文件
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <remarks></remarks>
    Public Sub SetFileName(ByVal fileName As String)
        Me.mFileName = fileName
    End Sub

    Public Function GetFileName() As String
        If mFileName Is Nothing And mFileInfo IsNot Nothing Then
            If mFileInfo.Exists Then
                Return mFileInfo.FullName
            Else
                Return String.Empty
            End If
        End If

        Return Me.mFileName
    End Function

    Public Function GetMimeType() As String
        ' Computed once from the content and cached; when the content is Nothing, WebUtils falls
        ' through to application/octet-stream.
        If Me.mMimeType Is Nothing Then
            Me.mMimeType = WebUtils.GetMimeType(GetContent)
        End If

        Return Me.mMimeType
    End Function

    Public Function GetContent() As Byte()
        ' Only the disk-backed form loads here, and only once: after a read, mContent is set, so
        ' later calls return the cached bytes even if the file changes. Refresh drops FileInfo's
        ' cached state, so a file deleted since construction yields Nothing instead of an
        ' exception.
        If mContent Is Nothing And mFileInfo IsNot Nothing Then
            mFileInfo.Refresh()
            If mFileInfo.Exists = False Then
                Return Nothing
            End If

            Using fs = mFileInfo.OpenRead
                Me.mContent = New Byte(CInt(fs.Length - 1)) {}
                fs.Read(Me.mContent, 0, CInt(fs.Length))
            End Using
        End If

        Return Me.mContent
    End Function

End Class
