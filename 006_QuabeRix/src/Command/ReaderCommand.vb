Namespace Command
    Public MustInherit Class ReaderCommand
        Inherits IMCommand
        Public Sub New(ByVal oInfo As Connect.ConnectInfo)
            MyBase.New(oInfo)
            mDecompile = New QuabeRix.Packet.ReaderPacket.ReaderPacketDecompile

        End Sub
        ''' <summary>
        ''' iCmdPar is accepted to match the base signature but is not passed on, so this builds the
        ''' same frame as the four-argument overload.
        ''' </summary>
        Protected Overrides Function CreateFrame(ByVal iCmdType As Integer, ByVal iCmdIndex As Integer, ByVal iCmdPar As Integer, ByVal iDataLen As Integer, ByVal bDatas() As Byte) As QuabeRix.Packet.IMPacketData
            Dim oData As New QuabeRix.Packet.ReaderPacket.ReaderPacketData(iCmdType, iCmdIndex, iDataLen, bDatas)
            mPacketDataList.Add(oData)
            Return oData
        End Function
        Protected Overloads Function CreateFrame(ByVal iCmdType As Integer, ByVal iCmdIndex As Integer, ByVal iDataLen As Integer, ByVal bDatas() As Byte) As QuabeRix.Packet.IMPacketData
            Dim oData As New QuabeRix.Packet.ReaderPacket.ReaderPacketData(iCmdType, iCmdIndex, iDataLen, bDatas)
            mPacketDataList.Add(oData)
            Return oData
        End Function
        ''' <summary>
        ''' Header-only frame: it carries just the type and index, with no length or data.
        ''' </summary>
        Protected Overloads Function CreateFrame(ByVal iCmdType As Byte, ByVal iCmdIndex As Byte) As QuabeRix.Packet.IMPacketData

            Dim oData As New QuabeRix.Packet.ReaderPacket.ReaderPacketData(iCmdType, iCmdIndex)
            mPacketDataList.Add(oData)
            Return oData
        End Function

        Public Overrides Function GetPacketBuf() As Byte()
            If mPacketDataList.Count = 0 Then Return Nothing

            If mActivityPacket Is Nothing Then
                If mCommandCode = ConnectMain.eCommandCode.cmdWriteTime Then UpdateWriteCmdTimeData()
                Dim oData As QuabeRix.Packet.ReaderPacket.ReaderPacketData = mPacketDataList.Item(mActivityPacketIndex)
                ' A broadcast packet is built through CreatePacket with &HFFFF as its first
                ' argument instead of through the two-argument constructor.
                If mBroadcast = False Then
                    mActivityPacket = New QuabeRix.Packet.ReaderPacket.ReaderPacket(mInfo, oData)
                Else
                    mActivityPacket = New QuabeRix.Packet.ReaderPacket.ReaderPacket
                    mActivityPacket.CreatePacket(&HFFFF, mInfo, oData)
                End If
            End If
            Return mActivityPacket.PacketData
        End Function
    End Class
End Namespace
