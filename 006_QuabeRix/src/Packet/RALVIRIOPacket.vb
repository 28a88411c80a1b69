' RALVIRIO packet family (the RALVIRIO printer): a command byte and its data, no SN or password.
'   Head &H1B | Code 1 (the command) | PacketType 1 (1 request, 2 reply) | DataLen 2 | DataBuf | CRC-16/CCITT-FALSE 2
' A reply carries its request's command byte.
Namespace Packet.DYJPacket
    Public Class RALVIRIOPacketData
        Inherits IMPacketData
    End Class

    Public Class RALVIRIOPacket
        Inherits IMPacket
        Public Shared ReadOnly Layout As New PacketLayout With {.Head = &H1B, .SNLen = 0, .PwdLen = 0, .CodeLen = 1, .HasIndex = False, .HasPar = False, .LenLen = 2, .CheckKind = 3, .CheckLen = 2}
        Public Sub New()
            MyBase.New(Layout)
            mData = New RALVIRIOPacketData With {.CmdType = 1}
        End Sub
        Public Overloads Sub CreatePacket(command As Byte)
            CreatePacket(command, 0, Nothing)
        End Sub
        Public Overloads Sub CreatePacket(command As Byte, iDataLen As UInt16, DataBuf() As Byte)
            mCode = command
            mData.DataLen = iDataLen
            mData.CmdData = PacketTool.Fit(DataBuf, iDataLen)
            mPacket = Nothing
        End Sub
        ''' <summary>1 for a request, 2 for a reply.</summary>
        Public Property PacketType As Byte
            Get
                Return mData.CmdType
            End Get
            Set(value As Byte)
                mData.CmdType = value
                mPacket = Nothing
            End Set
        End Property
        Public Property DataBuf As Byte()
            Get
                Return mData.CmdData
            End Get
            Set(value As Byte())
                mData.CmdData = value
                mPacket = Nothing
            End Set
        End Property
        Protected Overrides Function NewData() As IMPacketData
            Return New RALVIRIOPacketData
        End Function
    End Class

    Public Class RALVIRIOPacketDecompile
        Inherits IMPacketDecompile(Of RALVIRIOPacket)
    End Class
End Namespace
