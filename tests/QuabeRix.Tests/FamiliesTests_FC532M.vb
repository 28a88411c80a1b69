Imports QuabeRix.Connect

''' <summary>The FC-532M card reader's jobs through ConnectMain against the device stand-in.</summary>
Public Class FamiliesTests_FC532M
    Inherits ReaderFamilyTests
    Protected Overrides ReadOnly Property FamilyName As String = "FC532M"
    Protected Overrides ReadOnly Property Addr As Integer = 3
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.FC532M

    <Fact>
    Public Sub CardSelectWriteRead()
        Using d = Start(), l As New Link
            Dim oInfo = Info(d)
            Assert.True(l.Run(oInfo, "IC_SelectCard").IsSelected)
            ' The key is six bytes of 255 and is given to both the write and the read.
            Dim bKey As Byte() = {255, 255, 255, 255, 255, 255}
            ' The data is thirty-two bytes valued 1 to 32. The read passes the same first, second
            ' and fourth arguments and returns the data whole.
            Dim bData As Byte() = Enumerable.Range(1, 32).Select(Function(i) CByte(i)).ToArray
            ' An IsWrite of 1 is the reply this test takes as success.
            Assert.Equal(1, CInt(l.Run(oInfo, "IC_WriteData", CByte(4), CByte(1), CByte(2), CByte(1), bKey, bData).IsWrite))
            Assert.Equal(bData, l.Run(oInfo, "IC_ReadData", CByte(4), CByte(1), CByte(32), CByte(1), bKey).ReadData)
        End Using
    End Sub

    <Fact>
    Public Sub BuzzerAndParameterWriteRead()
        Using d = Start(), l As New Link
            Dim oInfo = Info(d)
            l.Run(oInfo, "ActiveBuzzer", CByte(2))
            ' A fresh device reports the TTL output as off.
            Assert.False(l.Run(oInfo, "GetTTLOutput").Use)
            l.Run(oInfo, "SetTTLOutput", True, CByte(3), CByte(0), CByte(8), CByte(1))
            Dim o = l.Run(oInfo, "GetTTLOutput")
            Assert.True(o.Use)
            ' Baudrate returns the second argument of SetTTLOutput, 3.
            Assert.Equal(CByte(3), o.Baudrate)
        End Using
    End Sub

    <Fact>
    Public Sub CardSeenWatch()
        ' This test alone starts the device with "--watch-ms 200". ReadAddr is sent after the
        ' connection is opened forcibly, and the watched record is then expected to carry card
        ' 12345678.
        Using d = Start("--watch-ms 200"), l As New Link
            l.Main.OpenConnForcibly(Info(d))
            l.Run(Info(d), "ReadAddr")
            Assert.Equal(12345678UI, Family.WatchedRecord(l).Card)
        End Using
    End Sub
End Class
