Imports System.Text
Imports QuabeRix.Packet
Imports QuabeRix.Packet.DESPacket

Namespace POS
    ''' <summary>
    ''' Builds and parses the device commands. Each request method sets mCommandCode, queues one or
    ''' more frames with CreateFrame and returns True. Its matching _Return handler checks the reply
    ''' and raises RaiseCommandAchieve with the same command code. Handlers that use CheckDataType
    ''' stop without raising an event when the reply's type, index, parameter or length does not
    ''' match.
    ''' </summary>
    Public Class POSCommand
        Inherits Command.DESPackCommand
        ''' <summary>
        ''' Number of hex digits in an IC card password. CheckHexLen brings each password to 12
        ''' digits, so HexToByte yields 6 bytes. The same value, 12, is also passed as the command
        ''' index of the two USB details frames.
        ''' </summary>
        Private Const ICPasswordLen = 12
        ''' <summary>
        ''' Length of the controller name frame. The value 20 is reused as the batch size of the
        ''' card, card type, menu delete, reservation and subsidy list frames, and as the command
        ''' index of the reader interval frames.
        ''' </summary>
        Private Const mNameMax As Int32 = 20
        ''' <summary>
        ''' Title length in bytes. SetDisplayTitle brings its buffer to this length, and
        ''' GetDisplayTitle_Return accepts only a reply of exactly this many bytes.
        ''' </summary>
        Private Const mTitleMax As Int32 = 30
        ''' <summary>
        ''' Display message length for both the set frame and the read reply. UploadFile_Return also
        ''' adds this value, 100, to the device's byte when the checksum frame is refused.
        ''' </summary>
        Private Const mMessageMax As Int32 = 100
        Private Const mLogoMax As Int32 = 30
        ''' <summary>
        ''' Stage of ReadRecord: 1 while waiting for the index block, 2 while collecting data
        ''' packets, 3 while waiting for the upload-pointer update to be acknowledged.
        ''' </summary>
        Private mReadRecordStep As Int32 = 0
        ''' <summary>
        ''' Number of records the running ReadRecord asks for, where 0 means all not yet uploaded.
        ''' ReadRecordStep1 caps it, counts it down while queuing requests, and then restores it
        ''' from a saved copy.
        ''' </summary>
        Private mReadRecordMaxCount As Int32
        ''' <summary>
        ''' Record type of the running ReadRecord. Stage 3 copies it into mParValue because
        ''' GetRecordList takes the record type from there.
        ''' </summary>
        Private mReadRecordMode As Record.eRecordType
        ''' <summary>
        ''' The upload fields below hold the state of one UploadFile run. A second upload started
        ''' before the first ends overwrites them.
        ''' </summary>
        Private mUploadFile As Byte()
        ''' <summary>
        ''' The whole file being uploaded. Data frames are sliced from it, and the final checksum is
        ''' computed over all of it in one pass.
        ''' </summary>
        Private mUploadData As Byte()
        ''' <summary>
        ''' Byte count of mUploadData. It is also the progress total of the upload and the limit the
        ''' data stage measures the offset against.
        ''' </summary>
        Private mUploadDataLen As Integer
        ''' <summary>
        ''' File offset of the data frame last queued. It starts at 0 when the header is
        ''' acknowledged and grows by mUploadDataPacketMax for each acknowledged data frame.
        ''' </summary>
        Private mUploadDataIndex As Integer
        ''' <summary>
        ''' Largest number of file bytes in one data frame. The three-argument UploadFile passes
        ''' 1024.
        ''' </summary>
        Private mUploadDataPacketMax As Integer
        ''' <summary>
        ''' Scratch list used to build each data frame as a 4-byte offset followed by the file
        ''' slice. It is emptied at the start of every upload reply.
        ''' </summary>
        Private mUploadFileDataBuf As List(Of Byte)
        ''' <summary>
        ''' Upload stage: 1 header sent, 2 data frames in progress, 3 checksum frame sent.
        ''' </summary>
        Private mUploadStep As Int32


        ''' <summary>
        ''' Passes the connection info to the base command class. Per-command state is set later by
        ''' each request method, not here.
        ''' </summary>
        Public Sub New(ByVal oInfo As Connect.ConnectInfo)
            MyBase.New(oInfo)
        End Sub

        ''' <summary>
        ''' Fixed name "POS" for this command set.
        ''' </summary>
        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "POS"
            End Get
        End Property

#Region "数据获取子类方法"
        ''' <summary>
        ''' RS485 - 00
        ''' 控制器SN号。
        ''' </summary>
        ''' <param name="bBroadcast">广播模式</param>
        ''' <returns></returns>
        Public Function ReadSN(ByVal bBroadcast As Boolean) As Boolean
            ' No data bytes. mBroadcast is set after the frame is queued.
            mCommandCode = ConnectMain.eCommandCode.cmdReadSN
            ' Type 1, index 1, parameter 0 with no payload. ReadSN_Return expects the same type,
            ' index and parameter back with 16 data bytes.
            CreateFrame(1, 1, 0)
            mBroadcast = bBroadcast
            Return True
        End Function

        ''' <summary>
        ''' The 16-byte ASCII serial number is reported both as raw bytes and as text.
        ''' </summary>
        Public Sub ReadSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' The CheckDataType arguments are type 1, index 1, parameter 0 and 16 bytes: the
            ' serial length WriteSN sends after its 8 password bytes.
            oRtn.Over = CheckDataType(oData, 1, 1, 0, 16)
            ' mOver is kept equal to oRtn.Over, as the handlers here do right after each check.
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' Results go into a Microsoft.VisualBasic Collection keyed by string. Its key lookups
            ' ignore case, and adding the same key twice throws.
            Dim oDic As New Collection
            oDic.Add(oData.CmdData, "SNByte")
            ' Text form decoded with gASCII, the same encoder WriteSN uses to turn the serial text
            ' into bytes.
            oDic.Add(gASCII.GetString(oData.CmdData), "SN")
            ' Reported under mCommandCode, which ReadSN set to cmdReadSN before queuing the frame.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        ''' <summary>
        ''' SN号写入。USB - 00 
        ''' </summary>
        ''' <param name="sSN"></param>
        Public Function WriteSN(ByVal sSN As String, ByVal sPassword As String) As Boolean
            ' Returns False and queues nothing unless the password equals the one fixed value this
            ' call accepts.
            If sPassword <> "0000000000000000" Then Return False
            mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
            ' Keeps the requested serial text in mParValue for as long as the command runs.
            ' WriteSN_Return does not read it.
            Me.mParValue = sSN
            Dim mCmdData() As Byte
            Dim lBuf As New List(Of Byte)
            ' The password text becomes its byte form, placed at the start of the payload ahead of
            ' the serial.
            lBuf.AddRange(ModTool.HexToByte(sPassword))
            lBuf.AddRange(gASCII.GetBytes(sSN))
            mCmdData = lBuf.ToArray
            ' Setting lBuf to Nothing only drops the local list. The bytes have already been
            ' copied into mCmdData by ToArray.
            lBuf = Nothing
            ' 8 password bytes, then the ASCII serial. The fixed length of 24 fits only a
            ' 16-hex-digit password and a 16-byte serial.
            CreateFrame(1, 1, &HF0, 24, mCmdData)
            ' Returns True only after the frame is queued. The early False return above is the
            ' only way this method reports refusal.
            Return True
        End Function

        Public Sub WriteSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' A write carries no reply payload to parse. The command ends when IsOKData returns
            ' True for this reply.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' SN号广播写入。USB - 00 
        ''' </summary>
        ''' <param name="sSN"></param>
        Public Function WriteSN_Bro(ByVal sSN As String, ByVal sPassword As String) As Boolean
            ' The broadcast variant checks a different fixed password, uses parameter &HFF and
            ' always sets broadcast.
            If sPassword <> "FFFFFFFFFFFFFFFF" Then Return False
            ' Uses cmdWriteSN, the same command code as WriteSN, so listeners cannot tell the
            ' broadcast write from the addressed one by mCommandCode.
            mCommandCode = ConnectMain.eCommandCode.cmdWriteSN
            Me.mParValue = sSN
            Dim mCmdData() As Byte
            Dim lBuf As New List(Of Byte)
            ' Same layout as WriteSN: the password bytes first, then the ASCII serial bytes.
            lBuf.AddRange(ModTool.HexToByte(sPassword))
            lBuf.AddRange(gASCII.GetBytes(sSN))
            mCmdData = lBuf.ToArray
            lBuf = Nothing
            ' Parameter &HFF instead of WriteSN's &HF0, with the same fixed length of 24 bytes.
            CreateFrame(1, 1, &HFF, 24, mCmdData)
            mBroadcast = True
            Return True
        End Function

        Public Sub WriteSN_Bro_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Same completion rule as WriteSN_Return: IsOKData alone decides whether the command
            ' ends.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 设置连接密码
        ''' </summary>
        ''' <param name="sPassword"></param>
        ''' <returns></returns>
        Public Function WriteConnPassword(ByVal sPassword As String) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdWriteConnPassword
            ' CheckHexLen brings the password to 16 hex digits, giving 8 bytes. The normalized
            ' text is kept in mParValue.
            mParValue = ModTool.CheckHexLen(sPassword, 16)
            ' The frame bytes are built from the stored, normalized text, so the bytes sent and
            ' the text in mParValue come from the same value.
            Dim bPassword() As Byte = ModTool.HexToByte(CType(mParValue, String))
            ' Index 2 groups the connection password commands: parameter 0 sets it, 1 reads it and
            ' 2 deletes it, each with an 8-byte payload.
            CreateFrame(1, 2, 0, 8, bPassword)
            Return True
        End Function

        Public Sub WriteConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' No data comes back for a password write. Completion rests on IsOKData.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 获取连接密码
        ''' </summary>
        ''' <param name="sCheckPassword"></param>
        ''' <param name="bBroadcast"></param>
        ''' <returns></returns>
        Public Function ReadConnPassword(ByVal sCheckPassword As String, ByVal bBroadcast As Boolean) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadConnPassword
            ' The current password must be supplied to read it back.
            Dim bCheckPassword() As Byte = ModTool.HexToByte(ModTool.CheckHexLen(sCheckPassword, 16))
            ' Parameter 1 reads the password. The 8 bytes of the current password are the payload,
            ' and the reply carries the password in the same 8-byte form.
            CreateFrame(1, 2, 1, 8, bCheckPassword)
            mBroadcast = bBroadcast
            Return True
        End Function

        Public Sub ReadConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' The reply must echo type 1, index 2, parameter 1 and carry 8 bytes.
            oRtn.Over = CheckDataType(oData, 1, 2, 1, 8)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' ByteToHex turns the 8 bytes back into 16-digit hex text, the form WriteConnPassword
            ' takes as input.
            Dim sPassword As String = ModTool.ByteToHex(oData.CmdData)
            ' Unlike most reads here, the event carries a plain string rather than a Collection.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sPassword)
        End Sub

        ''' <summary>
        ''' 删除连接密码
        ''' </summary>
        ''' <param name="sCheckPassword"></param>
        ''' <returns></returns>
        Public Function DeleteConnPassword(ByVal sCheckPassword As String, ByVal bBroadcast As Boolean) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdDeleteConnPassword
            ' The check password is normalized to 16 hex digits exactly as in ReadConnPassword.
            ' The variable holds bytes despite its name.
            Dim sPassword() As Byte = ModTool.HexToByte(ModTool.CheckHexLen(sCheckPassword, 16))
            ' Parameter 2 of index 2 deletes the password, sending the check password as 8 bytes.
            CreateFrame(1, 2, 2, 8, sPassword)
            mBroadcast = bBroadcast
            Return True
        End Function

        Public Sub DeleteConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' The delete has no reply payload. IsOKData decides completion.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 写入控制器使用期限
        ''' </summary>
        ''' <param name="oDeadline"></param>
        ''' <returns></returns>
        Public Function WriteEquptDeadline(ByVal oDeadline As Date) As Boolean
            ' Index 3 holds the usage deadline: parameter 0 writes the 4-byte date and parameter 1
            ' reads it back.
            mCommandCode = ConnectMain.eCommandCode.cmdWriteEquptDeadline
            ' The date goes out as 4 BCD bytes of "yyyyMMdd", two decimal digits per byte.
            CreateFrame(1, 3, 0, 4, ModTool.HexToByte(oDeadline.ToString("yyyyMMdd")))
            Return True
        End Function

        Public Sub WriteEquptDeadline_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Write acknowledgment only. No date is echoed.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 读取控制器使用期限
        ''' </summary>
        ''' <returns></returns>
        Public Function ReadEquptDeadline() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadEquptDeadline
            ' Parameter 1 of index 3 with no payload. The reply carries the 4 bytes written with
            ' parameter 0.
            CreateFrame(1, 3, 1)
            Return True
        End Function

        Public Sub ReadEquptDeadline_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Requires exactly 4 bytes, the BCD length that WriteEquptDeadline sends.
            oRtn.Over = CheckDataType(oData, 1, 3, 1, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' Inverse of WriteEquptDeadline: 8 hex digits split 4, 2 and 2 into year, month and
            ' day. A value that is not a valid date is reported as Date.MinValue without an error.
            Dim sDeadlineTime As String = ModTool.ByteToHex(oData.CmdData)
            ' Three-element array holding the year, month and day digit text.
            Dim ByteTime() As String = New String(2) {}
            ByteTime(0) = sDeadlineTime.Substring(0, 4)
            ByteTime(1) = sDeadlineTime.Substring(4, 2)
            ByteTime(2) = sDeadlineTime.Substring(6, 2)

            Dim mDeadlineDateTime As Date = Date.MinValue
            Try
                ' Hex text of valid BCD bytes contains only the digits 0 to 9, so CType reads each
                ' part as a decimal number. A nibble above 9 gives a letter, and the conversion
                ' throws into the empty Catch.
                mDeadlineDateTime = New Date(CType(ByteTime(0), Long), CType(ByteTime(1), Long), CType(ByteTime(2), Long))
            Catch e As Exception

            End Try
            ' The event carries a Date value rather than a Collection.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mDeadlineDateTime)
        End Sub

        ''' <summary>
        ''' 读取控制器软件版本
        ''' </summary>
        ''' <returns></returns>
        Public Function ReadEquptVer() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadEquptVer
            ' Index 4, parameter 0, no payload. The reply is 4 ASCII characters.
            CreateFrame(1, 4, 0)
            Return True
        End Function

        Public Sub ReadEquptVer_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 4 bytes are required, one ASCII digit per byte.
            oRtn.Over = CheckDataType(oData, 1, 4, 0, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            ' Four ASCII digits: the first two go before the point and the last two after, so
            ' "0102" becomes 1.02. Non-numeric text gives 0.
            Dim sVer As String = gASCII.GetString(oData.CmdData)
            If IsNumeric(sVer) Then
                ' Mid is 1-based: Mid(s, 1, 2) takes the first two characters and Mid(s, 3, 2) the
                ' last two. InvariantCulture keeps the point as the decimal separator whatever the
                ' machine's locale.
                Dim dVer As Double = Double.Parse(Mid(sVer, 1, 2) & "." & Mid(sVer, 3, 2), System.Globalization.CultureInfo.InvariantCulture)
                oDic.Add(dVer, "Software")
            Else
                ' The fallback is the Integer 0, while a parsed version is a Double, so the type
                ' of the Software value depends on the reply.
                oDic.Add(0, "Software")
            End If

            ' The Collection holds only the Software key.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        ''' <summary>
        ''' IC卡密码。
        ''' </summary>
        ''' <param name="iSection">IC卡密码扇区</param>
        ''' <param name="sPassword">IC卡密码</param>
        ''' <returns></returns>
        Public Function SetICPassword(ByVal iSection As Byte, ByVal sPassword As String) As Boolean
            ' Index 5 groups the IC card password commands: parameter 0 sets the password, 1 reads
            ' it, 2 sets the check password and 3 reads it.
            mCommandCode = ConnectMain.eCommandCode.cmdSetICPassword
            ' 12 hex digits give 6 bytes; the 7-byte frame puts the section byte first.
            sPassword = ModTool.CheckHexLen(sPassword, ICPasswordLen)
            Dim lBuf As New List(Of Byte)
            lBuf.Add(iSection)
            lBuf.AddRange(ModTool.HexToByte(sPassword))
            ' Seven bytes: the section in byte 0, then the 6 password bytes in bytes 1 to 6.
            CreateFrame(1, 5, 0, 7, lBuf.ToArray)
            Return True
        End Function

        Public Sub SetICPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment only. The password is not echoed.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 获取 IC卡密码。
        ''' </summary>
        ''' <returns></returns>
        Public Function GetICPassword() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetICPassword
            ' Parameter 1 of index 5 with no payload.
            CreateFrame(1, 5, 1)
            Return True
        End Function

        Public Sub GetICPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Expects the same 7-byte layout SetICPassword sends: the section byte, then 6
            ' password bytes.
            oRtn.Over = CheckDataType(oData, 1, 5, 1, 7)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            ' Section is reported as the raw Byte.
            oDic.Add(oData.CmdData(0), "Section")
            ' Substring(2) drops the two hex digits of the section byte.
            oDic.Add(ModTool.ByteToHex(oData.CmdData).Substring(2), "Password")
            ' The Collection holds Section as a Byte and Password as 12-digit hex text.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        ''' <summary>
        ''' IC卡比对密码。
        ''' </summary>
        ''' <param name="iUse">是否使用IC比对卡密码</param>
        ''' <param name="iSection">比对密码扇区</param>
        ''' <param name="sPassword">密码</param>
        ''' <param name="sCheckBlock">比对密码块</param>
        ''' <returns></returns>
        Public Function SetICCheckPassword(ByVal iUse As Boolean, ByVal iSection As Byte, ByVal sPassword As String, ByVal sCheckBlock As String) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetICCheckPassword
            ' 16-byte frame: use flag, section, 6-byte password and 8-byte check block (16 hex
            ' digits).
            sPassword = ModTool.CheckHexLen(sPassword, ICPasswordLen)
            sCheckBlock = ModTool.CheckHexLen(sCheckBlock, 16)
            ' The initial capacity 16 matches the frame length given to CreateFrame below.
            Dim lBuf As New List(Of Byte)(16)
            If iUse Then
                ' Flag byte 1 when the check password is used, 0 otherwise.
                ' GetICCheckPassword_Return reads only the value 1 as True.
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            ' The section goes to byte 1, after the flag.
            lBuf.Add(iSection)
            lBuf.AddRange(ModTool.HexToByte(sPassword))
            lBuf.AddRange(ModTool.HexToByte(sCheckBlock))
            ' Parameter 2 of index 5 with a fixed 16-byte payload.
            CreateFrame(1, 5, 2, 16, lBuf.ToArray)
            Return True
        End Function

        Public Sub SetICCheckPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment only. Nothing is parsed.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetICCheckPassword() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetICCheckPassword
            ' Parameter 3 of index 5 reads back the 16 bytes written with parameter 2.
            CreateFrame(1, 5, 3)
            Return True
        End Function

        Public Sub GetICCheckPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 16 bytes: flag, section, 6-byte password and 8-byte check block.
            oRtn.Over = CheckDataType(oData, 1, 5, 3, 16)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            ' Only a flag byte of exactly 1 reads as True. Any other value, such as 2, gives
            ' False.
            oDic.Add(mByte(0) = 1, "Use")
            oDic.Add(mByte(1), "Section")

            ' Same layout as the set frame: password in bytes 2 to 7, check block in bytes 8 to
            ' 15.
            oDic.Add(ModTool.ByteToHex(ModTool.copyOfRange(mByte, 2, 6)), "Password")
            ' copyOfRange takes a start and a count, so (8, 8) is bytes 8 to 15.
            oDic.Add(ModTool.ByteToHex(ModTool.copyOfRange(mByte, 8, 8)), "CheckBlock")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        Public Function GetTCPInfo(ByVal bBroadcast As Boolean) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetTCPInfo
            ' Index 6 holds the network settings: parameter 0 reads them, 1 writes the full block
            ' and 2 writes the MAC.
            CreateFrame(1, 6, 0)
            mBroadcast = bBroadcast
            Return True
        End Function

        Public Sub GetTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' A 135-byte block, parsed by TCPInfo.
            oRtn.Over = CheckDataType(oData, 1, 6, 0, 135)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oTCPInfo As New TCPInfo
            ' TCPInfo.SetByte parses the 135 bytes. The field layout lives in that class.
            oTCPInfo.SetByte(oData.CmdData)
            ' The parsed TCPInfo object, not a Collection, is the event payload.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oTCPInfo)
        End Sub

        Public Function SetTCPInfo(ByVal oTCP As TCPInfo, ByVal bBroadcast As Boolean) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetTCPInfo
            ' SetTCPInfo and SetTCPMAC send the same GetBytes output. Only the parameter byte
            ' differs.
            Dim buf() As Byte = oTCP.GetBytes()
            ' The frame length follows TCPInfo.GetBytes rather than a constant.
            CreateFrame(1, 6, 1, buf.Length, buf)
            mBroadcast = bBroadcast
            Return True
        End Function

        Public Sub SetTCPInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the settings write. No data is parsed.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        Public Function SetTCPMAC(ByVal oTCP As TCPInfo, ByVal bBroadcast As Boolean) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetTCPMAC
            Dim buf() As Byte = oTCP.GetBytes()
            ' Parameter 2 of index 6, carrying the whole TCPInfo block although the command code
            ' is the MAC one.
            CreateFrame(1, 6, 2, buf.Length, buf)
            mBroadcast = bBroadcast
            Return True
        End Function

        Public Sub SetTCPMAC_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment only. IsOKData decides completion.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 设置菜单密码。
        ''' </summary>
        ''' <param name="iUse">是否使用菜单密码:False-不使用;True-使用。</param>
        ''' <param name="sPassword">菜单密码。</param>
        ''' <param name="iErrMax">错误锁定次数。</param>
        ''' <returns></returns>
        Public Function SetMenuPassword(ByVal iUse As Boolean, ByVal sPassword As String, ByVal iErrMax As Byte) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetMenuPassword
            Dim lBuf As New List(Of Byte)
            If iUse Then
                ' Flag byte 1 to use the menu password, 0 otherwise, at offset 0.
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            ' 8 hex digits give 4 bytes. The 6-byte frame is flag, password, then the error limit.
            sPassword = ModTool.CheckHexLen(sPassword, 8)
            lBuf.AddRange(ModTool.HexToByte(sPassword))
            ' The error lock limit goes last, at byte 5.
            lBuf.Add(iErrMax)
            ' Index 7 covers the menu password: parameter 0 sets it, 1 reads it and 10 unlocks the
            ' menu.
            CreateFrame(1, 7, 0, 6, lBuf.ToArray())
            Return True
        End Function

        Public Sub SetMenuPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the menu password write. Nothing is parsed.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 获取菜单密码。
        ''' </summary>
        ''' <returns></returns>
        Public Function GetMenuPassword() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetMenuPassword
            ' Parameter 1 of index 7 with no payload.
            CreateFrame(1, 7, 1)
            Return True
        End Function

        Public Sub GetMenuPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' The 7-byte reply has the set layout plus a status byte at index 6.
            oRtn.Over = CheckDataType(oData, 1, 7, 1, 7)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            ' The raw 7 bytes are reported as well, under DataBytes.
            oDic.Add(mByte, "DataBytes")
            oDic.Add(mByte(0) = 1, "Use")
            ' copyOfRange(mByte, 1, 4) takes 4 bytes from offset 1, so bytes 1 to 4 become 8 hex
            ' digits of password text.
            oDic.Add(ModTool.ByteToHex(ModTool.copyOfRange(mByte, 1, 4)), "Password")
            ' Byte 5 is the error limit written by SetMenuPassword.
            oDic.Add(mByte(5), "ErrMax")
            oDic.Add(mByte(6), "Status")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        ''' <summary>
        ''' 菜单解密。
        ''' </summary>
        ''' <returns></returns>
        Public Function MenuUnlock() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdMenuUnlock
            ' Parameter 10 of index 7 with no payload.
            CreateFrame(1, 7, 10)
            Return True
        End Function

        Public Sub MenuUnlock_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the unlock. Nothing is parsed.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 设置管理员密码
        ''' </summary>
        ''' <param name="sPassword">管理员密码</param>
        ''' <returns></returns>
        Public Function SetAdminPassword(ByVal sPassword As String) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetAdminPassword
            ' Brought to 8 hex digits, so HexToByte gives the 4 bytes the frame declares.
            sPassword = ModTool.CheckHexLen(sPassword, 8)
            ' Index 8: parameter 0 sets the admin password and parameter 1 reads it, each 4 bytes.
            CreateFrame(1, 8, 0, 4, ModTool.HexToByte(sPassword))
            Return True
        End Function

        Public Sub SetAdminPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment only.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 获取管理员密码
        ''' </summary>
        ''' <returns></returns>
        Public Function GetAdminPassword() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetAdminPassword
            ' Parameter 1 of index 8 with no payload.
            CreateFrame(1, 8, 1)
            Return True
        End Function

        Public Sub GetAdminPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 4 bytes, the length SetAdminPassword sends.
            oRtn.Over = CheckDataType(oData, 1, 8, 1, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The event carries 8-digit hex text, the form SetAdminPassword takes as input.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, ModTool.ByteToHex(oData.CmdData))
        End Sub

        ''' <summary>
        ''' 设置控制器名称。
        ''' </summary>
        ''' <param name="bNameBuf">控制器名称数组。长度最大为：20。</param>
        ''' <returns></returns>
        Public Function SetControllerName(ByVal bNameBuf() As Byte) As Boolean
            ' CheckBuffLen brings the name to 20 bytes (mNameMax), matching the fixed frame
            ' length.
            bNameBuf = ModTool.CheckBuffLen(bNameBuf, mNameMax)
            ' Index 9 holds the naming and display settings. Even parameters 0 to 10 write the
            ' name, title, message, OEM details, display details and display type, and the odd
            ' parameter after each reads it back.
            mCommandCode = ConnectMain.eCommandCode.cmdSetControllerName
            ' Fixed length 20, so the frame always carries the full buffer whatever the caller
            ' passed.
            CreateFrame(1, 9, 0, mNameMax, bNameBuf)
            Return True
        End Function

        Public Sub SetControllerName_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the name write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 获取控制器名称。
        ''' </summary>
        ''' <returns></returns>
        Public Function GetControllerName() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetControllerName
            ' Parameter 1 of index 9 with no payload.
            CreateFrame(1, 9, 1)
            Return True
        End Function

        Public Sub GetControllerName_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' 20
            oRtn.Over = CheckDataType(oData, 1, 9, 1, mNameMax)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The 20 raw bytes are reported as received. No text decoding is done here.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End Sub
        ''' <summary>
        ''' 设置特殊屏幕标题。
        ''' </summary>
        ''' <param name="bTitleBuf">标题数组：长度不能大于30。</param>
        ''' <returns></returns>
        Public Function SetDisplayTitle(ByVal bTitleBuf() As Byte) As Boolean
            ' Title fixed at 30 bytes, the frame length.
            bTitleBuf = ModTool.CheckBuffLen(bTitleBuf, mTitleMax)
            mCommandCode = ConnectMain.eCommandCode.cmdSetDisplayTitle
            ' Parameter 2 of index 9 with the fixed 30-byte title.
            CreateFrame(1, 9, 2, mTitleMax, bTitleBuf)
            Return True
        End Function

        Public Sub SetDisplayTitle_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the title write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        '获取特殊屏幕标题。
        Public Function GetDisplayTitle() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetDisplayTitle
            ' Parameter 3 of index 9 with no payload.
            CreateFrame(1, 9, 3)
            Return True
        End Function

        Public Sub GetDisplayTitle_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, 9, 3, mTitleMax)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The 30 raw bytes are the event payload.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)

            '从0字节开始，有30字节，用0x00填充，
            '字符标题设置(不足时，以“00”补满。如“FC 00 00 00 ... 00”表示标题为“FC”)。
        End Sub
        '用户定义显示消息命令.根据命令数据解析得到 LCD 显示消息。此命令仅用于普通显示格式。
        Public Function SetDisplayMessage(ByVal bMessageBuf() As Byte) As Boolean
            ' Message fixed at 100 bytes (mMessageMax).
            bMessageBuf = ModTool.CheckBuffLen(bMessageBuf, mMessageMax)
            mCommandCode = ConnectMain.eCommandCode.cmdSetDisplayMessage
            ' Parameter 4 of index 9 with the fixed 100-byte message.
            CreateFrame(1, 9, 4, mMessageMax, bMessageBuf)
            Return True
        End Function

        Public Sub SetDisplayMessage_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the message write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetDisplayMessage() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetDisplayMessage
            ' Parameter 5 of index 9 with no payload.
            CreateFrame(1, 9, 5)
            Return True
        End Function

        Public Sub GetDisplayMessage_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Requires the full 100 bytes, the length SetDisplayMessage sends.
            oRtn.Over = CheckDataType(oData, 1, 9, 5, mMessageMax)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The raw message bytes are reported without decoding.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End Sub
        ''' <summary>
        ''' 设置OEM详细信息
        ''' </summary>
        ''' <returns></returns>
        Public Function SetOEMDetails(ByVal bNameBuf() As Byte, ByVal bTelBuf() As Byte) As Boolean
            ' Name and phone, 30 bytes each, 60 bytes in all.
            bNameBuf = ModTool.CheckBuffLen(bNameBuf, 30)
            bTelBuf = ModTool.CheckBuffLen(bTelBuf, 30)
            mCommandCode = ConnectMain.eCommandCode.cmdSetOEMDetails
            ' Capacity 60 matches the frame length below.
            Dim lBuf As New List(Of Byte)(60)
            ' The name fills bytes 0 to 29 and the phone bytes 30 to 59.
            lBuf.AddRange(bNameBuf)
            lBuf.AddRange(bTelBuf)
            ' Parameter 6 of index 9 with the fixed 60 bytes.
            CreateFrame(1, 9, 6, 60, lBuf.ToArray)
            Return True
        End Function

        Public Sub SetOEMDetails_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the OEM write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetOEMDetails() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetOEMDetails
            ' Parameter 7 of index 9 with no payload.
            CreateFrame(1, 9, 7)
            Return True
        End Function

        Public Sub GetOEMDetails_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, 9, 7, 60)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The 60 raw bytes are reported unsplit. Name and phone meet at offset 30, as in
            ' SetOEMDetails.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End Sub
        Public Function SetDisplayDetails(ByVal bShowUserName As Boolean, ByVal iShowWorkNum As Boolean, ByVal iShowDept As Boolean, ByVal iShowRank As Boolean, ByVal iShowMoney As Boolean) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetDisplayDetails
            ' Five one-byte flags, in the order of the parameters.
            Dim mDetail(4) As Byte
            ' A new Byte array starts zeroed, so only the True flags need writing.
            If bShowUserName Then mDetail(0) = 1
            If iShowWorkNum Then mDetail(1) = 1
            If iShowDept Then mDetail(2) = 1
            If iShowRank Then mDetail(3) = 1
            If iShowMoney Then mDetail(4) = 1
            ' Parameter 8 of index 9 with the 5 flag bytes.
            CreateFrame(1, 9, 8, 5, mDetail)
            Return True
        End Function

        Public Sub SetDisplayDetails_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the display details write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetDisplayDetails() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetDisplayDetails
            ' Parameter 9 of index 9 with no payload.
            CreateFrame(1, 9, 9)
            Return True
        End Function

        Public Sub GetDisplayDetails_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, 9, 9, 5)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The five flag bytes are reported raw, in SetDisplayDetails parameter order.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End Sub
        ''' <summary>
        ''' 设置显示类型。
        ''' </summary>
        ''' <param name="iType"></param>
        ''' <returns></returns>
        Public Function SetDisplayType(ByVal iType As Byte) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetDisplayType
            Dim lBuf() As Byte = {iType}
            ' Parameter 10 of index 9 with the single type byte.
            CreateFrame(1, 9, 10, 1, lBuf)
            Return True
        End Function

        Public Sub SetDisplayType_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the display type write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetDisplayType() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetDisplayType
            ' Parameter 11 of index 9 with no payload.
            CreateFrame(1, 9, 11)
            Return True
        End Function

        Public Sub GetDisplayType_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, 9, 11, 1)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The event carries the single type byte, not an array.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
        End Sub
        ''' <summary>
        ''' 设置记录模式
        ''' </summary>
        ''' <param name="lMode"></param>
        ''' <returns></returns>
        Public Function WriteRecordMode(ByVal lMode As Byte) As Boolean
            ' New Byte(0) {} is a one-element array, since the bound is the upper index.
            Dim lBuf() As Byte = New Byte(0) {}
            lBuf(0) = lMode
            mCommandCode = ConnectMain.eCommandCode.cmdWriteRecordMode
            ' Index 10, parameter 1 writes the mode. The read uses parameter &H81.
            CreateFrame(1, 10, 1, 1, lBuf)
            Return True
        End Function

        Public Sub WriteRecordMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the record mode write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        Public Function ReadRecordMode() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadRecordMode
            ' The read uses parameter &H81, not 1.
            CreateFrame(1, 10, &H81)
            Return True
        End Function

        Public Sub ReadRecordMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' The reply is matched on the same &H81 parameter the request used, with 1 byte of
            ' data.
            oRtn.Over = CheckDataType(oData, 1, 10, &H81, 1)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The event carries the mode byte itself.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
        End Sub

        Public Function SetReportTime(ByVal oTime As Date) As Boolean
            ' Index 11 holds the report time: parameter 0 writes hour and minute, parameter 1
            ' reads them.
            mCommandCode = ConnectMain.eCommandCode.cmdSetReportTime
            ' "HHmm" becomes 2 BCD bytes; 08:30 is sent as 08 30.
            CreateFrame(1, 11, 0, 2, ModTool.HexToByte(oTime.ToString("HHmm")))
            Return True
        End Function

        Public Sub SetReportTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the report time write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        Public Function GetReportTime() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetReportTime
            ' Parameter 1 of index 11 with no payload.
            CreateFrame(1, 11, 1)
            Return True
        End Function

        Public Sub GetReportTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Two BCD bytes: hour, then minute.
            oRtn.Over = CheckDataType(oData, 1, 11, 1, 2)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The device holds only hour and minute, so the date part is today's date.
            Dim mByte() As Byte = ModTool.BCDToByte(oData.CmdData)
            ' Seconds are 0. A BCD hour above 23 or minute above 59 makes the Date constructor
            ' throw ArgumentOutOfRangeException.
            Dim mTime As New Date(Now.Year, Now.Month, Now.Day, CType(mByte(0), Integer), CType(mByte(1), Integer), 0)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mTime)
        End Sub

        ''' <summary>
        ''' 设置USB详细信息（IC卡密码）。
        ''' </summary>
        ''' <returns></returns>
        Public Function SetUSBDetails(ByVal iDetails() As Byte) As Boolean
            ' Brought to a fixed 13 bytes.
            iDetails = ModTool.CheckBuffLen(iDetails, 13)
            mCommandCode = ConnectMain.eCommandCode.cmdSetUSBDetails
            ' The index argument is ICPasswordLen, 12. GetUSBDetails uses the same index with
            ' parameter 1.
            CreateFrame(1, ICPasswordLen, 0, 13, iDetails)
            Return True
        End Function

        Public Sub SetUSBDetails_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the USB details write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 获取USB详细信息（IC卡密码）。
        ''' </summary>
        ''' <returns></returns>
        Public Function GetUSBDetails() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetUSBDetails
            ' Parameter 1 of index 12 with no payload.
            CreateFrame(1, ICPasswordLen, 1)
            Return True
        End Function

        Public Sub GetUSBDetails_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 13 bytes, the length SetUSBDetails sends.
            oRtn.Over = CheckDataType(oData, 1, ICPasswordLen, 1, 13)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The 13 raw bytes are reported unparsed.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End Sub

        ''' <summary>
        ''' 设置电子小票模式。
        ''' </summary>
        ''' <param name="iUse">是否使用电子小票。</param>
        ''' <param name="iPrintCount">打印的份数。</param>
        ''' <returns></returns>
        Public Function SetSalesSlipMode(ByVal iUse As Boolean, ByVal iPrintCount As Byte) As Boolean
            Dim iData(1) As Byte
            ' Byte 0 is the use flag, left 0 when iUse is False, and byte 1 the number of copies
            ' to print.
            If iUse Then iData(0) = 1
            iData(1) = iPrintCount
            mCommandCode = ConnectMain.eCommandCode.cmdSetSalesSlipMode
            ' Index 13 holds the sales slip settings: parameters 0 and 1 for the mode, 2 and 3 for
            ' the 198-byte layout.
            CreateFrame(1, 13, 0, 2, iData)
            Return True
        End Function

        Public Sub SetSalesSlipMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the sales slip mode write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetSalesSlipMode() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetSalesSlipMode
            ' Parameter 1 of index 13 with no payload.
            CreateFrame(1, 13, 1)
            Return True
        End Function

        Public Sub GetSalesSlipMode_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, 13, 1, 2)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim iData() As Byte = oData.CmdData
            ' Use is reported as the raw byte here, while most flags in this class are compared
            ' with 1 to give a Boolean.
            oDic.Add(iData(0), "Use")
            oDic.Add(iData(1), "PrintCount")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub
        ''' <summary>
        ''' Fixed 198-byte frame; POSSalesSlip.GetBytes must supply it.
        ''' </summary>
        Public Function SetSalesSlipDefined(ByVal oSalesSlip As POSSalesSlip) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetSalesSlipDefined
            ' GetBytes output is sent with a declared length of 198.
            CreateFrame(1, 13, 2, 198, oSalesSlip.GetBytes)
            Return True
        End Function

        Public Sub SetSalesSlipDefined_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the slip layout write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetSalesSlipDefined() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetSalesSlipDefined
            ' Parameter 3 of index 13 with no payload.
            CreateFrame(1, 13, 3)
            Return True
        End Function

        Public Sub GetSalesSlipDefined_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, 13, 3, 198)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oSS As New POSSalesSlip
            ' POSSalesSlip.SetBytes parses the 198 bytes, and the object is the event payload.
            oSS.SetBytes(oData.CmdData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oSS)
        End Sub

        Public Function SetPOSBroadcast(ByVal iUse As Boolean, ByVal bBroadcast() As Byte) As Boolean
            Dim lBuf As New List(Of Byte)
            If iUse Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            ' Broadcast bytes brought to 5 after the use flag, 6 bytes in all.
            bBroadcast = ModTool.CheckBuffLen(bBroadcast, 5)
            lBuf.AddRange(bBroadcast)
            mCommandCode = ConnectMain.eCommandCode.cmdSetPOSBroadcast
            ' Index 14 carries the broadcast and startup tone settings: parameters 0 and 1 for
            ' broadcast, 2 and 3 for the tones.
            CreateFrame(1, 14, 0, 6, lBuf.ToArray())
            Return True
        End Function

        Public Sub SetPOSBroadcast_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the broadcast write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        Public Function GetPOSBroadcast() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetPOSBroadcast
            ' Parameter 1 of index 14 with no payload.
            CreateFrame(1, 14, 1)
            Return True
        End Function

        Public Sub GetPOSBroadcast_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, 14, 1, 6)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            oDic.Add(mByte, "DataBytes")
            ' Only a first byte of exactly 1 reads as Use = True.
            oDic.Add(mByte(0) = 1, "Use")
            ' Bytes 1 to 5: the five broadcast bytes, reported raw.
            oDic.Add(ModTool.copyOfRange(mByte, 1, 5), "Broadcast")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub
        ''' <summary>
        ''' 设置开机提示
        ''' </summary>
        ''' <param name="iStartup"></param>
        ''' <param name="iOEM"></param>
        ''' <returns></returns>
        Public Function SetStartupTone(ByVal iStartup As Boolean, ByVal iOEM As Boolean) As Boolean
            Dim iData(1) As Byte
            ' Both flags default to 0 in the new array, so only the True ones are set.
            If iStartup Then iData(0) = 1
            If iOEM Then iData(1) = 1
            mCommandCode = ConnectMain.eCommandCode.cmdSetStartupTone
            ' Parameter 2 of index 14 with the 2 flag bytes.
            CreateFrame(1, 14, 2, 2, iData)
            Return True
        End Function

        Public Sub SetStartupTone_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the tone write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 获取开机提示。
        ''' </summary>
        ''' <returns>DataBytes:数据;Startup:开机提示;OEM:OEM提示</returns>
        Public Function GetStartupTone() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetStartupTone
            ' Parameter 3 of index 14 with no payload.
            CreateFrame(1, 14, 3)
            Return True
        End Function

        Public Sub GetStartupTone_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, 14, 3, 2)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim iData() As Byte = oData.CmdData
            oDic.Add(iData, "DataBytes")
            ' Startup and OEM are each True only when their byte is exactly 1.
            oDic.Add(iData(0) = 1, "Startup")
            oDic.Add(iData(1) = 1, "OEM")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub
        ''' <summary>
        ''' 设置扩展继电器设置。
        ''' </summary>
        ''' <param name="iUse">是否使用继电器：False-不使用，True-使用。</param>
        ''' <param name="iRelayType">继电器类型。0-普通开与关闭；1-脉冲继电器，即开1秒后自动关闭。</param>
        ''' <param name="iHoldTime">保持时间，用于脉冲继电器。保持时间的单位为秒。</param>
        ''' <returns></returns>
        Public Function SetRelayInfo(ByVal iUse As Boolean, ByVal iRelayType As Byte, ByVal iHoldTime As UInt16) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetRelayInfo
            ' 4 bytes: flag, relay type and a 2-byte hold time in seconds.
            Dim mByte(3) As Byte
            If iUse Then mByte(0) = 1
            mByte(1) = iRelayType
            ' Int16ToByte gives the 2 bytes of the hold time in ModTool's byte order.
            ' GetRelayInfo_Return reads them back with ByteToInt16 at offset 2.
            Dim mBuf() As Byte = ModTool.Int16ToByte(iHoldTime)
            mByte(2) = mBuf(0)
            mByte(3) = mBuf(1)
            ' Fixed length 4: flag, relay type and the two hold time bytes.
            CreateFrame(1, 15, 0, 4, mByte)
            Return True
        End Function

        Public Sub SetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the relay write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 获取扩展继电器设置。
        ''' </summary>
        ''' <returns>ByteData:数据;Use:0-不使用，1-使用;RelayType:0-普通开与关闭；1-脉冲继电器，即开1秒后自动关闭;HoldTime:保持时间。</returns>
        Public Function GetRelayInfo() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetRelayInfo
            ' Parameter 1 of index 15 with no payload.
            CreateFrame(1, 15, 1)
            Return True
        End Function

        Public Sub GetRelayInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 4 bytes, the layout SetRelayInfo sends.
            oRtn.Over = CheckDataType(oData, 1, 15, 1, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            ' Clone gives the collection its own copy of the reply bytes.
            oDic.Add(mByte.Clone, "ByteData")
            ' Only a first byte of 1 reads as Use = True.
            oDic.Add(mByte(0) = 1, "Use")
            oDic.Add(mByte(1), "RelayType")
            ' Hold time from bytes 2 and 3.
            Dim iValue As Integer = ModTool.ByteToInt16(mByte, 2)
            oDic.Add(iValue, "HoldTime")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        ''' <summary>
        ''' 开始监视
        ''' </summary>
        ''' <returns></returns>
        Public Function BeginWatch(ByVal bBroadcast As Boolean) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdBeginWatch
            ' Index 16 switches watching: parameter 0 begins, parameter 1 closes. Neither carries
            ' data.
            CreateFrame(1, 16, 0)
            mBroadcast = bBroadcast
            Return True
        End Function

        Public Sub BeginWatch_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the start of watching.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        Public Function CloseWatch(ByVal bBroadcast As Boolean) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdCloseWatch
            ' Parameter 1 of index 16. The broadcast choice is set after queuing, as in
            ' BeginWatch.
            CreateFrame(1, 16, 1)
            mBroadcast = bBroadcast
            Return True
        End Function

        Public Sub CloseWatch_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the end of watching.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 获取控制器监视信息。
        ''' </summary>
        ''' <returns>
        ''' voltage:控制器当前电压；
        '''                     temperature:控制器当前温度；
        ''' 		        battery:后备电量：0-备用电池正常；
        '''                                    1-备用电池从左边起第1根柱形显示；2-备用电池从左边起第2根柱形显示...；其余类似。
        ''' 		        source:电源情况：0-电源正常；1-电源线松动；2-使用备用电池；
        ''' 		        Watch:设备运行状态：0-设备运行状态；1-设备监视。
        ''' 		        startDate:启动日期。
        ''' 		        startTime:启动时间。
        ''' 		        business:核心 CPU 使用率。
        ''' 		        businessTimes:内存使用状态。
        ''' 		        fixedTime:当前固定费率时间组1-64时段的信息，0即为启用，0xFF为不启用。
        ''' 		        Relay:继电器状态：0-不启用；1-开。
        ''' 		        Language-显示语言。
        ''' </returns>
        Public Function GetState() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetState
            ' Index 17, parameter 0 with no payload. The reply is the 86-byte status block.
            CreateFrame(1, 17, 0)
            Return True
        End Function

        Public Sub GetState_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' 86-byte layout: voltage, temperature, battery, source and watch state in bytes 0 to
            ' 4; start date and start time at 5 to 10; two 4-byte counters at 11 to 18; 64
            ' fixed-fee slots at 19 to 82; relay, language and menu lock at 83 to 85.
            oRtn.Over = CheckDataType(oData, 1, 17, 0, 86)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim iData() As Byte = oData.CmdData
            ' The raw 86 bytes are reported as well, under ByteData.
            oDic.Add(iData, "ByteData")
            ' Voltage is the raw byte, with no scaling applied.
            oDic.Add(iData(0), "voltage")
            ' The temperature byte is read as signed, so values below zero survive.
            oDic.Add(ModTool.ByteToSByte(iData(1)), "temperature")
            oDic.Add(iData(2), "battery")
            oDic.Add(iData(3), "source")
            oDic.Add(iData(4), "Watch")
            '-----------------------------
            Dim mTimeByte() As Byte = ModTool.copyOfRange(iData, 5, 3)
            ' Bytes 5 to 7 hold a BCD date and bytes 8 to 10 a BCD time.
            Dim mTime As DateTime = ModTool.BCDToDateYYMMdd(mTimeByte)
            oDic.Add(mTime, "startDate")
            ' The same 3-byte copy, from offset 8, holds the start time.
            mTimeByte = ModTool.copyOfRange(iData, 8, 3)
            ' The time bytes go through BCDToTimeYYMMdd, while the date bytes above went through
            ' BCDToDateYYMMdd.
            mTime = ModTool.BCDToTimeYYMMdd(mTimeByte)
            oDic.Add(mTime, "startTime")

            ' The first 4-byte counter, from offset 11, is kept as a UInt32.
            Dim lValue As UInt32 = ModTool.ByteToInt32(iData, 11, 4)
            oDic.Add(lValue, "business")
            ' The second counter, from offset 15, ends at byte 18, just before the 64 slot bytes.
            lValue = ModTool.ByteToInt32(iData, 15, 4)
            oDic.Add(lValue, "businessTimes")
            ' One byte per time slot, 64 slots.
            mTimeByte = ModTool.copyOfRange(iData, 19, 64)
            oDic.Add(mTimeByte, "fixedTime")
            oDic.Add(iData(83), "Relay")
            oDic.Add(iData(84), "language")
            ' menuLocked is True only when byte 85 equals 1.
            oDic.Add(iData(85) = 1, "menuLocked")

            ' The event payload is the Collection of all the parsed fields.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub
        ''' <summary>
        ''' 系统初始化命令
        ''' </summary>
        ''' <returns></returns>
        Public Function IniEqupt(ByVal iType As Byte) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdIniEqupt
            ' Type &H20, index 0, parameter 0, with the caller's init type as the only byte.
            CreateFrame(1, &H20, 0, 1, New Byte() {iType})
            Return True
        End Function
        ''' <summary>
        ''' Same command with type byte 1.
        ''' </summary>
        Public Function IniEqupt() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdIniEqupt
            ' The same frame as the overload above, with the type byte fixed at 1.
            CreateFrame(1, &H20, 0, 1, New Byte() {1})
            Return True
        End Function
        Public Sub IniEqupt_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the initialization.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 手动查找指定网络号的设备,仅查找POS。
        ''' </summary>
        ''' <param name="lNetNum">网络号</param>
        ''' <param name="bBroadcast">广播模式</param>
        ''' <returns></returns>
        Public Function SearchEquptOnNetNum(ByVal lNetNum As Int64, ByVal bBroadcast As Boolean) As Boolean
            ' Int16ToByte gives the 2-byte field declared in the frame below.
            Dim mBuf() As Byte = ModTool.Int16ToByte(lNetNum)
            mCommandCode = ConnectMain.eCommandCode.cmdSearchEquptOnNetNum
            ' Type 1, index &HFE, parameter 0. SetEquptNetNum uses parameter 1 of the same index.
            CreateFrame(1, &HFE, 0, 2, mBuf)
            ' Set after queuing. Broadcast lets every device on the network number answer the
            ' search.
            mBroadcast = bBroadcast
            Return True
        End Function

        ''' <summary>
        ''' Over is never set to True here, so every device that answers raises its own event. The
        ''' serial number from the frame and the 16-byte serial from the payload are both reported.
        ''' The 135-byte TCPInfo is parsed only when the payload is exactly 16 + 135 = 151 bytes.
        ''' </summary>
        Public Sub SearchEquptOnNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = False
            ' Type, index and parameter are compared directly and the length is not checked, so a
            ' 16-byte payload and a 151-byte payload both pass. 49 is &H31.
            If oData.CmdType = 49 And oData.CmdIndex = &HFE And oData.CmdPar = 0 Then
                Dim oDic As New Collection
                Dim mByteData() As Byte
                Dim mBuf() As Byte = oData.CmdData
                ' SNByte and SN are taken from oRtn, not from the payload.
                oDic.Add(oRtn.SNByte, "SNByte")
                oDic.Add(oRtn.SN, "SN")
                ' The first 16 payload bytes, since copyOfRange takes a start and a count.
                mByteData = ModTool.copyOfRange(mBuf, 0, 16)
                ' DataSN is decoded with gEncDefault, whereas ReadSN_Return decodes its serial
                ' with gASCII.
                oDic.Add(ModTool.gEncDefault.GetString(mByteData), "DataSN")
                oDic.Add(mByteData, "DataSNByte")
                If mBuf.Length = 16 + 135 Then
                    ' The 135 bytes from offset 16, the size GetTCPInfo_Return also expects.
                    mByteData = ModTool.copyOfRange(mBuf, 16, 135)
                    Dim lTcp As New TCPInfo
                    lTcp.SetByte(mByteData)
                    oDic.Add(lTcp, "TCP")
                End If
                ' Raised for each matching reply, since the command is not marked over here.
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
            End If
        End Sub

        ''' <summary>
        ''' 设置设备网络号。
        ''' </summary>
        ''' <param name="lNetNum">设备网络号。</param>
        ''' <param name="bBroadcast">广播模式。</param>
        ''' <returns></returns>
        Public Function SetEquptNetNum(ByVal lNetNum As Int64, ByVal bBroadcast As Boolean) As Boolean
            Dim mBuf() As Byte = ModTool.Int16ToByte(lNetNum)
            mCommandCode = ConnectMain.eCommandCode.cmdSetEquptNetNum
            ' Parameter 1 of index &HFE sends the new 2-byte network number.
            CreateFrame(1, &HFE, 1, 2, mBuf)
            mBroadcast = bBroadcast
            Return True
        End Function

        Public Sub SetEquptNetNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the network number write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 写数据到测试存储器。
        ''' </summary>
        ''' <param name="sHex"></param>
        ''' <returns></returns>
        Public Function WriteMemory(sHex As String) As Boolean
            ' 30-byte buffer. A new Byte array starts zeroed, so unused tail bytes are sent as 0.
            Dim mBuf(29) As Byte
            ' Hex text becomes bytes first, so the 30-byte limit applies to bytes, which is 60 hex
            ' digits.
            Dim mInputBuf() As Byte = ModTool.HexToByte(sHex)
            Dim iCount As Int32
            ' Input longer than 30 bytes is cut; shorter input leaves the remaining bytes zero.
            If 30 > mInputBuf.Length Then
                iCount = mInputBuf.Length
            Else
                iCount = 30
            End If
            ' Array.Copy with a length copies from index 0 of both arrays. Example: 12 input bytes
            ' fill bytes 0 to 11, and bytes 12 to 29 stay 0.
            System.Array.Copy(mInputBuf, mBuf, iCount)
            mCommandCode = ConnectMain.eCommandCode.cmdWriteMemory
            ' Type 1, index &HF0, parameter 0 with the fixed 30 bytes. ReadMemory reads them back
            ' with parameter 1.
            CreateFrame(1, &HF0, 0, 30, mBuf)
            Return True
        End Function

        Public Sub WriteMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the memory write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 从测试存储器中读取数据。
        ''' </summary>
        ''' <returns></returns>
        Public Function ReadMemory() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadMemory
            ' Parameter 1 of index &HF0 with no payload.
            CreateFrame(1, &HF0, 1)
            Return True
        End Function

        Public Sub ReadMemory_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, &HF0, 1, 30)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The 30 raw bytes are reported as read.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End Sub
        ''' <summary>
        ''' 蜂鸣器。
        ''' </summary>
        ''' <param name="iUse">是否启用。</param>
        ''' <returns></returns>
        Public Function SetBuzzer(ByVal iUse As Boolean) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetBuzzer
            Dim mByte As Byte = 0
            If iUse Then mByte = 1
            ' Index 18: parameter 0 writes the one-byte buzzer flag and parameter 1 reads it.
            CreateFrame(1, 18, 0, 1, New Byte() {mByte})
            Return True
        End Function

        Public Sub SetBuzzer_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the buzzer write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 获取蜂鸣器设置。
        ''' </summary>
        ''' <returns></returns>
        Public Function GetBuzzer() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetBuzzer
            ' Parameter 1 of index 18 with no payload.
            CreateFrame(1, 18, 1)
            Return True
        End Function

        Public Sub GetBuzzer_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, 18, 1, 1)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The raw flag byte, not a Boolean, is reported.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
        End Sub

        ''' <summary>
        ''' 设置WIFI参数。
        ''' </summary>
        ''' <param name="bWIFIName">WIFI Name。</param>
        ''' <param name="bPassword">WIFI Password。</param>
        ''' <returns></returns>
        Public Function SetWIFI(ByVal bWIFIName() As Byte, ByVal bPassword() As Byte) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetWIFI
            ' Name and password, 32 bytes each, 64 in all.
            Dim mBuf As New List(Of Byte)(64)
            bWIFIName = ModTool.CheckBuffLen(bWIFIName, 32)
            bPassword = ModTool.CheckBuffLen(bPassword, 32)
            mBuf.AddRange(bWIFIName)
            mBuf.AddRange(bPassword)
            ' Index 19 with the name at bytes 0 to 31 and the password at 32 to 63.
            CreateFrame(1, 19, 0, 64, mBuf.ToArray)
            Return True
        End Function

        Public Sub SetWIFI_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the WIFI write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 获取WIFI参数。
        ''' </summary>
        ''' <returns>Name:WIFI名称;Password:WIFI密码</returns>
        Public Function GetWIFI() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetWIFI
            ' Parameter 1 of index 19 with no payload.
            CreateFrame(1, 19, 1)
            Return True
        End Function

        Public Sub GetWIFI_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 64 bytes: name then password.
            oRtn.Over = CheckDataType(oData, 1, 19, 1, 64)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim mBuf() As Byte = oData.CmdData
            ' Name and password are reported as raw 32-byte arrays.
            oDic.Add(ModTool.copyOfRange(mBuf, 0, 32), "Name")
            oDic.Add(ModTool.copyOfRange(mBuf, 32, 32), "Password")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub
        ''' <summary>
        ''' 设置刷卡间隔
        ''' </summary>
        ''' <param name="iIntervalType">间隔方式:0-每个单位均需间隔X时间；1-指定的单位间隔X时间</param>
        ''' <param name="iIntervalTime">间隔时间: 时间单位：0-秒，1-分， 2-小时，3-天</param>
        ''' <param name="iIntervalCard">指定的间隔卡片号。 当间隔方式=1时有效。</param>
        ''' <returns></returns>
        Public Function SetReaderInterval(ByVal iIntervalType As Byte, ByVal iIntervalTime As UInt16, ByVal iIntervalCard As Byte) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetReaderInterval
            ' 4 bytes: interval type, 2-byte interval time and card byte.
            Dim lBuf As New List(Of Byte)(4)
            ' Interval type first, at byte 0.
            lBuf.Add(iIntervalType)
            ' The interval time takes bytes 1 and 2, which GetReaderInterval_Return reads back
            ' from the same positions.
            lBuf.AddRange(ModTool.Int16ToByte(iIntervalTime))
            lBuf.Add(iIntervalCard)
            ' The index argument is mNameMax, 20. GetReaderInterval uses the same value.
            CreateFrame(1, mNameMax, 0, 4, lBuf.ToArray)
            Return True
        End Function

        Public Sub SetReaderInterval_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the interval write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 获取刷卡间隔
        ''' </summary>
        ''' <returns>间隔设置(IntervalType):0-每个单位均需间隔X时间；1-指定的单位间隔X时间；间隔时间(IntervalTime):0-秒，1-分， 2-小时，3-天；间隔卡片号(IntervalCard):1-255。UINT8，0为任意卡片，由通讯中心设置；0xFF代表无效,可进行卡片间隔操作.</returns>
        Public Function GetReaderInterval() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetReaderInterval
            CreateFrame(1, mNameMax, 1)
            Return True
        End Function

        Public Sub GetReaderInterval_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 4 bytes on index 20, parameter 1.
            oRtn.Over = CheckDataType(oData, 1, mNameMax, 1, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            oDic.Add(mByte, "DataBytes")
            oDic.Add(mByte(0), "IntervalType")
            ' Interval time from bytes 1 and 2.
            oDic.Add(ModTool.ByteToInt16(New Byte() {mByte(1), mByte(2)}), "IntervalTime")
            ' The card byte is last, at offset 3.
            oDic.Add(mByte(3), "IntervalCard")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub
        ''' <summary>
        ''' 设置读卡信息。
        ''' </summary>
        ''' <param name="iCardLen">刷卡长度。</param>
        ''' <param name="iByteOrder">刷卡顺序。</param>
        ''' <returns></returns>
        Public Function SetReaderOutput(ByVal iCardLen As Byte, ByVal iByteOrder As Byte) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetReaderOutput
            ' Index &H15: the card length and the byte order, one byte each.
            CreateFrame(1, &H15, 0, 2, New Byte() {iCardLen, iByteOrder})
            Return True
        End Function

        Public Sub SetReaderOutput_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the reader output write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' 获取读卡信息。
        ''' </summary>
        ''' <returns>DataBytes:读卡信息数据。</returns>
        Public Function GetReaderOutput() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetReaderOutput
            ' Parameter 1 of index &H15 with no payload.
            CreateFrame(1, &H15, 1)
            Return True
        End Function

        Public Sub GetReaderOutput_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, &H15, 1, 2)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The 2 raw bytes are reported without splitting.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData)
        End Sub
        ''' <summary>
        ''' 禁用Mifare卡结构
        ''' </summary>
        ''' <param name="bUse">True 可用；False 禁用</param>
        ''' <returns></returns>
        Public Function SetDisabledMifare(ByVal bUse As Boolean) As Boolean
            Dim iData(0) As Byte
            ' 1 when bUse is True. The array starts zeroed, so False sends 0.
            If bUse Then iData(0) = 1
            mCommandCode = ConnectMain.eCommandCode.cmdSetDisabledMifare
            ' Index &H16 with the single flag byte.
            CreateFrame(1, &H16, 0, 1, iData)
            Return True
        End Function

        Public Sub SetDisabledMifare_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the Mifare setting.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetDisabledMifare() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetDisabledMifare
            ' Parameter 1 of index &H16 with no payload.
            CreateFrame(1, &H16, 1)
            Return True
        End Function

        Public Sub GetDisabledMifare_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, &H16, 1, 1)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The event carries the flag byte itself.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
        End Sub

        Public Function SetSubsidyLimit(ByVal iLimit As Double) As Boolean
            Dim iData() As Byte
            ' The amount is scaled by 100 into 3 bytes, so 12.34 becomes 1234. CInt rounds halves
            ' to even.
            Dim iValue As Integer = CInt(iLimit * 100)
            ' Int32To3Byte keeps 3 bytes. Three unsigned bytes hold at most 16777215, which is
            ' 167772.15 before scaling.
            iData = ModTool.Int32To3Byte(iValue)
            mCommandCode = ConnectMain.eCommandCode.cmdSetSubsidyLimit
            ' Index &H17 with the 3-byte scaled amount.
            CreateFrame(1, &H17, 0, 3, iData)
            Return True
        End Function

        Public Sub SetSubsidyLimit_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the limit write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetSubsidyLimit() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetSubsidyLimit
            ' Parameter 1 of index &H17 with no payload.
            CreateFrame(1, &H17, 1)
            Return True
        End Function

        Public Sub GetSubsidyLimit_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 1, &H17, 1, 3)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' Inverse of SetSubsidyLimit: 1234 becomes 12.34.
            Dim iReturn As Double = ModTool.ByteToInt32(oData.CmdData)
            iReturn = iReturn / 100
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, iReturn)
        End Sub
#End Region

        ''' <summary>
        ''' 获取控制器时间。
        ''' </summary>
        ''' <returns>控制器日期时间: 日期ByteToDateTime(x);</returns>
        Public Function ReadTime() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadTime '&H1E
            ' Type 2 holds the clock commands: index 1 reads the time, 2 writes it and 3 handles
            ' automatic correction.
            CreateFrame(2, 1, 0)
            Return True
        End Function

        Public Sub ReadTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 7 bytes, parsed by ModDefine.ByteToDateTime.
            oRtn.Over = CheckDataType(oData, 2, 1, 0, 7)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mBuf() As Byte = oData.CmdData
            Dim mDate As DateTime = ModDefine.ByteToDateTime(mBuf)
            ' The event carries the parsed DateTime.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mDate)
        End Sub
        ''' <summary>
        ''' 参数解析：bBroadcast：设置时间对象:True-所有设备;False-指定设备。
        ''' </summary>
        ''' <param name="bBroadcast"></param>
        ''' <returns></returns>
        Public Function WriteTime(ByVal bBroadcast As Boolean) As Boolean
            ' Seven BCD bytes of the current time, taken when the frame is built.
            Dim mBuf() As Byte = ModDefine.GetBCDTime()
            mCommandCode = ConnectMain.eCommandCode.cmdWriteTime
            ' Index 2, parameter 0 with the 7 time bytes.
            CreateFrame(2, 2, 0, 7, mBuf)
            ' Set after queuing. True addresses all devices, False only the connected one.
            mBroadcast = bBroadcast
            Return True
        End Function

        ''' <summary>
        ''' Overwrites the active packet's data with the time at this call, replacing the time taken
        ''' when the frame was queued.
        ''' </summary>
        Protected Overrides Sub UpdateWriteCmdTimeData()
            ' mActivityPacketIndex picks the entry in mPacketDataList that is being sent, so only
            ' that packet's data is replaced.
            mPacketDataList(mActivityPacketIndex).CmdData = ModDefine.GetBCDTime(Now)
        End Sub

        Public Sub WriteTime_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the time write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        ''' <summary>
        ''' Sets a chosen time. It uses the same frame as WriteTime and never sets broadcast.
        ''' </summary>
        Public Function WriteTimeDefine(ByVal oDate As Date) As Boolean
            Dim mBuf() As Byte = ModDefine.GetBCDTime(oDate)
            ' A separate command code from WriteTime, although the frame is identical, so
            ' listeners can tell the two apart.
            mCommandCode = ConnectMain.eCommandCode.cmdWriteTimeDefine
            CreateFrame(2, 2, 0, 7, mBuf)
            Return True
        End Function

        Public Sub WriteTimeDefine_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the chosen time write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 获取自动校时命令。
        ''' </summary>
        ''' <returns>begin:自动校时设置状态(0:不自动校时;1:自动校时);duration:自动校时设置时间(几点启动自动校时)。</returns>
        Public Function ReadAutoTimeRepair() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadAutoTimeRepair
            ' Index 3 of type 2: parameter 0 reads the automatic correction setting and parameter
            ' 1 writes it.
            CreateFrame(2, 3, 0)
            Return True
        End Function

        Public Sub ReadAutoTimeRepair_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 2 bytes: the flag and the hour.
            oRtn.Over = CheckDataType(oData, 2, 3, 0, 2)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim oDic As New Collection
            ' Both bytes are reported raw: the auto flag and the hour.
            oDic.Add(mByte(0), "AutoRepair")
            oDic.Add(mByte(1), "RepairTime")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub
        ''' <summary>
        ''' 设置自动校时命令。
        ''' </summary>
        ''' <param name="iAutoRepair">自动校时设置(0:不自动校时;1:自动校时)。</param>
        ''' <param name="iRepairTime">校时设置时间(几点启动自动校时)范围:[0,23]。</param>
        ''' <returns></returns>
        Public Function WriteAutoTimeRepair(ByVal iAutoRepair As Int32, ByVal iRepairTime As Int32) As Boolean
            ' The Int32 values are narrowed to Byte; a value outside 0 to 255 raises
            ' OverflowException.
            Dim mBuf(1) As Byte
            mBuf(0) = iAutoRepair
            mBuf(1) = iRepairTime
            mCommandCode = ConnectMain.eCommandCode.cmdWriteAutoTimeRepair '设置自动校时
            ' Parameter 1 of index 3 with the 2 bytes.
            CreateFrame(2, 3, 1, 2, mBuf)
            Return True
        End Function

        Public Sub WriteAutoTimeRepair_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the automatic correction write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

#Region "NEX-00:E3-00-09"
        ''' <summary>
        ''' 设置应用类型:
        ''' </summary>
        ''' <param name="iType"></param>
        ''' <returns></returns>
        Public Function SetPOSWorkType(ByVal iType As Byte) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetPOSWorkType
            ' Type 3 groups the POS business settings. Each index pairs parameter 0 to set with
            ' parameter 1 to read, except the reservation index.
            CreateFrame(3, 1, 0, 1, New Byte() {iType})
            Return True
        End Function

        Public Sub SetPOSWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the work type write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' 获取应用类型:
        ''' </summary>
        Public Function GetPOSWorkType() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetPOSWorkType
            ' Parameter 1 of index 1 under type 3, with no payload.
            CreateFrame(3, 1, 1)
            Return True
        End Function

        Public Sub GetPOSWorkType_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 3, 1, 1, 1)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The event carries the work type byte.
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
        End Sub
#End Region

#Region "NEX-00:E3-00-11"
        Public Function SetFixedFeeRule(ByVal fee As FixedFee) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetFixedFeeRule
            ' Fixed 200-byte rule from FixedFee.GetBytes.
            CreateFrame(3, 2, 0, 200, fee.GetBytes)
            Return True
        End Function

        Public Sub SetFixedFeeRule_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the fee rule write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetFixedFeeRule() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetFixedFeeRule
            ' Parameter 1 of index 2 under type 3 reads the 200-byte rule.
            CreateFrame(3, 2, 1)
            Return True
        End Function

        Public Sub GetFixedFeeRule_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, 3, 2, 1, 200)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim fee As New FixedFee
            ' FixedFee.SetBytes parses the 200 bytes, and the object is the event payload.
            fee.SetBytes(oData.CmdData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, fee)
        End Sub
#End Region

#Region "NEX-00:E3-00-13"
        Public Function SetPayLimit(ByVal iPayMax As UInt32, ByVal iDayMax As UInt32, ByVal iDayTimesMax As Byte, ByVal iMonthMax As UInt32, ByVal iMonthTimesMax As Byte, ByVal iBalanceMin As UInt32) As Boolean
            ' 18 bytes at offsets 0, 4, 8, 9, 13 and 14: pay limit, daily limit, daily count,
            ' monthly limit, monthly count and minimum balance.
            Dim mByte As New List(Of Byte)(18)
            ' Each 4-byte field comes from ModTool.Int32ToByte. GetPayLimit_Return reads them back
            ' with ByteToInt32 at the same offsets.
            mByte.AddRange(ModTool.Int32ToByte(iPayMax))
            mByte.AddRange(ModTool.Int32ToByte(iDayMax))
            mByte.Add(iDayTimesMax)
            mByte.AddRange(ModTool.Int32ToByte(iMonthMax))
            mByte.Add(iMonthTimesMax)
            mByte.AddRange(ModTool.Int32ToByte(iBalanceMin))
            mCommandCode = ConnectMain.eCommandCode.cmdSetPayLimit
            ' 18 = 4 + 4 + 1 + 4 + 1 + 4.
            CreateFrame(3, 3, 0, 18, mByte.ToArray)
            Return True
        End Function

        Public Sub SetPayLimit_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the pay limit write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetPayLimit() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetPayLimit
            ' Parameter 1 of index 3 under type 3, with no payload.
            CreateFrame(3, 3, 1)
            Return True
        End Function

        Public Sub GetPayLimit_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 18 bytes.
            oRtn.Over = CheckDataType(oData, 3, 3, 1, 18)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim lDic As New Collection
            lDic.Add(mByte, "DataBytes")
            ' Same offsets as the set frame.
            lDic.Add(ModTool.ByteToInt32(mByte, 0, 4), "PayMax")
            lDic.Add(ModTool.ByteToInt32(mByte, 4, 4), "DayMax")
            ' The daily count is one byte at offset 8, between two 4-byte limits.
            lDic.Add(mByte(8), "DayTimesMax")
            lDic.Add(ModTool.ByteToInt32(mByte, 9, 4), "MonthMax")
            ' The monthly count is one byte at offset 13.
            lDic.Add(mByte(13), "MonthTimesMax")
            lDic.Add(ModTool.ByteToInt32(mByte, 14, 4), "BalanceMin")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDic)
        End Sub
#End Region
#Region "NEX-00:E3-00-15"
        Public Function SetPayPasswordLimit(ByVal bUse As Boolean, ByVal iPayMin As UInt32) As Boolean
            Dim lBuf As New List(Of Byte)
            If bUse Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            ' 5 bytes: flag plus a 4-byte minimum amount.
            lBuf.AddRange(ModTool.Int32ToByte(iPayMin))
            mCommandCode = ConnectMain.eCommandCode.cmdSetPayPasswordLimit
            ' Index 4 under type 3 with 5 bytes.
            CreateFrame(3, 4, 0, 5, lBuf.ToArray)
            Return True
        End Function

        Public Sub SetPayPasswordLimit_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the pay password limit write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetPayPasswordLimit() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetPayPasswordLimit
            CreateFrame(3, 4, 1)
            Return True
        End Function

        Public Sub GetPayPasswordLimit_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 5 bytes: flag and amount.
            oRtn.Over = CheckDataType(oData, 3, 4, 1, 5)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim lDic As New Collection
            lDic.Add(mByte, "DataBytes")
            lDic.Add(mByte(0) = 1, "Use")
            ' PayMin from bytes 1 to 4.
            lDic.Add(ModTool.ByteToInt32(mByte, 1, 4), "PayMin")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDic)
        End Sub
#End Region

#Region "NEX-00:E3-00-17"
        Public Function SetChangeFixedFee(ByVal bUse As Boolean, ByVal bOnlyOnec As Boolean) As Boolean
            Dim lBuf As New List(Of Byte)
            If bUse Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            If bOnlyOnec Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If

            mCommandCode = ConnectMain.eCommandCode.cmdSetChangeFixedFee
            ' Index 5 under type 3 with two flag bytes: use, then OnlyOnec.
            CreateFrame(3, 5, 0, 2, lBuf.ToArray)
            Return True
        End Function

        Public Sub SetChangeFixedFee_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the fixed fee change setting.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetChangeFixedFee() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetChangeFixedFee
            CreateFrame(3, 5, 1)
            Return True
        End Function

        Public Sub GetChangeFixedFee_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 2 bytes, both read as flags equal to 1.
            oRtn.Over = CheckDataType(oData, 3, 5, 1, 2)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim lDic As New Collection
            lDic.Add(mByte, "DataBytes")
            lDic.Add(mByte(0) = 1, "Use")
            lDic.Add(mByte(1) = 1, "OnlyOnec")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDic)
        End Sub
#End Region

#Region "NEX-00:E3-00-19"
        Public Function SetRefund(ByVal bUse As Boolean, ByVal iDay As Byte) As Boolean
            Dim lBuf As New List(Of Byte)
            If bUse Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            ' The day count byte follows the flag, at offset 1.
            lBuf.Add(iDay)
            mCommandCode = ConnectMain.eCommandCode.cmdSetRefund
            ' Index 6 under type 3 with the 2 bytes.
            CreateFrame(3, 6, 0, 2, lBuf.ToArray)
            Return True
        End Function
        Public Sub SetRefund_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the refund setting.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        Public Function GetRefund() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetRefund
            CreateFrame(3, 6, 1)
            Return True
        End Function

        Public Sub GetRefund_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 2 bytes: flag and day count.
            oRtn.Over = CheckDataType(oData, 3, 6, 1, 2)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim lDic As New Collection
            lDic.Add(mByte, "DataBytes")
            lDic.Add(mByte(0) = 1, "Use")
            lDic.Add(mByte(1), "Day")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDic)
        End Sub
#End Region

#Region "NEX-00:E3-00-1B"
        Public Function SetWallet(ByVal bMoneyUse As Boolean, ByVal bSubsidy As Boolean) As Boolean
            Dim lBuf As New List(Of Byte)
            If bMoneyUse Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            If bSubsidy Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If

            mCommandCode = ConnectMain.eCommandCode.cmdSetWallet
            ' Index 7 under type 3: the money flag, then the subsidy flag.
            CreateFrame(3, 7, 0, 2, lBuf.ToArray)
            Return True
        End Function

        Public Sub SetWallet_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the wallet setting.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetWallet() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetWallet
            CreateFrame(3, 7, 1)
            Return True
        End Function

        Public Sub GetWallet_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 2 bytes, each True only when equal to 1.
            oRtn.Over = CheckDataType(oData, 3, 7, 1, 2)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim lDic As New Collection
            lDic.Add(mByte, "DataBytes")
            lDic.Add(mByte(0) = 1, "MoneyUse")
            lDic.Add(mByte(1) = 1, "Subsidy")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDic)
        End Sub
#End Region

#Region "NEX-00:E3-00-1D"
        Public Function SetAutoSubsidy(ByVal bUse As Boolean, ByVal bClearSubsidy As Boolean, ByVal iRecharge As Byte) As Boolean
            Dim lBuf As New List(Of Byte)
            If bUse Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            If bClearSubsidy Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            ' The recharge byte is last, at offset 2.
            lBuf.Add(iRecharge)
            mCommandCode = ConnectMain.eCommandCode.cmdSetAutoSubsidy
            ' Index 8 under type 3 with 3 bytes.
            CreateFrame(3, 8, 0, 3, lBuf.ToArray)
            Return True
        End Function
        Public Sub SetAutoSubsidy_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the automatic subsidy setting.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetAutoSubsidy() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetAutoSubsidy
            CreateFrame(3, 8, 1)
            Return True
        End Function

        Public Sub GetAutoSubsidy_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 3 bytes: two flags and the recharge byte.
            oRtn.Over = CheckDataType(oData, 3, 8, 1, 3)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim lDic As New Collection
            lDic.Add(mByte, "DataBytes")
            lDic.Add(mByte(0) = 1, "Use")
            lDic.Add(mByte(1) = 1, "ClearSubsidy")
            lDic.Add(mByte(2), "Recharge")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDic)
        End Sub
#End Region

#Region "NEX-00:E3-00-1D"
        Public Function SetAdditionalCharge(ByVal bUse As Boolean, ByVal iTimes As Byte) As Boolean
            Dim lBuf As New List(Of Byte)
            If bUse Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            lBuf.Add(iTimes)
            ' Byte 2 is always 0 in this frame.
            lBuf.Add(0)
            mCommandCode = ConnectMain.eCommandCode.cmdSetAdditionalCharge
            CreateFrame(3, 8, 0, 3, lBuf.ToArray)
            Return True
        End Function
        Public Sub SetAdditionalCharge_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the additional charge setting.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetAdditionalCharge() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetAdditionalCharge
            CreateFrame(3, 8, 1)
            Return True
        End Function

        Public Sub GetAdditionalCharge_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 3 bytes are required, though only bytes 0 and 1 are parsed.
            oRtn.Over = CheckDataType(oData, 3, 8, 1, 3)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim lDic As New Collection
            lDic.Add(mByte, "DataBytes")
            lDic.Add(mByte(0) = 1, "Use")
            ' Byte 2 is reported only inside DataBytes.
            lDic.Add(mByte(1), "Times")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDic)
        End Sub
#End Region

#Region "NEX-00:E3-00-21"
        ''' <summary>
        ''' 5 bytes: three flags, the discount byte, then the last flag.
        ''' </summary>
        Public Function SetDiscount(ByVal bICCard As Boolean, ByVal bCardType As Boolean, ByVal bPOS As Boolean, ByVal iPOSDiscount As Byte, ByVal bMuch As Boolean) As Boolean
            Dim lBuf As New List(Of Byte)
            If bICCard Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            If bCardType Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If

            If bPOS Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            ' The discount byte sits at offset 3, between the POS flag and the Much flag.
            lBuf.Add(iPOSDiscount)
            If bMuch Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If

            mCommandCode = ConnectMain.eCommandCode.cmdSetDiscount
            ' Index 9 under type 3 with the 5 bytes.
            CreateFrame(3, 9, 0, 5, lBuf.ToArray)
            Return True
        End Function

        Public Sub SetDiscount_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the discount write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        Public Function GetDiscount() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetDiscount
            CreateFrame(3, 9, 1)
            Return True
        End Function

        Public Sub GetDiscount_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 5 bytes in the same order as SetDiscount.
            oRtn.Over = CheckDataType(oData, 3, 9, 1, 5)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData

            Dim lDic As New Collection
            lDic.Add(mByte, "DataBytes")
            lDic.Add(mByte(0) = 1, "ICCard")
            lDic.Add(mByte(1) = 1, "CardType")

            lDic.Add(mByte(2) = 1, "POS")
            ' The discount byte is reported raw. The four flags around it are compared with 1.
            lDic.Add(mByte(3), "POSDiscount")
            lDic.Add(mByte(4) = 1, "Much")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDic)
        End Sub
#End Region

#Region "NEX-00:E3-00-24"
        ''' <summary>
        ''' 17 bytes: flag plus four 4-byte values.
        ''' </summary>
        Public Function SetIntegral(ByVal bUse As Boolean, ByVal bMoney As UInt32, ByVal bIntegral As UInt32, ByVal iMax As UInt32, ByVal iCircle As UInt32) As Boolean
            Dim mByte As New List(Of Byte)(17)
            If bUse Then
                mByte.Add(1)
            Else
                mByte.Add(0)
            End If
            ' The four values go to offsets 1, 5, 9 and 13, and GetIntegral_Return reads them back
            ' at the same offsets.
            mByte.AddRange(ModTool.Int32ToByte(bMoney))
            mByte.AddRange(ModTool.Int32ToByte(bIntegral))
            mByte.AddRange(ModTool.Int32ToByte(iMax))
            mByte.AddRange(ModTool.Int32ToByte(iCircle))
            mCommandCode = ConnectMain.eCommandCode.cmdSetIntegral
            ' Index 10 under type 3 with 17 bytes.
            CreateFrame(3, 10, 0, 17, mByte.ToArray)
            Return True
        End Function

        Public Sub SetIntegral_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the integral write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetIntegral() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetIntegral
            CreateFrame(3, 10, 1)
            Return True
        End Function
        Public Sub GetIntegral_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 17 bytes.
            oRtn.Over = CheckDataType(oData, 3, 10, 1, 17)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim lDic As New Collection
            lDic.Add(mByte, "DataBytes")
            lDic.Add(mByte(0) = 1, "Use")
            lDic.Add(ModTool.ByteToInt32(mByte, 1, 4), "Money")
            lDic.Add(ModTool.ByteToInt32(mByte, 5, 4), "Integral")
            lDic.Add(ModTool.ByteToInt32(mByte, 9, 4), "Max")
            lDic.Add(ModTool.ByteToInt32(mByte, 13, 4), "Circle")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDic)
        End Sub
#End Region
#Region "NEX-00:E3-00-27"
        ''' <summary>
        ''' 3 bytes: flag, limit and decrease flag.
        ''' </summary>
        Public Function SetTimesCard(ByVal bUse As Boolean, ByVal iLimit As Byte, ByVal bDecrease As Boolean) As Boolean
            Dim lBuf As New List(Of Byte)
            If bUse Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            ' The limit byte goes in the middle, at offset 1.
            lBuf.Add(iLimit)
            If bDecrease Then
                lBuf.Add(1)
            Else
                lBuf.Add(0)
            End If
            mCommandCode = ConnectMain.eCommandCode.cmdSetTimesCard
            ' Index 11 under type 3 with 3 bytes.
            CreateFrame(3, 11, 0, 3, lBuf.ToArray)
            Return True
        End Function

        Public Sub SetTimesCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the times card setting.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        Public Function GetTimesCard() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetTimesCard
            CreateFrame(3, 11, 1)
            Return True
        End Function

        Public Sub GetTimesCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 3 bytes: flag, limit and decrease flag.
            oRtn.Over = CheckDataType(oData, 3, 11, 1, 3)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim lDic As New Collection
            lDic.Add(mByte, "DataBytes")
            lDic.Add(mByte(0) = 1, "Use")
            lDic.Add(mByte(1), "Limit")
            lDic.Add(mByte(2) = 1, "Decrease")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lDic)
        End Sub
#End Region
#Region "NEX-00:E3-00-2B"
        ''' <summary>
        ''' The set frame uses parameter 1 and the read uses parameter 0, the reverse of most
        ''' commands here. The length follows GetBytes.
        ''' </summary>
        Public Function SetReservation(ByVal oReservationRule As ReservationTimeGroup) As Boolean
            Dim mBuf() As Byte = oReservationRule.GetBytes
            mCommandCode = ConnectMain.eCommandCode.cmdSetReservation
            ' Index &HC under type 3, parameter 1, with the declared length taken from the buffer.
            CreateFrame(3, &HC, 1, mBuf.Length, mBuf)
            Return True
        End Function

        Public Sub SetReservation_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the reservation write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        Public Function GetReservation() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetReservation
            CreateFrame(3, &HC, 0)
            Return True
        End Function

        Public Sub GetReservation_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' 392-byte reply, parsed by ReservationTimeGroup.
            oRtn.Over = CheckDataType(oData, 3, &HC, 0, 392)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim oTimeGroup As New ReservationTimeGroup
            ' ReservationTimeGroup.SetBytes parses the reply. The raw bytes are reported alongside
            ' it.
            oTimeGroup.SetBytes(mByte)

            Dim oDic As New Collection
            oDic.Add(mByte, "DataBytes")
            oDic.Add(oTimeGroup, "Reservation")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub
#End Region

#Region "NEX-00:E4-00-23"
        Public Function ClearTimeGroup() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearTimeGroup
            ' Type 4 groups the time group commands: index 1 clears, 2 reads and 3 writes.
            CreateFrame(4, 1, 0)
            Return True
        End Function

        Public Sub ClearTimeGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the clear.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' Index 0 reads all 64 groups; 1 to 64 reads one. The index stays in mParValue for the
        ''' reply handlers, and mDatabuf is cleared so earlier packets do not mix in.
        ''' </summary>
        Public Function GetTimeGroup(ByVal iGroupIndex As Integer) As Boolean
            Dim mCmdData(0) As Byte
            ' The index is stored as one byte of payload. An Integer above 255 raises
            ' OverflowException on this assignment.
            mCmdData(0) = iGroupIndex
            mParValue = iGroupIndex
            If iGroupIndex = 0 Then
                ' Only the all-groups read sets a progress total, 64. A single-group read leaves
                ' mProgressMaxCount as it was.
                mProgressMaxCount = 64
            End If
            ' Emptied so the end handler sees only packets from this read.
            mDatabuf.Clear()
            mCommandCode = ConnectMain.eCommandCode.cmdGetTimeGroup
            ' Index 2, parameter 0 with the one-byte group index.
            CreateFrame(4, 2, 0, 1, mCmdData)
            Return True
        End Function

        ''' <summary>
        ''' Data packets are 113 bytes: the group index, then 112 bytes of group data. The end
        ''' packet has parameter 255 and 1 byte.
        ''' </summary>
        Public Sub GetTimeGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' The 1-byte end packet with parameter 255 is tested first. Data packets carry
            ' parameter 0 and 113 bytes.
            If CheckDataType(oData, 4, 2, 255, 1) Then
                ReadTimeGroupOver(oEvents, oData, oRtn)
            ElseIf CheckDataType(oData, 4, 2, 0, 113) Then
                ReadTimeGroupStep(oEvents, oData, oRtn)
            End If
        End Sub
        ''' <summary>
        ''' Runs on the end packet. In an all-groups read, any group from 1 to 64 not yet received
        ''' is requested again, and the command stays open. When all are present, a TimeGroupList is
        ''' built. A single-group read with no data asks for the same group again.
        ''' </summary>
        Private Sub ReadTimeGroupOver(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' mParValue still holds the index GetTimeGroup was called with: 0 for all groups,
            ' otherwise one group.
            Dim lGroupIndex As Integer = mParValue

            If lGroupIndex = 0 Then
                ' 256 entries because the index is a byte. ReadTimeGroupStep drops indexes above
                ' 64 before they reach mDatabuf.
                Dim lGroupNoTake(255) As Boolean
                For I As Integer = 0 To mDatabuf.Count - 1
                    ' Byte 0 of each stored packet is its group index, so this marks every
                    ' received group.
                    lGroupNoTake(mDatabuf(I)(0)) = True
                Next
                Dim lSendBuf() As Byte
                Dim bNew As Boolean
                ' One request per missing group, all queued before CommandNex sends the first.
                For I As Integer = 1 To 64
                    If lGroupNoTake(I) = False Then
                        ReDim lSendBuf(0)
                        lSendBuf(0) = I
                        ' Each repeat request asks for one group by its own index, although the
                        ' first request used index 0.
                        CreateFrame(4, 2, 0, 1, lSendBuf)
                        bNew = True
                    End If
                Next
                If bNew Then
                    ' Over stays False, so the command remains open. The end packet that follows
                    ' the repeat requests comes back to this method.
                    oRtn.SendNew = True
                    CommandNex()
                    Return
                Else
                    ' The TimeGroupList is built for the POS equipment type and indexed from 0.
                    Dim mValueList As New TimeGroupList(Connect.ConnectInfo.e_EquptType.POS)
                    For I As Integer = 0 To mDatabuf.Count - 1
                        lSendBuf = mDatabuf(I)
                        ' Group n is stored at list position n - 1.
                        Dim mVPTimeGroup As WeekTimeGroup = mValueList(lSendBuf(0) - 1)
                        ' Drops the index byte and keeps the 112 bytes of group data.
                        lSendBuf = ModTool.copyOfRange(lSendBuf, 1, 112)
                        mVPTimeGroup.SetBytes(lSendBuf)
                    Next
                    ' Emptied after use, so a later read starts clean.
                    mDatabuf.Clear()
                    ' The event payload is the whole TimeGroupList.
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mValueList)
                End If
            Else
                ' No packet for the requested group has arrived, so the same request is queued
                ' again.
                If mDatabuf.Count = 0 Then
                    Dim lSendBuf(0) As Byte
                    lSendBuf(0) = lGroupIndex
                    CreateFrame(4, 2, 0, 1, lSendBuf)
                    ' Over stays False while the repeat request is pending.
                    oRtn.SendNew = True
                    CommandNex()
                    Return
                Else
                    Dim mVPTimeGroupN As WeekTimeGroup = New WeekTimeGroup(Connect.ConnectInfo.e_EquptType.POS)
                    Dim lSendBuf() As Byte = mDatabuf(0)
                    ' The index comes from the packet, which ReadTimeGroupStep has already matched
                    ' against the requested group.
                    mVPTimeGroupN.Index = lSendBuf(0)
                    lSendBuf = ModTool.copyOfRange(lSendBuf, 1, 112)
                    mVPTimeGroupN.SetBytes(lSendBuf)
                    mDatabuf.Clear()
                    ' For a single group the event carries one WeekTimeGroup, not a list.
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mVPTimeGroupN)
                End If
            End If
            ' Reached only after an event has been raised. The repeat branches return earlier and
            ' leave the command open.
            oRtn.Over = True
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' Stores one data packet. In an all-groups read, progress follows the highest index seen.
        ''' In a single-group read, packets for other groups are dropped.
        ''' </summary>
        Private Sub ReadTimeGroupStep(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            Dim mBuf() As Byte = oData.CmdData
            ' Packets naming a group above 64 are ignored and do not change progress or mSendTime.
            If mBuf(0) > 64 Then Exit Sub
            ' mParValue narrowed to a Byte: 0 for the all-groups read.
            Dim lGroupIndex As Byte = mParValue

            If lGroupIndex = 0 Then
                ' Example: packets for groups 3, 1 and 5 arriving in that order give progress 3, 3
                ' and then 5.
                If mProgressValue < mBuf(0) Then mProgressValue = mBuf(0)
            Else
                ' A single-group read shows progress 1 as soon as any valid packet arrives.
                mProgressValue = 1
                If Not mBuf(0) = lGroupIndex Then
                    Exit Sub
                End If
            End If
            ' Stamped with the arrival time of each accepted packet, as in the other multi-packet
            ' reads.
            mSendTime = Date.Now

            ' A second packet for an index already held is dropped, and the first copy is kept.
            Dim bNew As Boolean = True
            Dim I As Integer
            For I = 0 To mDatabuf.Count - 1
                Dim lByte() As Byte = mDatabuf(I)
                If lByte(0) = mBuf(0) Then
                    bNew = False
                    Exit For
                End If
            Next
            If bNew Then mDatabuf.Add(oData.CmdData)
            ' ProgressAdd runs for duplicates too, since only the storing depends on bNew.
            ProgressAdd(oEvents)
        End Sub

        ''' <summary>
        ''' 113-byte frame: the group index, then 112 bytes from WeekTimeGroup.GetBytes, which must
        ''' supply at least 112 bytes.
        ''' </summary>
        Public Function WriteTimeGroup(ByVal iGroupIndex As Integer, ByVal oWeekTimeGroup As WeekTimeGroup) As Boolean
            Dim lBuf(113) As Byte
            ' Group index first. An Integer above 255 raises OverflowException here.
            lBuf(0) = iGroupIndex

            ' Copies exactly 112 bytes to offset 1. Array.Copy throws if GetBytes returns fewer.
            System.Array.Copy(oWeekTimeGroup.GetBytes(), 0, lBuf, 1, 112)
            mCommandCode = ConnectMain.eCommandCode.cmdWriteTimeGroup
            ' Index 3 under type 4 with a declared length of 113.
            CreateFrame(4, 3, 0, 113, lBuf)
            Return True
        End Function
        Public Sub WriteTimeGroup_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the group write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
#End Region

#Region "NEX-00:E5-00-25"
        Public Function ReadCardInfo() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadCardInfo
            ' Type 5 groups the card commands: index 1 reads the counts, 2 clears, 3 reads cards,
            ' 4 writes and 5 deletes.
            CreateFrame(5, 1, 0)
            Return True
        End Function
        Public Sub ReadCardInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 4 bytes, parsed by AnalyzeCardInfo.
            oRtn.Over = CheckDataType(oData, 5, 1, 0, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As Collection = AnalyzeCardInfo(oData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        ''' <summary>
        ''' The 4-byte count reply holds capacity and current count, 2 bytes each. ByteData is a
        ''' copy of the reply bytes.
        ''' </summary>
        Private Function AnalyzeCardInfo(ByVal oData As IMPacketData) As Collection
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            ' Both counts are 2-byte values read through ByteToInt32 with a length of 2.
            oDic.Add(ModTool.ByteToInt32(mByte, 0, 2), "MaxCount")
            oDic.Add(ModTool.ByteToInt32(mByte, 2, 2), "NowCount")
            ' Clone gives the collection its own copy of the reply bytes.
            oDic.Add(mByte.Clone, "ByteData")
            Return oDic
        End Function
#End Region

#Region "NEX-00:E5-00-27"
        Public Function ClearCard() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearCard
            ' Index 2 under type 5 with no payload.
            CreateFrame(5, 2, 0)
            Return True
        End Function
        Public Sub ClearCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the card clear.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
#End Region

#Region "NEX-00:E5-00-29"
        ''' <summary>
        ''' Two-phase read: the card count first, then the card upload. mProgressMaxCount 2 covers
        ''' the count reply alone when the list turns out empty.
        ''' </summary>
        Public Function GetCardList() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetCardList
            mProgressMaxCount = 2
            ' The same count request ReadCardInfo sends. The reply decides whether the upload is
            ' started.
            CreateFrame(5, 1, 0)
            Return True
        End Function

        ''' <summary>
        ''' The phase is chosen by mProgressValue: 1 while waiting for the count reply, any other
        ''' value during the upload.
        ''' </summary>
        Public Sub GetCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            If mProgressValue = 1 Then
                ' While mProgressValue is 1, any reply other than the 4-byte count reply is
                ' ignored.
                If CheckDataType(oData, 5, 1, 0, 4) Then
                    Dim oDic As Collection = AnalyzeCardInfo(oData)
                    ' The Collection value NowCount is converted to UInt32 for the Select.
                    Dim lNowCount As UInt32 = oDic("NowCount")
                    ' Zero cards ends the command at once with an empty list and uploadCount 0.
                    Select Case lNowCount
                        Case Is = 0
                            oRtn.Over = True
                            mOver = oRtn.Over
                            oDic = Nothing
                            oDic = New Collection
                            oDic.Add(0, "uploadCount")
                            ' Mode is taken from mParValue.
                            oDic.Add(mParValue, "Mode")
                            oDic.Add(New List(Of Card), "CardList")
                            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                            Exit Sub
                        Case Else
                            ' Progress covers the count reply, every card and the end packet.
                            mProgressMaxCount = lNowCount + 2
                            ' Type 5, index 3, parameter 0 with no payload starts the upload. Data
                            ' packets return with parameter 0 and the end packet with 255.
                            CreateFrame(5, 3, 0)
                            CommandNex()
                            oRtn.SendNew = True
                            ProgressAdd(oEvents)
                    End Select
                End If
            Else
                ' End packet with the device's 2-byte total. Each buffered data packet holds a
                ' 2-byte count followed by 8-byte cards.
                If CheckDataType(oData, 5, 3, 255, 2) Then '上传成功
                    ' ByteToInt32 over the 2 end-packet bytes gives the device's total, reported
                    ' as uploadCount.
                    Dim lNowCount As UInt32 = ModTool.ByteToInt32(oData.CmdData)
                    Dim oDic As New Collection
                    oDic.Add(lNowCount, "uploadCount")
                    ' The initial capacity is the device total.
                    Dim lCL As New List(Of Card)(lNowCount)
                    Dim lCLB() As POSCard
                    ' Each card entry is 8 bytes.
                    Dim iStep As Integer = 8
                    Dim iIndex As Int32 = 0
                    For I As Integer = 0 To mDatabuf.Count - 1
                        Dim mByte() As Byte = mDatabuf(I)
                        ' Each packet's own card count, from bytes 0 and 1, replaces lNowCount for
                        ' the inner loop.
                        lNowCount = ModTool.ByteToInt32(mByte, 0, 2)
                        Dim iByteStep As Integer = 2
                        ' Sized to the packet's stated count before any length is checked.
                        ReDim lCLB(lNowCount - 1)
                        iIndex = 0
                        Dim iNext As Boolean
                        For K As Int32 = 0 To lNowCount - 1
                            ' A packet shorter than its count claims stops parsing, and the array
                            ' is trimmed to the cards actually read.
                            iNext = mByte.Length >= iByteStep + iStep
                            If iNext Then
                                lCLB(K) = New POSCard
                                ' Example: a packet with count 3 holds cards at bytes 2 to 9, 10
                                ' to 17 and 18 to 25, so it needs at least 26 bytes.
                                lCLB(K).SetBytes(ModTool.copyOfRange(mByte, iByteStep, iStep))
                                iIndex = iIndex + 1
                                iByteStep += iStep
                            Else
                                Exit For
                            End If
                        Next
                        If lCLB.Length > iIndex Then
                            ' When no card fits, iIndex is 0 and ReDim Preserve to -1 leaves an
                            ' empty array, so nothing is added.
                            ReDim Preserve lCLB(iIndex - 1)
                        End If
                        ' Cards are appended in the order the packets arrived.
                        lCL.AddRange(lCLB)
                    Next
                    oDic.Add(lCL, "CardList")
                    ' Mode again comes from mParValue.
                    oDic.Add(mParValue, "Mode")
                    oRtn.Over = True
                    mOver = oRtn.Over
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                    Return
                ElseIf oData.CmdType = 53 And oData.CmdIndex = 3 And oData.CmdPar = 0 Then
                    Dim mBuf() As Byte = oData.CmdData
                    ' The card count of this packet, from bytes 0 and 1.
                    Dim lCount As UInt32 = ModTool.ByteToInt32(mBuf, 0, 2)
                    mDatabuf.Add(oData.CmdData)
                    ' Progress grows by the packet's card count, which fits the count + 2 total
                    ' set from the count reply.
                    ProgressAdd(oEvents, lCount)
                    mSendTime = Date.Now
                End If
            End If
        End Sub
        ''' <summary>
        ''' Looks up one card by its 4-byte number; the reply is 8 bytes.
        ''' </summary>
        Public Function GetCard(ByVal iCard As UInt32) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetCard
            ' Parameter 1 of index 3 with the card number as 4 bytes.
            CreateFrame(5, 3, 1, 4, ModTool.Int32ToByte(iCard))
            ' mParValue keeps the number searched for. The handler does not read it.
            mParValue = iCard
            Return True
        End Function
        Public Sub GetCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 8 bytes, the size of one card entry in the list upload.
            oRtn.Over = CheckDataType(oData, 5, 3, 1, 8)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim nok As Boolean = False
            ' A reply whose first four bytes are all 0xFF means there is no such card, and Nothing
            ' is reported.
            For I As Integer = 0 To 3
                If mByte(I) <> 255 Then
                    nok = True
                    Exit For
                End If
            Next
            If nok Then
                Dim lCard As New POSCard
                ' POSCard.SetBytes parses the whole 8-byte entry.
                lCard.SetBytes(mByte)
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lCard)
            Else
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
            End If
        End Sub
#End Region

#Region "NEX-00:E5-00-2B"
        ''' <summary>
        ''' Sends cards in frames of up to 20 (mNameMax): a count byte, then 8 bytes per card.
        ''' Example: 45 cards go in frames of 20, 20 and 5 cards, and the last frame is 1 + 5 × 8 =
        ''' 41 bytes. An empty list queues no frame.
        ''' </summary>
        Public Function WriteCardList(ByVal oCardList As List(Of Card)) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdWriteCardList
            ' mParValue holds the list until the command finishes, when the handler sets it to
            ' Nothing.
            mParValue = oCardList
            ' At most 20 cards per frame.
            Dim iMaxCount As Int32 = mNameMax
            Dim iDataLen As Int32 = 8
            Dim iCount As Int32 = 0
            Dim iIndex As Int32 = 0
            ' mBuf has 161 elements: the count byte plus 20 × 8 bytes, which is the length of
            ' every full frame.
            Dim mBuf(iDataLen * iMaxCount) As Byte
            System.Array.Clear(mBuf, 0, mBuf.Length)
            iIndex = 1
            For I As Int32 = 0 To oCardList.Count - 1
                ' Each element is cast to POSCard. An element of another Card type raises
                ' InvalidCastException here.
                Dim lCard As POSCard = oCardList(I)
                ' Copies the first 8 bytes of each card's GetBytes to the next free slot.
                System.Array.Copy(lCard.GetBytes, 0, mBuf, iIndex, iDataLen)
                iIndex += iDataLen
                iCount += 1
                If iCount = iMaxCount Then
                    ' The count byte of a full frame is 20.
                    mBuf(0) = iCount
                    ' A full frame sends all 161 bytes of the buffer.
                    CreateFrame(5, 4, 0, mBuf.Length, mBuf)
                    ' Cleared so the next batch starts from zeroed bytes.
                    System.Array.Clear(mBuf, 0, mBuf.Length)
                    iCount = 0
                    iIndex = 1
                ElseIf (I + 1 = oCardList.Count) Then '上行最后一行
                    ' The count byte of the short last frame, 1 to 19.
                    mBuf(0) = iCount
                    ' Length of the short last frame: 1 + count × 8.
                    iIndex = 1 + (iCount * iDataLen)
                    ' copyOfRange trims the buffer so the last frame carries only its own cards.
                    CreateFrame(5, 4, 0, iIndex, ModTool.copyOfRange(mBuf, 0, iIndex))
                End If
            Next

            ' Progress starts from 0 here.
            mProgressValue = 0
            ' Progress counts cards, not frames. Each reply adds the count byte of the frame being
            ' answered.
            mProgressMaxCount = oCardList.Count
            ' Emptied so only the number replies from this write are collected.
            mDatabuf.Clear()
            Return True
        End Function

        ''' <summary>
        ''' Handles the reply to each write frame. Type-53 index-4 parameter-255 replies carry a
        ''' count byte followed by 4-byte card numbers. They are collected and reported as Card
        ''' objects once progress reaches the card total.
        ''' </summary>
        Public Sub WriteCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            Dim bAchieve As Boolean, bFinish As Long = 0
            ' Type 33, index 1, parameter 0 is a plain acknowledgment.
            If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
                bAchieve = True
            ElseIf oData.CmdType = 53 And oData.CmdIndex = 4 And oData.CmdPar = 255 Then
                mDatabuf.Add(oData.CmdData)
                bAchieve = True
            End If
            ' Progress advances on every reply while a write frame is active, whether or not the
            ' reply is an acknowledgment.
            If mActivityPacket.Data.CmdIndex = 4 Then
                ' bFinish is the count byte of the frame being answered, 1 to 20.
                bFinish = mActivityPacket.Data.CmdData(0)
                ProgressAdd(oEvents, bFinish)
            End If
            If bAchieve Then
                ' Finishes only when progress equals the card total; otherwise the next queued
                ' frame is sent.
                If mProgressValue = mProgressMaxCount Then
                    oRtn.Over = True
                    mOver = True
                    ' Clears any frames still queued, since the command is finished.
                    mPacketDataList.Clear()
                    mParValue = Nothing
                    ' The capacity assumes up to 20 numbers per reply.
                    Dim oCardList As New List(Of Card)(mDatabuf.Count * mNameMax)
                    Dim mCard() As Card
                    Dim iOut As Integer = 1, iIn As Integer = 4
                    Dim mByte() As Byte
                    For I As Integer = 0 To mDatabuf.Count - 1
                        mByte = mDatabuf(I)
                        ' The count byte sizes the array, and numbers start at offset 1, 4 bytes
                        ' each.
                        ReDim mCard(mByte(0) - 1)
                        iOut = 1
                        For K As Integer = 0 To mByte(0) - 1
                            mCard(K) = New Card
                            ' The 4 bytes at iOut go into ma. No other field of the new Card is
                            ' set here.
                            mCard(K).ma = ModTool.ByteToInt32(mByte, iOut, iIn)
                            iOut = iOut + iIn
                        Next
                        oCardList.AddRange(mCard)
                    Next
                    mDatabuf.Clear()
                    ' The event payload is the list built from the returned numbers.
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCardList)
                Else
                    ' Not finished yet: the next queued write frame is sent.
                    oRtn.SendNew = True
                    CommandNex()
                End If
            End If
        End Sub
#End Region

#Region "NEX-00:E5-00-2D"
        ''' <summary>
        ''' Deletes cards in frames of up to 20: a count byte, then a 4-byte card number each, so a
        ''' full frame is 81 bytes. Example: 45 cards give frames of 20, 20 and 5, the last one 21
        ''' bytes.
        ''' </summary>
        Public Function DeleteCardList(ByVal oCardList As List(Of Card)) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdDeleteCardList
            mParValue = oCardList
            Dim iMaxCount As Int32 = mNameMax
            Dim iDataLen As Int32 = 4
            Dim iCount As Int32 = 0
            Dim iIndex As Int32 = 0
            ' 81 elements: the count byte plus 20 × 4.
            Dim mBuf(iDataLen * iMaxCount) As Byte
            System.Array.Clear(mBuf, 0, mBuf.Length)
            iIndex = 1
            For I As Int32 = 0 To oCardList.Count - 1
                Dim lCard As Card = oCardList(I)
                ' ma of each Card is written as 4 bytes at the next free slot.
                System.Array.Copy(ModTool.Int32ToByte(lCard.ma), 0, mBuf, iIndex, iDataLen)
                iIndex += iDataLen
                iCount += 1
                If iCount = iMaxCount Then
                    mBuf(0) = iCount
                    ' A full frame sends all 81 bytes.
                    CreateFrame(5, 5, 0, mBuf.Length, mBuf)
                    System.Array.Clear(mBuf, 0, mBuf.Length)
                    iCount = 0
                    iIndex = 1
                ElseIf (I + 1 = oCardList.Count) Then '上行最后一行
                    mBuf(0) = iCount
                    iIndex = 1 + (iCount * iDataLen)
                    ' The short last frame is 1 + count × 4 bytes long.
                    CreateFrame(5, 5, 0, iIndex, ModTool.copyOfRange(mBuf, 0, iIndex))
                End If
            Next
            ' Here progress counts frames, not cards.
            mProgressMaxCount = mPacketDataList.Count
            mDatabuf.Clear()
            Return True
        End Function

        ''' <summary>
        ''' Only plain acknowledgments count. Each one either ends the command, when progress
        ''' already equals the frame count, or sends the next frame and adds 1.
        ''' </summary>
        Public Sub DeleteCardList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            Dim bAchieve As Boolean
            ' Only type 33, index 1, parameter 0 replies are counted. Any other reply is ignored.
            If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
                bAchieve = True
            End If
            If bAchieve Then
                If mProgressValue = mProgressMaxCount Then
                    oRtn.Over = True
                    mOver = True
                    ' Clears any frames still queued.
                    mPacketDataList.Clear()
                    mParValue = Nothing
                    ' A finished delete reports Nothing rather than a list.
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
                    Return
                Else
                    oRtn.SendNew = True
                    CommandNex()
                    ' ProgressAdd comes after the next frame is queued for sending.
                    ProgressAdd(oEvents)
                End If
            End If
        End Sub
#End Region

#Region "NEX-00:E6-00-2F"
        Public Function ReadMenuInfo() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadMenuInfo
            ' Type 6 groups the menu commands in the same index pattern as cards: 1 counts, 2
            ' clears, 3 reads, 4 writes and 5 deletes.
            CreateFrame(6, 1, 0)
            Return True
        End Function
        Public Sub ReadMenuInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 4 bytes, parsed by AnalyzeMenuInfo.
            oRtn.Over = CheckDataType(oData, 6, 1, 0, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As Collection = AnalyzeMenuInfo(oData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        Private Function AnalyzeMenuInfo(ByVal oData As IMPacketData) As Collection
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            ' The same two 2-byte counts as AnalyzeCardInfo, capacity first.
            oDic.Add(ModTool.ByteToInt32(mByte, 0, 2), "MaxCount")
            oDic.Add(ModTool.ByteToInt32(mByte, 2, 2), "NowCount")
            ' Clone gives the collection its own copy of the bytes.
            oDic.Add(mByte.Clone, "ByteData")
            Return oDic
        End Function
#End Region

#Region "NEX-00:E6-00-31"
        Public Function ClearMenu() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearMenu
            ' Index 2 under type 6 with no payload.
            CreateFrame(6, 2, 0)
            Return True
        End Function
        Public Sub ClearMenu_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the menu clear.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
#End Region

#Region "NEX-00:E6-00-33"
        ''' <summary>
        ''' Same two-phase read as GetCardList, for menu entries of 64 bytes each.
        ''' </summary>
        Public Function GetMenuList() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetMenuList
            mProgressMaxCount = 2
            ' The same count request ReadMenuInfo sends.
            CreateFrame(6, 1, 0)
            Return True
        End Function

        Public Sub GetMenuList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            If mProgressValue = 1 Then
                ' While mProgressValue is 1, only the 4-byte count reply is acted on.
                If CheckDataType(oData, 6, 1, 0, 4) Then
                    Dim oDic As Collection = AnalyzeMenuInfo(oData)
                    Dim lNowCount As UInt32 = oDic("NowCount")
                    Select Case lNowCount
                        Case Is = 0
                            oRtn.Over = True
                            mOver = oRtn.Over
                            oDic = Nothing
                            oDic = New Collection
                            oDic.Add(0, "uploadCount")
                            ' The empty result has no Mode key, unlike the GetCardList empty
                            ' result.
                            oDic.Add(New List(Of POSMenu), "MenuList")
                            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                            Exit Sub
                        Case Else
                            ' Example: 12 entries give a progress total of 14.
                            mProgressMaxCount = lNowCount + 2
                            ' Type 6, index 3, parameter 0 with no payload starts the upload.
                            CreateFrame(6, 3, 0)
                            CommandNex()
                            oRtn.SendNew = True
                            ProgressAdd(oEvents)
                    End Select
                End If
            Else
                ' The 2-byte end packet with parameter 255.
                If CheckDataType(oData, 6, 3, 255, 2) Then '上传成功
                    Dim lNowCount As UInt32 = ModTool.ByteToInt32(oData.CmdData)
                    Dim oDic As New Collection
                    oDic.Add(lNowCount, "uploadCount")
                    Dim lM As New List(Of POSMenu)(lNowCount)
                    Dim lMB() As POSMenu
                    ' Menu entries are 64 bytes each, behind the packet's 2-byte count.
                    Dim iStep As Integer = 64
                    For I As Integer = 0 To mDatabuf.Count - 1
                        Dim mByte() As Byte = mDatabuf(I)
                        lNowCount = ModTool.ByteToInt32(mByte, 0, 2)
                        Dim iByteStep As Integer = 2
                        ' Sized to the packet's stated count. It is trimmed below if the packet is
                        ' shorter.
                        ReDim lMB(lNowCount - 1)
                        Dim iIndex As Int32 = 0
                        Dim iNext As Boolean
                        For K As Int32 = 0 To lNowCount - 1
                            ' Example: a packet with count 2 needs 2 + 2 × 64 = 130 bytes for both
                            ' entries.
                            iNext = mByte.Length >= iByteStep + iStep
                            If iNext Then
                                lMB(K) = New POSMenu
                                lMB(K).SetBytes(ModTool.copyOfRange(mByte, iByteStep, iStep))
                                iIndex = iIndex + 1
                                iByteStep += iStep
                            Else
                                Exit For
                            End If
                        Next
                        If lMB.Length > iIndex Then
                            ReDim Preserve lMB(iIndex - 1)
                        End If
                        lM.AddRange(lMB)
                    Next
                    oDic.Add(lM, "MenuList")
                    oDic.Add(mParValue, "Mode")
                    oRtn.Over = True
                    mOver = oRtn.Over
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                    Return
                ElseIf oData.CmdType = 54 And oData.CmdIndex = 3 And oData.CmdPar = 0 Then
                    Dim mBuf() As Byte = oData.CmdData
                    Dim lCount As UInt32 = ModTool.ByteToInt32(mBuf, 0, 2)
                    mDatabuf.Add(oData.CmdData)
                    ' Progress grows by the packet's entry count.
                    ProgressAdd(oEvents, lCount)
                    mSendTime = Date.Now
                End If
            End If
        End Sub

#End Region

#Region "NEX-00:E6-00-35"
        ''' <summary>
        ''' The menu code is brought to 8 hex digits, giving 4 bytes. The reply is a 64-byte entry;
        ''' all 0xFF in the first four bytes means not found, and Nothing is reported.
        ''' </summary>
        Public Function GetMenu(ByVal sMenuCode As String) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetMenu
            sMenuCode = ModTool.CheckHexLen(sMenuCode, 8)
            ' Parameter 1 of index 3 with the 4-byte code.
            CreateFrame(6, 3, 1, 4, ModTool.HexToByte(sMenuCode))
            Return True
        End Function
        Public Sub GetMenu_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 64 bytes, one menu entry.
            oRtn.Over = CheckDataType(oData, 6, 3, 1, 64)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim nok As Boolean = False
            For I As Integer = 0 To 3
                If mByte(I) <> 255 Then
                    nok = True
                    Exit For
                End If
            Next
            If nok Then
                Dim lM As New POSMenu
                ' POSMenu.SetBytes parses the full 64-byte entry.
                lM.SetBytes(mByte)
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lM)
            Else
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
            End If
        End Sub
#End Region

#Region "NEX-00:E6-00-37"
        ''' <summary>
        ''' Sends menu entries two per frame: a count byte plus 64 bytes each, so a full frame is
        ''' 129 bytes. Example: 5 entries give frames of 2, 2 and 1 entries, the last 65 bytes long.
        ''' </summary>
        Public Function WriteMenuList(ByVal oMenuList As List(Of POSMenu)) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdWriteMenuList
            ' mParValue holds the list until the last acknowledgment clears it.
            mParValue = oMenuList
            ' Two entries per frame, since each is 64 bytes.
            Dim iMaxCount As Int32 = 2
            Dim iDataLen As Int32 = 64
            Dim iCount As Int32 = 0
            Dim iIndex As Int32 = 0
            ' 129 elements: the count byte plus 2 × 64.
            Dim mBuf(iDataLen * iMaxCount) As Byte
            System.Array.Clear(mBuf, 0, mBuf.Length)
            iIndex = 1
            For I As Int32 = 0 To oMenuList.Count - 1
                Dim lMenu As POSMenu = oMenuList(I)
                ' Copies 64 bytes of each entry's GetBytes.
                System.Array.Copy(lMenu.GetBytes, 0, mBuf, iIndex, iDataLen)
                iIndex += iDataLen
                iCount += 1
                If iCount = iMaxCount Then
                    mBuf(0) = iCount
                    ' A full frame sends all 129 bytes.
                    CreateFrame(6, 4, 0, mBuf.Length, mBuf)
                    System.Array.Clear(mBuf, 0, mBuf.Length)
                    iCount = 0
                    iIndex = 1
                ElseIf (I + 1 = oMenuList.Count) Then '上行最后一行
                    mBuf(0) = iCount
                    iIndex = 1 + (iCount * iDataLen)
                    ' The last frame with one entry is 65 bytes long.
                    CreateFrame(6, 4, 0, iIndex, ModTool.copyOfRange(mBuf, 0, iIndex))
                End If
            Next

            mProgressValue = 0
            ' Progress counts entries, and each reply adds the count byte of the frame it answers.
            mProgressMaxCount = oMenuList.Count
            mDatabuf.Clear()
            Return True
        End Function

        Public Sub WriteMenuList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            Dim bAchieve As Boolean, bFinish As Long = 0
            ' Plain acknowledgment.
            If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
                bAchieve = True
            ElseIf oData.CmdType = 54 And oData.CmdIndex = 4 And oData.CmdPar = 255 Then
                mDatabuf.Add(oData.CmdData)
                bAchieve = True
            End If
            If mActivityPacket.Data.CmdIndex = 4 Then
                ' Count byte of the frame being answered: 1 or 2.
                bFinish = mActivityPacket.Data.CmdData(0)
                ProgressAdd(oEvents, bFinish)
            End If
            If bAchieve Then
                If mProgressValue = mProgressMaxCount Then
                    oRtn.Over = True
                    mOver = True
                    ' Clears any frames still queued.
                    mPacketDataList.Clear()
                    mParValue = Nothing
                    ' Returned entries are read as 4-byte menu codes after the count byte, not as
                    ' full 64-byte entries.
                    Dim oMenuList As New List(Of POSMenu)(mDatabuf.Count * 2)
                    Dim mMenu() As POSMenu
                    Dim iOut As Integer = 1, iIn As Integer = 4
                    Dim mByte() As Byte
                    For I As Integer = 0 To mDatabuf.Count - 1
                        mByte = mDatabuf(I)
                        ReDim mMenu(mByte(0) - 1)
                        iOut = 1
                        For K As Integer = 0 To mByte(0) - 1
                            mMenu(K) = New POSMenu
                            ' SetCodeByte fills only the code of each new POSMenu.
                            mMenu(K).SetCodeByte(ModTool.copyOfRange(mByte, iOut, iIn))
                            iOut = iOut + iIn
                        Next
                        oMenuList.AddRange(mMenu)
                    Next
                    mDatabuf.Clear()
                    ' The event payload is the list of code-only entries.
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oMenuList)
                Else
                    oRtn.SendNew = True
                    ' Sends the next queued frame.
                    CommandNex()
                End If
            End If
        End Sub
#End Region

#Region "NEX-00:E6-00-39"
        ''' <summary>
        ''' Deletes menu entries by their 4-byte code, 20 per frame, so a full frame is 81 bytes.
        ''' </summary>
        Public Function DeleteMenuList(ByVal oMenuList As List(Of POSMenu)) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdDeleteMenuList
            ' mParValue holds the list until the command ends.
            mParValue = oMenuList
            Dim iMaxCount As Int32 = mNameMax
            Dim iDataLen As Int32 = 4
            Dim iCount As Int32 = 0
            Dim iIndex As Int32 = 0
            ' 81 elements: the count byte plus 20 four-byte codes.
            Dim mBuf(iDataLen * iMaxCount) As Byte
            System.Array.Clear(mBuf, 0, mBuf.Length)
            iIndex = 1
            For I As Int32 = 0 To oMenuList.Count - 1
                Dim lMenu As POSMenu = oMenuList(I)
                ' GetCodeByte supplies each entry's 4-byte code.
                System.Array.Copy(lMenu.GetCodeByte, 0, mBuf, iIndex, iDataLen)
                iIndex += iDataLen
                iCount += 1
                If iCount = iMaxCount Then
                    mBuf(0) = iCount
                    CreateFrame(6, 5, 0, mBuf.Length, mBuf)
                    System.Array.Clear(mBuf, 0, mBuf.Length)
                    iCount = 0
                    iIndex = 1
                ElseIf (I + 1 = oMenuList.Count) Then '上行最后一行
                    mBuf(0) = iCount
                    iIndex = 1 + (iCount * iDataLen)
                    ' The short last frame is 1 + count × 4 bytes.
                    CreateFrame(6, 5, 0, iIndex, ModTool.copyOfRange(mBuf, 0, iIndex))
                End If
            Next
            ' Progress counts frames, as in DeleteCardList.
            mProgressMaxCount = mPacketDataList.Count
            mDatabuf.Clear()
            Return True
        End Function

        Public Sub DeleteMenuList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            Dim bAchieve As Boolean
            ' Only plain acknowledgments count.
            If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
                bAchieve = True
            End If
            If bAchieve Then
                If mProgressValue = mProgressMaxCount Then
                    oRtn.Over = True
                    mOver = True
                    mPacketDataList.Clear()
                    mParValue = Nothing
                    ' A finished delete reports Nothing.
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
                    Return
                Else
                    oRtn.SendNew = True
                    CommandNex()
                    ProgressAdd(oEvents)
                End If
            End If
        End Sub
#End Region

#Region "NEX-00:E8-00-39"
        Public Function ReadCardTypeInfo() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadCardTypeInfo
            ' Type 8 groups the card type commands in the same index pattern as cards.
            CreateFrame(8, 1, 0)
            Return True
        End Function
        Public Sub ReadCardTypeInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 4 bytes, parsed by AnalyzeCardTypeInfo.
            oRtn.Over = CheckDataType(oData, 8, 1, 0, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As Collection = AnalyzeCardTypeInfo(oData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        Private Function AnalyzeCardTypeInfo(ByVal oData As IMPacketData) As Collection
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            ' The same two 2-byte counts as AnalyzeCardInfo.
            oDic.Add(ModTool.ByteToInt32(mByte, 0, 2), "MaxCount")
            oDic.Add(ModTool.ByteToInt32(mByte, 2, 2), "NowCount")
            oDic.Add(mByte.Clone, "ByteData")
            Return oDic
        End Function
#End Region

#Region "NEX-00:E8-00-3B"
        Public Function ClearCardType() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearCardType
            ' Index 2 under type 8 with no payload.
            CreateFrame(8, 2, 0)
            Return True
        End Function
        Public Sub ClearCardType_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the clear.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
#End Region

#Region "NEX-00:E8-00-3D"
        ''' <summary>
        ''' Same two-phase read as GetCardList, for 8-byte card type entries.
        ''' </summary>
        Public Function GetCardTypeList() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetCardTypeList
            mProgressMaxCount = 2
            ' The same count request ReadCardTypeInfo sends.
            CreateFrame(8, 1, 0)
            Return True
        End Function

        Public Sub GetCardTypeList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            If mProgressValue = 1 Then
                ' While mProgressValue is 1, only the 4-byte count reply is acted on.
                If CheckDataType(oData, 8, 1, 0, 4) Then
                    Dim oDic As Collection = AnalyzeCardTypeInfo(oData)
                    Dim lNowCount As UInt32 = oDic("NowCount")
                    Select Case lNowCount
                        Case Is = 0
                            oRtn.Over = True
                            mOver = oRtn.Over
                            oDic = Nothing
                            oDic = New Collection
                            oDic.Add(0, "uploadCount")
                            ' The empty result has no Mode key.
                            oDic.Add(New List(Of POSCardType), "CardTypeList")
                            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                            Exit Sub
                        Case Else
                            mProgressMaxCount = lNowCount + 2
                            ' Type 8, index 3, parameter 0 with no payload starts the upload.
                            CreateFrame(8, 3, 0)
                            CommandNex()
                            oRtn.SendNew = True
                            ProgressAdd(oEvents)
                    End Select
                End If
            Else
                ' The 2-byte end packet with parameter 255.
                If CheckDataType(oData, 8, 3, 255, 2) Then '上传成功
                    Dim lNowCount As UInt32 = ModTool.ByteToInt32(oData.CmdData)
                    Dim oDic As New Collection
                    oDic.Add(lNowCount, "uploadCount")
                    Dim lCT As New List(Of POSCardType)(lNowCount)
                    Dim lCTB() As POSCardType
                    ' Each card type entry is 8 bytes, the same size as a card.
                    Dim iStep As Integer = 8
                    Dim iIndex As Int32 = 0
                    For I As Integer = 0 To mDatabuf.Count - 1
                        Dim mByte() As Byte = mDatabuf(I)
                        lNowCount = ModTool.ByteToInt32(mByte, 0, 2)
                        Dim iByteStep As Integer = 2
                        ReDim lCTB(lNowCount - 1)
                        iIndex = 0
                        Dim iNext As Boolean
                        For K As Int32 = 0 To lNowCount - 1
                            ' The same length guard as in GetCardList: a short packet stops
                            ' parsing.
                            iNext = mByte.Length >= iByteStep + iStep
                            If iNext Then
                                lCTB(K) = New POSCardType
                                lCTB(K).SetBytes(ModTool.copyOfRange(mByte, iByteStep, iStep))
                                iIndex = iIndex + 1
                                iByteStep += iStep
                            Else
                                Exit For
                            End If
                        Next
                        If lCTB.Length > iIndex Then
                            ReDim Preserve lCTB(iIndex - 1)
                        End If
                        lCT.AddRange(lCTB)
                    Next
                    oDic.Add(lCT, "CardTypeList")
                    ' Mode comes from mParValue.
                    oDic.Add(mParValue, "Mode")
                    oRtn.Over = True
                    mOver = oRtn.Over
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                    Return
                ElseIf oData.CmdType = 56 And oData.CmdIndex = 3 And oData.CmdPar = 0 Then
                    Dim mBuf() As Byte = oData.CmdData
                    Dim lCount As UInt32 = ModTool.ByteToInt32(mBuf, 0, 2)
                    mDatabuf.Add(oData.CmdData)
                    ' Progress grows by the packet's entry count.
                    ProgressAdd(oEvents, lCount)
                    mSendTime = Date.Now
                End If
            End If
        End Sub

#End Region

#Region "NEX-00:E8-00-3F"
        ''' <summary>
        ''' Looks up one card type by its one-byte number. An 8-byte reply with all 0xFF in the
        ''' first four bytes means not found, and Nothing is reported.
        ''' </summary>
        Public Function GetCardType(ByVal iCardType As Byte) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetCardType
            ' Parameter 1 of index 3 with the one-byte type number.
            CreateFrame(8, 3, 1, 1, New Byte() {iCardType})
            Return True
        End Function
        Public Sub GetCardType_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 8 bytes, one card type entry.
            oRtn.Over = CheckDataType(oData, 8, 3, 1, 8)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim mByte() As Byte = oData.CmdData
            Dim nok As Boolean = False
            For I As Integer = 0 To 3
                If mByte(I) <> 255 Then
                    nok = True
                    Exit For
                End If
            Next
            If nok Then
                Dim lT As New POSCardType
                ' POSCardType.SetBytes parses the whole entry.
                lT.SetBytes(mByte)
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, lT)
            Else
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
            End If
        End Sub
#End Region

#Region "NEX-00:E8-00-41"
        ''' <summary>
        ''' Sends 8-byte card type entries, 20 per frame, so a full frame is 161 bytes.
        ''' </summary>
        Public Function WriteCardTypeList(ByVal oCardTypeList As List(Of POSCardType)) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdWriteCardTypeList
            ' mParValue holds the list until the command ends.
            mParValue = oCardTypeList
            Dim iMaxCount As Int32 = mNameMax
            Dim iDataLen As Int32 = 8
            Dim iCount As Int32 = 0
            Dim iIndex As Int32 = 0
            ' 161 elements: the count byte plus 20 × 8.
            Dim mBuf(iDataLen * iMaxCount) As Byte
            System.Array.Clear(mBuf, 0, mBuf.Length)
            iIndex = 1

            For I As Int32 = 0 To oCardTypeList.Count - 1
                Dim lCT As POSCardType = oCardTypeList(I)
                ' Copies 8 bytes of each entry's GetBytes.
                System.Array.Copy(lCT.GetBytes, 0, mBuf, iIndex, iDataLen)
                iIndex += iDataLen
                iCount += 1
                If iCount = iMaxCount Then
                    mBuf(0) = iCount
                    CreateFrame(8, 4, 0, mBuf.Length, mBuf)
                    System.Array.Clear(mBuf, 0, mBuf.Length)
                    iCount = 0
                    iIndex = 1
                ElseIf (I + 1 = oCardTypeList.Count) Then '上行最后一行
                    mBuf(0) = iCount
                    iIndex = 1 + (iCount * iDataLen)
                    ' The short last frame is 1 + count × 8 bytes.
                    CreateFrame(8, 4, 0, iIndex, ModTool.copyOfRange(mBuf, 0, iIndex))
                End If
            Next

            mProgressValue = 0
            ' Progress counts entries.
            mProgressMaxCount = oCardTypeList.Count
            mDatabuf.Clear()
            Return True
        End Function

        Public Sub WriteCardTypeList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            Dim bAchieve As Boolean, bFinish As Long = 0
            ' Plain acknowledgment.
            If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
                bAchieve = True
            ElseIf oData.CmdType = 56 And oData.CmdIndex = 4 And oData.CmdPar = 255 Then
                mDatabuf.Add(oData.CmdData)
                bAchieve = True
            End If
            If mActivityPacket.Data.CmdIndex = 4 Then
                ' Count byte of the frame being answered.
                bFinish = mActivityPacket.Data.CmdData(0)
                ProgressAdd(oEvents, bFinish)
            End If
            If bAchieve Then
                If mProgressValue = mProgressMaxCount Then
                    oRtn.Over = True
                    mOver = True
                    ' Clears any frames still queued.
                    mPacketDataList.Clear()
                    mParValue = Nothing
                    Dim oCardTypeList As New List(Of POSCardType)(mDatabuf.Count * mNameMax)
                    Dim mCT() As POSCardType
                    ' Returned entries are one byte each: the card type number.
                    Dim iOut As Integer = 1, iIn As Integer = 1
                    Dim mByte() As Byte
                    For I As Integer = 0 To mDatabuf.Count - 1
                        mByte = mDatabuf(I)
                        ReDim mCT(mByte(0) - 1)
                        iOut = 1
                        For K As Integer = 0 To mByte(0) - 1
                            mCT(K) = New POSCardType
                            ' Each returned byte becomes the CardType of a new POSCardType. No
                            ' other field is set.
                            mCT(K).CardType = mByte(iOut)
                            iOut = iOut + iIn
                        Next
                        oCardTypeList.AddRange(mCT)
                    Next
                    mDatabuf.Clear()
                    ' The event payload is the list of type-number-only entries.
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oCardTypeList)
                Else
                    oRtn.SendNew = True
                    ' Sends the next queued frame.
                    CommandNex()
                End If
            End If
        End Sub
#End Region

#Region "NEX-00:E8-00-43"
        ''' <summary>
        ''' Deletes card types by their one-byte number, 150 per frame, so a full frame is 151
        ''' bytes. Example: 320 types give frames of 150, 150 and 20, the last 21 bytes long.
        ''' </summary>
        Public Function DeleteCardTypeList(ByVal oCardTypeList As List(Of POSCardType)) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdDeleteCardTypeList
            ' mParValue holds the list until the command ends.
            mParValue = oCardTypeList
            Dim iMaxCount As Int32 = 150
            Dim iDataLen As Int32 = 1
            Dim iCount As Int32 = 0
            Dim iIndex As Int32 = 0
            ' 151 elements: the count byte plus 150 one-byte numbers.
            Dim mBuf(iDataLen * iMaxCount) As Byte
            System.Array.Clear(mBuf, 0, mBuf.Length)
            iIndex = 1
            For I As Int32 = 0 To oCardTypeList.Count - 1
                Dim lCT As POSCardType = oCardTypeList(I)
                ' Only the CardType byte is sent for each entry.
                mBuf(iIndex) = lCT.CardType
                iIndex += iDataLen
                iCount += 1
                If iCount = iMaxCount Then
                    mBuf(0) = iCount
                    ' A full frame sends all 151 bytes.
                    CreateFrame(8, 5, 0, mBuf.Length, mBuf)
                    System.Array.Clear(mBuf, 0, mBuf.Length)
                    iCount = 0
                    iIndex = 1
                ElseIf (I + 1 = oCardTypeList.Count) Then '上行最后一行
                    mBuf(0) = iCount
                    iIndex = 1 + (iCount * iDataLen)
                    ' The short last frame is 1 + count bytes long.
                    CreateFrame(8, 5, 0, iIndex, ModTool.copyOfRange(mBuf, 0, iIndex))
                End If
            Next
            ' Progress counts frames.
            mProgressMaxCount = mPacketDataList.Count
            mDatabuf.Clear()
            Return True
        End Function

        Public Sub DeleteCardTypeList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            Dim bAchieve As Boolean
            ' Only plain acknowledgments count.
            If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
                bAchieve = True
            End If
            If bAchieve Then
                If mProgressValue = mProgressMaxCount Then
                    oRtn.Over = True
                    mOver = True
                    mPacketDataList.Clear()
                    mParValue = Nothing
                    ' A finished delete reports Nothing.
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
                    Return
                Else
                    oRtn.SendNew = True
                    CommandNex()
                    ProgressAdd(oEvents)
                End If
            End If
        End Sub
#End Region

#Region "NEX-00:EC-00-43"
        ''' <summary>
        ''' Parses one record pushed while watching. bData starts with 4 bytes that are dropped
        ''' before the record body is parsed. Record codes other than 1 and 2, or a type with no
        ''' known length, return False and leave oRecord unset.
        ''' </summary>
        Public Overrides Function WatchRecordDecompile(iRecordCode As Int32, bData As Byte(), ByRef oRecord As Record) As Boolean
            ' Device number 1 maps to card records and 2 to system records.
            Dim iRecordType As Record.eRecordType = GetRecordTypeOnNum(iRecordCode)
            ' Compared against the -1 that GetRecordTypeOnNum returns for an unknown number.
            If iRecordType = -1 Then Return False
            Dim mRecordType As Type = GetType(Record)
            ' mRecordType is passed ByRef and comes back as the concrete record class.
            Dim iLen As Integer = GetRecordLen(iRecordType, mRecordType)
            If iLen = 0 Then Return False
            Dim bBuf() As Byte = ModTool.copyOfRange(bData, 0, 4)
            ' Example: 39 bytes in give a 35-byte card record body, taken from offset 4.
            bData = ModTool.copyOfRange(bData, 4, bData.Length - 4)
            ' The concrete class comes from GetRecordLen: POS_CardRecord or POS_SystemRecord.
            oRecord = Activator.CreateInstance(mRecordType)
            ' SetBytes receives the record type and the body without the 4-byte prefix.
            oRecord.SetBytes(iRecordType, bData)
            Return True
        End Function
#End Region

#Region "NEX-00:E9-00-45"
        Public Function GetRecordInfo() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetRecordInfo
            ' Type 9 groups the record commands: index 1 reads the index block, 2 clears, 3 moves
            ' pointers and 4 reads records.
            CreateFrame(9, 1, 0)
            Return True
        End Function
        Public Sub GetRecordInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 32 bytes: the two 16-byte blocks.
            oRtn.Over = CheckDataType(oData, 9, 1, 0, 32)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As Collection = AnalyzeRecordInfo(oData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        ''' <summary>
        ''' The 32-byte index reply holds two 16-byte blocks, card records first, then system
        ''' records. Each block has four 4-byte values: capacity, begin serial, newest serial and
        ''' upload pointer. Keys are the record mode key followed by the field name.
        ''' </summary>
        Private Function AnalyzeRecordInfo(ByVal oData As DESPacketData) As Collection
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            Dim iStep As Integer = 16
            Dim bBuf(15) As Byte
            Dim iIndex As Integer = 0
            Dim lKey As String = String.Empty
            Dim lMaxCount As UInt32, lNewRecord As UInt32, lUploadAddr As UInt32, lBeginAddr As UInt32, lNewCount As UInt32
            For I As Int32 = 0 To 1
                System.Array.Copy(mByte, iIndex, bBuf, 0, iStep)
                iIndex = iIndex + iStep
                ' I + 1 is the device number, 1 then 2, turned into the record type and then its
                ' key text.
                lKey = ConnectMain.GetRecordModeKey(GetRecordTypeOnNum(I + 1))
                ' Capacity from bytes 0 to 3 of the block.
                lMaxCount = ModTool.ByteToInt32(bBuf, 0, 4)
                lBeginAddr = ModTool.ByteToInt32(bBuf, 4, 4)
                lNewRecord = ModTool.ByteToInt32(bBuf, 8, 4)
                lUploadAddr = ModTool.ByteToInt32(bBuf, 12, 4)
                ' Example: begin 100, upload pointer 50 and newest 180 give upload pointer 100 and
                ' NewRecord 80. Serials before the begin serial are never counted as new.
                If lUploadAddr < lBeginAddr Then lUploadAddr = lBeginAddr
                ' A pointer past the newest serial yields 0 rather than a negative result, which
                ' the UInt32 subtraction could not hold.
                If lUploadAddr > lNewRecord Then
                    lNewCount = 0
                Else
                    lNewCount = lNewRecord - lUploadAddr
                End If
                oDic.Add(lMaxCount, lKey & "MaxCount")
                ' RecordAddr is the newest serial, while NewRecord below is the computed count of
                ' records not yet uploaded.
                oDic.Add(lNewRecord, lKey & "RecordAddr")
                ' UploadAddr is stored after being raised to the begin serial, not as the device
                ' reported it.
                oDic.Add(lUploadAddr, lKey & "UploadAddr")
                oDic.Add(lBeginAddr, lKey & "BeginAddr")
                oDic.Add(lNewCount, lKey & "NewRecord")
            Next
            Return oDic
        End Function

        ''' <summary>
        ''' Device numbering of record types: 1 for card records, 2 for system records. Any other
        ''' number returns -1, which callers treat as unknown.
        ''' </summary>
        Private Function GetRecordTypeOnNum(ByVal i As Short) As Record.eRecordType
            ' Only elements 1 and 2 are used, so the device number indexes the array directly.
            Dim iW(2) As Record.eRecordType
            If i >= 1 And i <= 2 Then
                iW(1) = Record.eRecordType.eCardRecord
                iW(2) = Record.eRecordType.eSystemRecord
                Return iW(i)
            Else
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Inverse of GetRecordTypeOnNum. Types other than the two mapped ones give 0. The enum
        ''' value must lie in 0 to 10 to index the table.
        ''' </summary>
        Private Function GetRecordNumOnType(ByVal iType As Record.eRecordType) As Byte
            ' Eleven slots, 0 to 10, default 0.
            Dim iW(10) As Byte
            iW(Record.eRecordType.eCardRecord) = 1
            iW(Record.eRecordType.eSystemRecord) = 2
            Return iW(iType)
        End Function
#End Region

#Region "NEX-00:E9-00-47"
        Public Function ClearAllRecord() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearAllRecord
            ' Index 2 under type 9, parameter 0 with no payload, clears all records.
            CreateFrame(9, 2, 0)
            Return True
        End Function
        Public Sub ClearAllRecord_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the clear.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
#End Region

#Region "NEX-00:E9-00-49"
        ''' <summary>
        ''' The record type travels as its one-byte device number from GetRecordNumOnType.
        ''' </summary>
        Public Function ClearRecordOnly(ByVal iRecordMode As Record.eRecordType) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearRecordOnly
            ' mParValue keeps the type, and the handler passes it to IsOKData.
            mParValue = iRecordMode
            ' Parameter 1 of index 2 clears one record type, sent as its device number.
            CreateFrame(9, 2, 1, 1, New Byte() {GetRecordNumOnType(iRecordMode)})
            Return True
        End Function

        Public Sub ClearRecordOnly_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' The stored record type is passed to IsOKData together with the reply.
            oRtn.Over = IsOKData(oEvents, oData, mParValue)
            mOver = oRtn.Over
        End Sub
#End Region

#Region "NEX-00:E9-00-4B"
        Public Function ClearRecordBeginNum(ByVal iRecordMode As Record.eRecordType) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearRecordBeginNum
            mParValue = iRecordMode
            ' Parameter 2 of index 2, with the type as its device number.
            CreateFrame(9, 2, 2, 1, New Byte() {GetRecordNumOnType(iRecordMode)})
            Return True
        End Function

        Public Sub ClearRecordBeginNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' IsOKData receives the stored record type.
            oRtn.Over = IsOKData(oEvents, oData, mParValue)
            mOver = oRtn.Over
        End Sub
#End Region

        Public Function ResetRecordBeginNum(ByVal iRecordMode As Record.eRecordType) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdResetRecordBeginNum
            mParValue = iRecordMode
            ' Parameter 3 of index 2, with the type as its device number.
            CreateFrame(9, 2, 3, 1, New Byte() {GetRecordNumOnType(iRecordMode)})
            Return True
        End Function

        Public Sub ResetRecordBeginNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' IsOKData receives the stored record type.
            oRtn.Over = IsOKData(oEvents, oData, mParValue)
            mOver = oRtn.Over
        End Sub

#Region "NEX-00:E9-00-4D"
        ''' <summary>
        ''' Moves the device's upload pointer for one record type. The frame is 5 bytes: type number
        ''' and a 4-byte serial. mParValue keeps the type and is passed to IsOKData with the reply.
        ''' </summary>
        Public Function UpdateReocrdFlag(ByVal iRecordMode As Record.eRecordType, ByVal lUpdateAddr As UInt32) As Boolean
            Dim bBuf(4) As Byte
            bBuf(0) = GetRecordNumOnType(iRecordMode)
            ' Copies 4 bytes from index 0 of the source into index 1 of bBuf.
            System.Array.Copy(ModTool.Int32ToByte(lUpdateAddr), 0, bBuf, 1, 4)
            mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdFlag
            mParValue = iRecordMode
            ' Index 3 under type 9, parameter 0, with 5 bytes.
            CreateFrame(9, 3, 0, 5, bBuf)
            Return True
        End Function

        Public Sub UpdateReocrdFlag_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' IsOKData receives the stored record type.
            oRtn.Over = IsOKData(oEvents, oData, mParValue)
            mOver = oRtn.Over
        End Sub
#End Region

        ''' <summary>
        ''' Same 5-byte layout as UpdateReocrdFlag, sent with parameter 1.
        ''' </summary>
        Public Function UpdateReocrdBeginNum(ByVal iRecordMode As Record.eRecordType, ByVal lBeginNum As UInt32) As Boolean
            Dim bBuf(4) As Byte
            bBuf(0) = GetRecordNumOnType(iRecordMode)
            ' The 4-byte serial goes to bytes 1 to 4.
            System.Array.Copy(ModTool.Int32ToByte(lBeginNum), 0, bBuf, 1, 4)
            mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdBeginNum
            mParValue = iRecordMode
            CreateFrame(9, 3, 1, 5, bBuf)
            Return True
        End Function

        Public Sub UpdateReocrdBeginNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' IsOKData receives the stored record type.
            oRtn.Over = IsOKData(oEvents, oData, mParValue)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' Same 5-byte layout as UpdateReocrdFlag, sent with parameter 2. The serial argument keeps
        ''' the name lBeginNum.
        ''' </summary>
        Public Function UpdateReocrdEndNum(ByVal iRecordMode As Record.eRecordType, ByVal lBeginNum As UInt32) As Boolean
            Dim bBuf(4) As Byte
            bBuf(0) = GetRecordNumOnType(iRecordMode)
            ' The same byte layout, with the serial at bytes 1 to 4.
            System.Array.Copy(ModTool.Int32ToByte(lBeginNum), 0, bBuf, 1, 4)
            mCommandCode = ConnectMain.eCommandCode.cmdUpdateReocrdEndNum
            mParValue = iRecordMode
            CreateFrame(9, 3, 2, 5, bBuf)
            Return True
        End Function

        Public Sub UpdateReocrdEndNum_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' IsOKData receives the stored record type.
            oRtn.Over = IsOKData(oEvents, oData, mParValue)
            mOver = oRtn.Over
        End Sub

#Region "NEX-00:E9-00-51"
        ''' <summary>
        ''' Single read of lCount records starting at lBeginAddr. It uses the 7-byte request layout,
        ''' with no splitting into batches and no upload-pointer update afterwards.
        ''' </summary>
        Public Function ReadRecordOnFlay(ByVal iRecordMode As Record.eRecordType, ByVal lBeginAddr As UInt32, ByVal lCount As UInt16) As Boolean
            Dim lDataBuf(6) As Byte
            lDataBuf(0) = GetRecordNumOnType(iRecordMode)
            System.Array.Copy(ModTool.Int32ToByte(lBeginAddr), 0, lDataBuf, 1, 4)
            ' The record count fills bytes 5 and 6.
            System.Array.Copy(ModTool.Int16ToByte(lCount), 0, lDataBuf, 5, 2)
            ' The progress total is the requested count, since each data packet adds its record
            ' count.
            mProgressMaxCount = lCount
            mCommandCode = ConnectMain.eCommandCode.cmdReadRecordOnFlay
            ' mParValue keeps the type so GetRecordList can parse the stored packets in the end
            ' handler.
            mParValue = iRecordMode
            CreateFrame(9, 4, 0, 7, lDataBuf)
            Return True
        End Function
        Public Sub ReadRecordOnFlay_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Data packets, type 57 (&H39), are stored without any check on their serials, unlike
            ' in ReadRecord.
            If oData.CmdType = 57 And oData.CmdIndex = 4 And oData.CmdPar = 0 Then
                Dim oDataBuf As Byte() = oData.CmdData
                mSendTime = Now
                mDatabuf.Add(oDataBuf)
                ' Progress advances by the record count in byte 0 of each data packet.
                Dim lCount As Int64 = oDataBuf(0)
                ProgressAdd(oEvents, lCount)
                Return
            ElseIf oData.CmdType = 57 And oData.CmdIndex = 4 And oData.CmdPar = 255 And oData.DataLen = 2 Then
                Dim oDic As New Collection
                ' The records come back in arrival order. Nothing sorts them here.
                Dim lR As List(Of Record) = GetRecordList()
                oDic.Add(mParValue, "RecordType")
                oDic.Add(lR, "Record")
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                oRtn.Over = True
                mOver = True
            End If
        End Sub

        ''' <summary>
        ''' Record size and class per type: card records are 35 bytes as POS_CardRecord, system
        ''' records 8 bytes as POS_SystemRecord. Any other type returns 0 and leaves oType as passed
        ''' in.
        ''' </summary>
        Private Function GetRecordLen(ByVal iRecordMode As Record.eRecordType, ByRef oType As Type) As Int16
            Select Case iRecordMode
                Case Record.eRecordType.eCardRecord
                    oType = GetType(POS_CardRecord)
                    ' Card record body size in bytes.
                    Return 35
                Case Record.eRecordType.eSystemRecord
                    oType = GetType(POS_SystemRecord)
                    ' System record body size in bytes.
                    Return 8
            End Select
            Return 0
        End Function

        ''' <summary>
        ''' Rebuilds records from mDatabuf. Each packet has a count byte, a 4-byte first serial, and
        ''' then fixed-size records from byte 5: 35 bytes for card records, 8 for system records.
        ''' Example: a card-record packet with count 3 and serial 200 yields records 200, 201 and
        ''' 202 from bytes 5 to 39, 40 to 74 and 75 to 109.
        ''' </summary>
        Private Function GetRecordList() As List(Of Record)
            ' The capacity assumes about 25 records per packet.
            Dim lRL As New List(Of Record)(mDatabuf.Count * 25)
            Dim iR As Record(), iSN As Integer = 0
            Dim lType As Type = GetType(Record)
            ' The record type comes from mParValue, which must be set first. lType is replaced by
            ' the concrete record class.
            Dim iRecordLen As Int32 = GetRecordLen(mParValue, lType)
            Dim mByte() As Byte, mBuf() As Byte, iBegin As Integer, iCount As Integer
            For I As Integer = 0 To mDatabuf.Count - 1
                mByte = mDatabuf(I)
                ' The count byte limits a packet to 255 records.
                iCount = mByte(0)
                ' Serial of the first record in the packet, from bytes 1 to 4.
                iSN = ModTool.ByteToInt32(mByte, 1, 4)
                iBegin = 5
                ' One buffer per packet, refilled for each record, so the same array object is
                ' passed to every SetBytes call of that packet.
                ReDim mBuf(iRecordLen - 1)
                ReDim iR(iCount - 1)
                For K As Int32 = 0 To iCount - 1
                    ' Copies record K from offset 5 + K × record length.
                    System.Array.Copy(mByte, iBegin, mBuf, 0, iRecordLen)
                    iR(K) = Activator.CreateInstance(lType)
                    ' EventNum gets the serial before SetBytes parses the body.
                    iR(K).EventNum = iSN
                    iR(K).SetBytes(mParValue, mBuf)
                    iBegin = iBegin + iRecordLen
                    ' Serials inside a packet are consecutive, starting from the packet's first
                    ' serial.
                    iSN += 1
                    ' Stops when the packet is too short to hold another whole record.
                    If iBegin + iRecordLen > mByte.Length Then Exit For
                Next
                ' Records are appended packet by packet, in arrival order.
                lRL.AddRange(iR)
            Next
            ' The buffer is emptied here, so one read can be turned into a list only once.
            mDatabuf.Clear()
            Return lRL
        End Function
#End Region

        ''' <summary>
        ''' Reads up to lCount records of one type in three stages tracked by mReadRecordStep. Stage
        ''' 1 asks for the index block, stage 2 collects the data packets, and stage 3 moves the
        ''' device's upload pointer past what was read. lCount 0 means every record not yet
        ''' uploaded.
        ''' </summary>
        Public Function ReadRecord(ByVal iRecordMode As Record.eRecordType, ByVal lCount As Int32) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadRecord
            ' The record type and count are kept in fields because the three stages run across
            ' several replies.
            mReadRecordMode = iRecordMode
            mReadRecordMaxCount = lCount
            ' Stage 1 is active until the index block arrives.
            mReadRecordStep = 1
            ' Provisional total only; ReadRecordStep1 replaces it once the real number of records
            ' is known.
            mProgressMaxCount = 1 + lCount
            ' Emptied so packets from an earlier read cannot mix in.
            mDatabuf.Clear()
            ' Sends the same index request as GetRecordInfo. The reply is handled by the Case 1
            ' branch of ReadRecord_Return, not by GetRecordInfo_Return.
            CreateFrame(9, 1, 0)
            Return True
        End Function

        Public Sub ReadRecord_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' A reply that matches none of the checks for the current stage is ignored, and the
            ' stage does not change.
            Select Case mReadRecordStep
                Case 1 '获取记录索引信息，如有1条以上才执行下一步。
                    ' The 32-byte block from type 9, index 1, parameter 0, the same one
                    ' GetRecordInfo reads.
                    If CheckDataType(oData, 9, 1, 0, 32) Then ReadRecordStep1(oEvents, oData, oRtn)
                Case 2
                    ' Data packet layout: byte 0 is the number of records in the packet, and bytes
                    ' 1 to 4 are the serial of the first one.
                    If oData.CmdType = 57 And oData.CmdIndex = 4 And oData.CmdPar = 0 Then
                        Dim iCount As Integer
                        Dim mRecordByte() As Byte = oData.CmdData
                        ' At most 255 records per packet, read as one count byte.
                        iCount = mRecordByte(0)
                        Dim lRecordNum As UInt32 = ModTool.ByteToInt32(mRecordByte, 1, 4)
                        '判断上传包序号必须与当前循环处理指针相同时才继续
                        If CheckRecordBeginNum(lRecordNum) Then
                            ' Only packets whose first serial passes CheckRecordBeginNum are
                            ' stored and counted toward progress. Others are ignored except for
                            ' the time stamp below.
                            mDatabuf.Add(oData.CmdData)
                            ' SetRecordNum is given the packet's first serial and its record
                            ' count.
                            SetRecordNum(lRecordNum, iCount)
                            ProgressAdd(oEvents, iCount)
                        End If
                        mSendTime = Now
                    ElseIf CheckDataType(oData, 9, 4, 255, 2) Then
                        If IsEndPacket() Then '数据上传完成,开始创建数据包。以得到的数据包数据创建数据VPRecord集合
                            ' CheckRecordNum is given the type number and the request size of 500.
                            ' A False result leads to stage 3.
                            If Not CheckRecordNum(mReadRecordModeByte, 500) Then '数据完整
                                ' Exit Select skips the CommandNex below, since ReadRecordStep3
                                ' sends its own frame.
                                ReadRecordStep3(oRtn)
                                Exit Select
                            End If
                        End If
                        ' Sends whatever frame is queued next: the following read request, or any
                        ' frame queued since for records that must be read again.
                        CommandNex()
                        oRtn.SendNew = True
                    End If
                Case 3
                    ' Records are parsed and reported only after a type-33 index-1 reply to the
                    ' upload-pointer update. Until then they stay in mDatabuf.
                    If oData.CmdType = 33 And oData.CmdIndex = 1 Then
                        Dim oDic As New Collection
                        ' GetRecordList takes the record type from mParValue, so it is set before
                        ' the call.
                        mParValue = mReadRecordMode
                        ' Parses and empties mDatabuf.
                        Dim lRecordList As List(Of Record) = GetRecordList()
                        ' mDatabuf holds packets in arrival order. Sorting by EventNum orders the
                        ' list by record serial, whichever request each packet answered.
                        lRecordList.Sort(Function(ByVal x As Record, ByVal y As Record) x.EventNum.CompareTo(y.EventNum))
                        oDic.Add(mParValue, "RecordType")
                        oDic.Add(lRecordList, "Record")
                        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                        ' The command ends only here, after the pointer update is acknowledged.
                        oRtn.Over = True
                        mOver = True
                        ' Drops the serial bookkeeping built in stage 1; the next ReadRecord
                        ' builds it again.
                        mRecordBeginNumList = Nothing
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Turns the index block into a batch of read requests of at most 500 records each. Worked
        ''' example: with upload pointer 100 and 1234 records wanted, requests start at 101 for 500,
        ''' at 601 for 500 and at 1101 for 234, and mRecordEndUploadAddr becomes 1334.
        ''' </summary>
        Private Sub ReadRecordStep1(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Parses both record types, though only the block for mReadRecordMode is used.
            Dim oDic As Collection = AnalyzeRecordInfo(oData)
            Dim lKey As String = ConnectMain.GetRecordModeKey(mReadRecordMode)
            ' Read from the Collection as Int64. The other three values are read as Int32.
            Dim lNewRecord As Int64 = oDic(lKey & "NewRecord")
            Dim lUploadAddr As Int32 = oDic(lKey & "UploadAddr")
            Dim lBeginAddr As Int32 = oDic(lKey & "BeginAddr")
            Dim lMaxCount As Int32 = oDic(lKey & "MaxCount")
            ' NewRecord is the gap between the upload pointer and the newest serial, as computed
            ' in AnalyzeRecordInfo. Zero ends the command here with an empty record list.
            If lNewRecord = 0 Then '没有资料上传
                oRtn.Over = True
                mOver = True
                oDic = New Collection
                Dim lR As New List(Of Record)
                oDic.Add(mReadRecordMode, "RecordType")
                oDic.Add(lR, "Record")
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                Return
            End If
            If lUploadAddr < lBeginAddr Then '上传指针小于开始索引，上传指针调整为与开始索引一致
                lUploadAddr = lBeginAddr
            End If
            If mReadRecordMaxCount = 0 Then '如果本次获取总数为0，则获取全部资料。
                ' Example: with 80 records not yet uploaded, a request count of 0 becomes 80.
                mReadRecordMaxCount = lNewRecord
            End If

            ' The request is capped at the number of records not yet uploaded and at the capacity
            ' the device reports for this record type.
            If mReadRecordMaxCount > lNewRecord Then
                ' Example: 1000 requested with 80 pending gives 80.
                mReadRecordMaxCount = lNewRecord
            End If
            If mReadRecordMaxCount > lMaxCount Then
                mReadRecordMaxCount = lMaxCount
            End If
            ' Records per read request. The count goes into a 2-byte field of the request.
            Dim lPacketMaxCount As Int32 = 500

            ' The upload pointer names the last record already uploaded, so reading starts one
            ' serial past it.
            lUploadAddr = lUploadAddr + 1
            ' Saved copy of the capped total. The loop below counts mReadRecordMaxCount down.
            Dim iReadRecordMaxCount As Int32 = mReadRecordMaxCount
            Dim lReadCount As Int32 = mReadRecordMaxCount
            ' Ceiling division: 1234 records give 2 full requests plus 1 partial one, 3 in all.
            Dim lDataCount As Int32 = lReadCount \ lPacketMaxCount
            If (lReadCount Mod lPacketMaxCount) > 0 Then
                lDataCount += 1
            End If
            Dim imBuf As Int32 = 0
            ' The expected serial range is registered before any request is sent. Stage 2 passes
            ' each packet's first serial through CheckRecordBeginNum before storing it.
            mRecordBeginNumList = New Dictionary(Of UInt32, Byte)(mReadRecordMaxCount)
            ' AddRecordNum registers the whole range, from the first serial to read through the
            ' requested count.
            AddRecordNum(lUploadAddr, mReadRecordMaxCount)
            ' Kept so that re-read requests and the stage 3 frame carry the same one-byte type
            ' number.
            mReadRecordModeByte = GetRecordNumOnType(mReadRecordMode)
            Dim lDataBuf() As Byte
            Dim mBuf() As Byte
            For I As Int32 = 1 To lDataCount
                ' imBuf is 500 for full requests and the remainder for the last one.
                imBuf = lPacketMaxCount
                If imBuf > lReadCount Then imBuf = lReadCount
                ' Request layout, 7 bytes: type number, 4-byte start serial, 2-byte record count.
                ReDim lDataBuf(6)
                lDataBuf(0) = mReadRecordModeByte
                mBuf = ModTool.Int32ToByte(lUploadAddr)
                System.Array.Copy(mBuf, 0, lDataBuf, 1, 4)
                mBuf = ModTool.Int16ToByte(imBuf)
                System.Array.Copy(mBuf, 0, lDataBuf, 5, 2)
                ' Index 4 under type 9, parameter 0, with the 7 bytes.
                CreateFrame(9, 4, 0, 7, lDataBuf)
                ' Example: after the first request the start serial moves from 101 to 601.
                lUploadAddr = lUploadAddr + imBuf
                mReadRecordMaxCount -= imBuf
                lReadCount = lReadCount - imBuf
                ' Both counters drop by the same amount, so either test ends the loop after the
                ' last partial request.
                If mReadRecordMaxCount <= 0 Then Exit For
                If lReadCount <= 0 Then Exit For
            Next
            lDataBuf = Nothing
            ' Serial of the last record requested. Stage 3 writes it to the device as the new
            ' upload pointer.
            mRecordEndUploadAddr = lUploadAddr - 1
            ' The loop used up mReadRecordMaxCount, so the requested total is restored before it
            ' sets the progress range.
            mReadRecordMaxCount = iReadRecordMaxCount
            ' Stage 2 handles the data packets and end packets of the queued requests.
            mReadRecordStep = 2
            ' Progress covers the index reply plus one step per record, since each data packet
            ' adds its record count.
            mProgressMaxCount = 1 + mReadRecordMaxCount
            mProgressValue = 2
            ' Capacity hint only; the list grows as packets arrive.
            mDatabuf = New List(Of Byte())(mReadRecordMaxCount \ 2)
            oRtn.SendNew = True
            ' Sends the first queued request. The others go out one at a time as end packets
            ' arrive in stage 2.
            CommandNex()
        End Sub

        ''' <summary>
        ''' Builds one read request, in the same 7-byte layout as ReadRecordStep1, for a range the
        ''' base class asks to read again. iBeginNum and iReadCount are not changed here although
        ''' they are passed ByRef.
        ''' </summary>
        Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInt32, ByRef iReadCount As UInt16, ByVal iReocrdMode As Byte)
            Dim lDataBuf(6) As Byte
            ' iReocrdMode is already the one-byte device number, not the enum.
            lDataBuf(0) = iReocrdMode
            Dim mBuf() As Byte = ModTool.Int32ToByte(iBeginNum)
            System.Array.Copy(mBuf, 0, lDataBuf, 1, 4)
            mBuf = ModTool.Int16ToByte(iReadCount)
            System.Array.Copy(mBuf, 0, lDataBuf, 5, 2)
            ' The frame is queued but not sent here.
            CreateFrame(9, 4, 0, 7, lDataBuf)
        End Sub

        ''' <summary>
        ''' Stage 3 frame: type number plus the 4-byte serial in mRecordEndUploadAddr. It is the
        ''' same frame UpdateReocrdFlag builds.
        ''' </summary>
        Private Sub ReadRecordStep3(ByVal oRtn As Command.CommandReturn)
            Dim lDataBuf(4) As Byte
            lDataBuf(0) = mReadRecordModeByte
            Dim mBuf() As Byte = ModTool.Int32ToByte(mRecordEndUploadAddr)
            System.Array.Copy(mBuf, 0, lDataBuf, 1, 4)
            ' Type 9, index 3, parameter 0 moves the upload pointer to the last serial requested.
            CreateFrame(9, 3, 0, 5, lDataBuf)
            oRtn.SendNew = True
            CommandNex()
            ' The stage moves on after the frame is queued, so the acknowledgment is handled by
            ' the Case 3 branch.
            mReadRecordStep = 3
        End Sub

#Region "NEX-00:C0-00-49"
        Public Function ReadReservationListInfo() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadReservationListInfo
            ' Type 10 groups the reservation list commands: index 1 counts, 2 clears, 3 reads and
            ' 4 writes in start, data and end frames.
            CreateFrame(10, 1, 0)
            Return True
        End Function
        Public Sub ReadReservationListInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 4 bytes, parsed by AnalyzeReservationListInfo.
            oRtn.Over = CheckDataType(oData, 10, 1, 0, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As Collection = AnalyzeReservationListInfo(oData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        Private Function AnalyzeReservationListInfo(ByVal oData As IMPacketData) As Collection
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            ' The same two 2-byte counts as AnalyzeCardInfo.
            oDic.Add(ModTool.ByteToInt32(mByte, 0, 2), "MaxCount")
            oDic.Add(ModTool.ByteToInt32(mByte, 2, 2), "NowCount")
            oDic.Add(mByte.Clone, "ByteData")
            Return oDic
        End Function
#End Region

#Region "NEX-00:C0-00-4B"
        Public Function ClearReservationList() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearReservationList
            ' Index 2 under type 10 with no payload.
            CreateFrame(10, 2, 0)
            Return True
        End Function
        Public Sub ClearReservationList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the clear.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
#End Region

#Region "NEX-00:C0-00-4D"
        ''' <summary>
        ''' Same two-phase read as GetCardList, for 8-byte reservation entries.
        ''' </summary>
        Public Function GetReservationList() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetReservationList
            mProgressMaxCount = 2
            ' The same count request ReadReservationListInfo sends.
            CreateFrame(10, 1, 0)
            Return True
        End Function

        Public Sub GetReservationList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            If mProgressValue = 1 Then
                ' While mProgressValue is 1, only the 4-byte count reply is acted on.
                If CheckDataType(oData, 10, 1, 0, 4) Then
                    Dim oDic As Collection = AnalyzeReservationListInfo(oData)
                    Dim lNowCount As UInt32 = oDic("NowCount")
                    Select Case lNowCount
                        Case Is = 0
                            oRtn.Over = True
                            mOver = oRtn.Over
                            oDic = Nothing
                            oDic = New Collection
                            oDic.Add(0, "uploadCount")
                            oDic.Add(New List(Of POSReservationList), "ReservationList")
                            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                            Exit Sub
                        Case Else
                            mProgressMaxCount = lNowCount + 2
                            ' Type 10, index 3, parameter 0 with no payload starts the upload.
                            CreateFrame(10, 3, 0)
                            CommandNex()
                            oRtn.SendNew = True
                            ProgressAdd(oEvents)
                    End Select
                End If
            Else
                ' The 2-byte end packet with parameter 255.
                If CheckDataType(oData, 10, 3, 255, 2) Then '上传成功
                    Dim lNowCount As UInt32 = ModTool.ByteToInt32(oData.CmdData)
                    Dim oDic As New Collection
                    oDic.Add(lNowCount, "uploadCount")
                    Dim lR As New List(Of POSReservationList)(lNowCount)
                    Dim lRB() As POSReservationList
                    ' Each reservation entry is 8 bytes.
                    Dim iStep As Integer = 8
                    Dim iIndex As Int32 = 0
                    For I As Integer = 0 To mDatabuf.Count - 1
                        Dim mByte() As Byte = mDatabuf(I)
                        lNowCount = ModTool.ByteToInt32(mByte, 0, 2)
                        Dim iByteStep As Integer = 2
                        ReDim lRB(lNowCount - 1)
                        iIndex = 0
                        Dim iNext As Boolean
                        For K As Int32 = 0 To lNowCount - 1
                            iNext = mByte.Length >= iByteStep + iStep
                            If iNext Then
                                lRB(K) = New POSReservationList
                                lRB(K).SetBytes(ModTool.copyOfRange(mByte, iByteStep, iStep))
                                iIndex = iIndex + 1
                                iByteStep += iStep
                            Else
                                Exit For
                            End If
                        Next
                        If lRB.Length > iIndex Then
                            ReDim Preserve lRB(iIndex - 1)
                        End If
                        lR.AddRange(lRB)
                    Next
                    ' No Mode key is added to this result.
                    oDic.Add(lR, "ReservationList")
                    oRtn.Over = True
                    mOver = oRtn.Over
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                    Return
                ElseIf oData.CmdType = 58 And oData.CmdIndex = 3 And oData.CmdPar = 0 Then
                    Dim mBuf() As Byte = oData.CmdData
                    Dim lCount As UInt32 = ModTool.ByteToInt32(mBuf, 0, 2)
                    mDatabuf.Add(oData.CmdData)
                    ' Progress grows by the packet's entry count.
                    ProgressAdd(oEvents, lCount)
                    mSendTime = Date.Now
                End If
            End If
        End Sub

#End Region

#Region "NEX-00:C0-00-4F"
        ''' <summary>
        ''' Frame sequence: a start frame (parameter 0), data frames (parameter 1) of a count byte
        ''' plus up to 20 entries of 8 bytes, and an end frame (parameter 2). Example: 45 entries
        ''' give progress 1 + 20 + 20 + 5 + 1 = 47, which is the count + 2 set below. An empty list
        ''' still sends the start and end frames.
        ''' </summary>
        Public Function WriteReservationList(ByVal oReservationListList As List(Of POSReservationList)) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdWriteReservationList
            ' mParValue holds the list for the life of the command.
            mParValue = oReservationListList
            Dim iMaxCount As Int32 = mNameMax
            Dim iDataLen As Int32 = 8
            Dim iCount As Int32 = 0
            Dim iIndex As Int32 = 0
            Dim mBuf(iDataLen * iMaxCount) As Byte
            System.Array.Clear(mBuf, 0, mBuf.Length)
            ' Start frame, parameter 0 with no payload, queued before any data frame.
            CreateFrame(10, 4, 0)
            iIndex = 1
            For I As Int32 = 0 To oReservationListList.Count - 1
                Dim lR As POSReservationList = oReservationListList(I)
                System.Array.Copy(lR.GetBytes, 0, mBuf, iIndex, iDataLen)
                iIndex += iDataLen
                iCount += 1
                If iCount = iMaxCount Then
                    mBuf(0) = iCount
                    ' A full data frame sends all 161 bytes.
                    CreateFrame(10, 4, 1, mBuf.Length, mBuf)
                    System.Array.Clear(mBuf, 0, mBuf.Length)
                    iCount = 0
                    iIndex = 1
                ElseIf (I + 1 = oReservationListList.Count) Then '上行最后一行
                    mBuf(0) = iCount
                    iIndex = 1 + (iCount * iDataLen)
                    ' The short last data frame is 1 + count × 8 bytes.
                    CreateFrame(10, 4, 1, iIndex, ModTool.copyOfRange(mBuf, 0, iIndex))
                End If
            Next
            ' End frame, parameter 2 with no payload, queued after all data frames.
            CreateFrame(10, 4, 2)
            mProgressValue = 0
            ' Example: 45 entries give a total of 47.
            mProgressMaxCount = oReservationListList.Count + 2
            mDatabuf.Clear()
            Return True
        End Function

        ''' <summary>
        ''' Only acknowledgments count. A data frame adds its entry count, the start and end frames
        ''' add 1, and the end frame's acknowledgment finishes the command with Nothing.
        ''' </summary>
        Public Sub WriteReservationList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            Dim bAchieve As Boolean, bFinish As Long = 0
            ' Only plain acknowledgments count.
            If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
                bAchieve = True
            End If
            If bAchieve Then
                ' Sending is the default. Only the end frame's acknowledgment turns it off.
                oRtn.SendNew = True
                If mActivityPacket.Data.CmdPar = 1 Then
                    ' Count byte of the data frame being acknowledged.
                    bFinish = mActivityPacket.Data.CmdData(0)
                    ProgressAdd(oEvents, bFinish)
                Else
                    ' The start and end frames each add 1.
                    ProgressAdd(oEvents)
                    If mActivityPacket.Data.CmdPar = 2 Then
                        oRtn.Over = True
                        mOver = True
                        oRtn.SendNew = False
                        ' A finished write reports Nothing.
                        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
                    End If
                End If
                If oRtn.SendNew Then
                    oRtn.SendNew = True
                    CommandNex()
                End If
            End If
        End Sub
#End Region

#Region "NEX-00:C3-00-61"
        Public Function ReadSubsidyListInfo() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdReadSubsidyListInfo
            ' Type 7 groups the subsidy lists in the same pattern as reservations.
            CreateFrame(7, 1, 0)
            Return True
        End Function
        Public Sub ReadSubsidyListInfo_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 4 bytes, parsed by AnalyzeSubsidyListInfo.
            oRtn.Over = CheckDataType(oData, 7, 1, 0, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As Collection = AnalyzeSubsidyListInfo(oData)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub

        Private Function AnalyzeSubsidyListInfo(ByVal oData As IMPacketData) As Collection
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            ' The same two 2-byte counts as AnalyzeCardInfo.
            oDic.Add(ModTool.ByteToInt32(mByte, 0, 2), "MaxCount")
            oDic.Add(ModTool.ByteToInt32(mByte, 2, 2), "NowCount")
            oDic.Add(mByte.Clone, "ByteData")
            Return oDic
        End Function
#End Region

#Region "NEX-00:C3-00-63"
        Public Function ClearSubsidyList() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdClearSubsidyList
            ' Index 2 under type 7 with no payload.
            CreateFrame(7, 2, 0)
            Return True
        End Function
        Public Sub ClearSubsidyList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the clear.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
#End Region

#Region "NEX-00:C3-00-65"
        ''' <summary>
        ''' Same two-phase read as GetCardList, for 16-byte subsidy entries.
        ''' </summary>
        Public Function GetSubsidyList() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetSubsidyList
            mProgressMaxCount = 2
            ' The same count request ReadSubsidyListInfo sends.
            CreateFrame(7, 1, 0)
            Return True
        End Function

        Public Sub GetSubsidyList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            If mProgressValue = 1 Then
                ' While mProgressValue is 1, only the 4-byte count reply is acted on.
                If CheckDataType(oData, 7, 1, 0, 4) Then
                    Dim oDic As Collection = AnalyzeSubsidyListInfo(oData)
                    Dim lNowCount As UInt32 = oDic("NowCount")
                    Select Case lNowCount
                        Case Is = 0
                            oRtn.Over = True
                            mOver = oRtn.Over
                            oDic = Nothing
                            oDic = New Collection
                            oDic.Add(0, "uploadCount")
                            oDic.Add(New List(Of POSSubsidy), "SubsidyList")
                            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                            Exit Sub
                        Case Else
                            mProgressMaxCount = lNowCount + 2
                            ' Type 7, index 3, parameter 0 with no payload starts the upload.
                            CreateFrame(7, 3, 0)
                            CommandNex()
                            oRtn.SendNew = True
                            ProgressAdd(oEvents)
                    End Select
                End If
            Else
                ' The 2-byte end packet with parameter 255.
                If CheckDataType(oData, 7, 3, 255, 2) Then '上传成功
                    Dim lNowCount As UInt32 = ModTool.ByteToInt32(oData.CmdData)
                    Dim oDic As New Collection
                    oDic.Add(lNowCount, "uploadCount")
                    Dim lR As New List(Of POSSubsidy)(lNowCount)
                    Dim lRB() As POSSubsidy
                    ' Each subsidy entry is 16 bytes.
                    Dim iStep As Integer = 16
                    Dim iIndex As Int32 = 0
                    For I As Integer = 0 To mDatabuf.Count - 1
                        Dim mByte() As Byte = mDatabuf(I)
                        lNowCount = ModTool.ByteToInt32(mByte, 0, 2)
                        Dim iByteStep As Integer = 2
                        ReDim lRB(lNowCount - 1)
                        iIndex = 0
                        Dim iNext As Boolean
                        For K As Int32 = 0 To lNowCount - 1
                            ' Example: a packet with count 2 needs 2 + 2 × 16 = 34 bytes.
                            iNext = mByte.Length >= iByteStep + iStep
                            If iNext Then
                                lRB(K) = New POSSubsidy
                                lRB(K).SetBytes(ModTool.copyOfRange(mByte, iByteStep, iStep))
                                iIndex = iIndex + 1
                                iByteStep += iStep
                            Else
                                Exit For
                            End If
                        Next
                        If lRB.Length > iIndex Then
                            ReDim Preserve lRB(iIndex - 1)
                        End If
                        lR.AddRange(lRB)
                    Next
                    ' No Mode key is added here.
                    oDic.Add(lR, "SubsidyList")
                    oRtn.Over = True
                    mOver = oRtn.Over
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
                    Return
                ElseIf oData.CmdType = 55 And oData.CmdIndex = 3 And oData.CmdPar = 0 Then
                    Dim mBuf() As Byte = oData.CmdData
                    Dim lCount As UInt32 = ModTool.ByteToInt32(mBuf, 0, 2)
                    mDatabuf.Add(oData.CmdData)
                    ' Progress grows by the packet's entry count.
                    ProgressAdd(oEvents, lCount)
                    mSendTime = Date.Now
                End If
            End If
        End Sub

#End Region

#Region "NEX-00:C3-00-67"
        ''' <summary>
        ''' Same start, data and end sequence as WriteReservationList, with 16-byte entries. A full
        ''' data frame is 1 + 20 × 16 = 321 bytes.
        ''' </summary>
        Public Function WriteSubsidyList(ByVal oSubsidyListList As List(Of POSSubsidy)) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdWriteSubsidyList
            ' mParValue holds the list for the life of the command.
            mParValue = oSubsidyListList
            Dim iMaxCount As Int32 = mNameMax
            Dim iDataLen As Int32 = 16
            Dim iCount As Int32 = 0
            Dim iIndex As Int32 = 0
            ' 321 elements: the count byte plus 20 × 16.
            Dim mBuf(iDataLen * iMaxCount) As Byte
            System.Array.Clear(mBuf, 0, mBuf.Length)
            ' Start frame, parameter 0 with no payload.
            CreateFrame(7, 4, 0)
            iIndex = 1
            For I As Int32 = 0 To oSubsidyListList.Count - 1
                Dim lR As POSSubsidy = oSubsidyListList(I)
                System.Array.Copy(lR.GetBytes, 0, mBuf, iIndex, iDataLen)
                iIndex += iDataLen
                iCount += 1
                If iCount = iMaxCount Then
                    mBuf(0) = iCount
                    CreateFrame(7, 4, 1, mBuf.Length, mBuf)
                    System.Array.Clear(mBuf, 0, mBuf.Length)
                    iCount = 0
                    iIndex = 1
                ElseIf (I + 1 = oSubsidyListList.Count) Then '上行最后一行
                    mBuf(0) = iCount
                    iIndex = 1 + (iCount * iDataLen)
                    ' The short last data frame is 1 + count × 16 bytes.
                    CreateFrame(7, 4, 1, iIndex, ModTool.copyOfRange(mBuf, 0, iIndex))
                End If
            Next
            ' End frame, parameter 2 with no payload.
            CreateFrame(7, 4, 2)

            mProgressValue = 0
            ' Progress covers the entries plus the start and end frames.
            mProgressMaxCount = oSubsidyListList.Count + 2
            mDatabuf.Clear()
            Return True
        End Function

        Public Sub WriteSubsidyList_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            Dim bAchieve As Boolean, bFinish As Long = 0
            ' Only plain acknowledgments count.
            If oData.CmdType = 33 And oData.CmdIndex = 1 And oData.CmdPar = 0 Then
                bAchieve = True
            End If
            If bAchieve Then
                oRtn.SendNew = True
                If mActivityPacket.Data.CmdPar = 1 Then
                    ' Count byte of the data frame being acknowledged.
                    bFinish = mActivityPacket.Data.CmdData(0)
                    ProgressAdd(oEvents, bFinish)
                Else
                    ' The start and end frames each add 1.
                    ProgressAdd(oEvents)
                    If mActivityPacket.Data.CmdPar = 2 Then
                        oRtn.Over = True
                        mOver = True
                        oRtn.SendNew = False
                        ' A finished write reports Nothing.
                        oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
                    End If
                End If
                If oRtn.SendNew Then
                    oRtn.SendNew = True
                    CommandNex()
                End If
            End If
        End Sub

#End Region

#Region "上传文件"
        ''' <summary>
        ''' Uploads with the default of 1024 data bytes per packet.
        ''' </summary>
        Public Function UploadFile(ByVal sFileName As String, ByVal bFileData As Byte(), ByVal iFileType As Byte) As Boolean
            ' The Boolean from the four-argument overload is discarded, and True is returned.
            UploadFile(sFileName, bFileData, iFileType, 1024)
            Return True
        End Function

        ''' <summary>
        ''' Uploads in three stages tracked by mUploadStep: header, data, checksum. The 13-byte
        ''' header holds the 8-byte name, the 4-byte file length and the file type byte. Example: a
        ''' 2500-byte file at 1024 per packet sends data at offsets 0, 1024 and 2048 (452 bytes),
        ''' then the checksum frame.
        ''' </summary>
        Public Function UploadFile(ByVal sFileName As String, ByVal bFileData As Byte(), ByVal iFileType As Byte, ByVal iDataPacketMax As Integer) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdUploadFile
            mUploadData = bFileData
            ' Enumerable.Count on a Byte array gives its length. A Nothing array throws
            ' ArgumentNullException here.
            mUploadDataLen = Linq.Enumerable.Count(bFileData)
            ' Progress counts bytes of file data.
            mProgressMaxCount = mUploadDataLen
            mProgressValue = 0
            mUploadStep = 1
            Dim bBuf() As Byte = gASCII.GetBytes(sFileName)
            ' CheckBuffLen brings the ASCII name to 8 bytes. The same 8 bytes go into the header
            ' and the checksum frame.
            mUploadFile = ModTool.CheckBuffLen(bBuf, 8)
            Dim lBuf As New List(Of Byte)(13)
            lBuf.AddRange(mUploadFile)
            ' The file length fills bytes 8 to 11, and the type byte goes to byte 12.
            lBuf.AddRange(ModTool.Int32ToByte(Linq.Enumerable.Count(bFileData)))
            lBuf.Add(iFileType)
            ' Type &HC, index 0 is the header frame. Data frames use index 1 and the checksum
            ' frame index 2.
            CreateFrame(&HC, 0, 0, 13, lBuf.ToArray)
            mUploadDataPacketMax = iDataPacketMax
            ' A data frame holds a 4-byte offset plus up to iDataPacketMax bytes.
            mUploadFileDataBuf = New List(Of Byte)(mUploadDataPacketMax + 4)
            Return True
        End Function

        ''' <summary>
        ''' Reports an integer result. 1 means success and 0 means an unexpected reply during the
        ''' data stage. A refused header gives 200 plus the device's byte, and a refused checksum
        ''' frame gives mMessageMax (100) plus the device's byte.
        ''' </summary>
        Public Sub UploadFile_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As Command.CommandReturn)
            ' Emptied on every reply, so each data frame is built from nothing.
            mUploadFileDataBuf.Clear()
            oRtn.Over = False
            mOver = False
            ' The default is to keep sending. Stage 3 clears it, and the type-60 branch of stage 1
            ' leaves it set while ending the command.
            oRtn.SendNew = True
            mSendTime = Date.Now
            If mUploadStep = 1 Then
                ' Header acknowledged, so the data stage starts at offset 0.
                If oData.CmdType = 33 And oData.CmdIndex = 1 Then
                    mUploadDataIndex = 0
                    ' First data frame: its 4-byte offset field is all zero.
                    mUploadFileDataBuf.AddRange(New Byte(3) {})
                    ' The first slice asks for mUploadDataPacketMax bytes from offset 0.
                    mUploadFileDataBuf.AddRange(ModTool.copyOfRange(mUploadData, 0, mUploadDataPacketMax))
                    ' Data frames go through CreateFrameNOTEncrypt, while the header and checksum
                    ' frames use CreateFrame.
                    CreateFrameNOTEncrypt(&HC, 1, 0, mUploadFileDataBuf.Count, mUploadFileDataBuf.ToArray)
                    ' Progress 1 marks the first data frame as queued.
                    mProgressValue = 1
                    mUploadStep += 1
                    CommandNex()
                    Return
                ElseIf oData.CmdType = 60 And oData.CmdIndex = 0 Then
                    oRtn.Over = True
                    mOver = True
                    ' Example: a device byte of 3 reports 203.
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, 200 + oData(0))
                    Return
                End If
            End If
            If mUploadStep = 2 Then
                If oData.CmdType = 33 And oData.CmdIndex = 1 Then
                    ' An acknowledgment of the previous data frame moves the offset on by one
                    ' packet size.
                    mUploadDataIndex += mUploadDataPacketMax
                    Dim lDataLen As Int32 = mUploadDataLen
                    ' Bytes left from the new offset. It is zero or negative once the offset has
                    ' reached the end of the file.
                    Dim iNextDataLen As Int32 = lDataLen - mUploadDataIndex
                    ' The last packet carries only the remainder: 2500 - 2048 = 452 bytes.
                    If iNextDataLen > mUploadDataPacketMax Then iNextDataLen = mUploadDataPacketMax
                    ' Once the offset reaches or passes the file length, the checksum frame is
                    ' sent instead: 8-byte name plus 4-byte checksum, 12 (&HC) bytes.
                    If iNextDataLen <= 0 Then
                        Dim mBuf As New List(Of Byte)(&HC)
                        mBuf.AddRange(mUploadFile)
                        ' The checksum covers the whole file in one pass, not each packet.
                        Dim iCRC32 As UInt32 = CRC32_C.CalculateDigest(mUploadData, 0, mUploadData.Length)
                        mBuf.AddRange(ModTool.Int32ToByte(iCRC32))
                        ' Index 2 with the 12 bytes.
                        CreateFrame(&HC, 2, 0, &HC, mBuf.ToArray)
                        CommandNex()
                        mUploadStep += 1
                        ' Progress is held at the full length while the checksum frame is pending.
                        mProgressValue = mUploadDataLen
                    Else
                        ' The offset field holds the file position of this slice.
                        mUploadFileDataBuf.AddRange(ModTool.Int32ToByte(mUploadDataIndex))
                        ' The slice is at most mUploadDataPacketMax bytes.
                        mUploadFileDataBuf.AddRange(ModTool.copyOfRange(mUploadData, mUploadDataIndex, iNextDataLen))
                        CreateFrameNOTEncrypt(&HC, 1, 0, mUploadFileDataBuf.Count, mUploadFileDataBuf.ToArray)
                        ' Progress is the byte offset of the packet just queued, plus one.
                        mProgressValue = mUploadDataIndex + 1
                        CommandNex()
                    End If
                    Return
                Else
                    ' Any reply other than an acknowledgment during the data stage ends the upload
                    ' with result 0.
                    oRtn.Over = True
                    mOver = True
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, 0)
                    Return
                End If
            End If
            ' Every reply in stage 3 ends the command. A reply that is neither an acknowledgment
            ' nor a type-60 index-2 refusal ends it without an event.
            If mUploadStep = 3 Then
                oRtn.Over = True
                mOver = oRtn.Over
                oRtn.SendNew = False
                ' The acknowledgment of the checksum frame reports success as 1.
                If oData.CmdType = 33 And oData.CmdIndex = 1 Then
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, 1)
                    Return
                ElseIf oData.CmdType = 60 And oData.CmdIndex = 2 Then
                    ' Example: a device byte of 5 reports 105.
                    oEvents.RaiseCommandAchieve(mInfo, mCommandCode, mMessageMax + oData(0))
                    Return
                End If
            End If
        End Sub
#End Region

#Region "保持连接时间设置"
        Public Function SetKeepAliveInterval(ByVal iOfflineInterval As UInt16, ByVal iOnlineInterval As UInt16) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetKeepAliveInterval
            Dim mBuf As New List(Of Byte)(4)
            ' Two 2-byte intervals: offline first, then online.
            mBuf.AddRange(ModTool.Int16ToByte(iOfflineInterval))
            mBuf.AddRange(ModTool.Int16ToByte(iOnlineInterval))
            ' Type 13, index 1: parameter 0 sets the two intervals and parameter 1 reads them.
            CreateFrame(13, 1, 0, 4, mBuf.ToArray)
            Return True
        End Function
        Public Sub SetKeepAliveInterval_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Acknowledgment of the interval write.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub
        Public Function GetKeepAliveInterval() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetKeepAliveInterval
            CreateFrame(13, 1, 1)
            Return True
        End Function
        Public Sub GetKeepAliveInterval_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 4 bytes: offline then online interval.
            oRtn.Over = CheckDataType(oData, 13, 1, 1, 4)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            oDic.Add(mByte, "DataBytes")
            ' ByteToInt16 without an offset reads bytes 0 and 1.
            oDic.Add(ModTool.ByteToInt16(mByte), "OfflineInterval")
            ' The online interval comes from bytes 2 and 3.
            oDic.Add(ModTool.ByteToInt16(mByte, 2), "OnlineInterval")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub
#End Region

#Region "检测SD卡存在状态 2013-12-09"
        Public Function GetSDCardState() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetSDCardState
            ' Type 14 holds the SD card commands: index 1 reads the state, 2 formats and 3 reads
            ' the size. Each answers with parameter 0.
            CreateFrame(14, 1, 0)
            Return True
        End Function

        Public Sub GetSDCardState_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 1 byte.
            oRtn.Over = CheckDataType(oData, 14, 1, 0, 1)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' oData(0) is taken as the single status byte and reported raw.
            Dim iValue As Byte = oData(0)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, iValue)
        End Sub
#End Region

#Region "格式化SD卡 2013-12-09"
        Public Function FormatSDCard() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdFormatSDCard
            ' Index 2 under type 14 with no payload.
            CreateFrame(14, 2, 0)
            Return True
        End Function

        Public Sub FormatSDCard_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' The format also answers with 1 byte.
            oRtn.Over = CheckDataType(oData, 14, 2, 0, 1)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            ' The status byte is reported raw.
            Dim iValue As Byte = oData(0)
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, iValue)
        End Sub

#End Region

#Region "获取SD卡容量 2013-12-09"
        Public Function GetSDCardSize() As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdGetSDCardSize
            ' Index 3 under type 14 with no payload.
            CreateFrame(14, 3, 0)
            Return True
        End Function

        Public Sub GetSDCardSize_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As Command.CommandReturn)
            ' Exactly 16 bytes: four 4-byte values.
            oRtn.Over = CheckDataType(oData, 14, 3, 0, 16)
            mOver = oRtn.Over
            If Not oRtn.Over Then Exit Sub
            Dim oDic As New Collection
            Dim mByte() As Byte = oData.CmdData
            ' Four 4-byte values in the order reported.
            oDic.Add(ModTool.ByteToInt32(mByte, 0, 4), "MaxSize")
            oDic.Add(ModTool.ByteToInt32(mByte, 4, 4), "UseSize")
            oDic.Add(ModTool.ByteToInt32(mByte, 8, 4), "ImageCount")
            oDic.Add(ModTool.ByteToInt32(mByte, 12, 4), "BackupCount")
            ' Clone gives the collection its own copy of the reply bytes.
            oDic.Add(mByte.Clone, "ByteData")
            oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oDic)
        End Sub
#End Region

    End Class
End Namespace
