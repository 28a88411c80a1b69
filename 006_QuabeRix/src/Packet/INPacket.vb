' Declares a packet parser that works on received bytes with a caller-supplied INPacket list, and
' the packet itself, which is cloneable and holds SN, code, password, length, data and check
' value.
Option Explicit On

Imports QuabeRix.Connect

Namespace Packet
    Public Interface INPacketDecompile
        ''' <summary>
        ''' Reads count bytes of bData starting at offset; oPacketList is the list passed in for the
        ''' packets.
        ''' </summary>
        Function DeCompile(bData() As Byte, offset As Integer, count As Integer, oPacketList As List(Of INPacket), oEvents As INConnectEvent) As Boolean '分解包
        Sub CheckWatchPacket(oInfo As ConnectInfo, oPacket As INPacket, oEvents As INConnectEvent)
    End Interface

    Public Interface INPacket
        Inherits ICloneable
        Property SN() As String
        Property SNByte() As Byte()
        Property Code() As UInt32
        Property Password() As String
        Property DataLen() As UInt32
        Sub SetDataBufSize(iSize As Integer)
        Sub CreateCheck()
        Property Data() As IMPacketData
        ReadOnly Property Check() As Int64
        ReadOnly Property PacketData() As Byte()
        Function DecompileData(sPassword As String) As Boolean
        Sub CreatePacket(lCode As UInt32, oInfo As ConnectInfo, oData As IMPacketData)
        Sub CreatePacket(oInfo As ConnectInfo, oData As IMPacketData)
    End Interface


End Namespace
