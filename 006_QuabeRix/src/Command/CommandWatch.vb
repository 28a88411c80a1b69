Namespace Command
    Public Class CommandWatch
        ''' <summary>
        ''' Keyed by a fixed decoder name, so each family has at most one decoder however many
        ''' device types map to it; the capacity of 4 is only an initial size.
        ''' </summary>
        Private mDecompileList As Dictionary(Of String, Packet.INPacketDecompile)
        Private mConnectInfo As Connect.ConnectInfo
        Public Sub New()
            mDecompileList = New Dictionary(Of String, Packet.INPacketDecompile)(4)
            mConnectInfo = New Connect.ConnectInfo
        End Sub
        ''' <summary>
        ''' Device types that share a packet family share one decoder, keyed by name, so adding a
        ''' second type of the same family adds nothing. ByteData and RALVIRIO register no decoder.
        ''' </summary>
        Public Sub AddWatchDecompile(ByVal eEquptType As Connect.ConnectInfo.e_EquptType)
            Select Case eEquptType
                Case Connect.ConnectInfo.e_EquptType.POS, Connect.ConnectInfo.e_EquptType.SafeHouse, Connect.ConnectInfo.e_EquptType.LANConverter
                    If mDecompileList.ContainsKey("DESPacketDecompile") = False Then
                        mDecompileList.Add("DESPacketDecompile", New Packet.DESPacket.DESPacketDecompile)
                    End If
                Case Connect.ConnectInfo.e_EquptType.Water
                    If mDecompileList.ContainsKey("NormalPacketDecompile") = False Then
                        mDecompileList.Add("NormalPacketDecompile", New Packet.NormalPacket.NormalPacketDecompile)
                    End If

                Case Connect.ConnectInfo.e_EquptType.FC8832, Connect.ConnectInfo.e_EquptType.BluetoothReader, Connect.ConnectInfo.e_EquptType.FC8900

                    If mDecompileList.ContainsKey("FC8800PacketDecompile") = False Then
                        mDecompileList.Add("FC8800PacketDecompile", New Packet.FC8800Packet.FC8800PacketDecompile)
                    End If

                Case Connect.ConnectInfo.e_EquptType.FC532M, Connect.ConnectInfo.e_EquptType.AutoTestControl

                    If mDecompileList.ContainsKey("ReaderPacketDecompile") = False Then
                        mDecompileList.Add("ReaderPacketDecompile", New Packet.ReaderPacket.ReaderPacketDecompile)
                    End If

                Case Connect.ConnectInfo.e_EquptType.LANConverterV2
                    If mDecompileList.ContainsKey("EncryptionPacketDecompile") = False Then
                        mDecompileList.Add("EncryptionPacketDecompile", New Packet.Encryption.EncryptionPacketDecompile)
                    End If
                Case Connect.ConnectInfo.e_EquptType.ByteData
                Case Connect.ConnectInfo.e_EquptType.RALVIRIO
            End Select
        End Sub

        Public Sub Clear()
            mDecompileList.Clear()
        End Sub
        Public Sub SetConnectInfo(ByVal oConn As Connect.INConnect)
            SetConnectInfo(oConn, 0)
        End Sub
        ''' <summary>
        ''' Port fills both CommPort and NetPort, so whichever one suits ConnType is available
        ''' later. The one-argument overload passes ClientHandle 0.
        ''' </summary>
        Public Sub SetConnectInfo(ByVal oConn As Connect.INConnect, ByVal ClientHandle As Long)
            mConnectInfo.ConnType = oConn.GetConnectType
            mConnectInfo.CommPort = oConn.Port
            mConnectInfo.CommBaudrate = oConn.BaudRate
            mConnectInfo.IP = oConn.IP
            mConnectInfo.NetPort = oConn.Port
            mConnectInfo.ClientHandle = ClientHandle
        End Sub
        ''' <summary>
        ''' Sets only the type, address and port; CommPort, CommBaudrate and ClientHandle keep
        ''' whatever values they had.
        ''' </summary>
        Public Sub SetConnectServerInfo(ByVal oIP As System.Net.IPEndPoint)
            mConnectInfo.ConnType = Connect.ConnectInfo.e_ConnectType.OnTCPServer
            mConnectInfo.IP = oIP.Address.ToString
            mConnectInfo.NetPort = oIP.Port
        End Sub

        Public Sub CheckIOData(ByVal oEvents As INConnectEvent, ByVal bIOData As Byte(), ByVal offset As Integer, ByVal count As Integer)
            If mDecompileList.Count = 0 Then Return
            Dim RList As New List(Of Packet.INPacket)
            ' Every packet found in this chunk, across all decoders, is reported with this one
            ' tConInfo taken at the start of the call.
            Dim tConInfo As Connect.ConnectInfo = mConnectInfo.Clone
            ' Each registered decoder scans the whole chunk on its own, so one chunk can yield
            ' packets from several families; RList is reused and cleared before each decoder.
            For Each oPair As KeyValuePair(Of String, Packet.INPacketDecompile) In mDecompileList
                Dim oDecop As Packet.INPacketDecompile = oPair.Value
                RList.Clear()
                ' An exception from one decoder or from its CheckWatchPacket is swallowed, and the
                ' loop goes on to the next decoder.
                Try
                    ' Nothing is passed as the events argument here, whereas
                    ' EncryptionCommand.CheckReturn passes oEvents; events are given only to
                    ' CheckWatchPacket.
                    If oDecop.DeCompile(bIOData, offset, count, RList, Nothing) = True Then
                        If RList.Count > 0 Then
                            For Each oPacket As Packet.INPacket In RList
                                oDecop.CheckWatchPacket(tConInfo, oPacket, oEvents)
                            Next
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
        End Sub
    End Class
End Namespace
