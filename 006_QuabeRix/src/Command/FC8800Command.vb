' Adapts the command base to FC8800 packets in the same way as the DES variant. Frames are queued
' as FC8800PacketData, with each header field narrowed to a byte and the length to UInteger. The
' active frame is built into a packet once and cached. Broadcast uses the packet class's
' BroadcastCode with the password "FFFFFFFF".
Imports QuabeRix.Packet
Imports QuabeRix.Packet.FC8800Packet

Namespace Command
	Public MustInherit Class FC8800Command
		Inherits IMCommand

		Sub New(ByVal oInfo As Connect.ConnectInfo)
			MyBase.New(oInfo)
			mDecompile = New FC8800PacketDecompile
		End Sub

		Protected Overrides Function CreateFrame(ByVal iCmdType As Integer, ByVal iCmdIndex As Integer, ByVal iCmdPar As Integer, ByVal iDataLen As Integer, ByVal bDatas() As Byte) As IMPacketData
			' CByte throws OverflowException for a type, index or parameter outside 0–255, and
			' CUInt does the same for a negative length.
			Dim oData As New FC8800PacketData(CByte(iCmdType), CByte(iCmdIndex), CByte(iCmdPar), CUInt(iDataLen), bDatas)
			mPacketDataList.Add(oData)
			Return DirectCast(oData, IMPacketData)
		End Function

		Public Overrides Function GetPacketBuf() As Byte()
			If mPacketDataList.Count = 0 Then
				Return Nothing
			End If

			If mActivityPacket Is Nothing Then
				If mCommandCode = ConnectMain.eCommandCode.cmdWriteTime Then
					UpdateWriteCmdTimeData()
				End If

				Dim oData As FC8800PacketData = DirectCast(mPacketDataList.Item(mActivityPacketIndex), FC8800PacketData)
				If Not mBroadcast Then
					mActivityPacket = New Packet.FC8800Packet.FC8800Packet(mInfo, oData)
				Else
					'修改地址为广播地址
					mActivityPacket = New Packet.FC8800Packet.FC8800Packet
					mInfo.Password = "FFFFFFFF"
					mActivityPacket.CreatePacket(Packet.FC8800Packet.FC8800Packet.BroadcastCode, mInfo, oData)
				End If
			End If

			Return mActivityPacket.PacketData
		End Function
	End Class
End Namespace
