' Adapts the command base to DES packets. The constructor installs the DES reply decoder, and
' CreateFrame queues DESPacketData frames. GetPacketBuf builds the frame at mActivityPacketIndex
' into a packet once and caches it until CommandNex clears it. Broadcast sends use address
' &HFF00FF00 with an empty password.
Option Strict On

Imports QuabeRix.Packet
Imports QuabeRix.Packet.DESPacket

Namespace Command
	Public MustInherit Class DESPackCommand
		Inherits IMCommand

		Sub New(ByVal oInfo As Connect.ConnectInfo)
			MyBase.New(oInfo)
			mDecompile = New Packet.DESPacket.DESPacketDecompile
		End Sub

		''' <summary>
		''' DES
		''' </summary>
		Protected Overrides Function CreateFrame(ByVal iCmdType As Integer, ByVal iCmdIndex As Integer, ByVal iCmdPar As Integer, ByVal iDataLen As Integer, ByVal bDatas() As Byte) As IMPacketData
			Dim oData As New DESPacketData(iCmdType, iCmdIndex, iCmdPar, iDataLen, bDatas)
			mPacketDataList.Add(oData)
			Return DirectCast(oData, IMPacketData)
		End Function

		Protected Function CreateFrameNOTEncrypt(ByVal iCmdType As Integer, ByVal iCmdIndex As Integer, ByVal iCmdPar As Integer, ByVal iDataLen As Integer, ByVal bDatas() As Byte) As IMPacketData
			Dim oData As New DESPacketData(iCmdType, iCmdIndex, iCmdPar, iDataLen, bDatas)
			' Same as CreateFrame, except the frame's data is flagged as not encrypted.
			oData.DataEncrypt = False
			mPacketDataList.Add(oData)
			Return DirectCast(oData, IMPacketData)
		End Function

		Public Overrides Function GetPacketBuf() As Byte()
			If mPacketDataList.Count = 0 Then
				Return Nothing
			End If

			If mActivityPacket Is Nothing Then
				' Write-time commands refresh their time data each time a packet is built,
				' including after an advance to the next frame.
				If mCommandCode = ConnectMain.eCommandCode.cmdWriteTime Then
					UpdateWriteCmdTimeData()
				End If

				Dim oData As DESPacketData = DirectCast(mPacketDataList.Item(mActivityPacketIndex), DESPacketData)
				If Not mBroadcast Then
					mActivityPacket = New Packet.DESPacket.DESPacket(mInfo, oData)
				Else
					'修改地址为广播地址
					mActivityPacket = New Packet.DESPacket.DESPacket
					mInfo.Password = String.Empty
					' &HFF00FF00 is also the code that IMCommand.CheckReturn accepts from replies,
					' alongside the active packet's code.
					mActivityPacket.CreatePacket(&HFF00FF00UI, mInfo, oData)
				End If
			End If

			Return mActivityPacket.PacketData
		End Function
	End Class
End Namespace
