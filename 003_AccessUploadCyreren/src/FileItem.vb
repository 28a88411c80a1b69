''' <summary>
''' Wraps one file to send, either a file on disk or a name plus bytes already in memory. The
''' disk-based constructors store only the FileInfo, and the getters work out the name, bytes and
''' MIME type when first asked. GetContent reads the whole file once and caches the bytes.
''' GetMimeType is worked out from those bytes, so calling it first may cause the file read.
''' </summary>
Public Class FileItem

    Public Sub New(ByVal finfo As System.IO.FileInfo)
        ' Existence is checked only here; if the file is deleted later, GetContent returns
        ' Nothing.
        If finfo Is Nothing OrElse (Not finfo.Exists) Then
            Throw New ArgumentException("fileInfo is null or not exists!")
        End If

        mFileInfo = finfo
    End Sub

    Public Sub New(ByVal filePath As String)
        Me.New(New IO.FileInfo(filePath))
    End Sub

    Public Sub New(ByVal fileName As String, ByVal content As Byte())

        If String.IsNullOrEmpty(fileName) Then
            Throw New ArgumentNullException("fileName")
        End If
        ' An empty array is rejected just like Nothing.
        If content Is Nothing OrElse content.Length = 0 Then
            Throw New ArgumentNullException("content")
        End If

        mFileName = fileName
        mContent = content

    End Sub

    Public Sub New(ByVal fileName As String, ByVal content As Byte(), ByVal mimeType As String)
        Me.New(fileName, content)

        If String.IsNullOrEmpty(mimeType) Then
            Throw New ArgumentNullException("mimeType")
        End If

        mMimeType = mimeType
    End Sub

    Private mFileName As String
    Private mMimeType As String
    Private mContent As Byte()
    Private mFileInfo As IO.FileInfo

    Public Sub SetFileName(ByVal fileName As String)
        mFileName = fileName
    End Sub

    Public Function GetFileName() As String
        ' A name set by a constructor or SetFileName takes priority; otherwise the full path is
        ' returned, or an empty string if the file no longer exists.
        If mFileName Is Nothing And mFileInfo IsNot Nothing Then
            If mFileInfo.Exists Then
                Return mFileInfo.FullName
            Else
                Return String.Empty
            End If
        Else
            Return mFileName
        End If
    End Function

    Public Function GetMimeType() As String
        If mMimeType Is Nothing Then
            ' Worked out from the content and then cached, so later calls do not check again.
            mMimeType = WebUtils.GetMimeType(GetContent())
        End If

        Return mMimeType
    End Function

    Public Function GetContent() As Byte()

        If mContent Is Nothing And mFileInfo IsNot Nothing Then

            ' Refresh makes Exists show the file's current state rather than its state when the
            ' item was built.
            mFileInfo.Refresh()
            If mFileInfo.Exists Then
                Using stream As IO.FileStream = mFileInfo.OpenRead()
                    ' ReDim takes the upper bound, so a 10-byte file gives indices 0 to 9, exactly
                    ' Length bytes.
                    ReDim mContent(CInt(stream.Length - 1))
                    stream.Read(mContent, 0, CInt(stream.Length))
                End Using

            Else
                Return Nothing
            End If
        End If

        Return mContent
    End Function
End Class
