' Builds request frames for the POS driver on top of DESPackCommand and decodes the device's
' replies. Each feature is a pair of methods. The request method stores a code in mCommandCode and
' calls CreateFrame with three codes, plus a length and payload when there is one, then returns
' True. The matching _Return method checks the reply with CheckDataType or IsOKData, copies the
' result into both oRtn.Over and mOver, and on success passes the decoded value, mInfo and
' mCommandCode to oEvents.RaiseCommandAchieve. The _Return method therefore relies on mCommandCode
' still holding the value its request set.
Imports CardIdentification.Command
Imports CardIdentification.Connect
Imports CardIdentification.Packet
Imports CardIdentification.Packet.DESPacket
Imports CardIdentification.Card
Imports CardIdentification.Card.Page
Imports CardIdentification.Task


Namespace POS

    Public Class POSCommand
        Inherits DESPackCommand

        ''' <summary>
        ''' This is the hex-digit length given to CheckHexLen for the sector password. Twelve hex
        ''' digits make 6 bytes, which fills the password field at offsets 2 to 7 of the 16-byte
        ''' payload.
        ''' </summary>
        Private Const ICPasswordLen As Integer = 12

        ''' <summary>
        ''' 构造函数
        ''' </summary>
        ''' <param name="oInfo"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal oInfo As ConnectInfo)
            MyBase.New(oInfo)
        End Sub


        ''' <summary>
        ''' 驱动类型
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides ReadOnly Property TypeName() As String
            Get
                ' Names this driver POS; WaterCommand returns Water for the same property.
                Return "POS"
            End Get
        End Property


#Region "读取POS机SN号"

        ''' <summary>
        ''' 读取POS机SN号
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ReadSN() As Boolean

            mCommandCode = ConnectMain.eCommandCode.cmdReadSN

            ' The frame uses codes 1,1,0 and has no payload. ReadSN_Return accepts only a reply
            ' with these same codes and a length of 16.
            CreateFrame(1, 1, 0)
            ' ReadSN and ReadConnPassword set mBroadcast after building their frame; no other
            ' command in this file does.
            mBroadcast = True

            Return True

        End Function


        ''' <summary>
        ''' 读取POS机SN号返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub ReadSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)

            ' A single CheckDataType result decides both whether the command is finished and
            ' whether the payload is decoded; it is stored in oRtn.Over and in mOver.
            oRtn.Over = CheckDataType(oData, 1, 1, 0, 16)
            mOver = oRtn.Over
            If oRtn.Over Then

                ' The 16 reply bytes are turned into text with gASCII, and that string is what the
                ' event reports as the serial number.
                Dim sn As String = gASCII.GetString(oData.CmdData)
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sn)

            End If

        End Sub


#End Region


#Region "访问密码"

        ''' <summary>
        ''' 读取访问密码
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ReadConnPassword() As Boolean

            Dim pwd() As Byte
            Dim testHex As String

            mCommandCode = ConnectMain.eCommandCode.cmdReadConnPassword

            ' A fixed 16-hex-digit value is converted to 8 bytes and sent as the payload of frame
            ' 1,2,1 with a length of 8.
            testHex = "64FED8FBA304DD72"
            pwd = HexToByte(testHex)

            CreateFrame(1, 2, 1, 8, pwd)
            mBroadcast = True

            Return True

        End Function


        ''' <summary>
        ''' 读取访问密码返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub ReadConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)

            ' The reply must carry codes 1,2,1 and 8 bytes. Those bytes go back to the caller as a
            ' hex string from ByteToHex, not as raw bytes.
            oRtn.Over = CheckDataType(oData, 1, 2, 1, 8)
            mOver = oRtn.Over
            If oRtn.Over Then

                Dim str As String = ByteToHex(oData.CmdData)
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, str)

            End If

        End Sub

#End Region


#Region "IC卡扇区密码"

        ''' <summary>
        ''' 设置IC卡扇区密码
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetICCheckPassword(ByVal iUse As Boolean, ByVal iSection As Byte, ByVal sPassword As String, ByVal sCheckBlock As String) As Boolean
            mCommandCode = ConnectMain.eCommandCode.cmdSetICCheckPassword

            ' Both inputs go through CheckHexLen first, with 12 and 16, so the hex handed to
            ' HexToByte is sized for the 6-byte and 8-byte fields.
            sPassword = CheckHexLen(sPassword, ICPasswordLen)
            sCheckBlock = CheckHexLen(sCheckBlock, 16)

            ' Payload layout: byte 0 is the enable flag, byte 1 is the sector, then the password
            ' bytes, then the check-block bytes. For example, iUse True and sector 3 give 01 03,
            ' then 6 password bytes and 8 check bytes, 16 bytes in all, which matches the length
            ' passed to CreateFrame.
            Dim data As New List(Of Byte)(16)
            If iUse Then
                data.Add(&H1S)
            Else
                data.Add(&H0S)
            End If
            data.Add(iSection)
            data.AddRange(HexToByte(sPassword))

            data.AddRange(HexToByte(sCheckBlock))

            ' Sent as frame 1,5,2. GetICCheckPassword reads the same fields back through frame
            ' 1,5,3.
            CreateFrame(1, 5, 2, 16, data.ToArray)

            Return True
        End Function


        ''' <summary>
        ''' 设置IC卡扇区密码 返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub SetICCheckPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)

            ' The reply is judged only by IsOKData; this method raises no value of its own.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over

        End Sub


        ''' <summary>
        ''' 获取IC卡扇区密码
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetICCheckPassword() As Boolean

            mCommandCode = ConnectMain.eCommandCode.cmdGetICCheckPassword

            CreateFrame(1, 5, 3)

            Return True
        End Function


        ''' <summary>
        ''' 获取IC卡扇区密码返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub GetICCheckPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As DESPacketData, ByVal oRtn As CommandReturn)

            ' A valid reply has codes 1,5,3 and 16 bytes in the same layout that
            ' SetICCheckPassword writes.
            oRtn.Over = CheckDataType(oData, 1, 5, 3, 16)
            mOver = oRtn.Over
            If oRtn.Over Then

                Dim coll As Collection = New Collection()

                Dim data() As Byte = oData.CmdData

                ' Only a first byte of exactly 1 reads as enabled; any other value reads as
                ' disabled.
                Dim mUse As Boolean = data(0) = 1
                Dim mSection As Byte = data(1)
                ' The fields are cut at offsets 2 and 8, and the third arguments 6 and 8 match the
                ' password and check-block sizes of the set layout.
                Dim mPassword As String = ByteToHex(copyOfRange(data, 2, 6))
                Dim mCheckBlock As String = ByteToHex(copyOfRange(data, 8, 8))

                ' Callers read the result by key: Use, Section, Password and CheckBlock. The Water
                ' driver names the last key CheckData instead.
                coll.Add(mUse, "Use")
                coll.Add(mSection, "Section")
                coll.Add(mPassword, "Password")
                coll.Add(mCheckBlock, "CheckBlock")

                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, coll)

            End If

        End Sub

#End Region


#Region "关于最新发顸的M1卡"


        ''' <summary>
        ''' 设置M1卡一些非标卡的寻卡过程-是否禁用
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetDisabledMifare(ByVal bUse As Boolean) As Boolean

            ' The one-byte payload stays 0 unless bUse is True, so False sends 00 and True sends
            ' 01.
            Dim data(0) As Byte
            If bUse Then
                data(0) = &H1S
            End If

            mCommandCode = ConnectMain.eCommandCode.cmdSetDisabledMifare
            ' This setting uses group 22; WaterCommand sends the same setting as group 16.
            CreateFrame(1, 22, 0, 1, data)

            Return True

        End Function


        ''' <summary>
        ''' 设置M1卡一些非标卡的寻卡过程-是否禁用 返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub SetDisabledMifare_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)

            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over

        End Sub


        ''' <summary>
        ''' 读取M1卡一些非标卡的寻卡过程-是否禁用
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDisabledMifare() As Boolean

            mCommandCode = ConnectMain.eCommandCode.cmdGetDisabledMifare
            CreateFrame(1, 22, 1)

            Return True

        End Function


        ''' <summary>
        ''' 读取M1卡一些非标卡的寻卡过程-是否禁用 返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub GetDisabledMifare_Return(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal oRtn As CommandReturn)

            ' The single reply byte is raised unchanged as a Byte, not turned into a Boolean.
            oRtn.Over = CheckDataType(oData, 1, 22, 1, 1)
            mOver = oRtn.Over
            If oRtn.Over Then
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
            End If

        End Sub

#End Region


#Region "需要实现的方法"


        ''' <summary>
        ''' 每个驱动自己根据自己的要求实现
        ''' </summary>
        ''' <remarks></remarks>
        Protected Overrides Sub UpdateWriteCmdTimeData()
        End Sub


        ''' <summary>
        ''' 每个驱动自己实现
        ''' </summary>
        ''' <param name="iRecordCode"></param>
        ''' <param name="bData"></param>
        ''' <param name="oRecord"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean
            ' This driver decodes no watch records; it always returns False and leaves oRecord as
            ' the caller passed it.
            Return False
        End Function


        ''' <summary>
        ''' 每个驱动自己实现
        ''' </summary>
        ''' <param name="iBeginNum"></param>
        ''' <param name="iReadCount"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInt32, ByRef iReadCount As UInt16, ByVal iReocrdMode As Byte)
        End Sub

#End Region

    End Class


End Namespace
