Imports CardIdentification.Packet.IMPacketData

Namespace FC989M
    Public Class FC989MCommand
        Inherits CardIdentification.Command.FC8800Command

        ''' <summary>
        ''' Measured in hex characters: 12 characters become 6 bytes of payload.
        ''' </summary>
        Private Const ICPasswordLen As Integer = 12

        Public Sub New(ByVal oInfo As CardIdentification.Connect.ConnectInfo)
            MyBase.new(oInfo)
        End Sub

        Public Overrides ReadOnly Property TypeName() As String
            Get
                Return "FC989M"
            End Get
        End Property

#Region "有源/无源协议FC989M"

        ''' <summary>
        ''' 读机器序号
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ReadSN() As Boolean
            mCommandCode = CmdCode2.ReadSN
            CreateFrame(&H1, &H2, &H0)
            Return True
        End Function
        Public Sub ReadSN_Return(ByVal oEvents As CardIdentification.INConnectEvent, ByVal oData As CardIdentification.Packet.IMPacketData, ByVal oRtn As CardIdentification.Command.CommandReturn)
            ' The reply must be type &H31, index 2, parameter 0 with 16 data bytes, which are read
            ' as ASCII text.
            oRtn.Over = CheckDataType(oData, &H1, &H2, &H0, &H10)
            mOver = oRtn.Over
            If oRtn.Over Then
                Dim sn As String = gASCII.GetString(oData.CmdData)
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, sn)
            End If
        End Sub
        ''' <summary>
        ''' 读取Mifare密钥
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function ReadConnPassword() As Boolean
            mCommandCode = CmdCode2.ReadMifarePW
            ' A fixed 7-byte payload, matching the declared length &H7, sent with the broadcast
            ' flag set.
            Dim bDatas() As Byte = StringExtensions.HexToByte("4643617264597A")
            CreateFrame(&H1, &H4, &H0, &H7, bDatas)
            mBroadcast = True
            Return True
        End Function
        Public Sub ReadConnPassword_Return(ByVal oEvents As CardIdentification.INConnectEvent, ByVal oData As CardIdentification.Packet.IMPacketData, ByVal oRtn As CardIdentification.Command.CommandReturn)
            ' The 4 reply bytes are returned as a hex string.
            oRtn.Over = CheckDataType(oData, &H1, &H4, &H0, &H4)
            mOver = oRtn.Over
            If oRtn.Over Then
                Dim v As String = CardIdentification.ByteToHex(oData.CmdData)
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, v)
            End If
        End Sub

        ''' <summary>
        ''' set ic card check password
        ''' </summary>
        ''' <param name="iUse">Use password</param>
        ''' <param name="iSection">section</param>
        ''' <param name="sPassword">hex string / 12bytes</param>
        ''' <param name="sCheckBlock">hex string / 16bytes</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetICCheckPassword(ByVal iUse As Boolean, ByVal iSection As Byte, _
                                           ByVal sPassword As String, ByVal sCheckBlock As String) As Boolean
            mCommandCode = CmdCode2.SetICCheckPassword
            ' Payload: one flag byte, 6 password bytes and 8 check-block bytes (16 hex
            ' characters), giving the declared length of 15.
            sPassword = CheckHexLen(sPassword, ICPasswordLen)
            sCheckBlock = CheckHexLen(sCheckBlock, 16)
            ' 16 is only the starting capacity; the list ends up with 15 bytes.
            Dim lst As New List(Of Byte)(16)
            If iUse Then lst.Add(1) Else lst.Add(0)
            lst.AddRange(StringExtensions.HexToByte(sPassword))
            lst.AddRange(StringExtensions.HexToByte(sCheckBlock))
            CreateFrame(&H1, &H11, &H0, 15, lst.ToArray)
            Return True
        End Function
        Public Sub SetICCheckPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As CardIdentification.Packet.IMPacketData, ByVal oRtn As CardIdentification.Command.CommandReturn)
            oRtn.Over = Me.IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' get ic card check password
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetICCheckPassword() As Boolean
            mCommandCode = CmdCode2.GetICCheckPassword
            CreateFrame(&H1, &H11, &H1)
            Return True
        End Function
        Public Sub GetICCheckPassword_Return(ByVal oEvents As INConnectEvent, ByVal oData As CardIdentification.Packet.IMPacketData, ByVal oRtn As CardIdentification.Command.CommandReturn)
            ' The 15-byte reply mirrors the request layout: flag byte, six password bytes, eight
            ' check-block bytes. It is returned as a Collection keyed Use, Password and
            ' CheckBlock.
            oRtn.Over = CheckDataType(oData, &H1, &H11, &H1, &HF)
            mOver = oRtn.Over
            If oRtn.Over Then
                Dim cl As New Collection, bData() As Byte = oData.CmdData
                cl.Add(bData(0) = 1, "Use")
                cl.Add(ByteToHex(copyOfRange(bData, 1, 6)), "Password")
                cl.Add(ByteToHex(copyOfRange(bData, 7, 8)), "CheckBlock")
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, cl)
            End If
        End Sub

        ''' <summary>
        ''' set disabled Mifare
        ''' </summary>
        ''' <param name="bUse"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function SetDisabledMifare(ByVal bUse As Boolean) As Boolean
            ' A single payload byte: 1 when bUse is True, otherwise 0.
            Dim bDatas(&H0) As Byte
            If bUse Then bDatas(&H0) = &H1
            mCommandCode = CmdCode2.SetDisabledMifare
            CreateFrame(&H1, &H15, &H0, &H1, bDatas)
            Return True
        End Function
        Public Sub SetDisabledMifare_Return(ByVal oEvents As INConnectEvent, ByVal oData As CardIdentification.Packet.IMPacketData, ByVal oRtn As CardIdentification.Command.CommandReturn)
            oRtn.Over = Me.IsOKData(oEvents, oData)
            mOver = oRtn.Over
        End Sub

        ''' <summary>
        ''' get disabled  Mifare
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetDisabledMifare() As Boolean
            mCommandCode = CmdCode2.GetDisabledMifare
            CreateFrame(&H1, &H15, &H1)
            Return True
        End Function
        Public Sub GetDisabledMifare_Return(ByVal oEvents As INConnectEvent, ByVal oData As CardIdentification.Packet.IMPacketData, ByVal oRtn As CardIdentification.Command.CommandReturn)
            oRtn.Over = CheckDataType(oData, &H1, &H15, &H1, &H1)
            mOver = oRtn.Over
            If oRtn.Over Then
                ' The single reply byte is returned unchanged.
                oEvents.RaiseCommandAchieve(mInfo, mCommandCode, oData.CmdData(&H0))
            End If
        End Sub
#End Region

        ''' <summary>
        ''' These overrides are empty: no time data is refreshed, watch records are never decoded,
        ''' and no re-read packets are created.
        ''' </summary>
        Protected Overrides Sub UpdateWriteCmdTimeData()
        End Sub
        Public Overrides Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean
            Return False
        End Function
        Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInt32, ByRef iReadCount As UInt16, ByVal iReocrdMode As Byte)
        End Sub

    End Class

End Namespace
