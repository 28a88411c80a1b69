Imports QuabeRix.Packet

''' <summary>A command's frame read back by its own family's decompiler.</summary>
Public Class PacketTests
    Private Shared Function Info(eType As Connect.ConnectInfo.e_EquptType) As Connect.ConnectInfo
        ' Each command is built with password "1234ABCD", and the tests below decode with that
        ' same password.
        Return New Connect.ConnectInfo With {.SN = "FC-8900A12345678", .Password = "1234ABCD", .EquptType = eType}
    End Function

    Private Shared Function Frame(oCmd As Command.INCommand, sName As String, ParamArray oPar() As Object) As Byte()
        ' A command name the command object rejects fails here, with the name as the assert
        ' message.
        Assert.True(oCmd.RunCommand(sName, oPar), sName)
        Return oCmd.GetPacketBuf()
    End Function

    Private Shared Function ReadInTwoPieces(oDecompile As INPacketDecompile, b As Byte()) As List(Of INPacket)
        Dim oList As New List(Of INPacket)
        ' The frame is split at b.Length \ 2. For example, 41 bytes give a first piece of 20 and a
        ' second of 21.
        Dim iHalf As Integer = b.Length \ 2
        ' The first half alone must not complete a packet; the second call, with the same list,
        ' must complete it.
        Assert.False(oDecompile.DeCompile(b, 0, iHalf, oList, Nothing))
        Assert.True(oDecompile.DeCompile(b, iHalf, b.Length - iHalf, oList, Nothing))
        Return oList
    End Function

    <Fact>
    Public Sub FC8800FrameInTwoPiecesIsReadBack()
        Dim b = Frame(New FC8900.FC8900Command(Info(Connect.ConnectInfo.e_EquptType.FC8900)), "WriteConnPassword", "00112233")
        Dim oList = ReadInTwoPieces(New FC8800Packet.FC8800PacketDecompile, b)
        Assert.Single(oList)
        ' The right password decodes the data and the wrong one fails; the last assert checks the
        ' wrong one.
        Assert.True(oList(0).DecompileData("1234ABCD"))
        Assert.Equal("FC-8900A12345678", oList(0).SN)
        Assert.Equal(New Byte() {1, 3, 0}, {oList(0).Data.CmdType, oList(0).Data.CmdIndex, oList(0).Data.CmdPar})
        ' The string "00112233" becomes four bytes, two hex digits each: 0, &H11, &H22, &H33.
        Assert.Equal(New Byte() {0, &H11, &H22, &H33}, oList(0).Data.CmdData)
        Assert.False(oList(0).DecompileData("FFFFFFFF"))
    End Sub

    <Fact>
    Public Sub DESFrameIsEncryptedAndDecryptedWithThePassword()
        Dim b = Frame(New POS.POSCommand(Info(Connect.ConnectInfo.e_EquptType.POS)), "WriteSN", "POS-0000A1234567", "0000000000000000")
        ' The serial's ASCII bytes must not appear anywhere in the frame, so it is not sent in
        ' plain text.
        Assert.Equal(-1, IndexOf(b, Text.Encoding.ASCII.GetBytes("POS-0000A1234567")))
        Dim oList = ReadInTwoPieces(New DESPacket.DESPacketDecompile, b)
        Dim p As INPacket = Assert.Single(oList)
        Assert.True(p.DecompileData("1234ABCD"), "decrypt")
        ' After decryption, the serial sits in CmdData at offset 8, sixteen bytes long.
        Assert.Equal("POS-0000A1234567", Text.Encoding.ASCII.GetString(p.Data.CmdData, 8, 16))
    End Sub

    <Fact>
    Public Sub BrokenChecksumIsRefusedAndTheNextFrameStillRead()
        Dim oCmd As New FC8900.FC8900Command(Info(Connect.ConnectInfo.e_EquptType.FC8900))
        Dim b = Frame(oCmd, "ReadSN", False)
        Dim bBad = CType(b.Clone, Byte())
        bBad(bBad.Length - 1) = bBad(bBad.Length - 1) Xor CByte(1)
        Dim oDecompile As New FC8800Packet.FC8800PacketDecompile
        Dim oList As New List(Of INPacket)
        Assert.False(oDecompile.DeCompile(bBad, 0, bBad.Length, oList, Nothing))
        Assert.True(oDecompile.DeCompile(b, 0, b.Length, oList, Nothing))
        Assert.Equal(oCmd.GetPacketBuf(), oList.Single.PacketData)
    End Sub

    Private Shared Function IndexOf(b As Byte(), part As Byte()) As Integer
        ' When part is longer than b, the loop never runs and the result is -1.
        For i As Integer = 0 To b.Length - part.Length
            If b.Skip(i).Take(part.Length).SequenceEqual(part) Then Return i
        Next
        Return -1
    End Function
End Class
