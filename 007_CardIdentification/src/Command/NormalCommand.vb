Imports CardIdentification.Packet.NormalPacket
Imports CardIdentification.Connect

Namespace Command

    ''' <summary>
    ''' 包含所有命令
    ''' </summary>
    ''' <remarks></remarks>
    Public MustInherit Class NormalCommand
        Inherits IMCommand

        Public Sub New(ByVal oInfo As ConnectInfo)
            MyBase.new(oInfo)
            Me.mDecompile = New NormalPacketDecompile
        End Sub

        ''' <summary>
        ''' 创建数据桢
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Overrides Function CreateFrame(ByVal iCmdType As Int32, ByVal iCmdIndex As Int32, _
                                ByVal iCmdPar As Int32, ByVal iDataLen As Int32, _
                                ByVal bDatas() As Byte) As CardIdentification.Packet.IMPacketData
            Dim oData As NormalData
            oData = New NormalData(iCmdType, iCmdIndex, iCmdPar, iDataLen, bDatas)
            Me.mPacketDataList.Add(oData)
            Return oData
        End Function
        ''' <summary>
        ''' 获取发送的数据 和 选择新的包发送，如果返回一个空的 buf 这表示数据已经发送完成了。
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetPacketBuf() As Byte()
            ' Returns Nothing, not an empty array, when no frames were queued.
            If Me.mPacketDataList.Count = 0 Then Return Nothing

            If Me.mActivityPacket Is Nothing Then
                ' Time data is refreshed only when a packet is built, so resends of the same
                ' packet keep their earlier time data.
                If Me.mCommandCode = CmdCode.UserWrite Then
                    Me.UpdateWriteCmdTimeData()
                End If
                Me.mActivityPacket = New NormalPacket(Me.mInfo, CType(Me.mPacketDataList(Me.mActivityPacketIndex), NormalData))
            End If
            Return Me.mActivityPacket.PacketData

        End Function

    End Class

End Namespace
