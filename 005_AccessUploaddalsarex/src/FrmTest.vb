' A WinForms test form that drives a remote data interface: it fetches an address list with a GET
' and fills a grid, and it builds door, employee check-in, checkout and card-pass records as UTF-8
' XML and POSTs them. Each handler logs the raw response text plus a JSON rendering of the parsed
' reply. UploadUtility is used as shared static state: its URL is set on Load before any request,
' and its ResultValue holds the last response, which handlers read after each call. FileItem wraps
' a disk file or an in-memory byte array, reading content lazily, caching it, and deriving a MIME
' type from the content when none was supplied.
Imports System.Text
Imports DataTool

Public Class FrmTest

    '数据接口终端用户秘钥
    Private Shared AccessCode As String = "YOUR_ACCESS_CODE"

    Private Sub FrmTest_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Until the first fetch, the grid shows a single blank row.
        With dgvAddr
            .Rows.Clear()
            Dim item As DataGridViewRow = New DataGridViewRow()
            .Rows.Add(item)
        End With

        ' Every later UploadUtility call depends on this base address, so it must be set before
        ' any button is used.
        UploadUtility.URL = System.Configuration.ConfigurationManager.AppSettings("URL")
    End Sub

    Private Sub AddLog(sTxt As String)
        ' Each entry gets a CRLF before and after it, so consecutive entries are separated by a
        ' blank line.
        txtLog.Text &= vbCrLf & sTxt & vbCrLf
    End Sub

    Private Sub LogClear()
        txtLog.Text = String.Empty
    End Sub

    Private Sub MsgboxTip(sTip As String)
        MsgBox(sTip, MsgBoxStyle.Information, "提示")
    End Sub

    Private Sub MsgboxErr(sTip As String)
        MsgBox(sTip, MsgBoxStyle.Critical, "错误")
    End Sub

    ''' <summary>
    ''' Returns one line of outer XML per child of the root element. For example, a root with two
    ''' item children gives two lines. A Nothing document gives an empty string.
    ''' </summary>
    Private Function ResultToText(ByVal oRs As Xml.XmlDocument) As String
        If (oRs Is Nothing) Then
            Return String.Empty
        End If
        Dim sResult As New StringBuilder(1000)
        For Each node As Xml.XmlNode In oRs.DocumentElement.ChildNodes
            sResult.AppendLine(node.OuterXml)
        Next
        ResultToText = sResult.ToString()
    End Function

    Private Sub ButGetAddrList_Click(sender As Object, e As EventArgs) Handles ButGetAddrList.Click
        ' The text is not taken from a return value here; it is read from
        ' UploadUtility.ResultValue after the call. The 15000 is the same limit passed to every
        ' request on this form.
        UploadUtility.GetXML("dzsqm/" + AccessCode, 15000)
        AddLog(UploadUtility.ResultValue)

        ShowAddrList(UploadUtility.ResultValue)
    End Sub

    Private Sub ShowAddrList(xml As String)
        ' A Nothing response leaves the grid exactly as it was.
        If (xml Is Nothing) Then
            Return
        End If

        Dim addrDetial As AddrDetial = XmlHelper.XmlDeserialize(Of AddrDetial)(xml, System.Text.Encoding.UTF8)
        Dim count As Integer = addrDetial.AddrList.Count
        With dgvAddr.Rows
            .Clear()
            ' Adds count blank rows in one call, which the loop then fills by index. The guard is
            ' needed because Add with a count below one throws.
            If count > 0 Then .Add(count)

            Dim rowIndex As Integer = 0
            For Each item As AddrItem In addrDetial.AddrList
                With .Item(rowIndex)
                    ' The With block is already bound to the row at the old index, so incrementing
                    ' first is harmless: the first item fills row 0, then rowIndex becomes 1.
                    rowIndex += 1
                    .Cells(0).Value = item.AddrCode
                    .Cells(1).Value = item.Path
                    .Cells(2).Value = item.AddrType
                End With
            Next

        End With 'end datagridView
    End Sub

    ''' <summary>
    ''' An offline round trip with no network call. It parses a fixed sample, then logs its JSON
    ''' form and its re-serialized XML so the mapping can be compared with the input.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim addrDetial As AddrDetial
        Dim xmlStr As String = "
<xml>
    <mjxtsqm>YOUR_ACCESS_CODE</mjxtsqm> 
    <item>
        <dzbmsqm>ADDR_CODE_1</dzbmsqm> 
        <xxdz>示例省示例市示例区示例大道100号</xxdz> 
        <lb>1</lb> 
    </item>
    <item>
        <dzbmsqm>ADDR_CODE_2</dzbmsqm> 
        <xxdz>示例省示例市示例区示例大道100号</xxdz> 
        <lb>2</lb> 
    </item>
    <item>
        <dzbmsqm>ADDR_CODE_3</dzbmsqm> 
        <xxdz>示例省示例市示例区示例大道100号101房</xxdz> 
        <lb>2</lb> 
    </item>
    <item>
        <dzbmsqm>ADDR_CODE_4</dzbmsqm> 
        <xxdz>示例省示例市示例区示例大道100号102房</xxdz> 
        <lb>2</lb> 
    </item>
</xml>
"
        addrDetial = XmlHelper.XmlDeserialize(Of AddrDetial)(xmlStr, System.Text.Encoding.UTF8)

        AddLog(ToJSON(addrDetial))

        ' AddLog adds its own CRLFs, so this call only widens the gap between the JSON and XML
        ' output.
        AddLog(vbCrLf)
        AddLog(XmlHelper.XmlSerialize(addrDetial, System.Text.Encoding.UTF8))
    End Sub

    Private Sub ButDoorRegister_Click(sender As Object, e As EventArgs) Handles ButDoorRegister.Click

        Dim xmlDoor As String = XmlHelper.XmlSerialize(New DoorRegister() With {
            .AccessCode = AccessCode,
            .AddrCode = "ADDR_CODE_1",
            .DoorSN = "FC-8910A16060005",
            .DoorLctn = "前门",
            .RegisterDate = Now.ToDateTimeStr()
        }, Encoding.UTF8)

        ' The returned string is what gets parsed below, while the log line reads ResultValue.
        Dim xml As String = UploadUtility.POSTData("MJSB_register", xmlDoor, 15000)

        ' Unlike ShowAddrList, this overload is called without an explicit encoding.
        Dim doorRes As ServerReturn = XmlHelper.XmlDeserialize(Of ServerReturn)(xml)

        AddLog(UploadUtility.ResultValue + vbCrLf + ToJSON(doorRes))
    End Sub

    Private Sub ButEmplReg_Click(sender As Object, e As EventArgs) Handles ButEmplReg.Click

        Dim xmlStr As String = XmlHelper.XmlSerialize(New EmplRegister() With {
            .AccessCode = AccessCode,
            .AddrCode = "ADDR_CODE_2",
            .RegisterDate = Now.ToDateTimeStr(),
            .IDCard = "11000020000101001X",
            .IDCardType = 10,
            .Name = "测试人员2",
            .Phone = "13000000000",
            .Desc = "03004"
        }, Encoding.UTF8)

        Dim xml As String = UploadUtility.POSTData("RY_checkin", xmlStr, 15000)

        Dim empRes As ServerReturn = XmlHelper.XmlDeserialize(Of ServerReturn)(xml)

        AddLog(UploadUtility.ResultValue + vbCrLf + ToJSON(empRes))
    End Sub

    Private Sub butDelteEmpl_Click(sender As Object, e As EventArgs) Handles butDelteEmpl.Click

        ' Uses the same AddrCode and IDCard as the check-in handler, so it removes the person
        ' registered there.
        Dim xmlStr As String = XmlHelper.XmlSerialize(New EmplDelete() With {
            .AccessCode = AccessCode,
            .AddrCode = "ADDR_CODE_2",
            .DeleteDate = Now.ToDateTimeStr(),
            .IDCard = "11000020000101001X"
        }, Encoding.UTF8)

        Dim xml As String = UploadUtility.POSTData("RY_checkout", xmlStr, 15000)

        Dim empRes As ServerReturn = XmlHelper.XmlDeserialize(Of ServerReturn)(xml)

        AddLog(UploadUtility.ResultValue + vbCrLf + ToJSON(empRes))
    End Sub

    Private Sub butUploadCardRecord_Click(sender As Object, e As EventArgs) Handles butUploadCardRecord.Click
        ' Reuses the door serial from the door registration and the ID card from the check-in.
        ' This makes it the step that follows both of them.
        Dim xmlStr As String = XmlHelper.XmlSerialize(New UploadCardRecord() With {
          .DoorSN = "FC-8910A16060005",
          .AccessCode = AccessCode,
          .IDCard = "11000020000101001X",
          .Name = "测试人员2",
          .In_Out_Type = 1,
          .EventDate = Now.ToDateTimeStr()
      }, Encoding.UTF8)

        Dim xml As String = UploadUtility.POSTData("RY_pass", xmlStr, 15000)

        Dim empRes As ServerReturn = XmlHelper.XmlDeserialize(Of ServerReturn)(xml)

        AddLog(UploadUtility.ResultValue + vbCrLf + ToJSON(empRes))
    End Sub
End Class


''' <summary>
''' Holds either a FileInfo or a name plus bytes. Content and MIME type are computed on first
''' request and then cached in the fields.
''' </summary>
Public Class FileItem
    Private mFileName As String, mMimeType As String, mContent As Byte()
    Private mFileInfo As IO.FileInfo

    Public Sub New(ByVal finfo As IO.FileInfo)
        ' The file must exist at construction, but its bytes are not read until GetContent is
        ' called.
        If finfo Is Nothing OrElse Not finfo.Exists Then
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
        ' Empty content is rejected like null. The MIME type stays Nothing so that GetMimeType can
        ' derive it later.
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

    Public Sub SetFileName(ByVal fileName As String)
        mFileName = fileName
    End Sub
    Public Function GetFileName() As String
        ' A name set by a constructor or SetFileName wins. Otherwise the file's full path is
        ' returned, or an empty string if the file no longer exists.
        If mFileName Is Nothing And mFileInfo IsNot Nothing Then
            If mFileInfo.Exists Then
                Return mFileInfo.FullName
            Else
                Return String.Empty
            End If
        End If
        Return mFileName
    End Function
    Public Function GetMimeType() As String
        If mMimeType Is Nothing Then
            ' Computed once from the content and then cached. Changing the content afterwards does
            ' not update it.
            mMimeType = WebUtils.GetMimeType(GetContent())
        End If
        Return mMimeType
    End Function
    Public Function GetContent() As Byte()
        If mContent Is Nothing And mFileInfo IsNot Nothing Then
            ' Refresh makes Exists reflect the disk now rather than when the FileInfo was created.
            ' If the file is gone, Nothing is returned and nothing is cached.
            mFileInfo.Refresh()
            If mFileInfo.Exists Then
                Using s = mFileInfo.OpenRead
                    ' The buffer is sized to the stream length, and CInt throws OverflowException
                    ' for files beyond Int32 range. Once read, the bytes are cached, so later
                    ' changes to the file are not seen.
                    ReDim mContent(CInt(s.Length) - 1)
                    s.Read(mContent, 0, CInt(s.Length))
                End Using
            Else
                Return Nothing
            End If
        End If

        Return mContent
    End Function

End Class
