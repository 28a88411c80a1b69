' Base for commands that use the normal packet family. CreateFrame queues NormalData frames in
' mPacketDataList. GetPacketBuf wraps the frame at mActivityPacketIndex in a NormalPacket on first
' use and returns the same bytes after that. For cmdWriteTime, UpdateWriteCmdTimeData runs just
' before the packet is built, not when the frame was created.
Namespace Command
    Public MustInherit Class NormalCommand
        Inherits IMCommand
        Public Sub New(ByVal oInfo As Connect.ConnectInfo)
            MyBase.New(oInfo)
            mDecompile = New QuabeRix.Packet.NormalPacket.NormalPacketDecompile
        End Sub


        Protected Overrides Function CreateFrame(ByVal iCmdType As Integer, ByVal iCmdIndex As Integer, ByVal iCmdPar As Integer, ByVal iDataLen As Integer, ByVal bDatas() As Byte) As QuabeRix.Packet.IMPacketData
            Dim oData As New QuabeRix.Packet.NormalPacket.NormalData(iCmdType, iCmdIndex, iCmdPar, iDataLen, bDatas)
            mPacketDataList.Add(oData)
            Return oData
        End Function

        Public Overrides Function GetPacketBuf() As Byte()
            If mPacketDataList.Count = 0 Then Return Nothing
            If mActivityPacket Is Nothing Then
                If mCommandCode = ConnectMain.eCommandCode.cmdWriteTime Then UpdateWriteCmdTimeData()
                mActivityPacket = New QuabeRix.Packet.NormalPacket.NormalPacket(mInfo, mPacketDataList.Item(mActivityPacketIndex))
            End If
            Return mActivityPacket.PacketData
        End Function

    End Class
End Namespace
