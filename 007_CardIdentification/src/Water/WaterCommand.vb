' Command set for the Water driver, built on NormalCommand and answered with NormalData replies.
' As in the POS driver, each request method stores mCommandCode, builds a frame with CreateFrame
' and returns True. Its _Return partner validates the reply, sets oRtn.Over and mOver together,
' and on success raises the decoded value with mInfo and the same mCommandCode. The frame codes
' differ from the POS driver. The sector-password payload is packed into a fixed 16-byte array
' without any length normalisation.
Imports CardIdentification.Command
Imports CardIdentification.Connect
Imports CardIdentification.Packet
Imports CardIdentification.Packet.NormalPacket
Imports CardIdentification.Card
Imports CardIdentification.Card.Page
Imports CardIdentification.Task


Namespace Water

    Public Class WaterCommand
        Inherits NormalCommand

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
                ' The driver name reported to the rest of the program.
                Return "Water"
            End Get
        End Property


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
            ' Record decoding is not provided here: always False, and oRecord is not touched.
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


#Region "读取SN号"


        ''' <summary>
        ''' 读取SN号
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ReadSN() As Boolean

            mCommandCode = ConnectMain.eCommandCode.cmdReadSN

            ' Uses codes 1,2,0; ReadSN_Return expects the same codes back with 16 bytes.
            CreateFrame(1, 2, 0)

            Return True

        End Function


        ''' <summary>
        ''' 读取SN号返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub ReadSN_Return(ByVal oEvents As INConnectEvent, ByVal oData As NormalData, ByVal oRtn As CommandReturn)

            oRtn.Over = CheckDataType(oData, 1, 2, 0, 16)
            mOver = oRtn.Over
            If oRtn.Over Then

                ' The 16 bytes are decoded with gASCII into the serial-number string that the
                ' event reports.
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
            ' A fixed 8-hex-digit value becomes the 4-byte payload of frame 1,4,0.
            Dim testHex As String = "7264597A"
            mCommandCode = ConnectMain.eCommandCode.cmdReadConnPassword
            pwd = HexToByte(testHex)
            CreateFrame(1, 4, 0, 4, pwd)

            Return True

        End Function


        ''' <summary>
        ''' 读取访问密码返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub ReadConnPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As NormalData, ByVal oRtn As CommandReturn)

            ' The reply must carry codes 1,4,0 and 4 bytes, which are reported as a hex string.
            oRtn.Over = CheckDataType(oData, 1, 4, 0, 4)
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
        Public Function SetICCheckPassword(ByVal bUse As Boolean, ByVal iSection As Int32, ByVal sPassword As String, ByVal sCheckData As String) As Boolean

            ' The 16-byte array starts zero-filled and uses the same layout as the POS driver.
            ' Because nothing here resizes the inputs, sPassword must decode to at least 6 bytes
            ' and sCheckData to at least 8, or Array.Copy throws ArgumentException.
            Dim data(15) As Byte
            ' IIf returns an Object, and the assignment relies on implicit narrowing of that
            ' Object to Byte.
            data(0) = IIf(bUse, 1, 0)     '是否启用
            ' CByte throws OverflowException for any section outside 0 to 255.
            data(1) = CByte(iSection)       '第几扇区
            Array.Copy(HexToByte(sPassword), 0, data, 2, 6)         '读写口令
            Array.Copy(HexToByte(sCheckData), 0, data, 8, 8)        '校验数据

            ' The command code is the literal 14 rather than an eCommandCode member;
            ' GetICCheckPassword uses 15. The _Return methods report whatever value was stored
            ' here.
            mCommandCode = &HES
            ' Sent as frame 1,9,3; the matching read is frame 1,9,4.
            CreateFrame(1, 9, 3, 16, data)

            Return True

        End Function


        ''' <summary>
        ''' 设置IC卡扇区密码 返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub SetICCheckPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As NormalData, ByVal oRtn As CommandReturn)

            ' The outcome comes only from IsOKData; no decoded value is raised.
            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over

        End Sub


        ''' <summary>
        ''' 获取IC卡扇区密码
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetICCheckPassword() As Boolean

            mCommandCode = &HFS

            CreateFrame(1, 9, 4)

            Return True

        End Function


        ''' <summary>
        ''' 获取IC卡扇区密码返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub GetICCheckPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As NormalData, ByVal oRtn As CommandReturn)

            ' Accepted only with codes 1,9,4 and 16 bytes.
            oRtn.Over = CheckDataType(oData, 1, 9, 4, 16)
            mOver = oRtn.Over
            If oRtn.Over Then

                Dim data() As Byte = oData.CmdData
                ' Only exactly 1 means enabled.
                Dim mUse As Boolean = data(0) = &H1S    '是否启用
                Dim mSection As Int32 = data(1)       '第几扇区
                ' The slices at offsets 2 and 8 with sizes 6 and 8 mirror the layout built in
                ' SetICCheckPassword.
                Dim mPassword As String = ByteToHex(copyOfRange(data, 2, 6))     '读写口令
                Dim mCheckData As String = ByteToHex(copyOfRange(data, 8, 8))    '校验数据

                Dim coll As Collection = New Collection()
                ' The keys are Use, Section, Password and CheckData; the POS driver uses
                ' CheckBlock for the last key.
                coll.Add(mUse, "Use")
                coll.Add(mSection, "Section")
                coll.Add(mPassword, "Password")
                coll.Add(mCheckData, "CheckData")

                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, coll)

            End If

        End Sub


#End Region


#Region "设置非标准卡"

        ''' <summary>
        ''' 设置非标准卡
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetDisabledMifare(ByVal bUse As Boolean) As Boolean
            ' The one-byte payload stays 0 when bUse is False and becomes 1 when it is True.
            Dim data(0) As Byte
            If bUse Then
                data(0) = &H1S
            End If

            mCommandCode = ConnectMain.eCommandCode.cmdSetDisabledMifare
            ' This setting uses group 16 here, where the POS driver uses group 22.
            CreateFrame(1, 16, 0, 1, data)

            Return True

        End Function


        ''' <summary>
        ''' 设置非标准卡 返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub SetDisabledMifare_Return(ByVal oEvents As INConnectEvent, ByVal oData As NormalData, ByVal oRtn As CommandReturn)

            oRtn.Over = IsOKData(oEvents, oData)
            mOver = oRtn.Over

        End Sub


        ''' <summary>
        ''' 获取非标准卡
        ''' </summary>
        ''' <returns></returns>
        Public Function GetDisabledMifare() As Boolean

            mCommandCode = ConnectMain.eCommandCode.cmdGetDisabledMifare

            CreateFrame(1, 16, 1)

            Return True

        End Function


        ''' <summary>
        ''' 获取非标准卡 返回
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <param name="oData"></param>
        ''' <remarks></remarks>
        Public Sub GetDisabledMifare_Return(ByVal oEvents As INConnectEvent, ByVal oData As NormalData, ByVal oRtn As CommandReturn)

            ' Expects codes 1,16,1 and exactly one byte.
            oRtn.Over = CheckDataType(oData, 1, 16, 1, 1)
            mOver = oRtn.Over
            If oRtn.Over Then
                ' That byte is passed on as it is, as a Byte value.
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(0))
            End If

        End Sub


#End Region

    End Class


End Namespace
