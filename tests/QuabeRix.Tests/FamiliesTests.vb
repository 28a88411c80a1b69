Imports QuabeRix.Connect

''' <summary>The connection to a device stand-in playing one family, for the families' tests.</summary>
Public Module Family
    Public Function Info(iPort As Integer, sSN As String, iType As ConnectInfo.e_EquptType, Optional sPassword As String = "FFFFFFFF") As ConnectInfo
        Return New ConnectInfo With {.ConnType = ConnectInfo.e_ConnectType.OnTCPClient, .IP = "127.0.0.1", .NetPort = CUShort(iPort),
            .SN = sSN, .Password = sPassword, .EquptType = iType, .TimeOutMSEL = 1000, .RestartCount = 2}
    End Function

    ''' <summary>A result's part: the Collection item sName, or the result itself when it is no Collection.</summary>
    Public Function Part(o As Object, sName As String) As Object
        If TypeOf o Is Collection Then Return CType(o, Collection)(sName)
        Return o
    End Function

    ''' <summary>Week time group 5 (08:30 to 17:45 on its first day) written, then read among all 64 (GetTimeGroup
    ''' with oAll, or none) and, where bOne, alone; a fresh group 6 reads unset.</summary>
    Public Sub TimeGroupRoundTrip(l As Link, o As ConnectInfo, oAll As Object(), bOne As Boolean)
        Dim g As New WeekTimeGroup(o.EquptType)
        g(0)(0).BeginTime = #8:30:00 AM# : g(0)(0).EndTime = #5:45:00 PM#
        l.Run(o, "WriteTimeGroup", 5, g)
        Dim oList As TimeGroupList = l.Run(o, "GetTimeGroup", oAll)
        Assert.Equal(64, oList.Count)
        Assert.Equal(g(0)(0).ToString, oList(4)(0)(0).ToString)
        Assert.Equal(Date.MinValue, oList(5)(0)(0).EndTime)
        If bOne Then Assert.Equal("17:45", Format(CType(l.Run(o, "GetTimeGroup", 5), WeekTimeGroup)(0)(0).EndTime, "HH:mm"))
    End Sub

    ''' <summary>Waits for the next watch event and returns its record.</summary>
    Public Function WatchedRecord(l As Link) As Record
        Dim e = l.NextEvent()
        Assert.NotNull(e)
        Assert.Equal("Watch", e.Item1)
        Dim oWatch As Tuple(Of ConnectInfo, Byte()) = e.Item3
        Dim oRecord As Record = Nothing
        Assert.True(l.Main.WatchRecordDecompile(oWatch.Item1.EquptType, e.Item2, oWatch.Item2, oRecord))
        Return oRecord
    End Function
End Module

''' <summary>
''' A controller family's jobs through ConnectMain against the device stand-in playing it: identity,
''' clock, cards, records, one parameter and the watch stream. Each family's class names its family,
''' SN, equipment type and card class, and how it lists its cards.
''' </summary>
Public MustInherit Class FamilyControllerTests
    Protected MustOverride ReadOnly Property FamilyName As String
    Protected MustOverride ReadOnly Property SN As String
    Protected MustOverride ReadOnly Property EquptType As ConnectInfo.e_EquptType
    Protected MustOverride Function NewCard(iCard As UInteger) As Card
    ''' <summary>The password the identity job writes (DES families key their data with all 8 bytes of it).</summary>
    Protected Overridable ReadOnly Property NewPassword As String = "12345678"
    ''' <summary>The family's blank connection password, a fresh device's.</summary>
    Protected Overridable ReadOnly Property BlankPassword As String = "FFFFFFFF"
    ''' <summary>True when the family lists and clears its cards with a mode; False when it has no mode.</summary>
    Protected Overridable ReadOnly Property CardMode As Boolean = False
    Protected Overridable ReadOnly Property HasGetCard As Boolean = True
    Protected Overridable Function CardNumber(c As Card) As UInteger
        Return c.ma
    End Function

    Protected Function Start(Optional sMore As String = "") As DeviceStandIn
        Return DeviceStandIn.Start("--family " & FamilyName & " --sn " & SN & " " & sMore & " --tcp 0")
    End Function
    Protected Function Info(d As DeviceStandIn) As ConnectInfo
        Return Family.Info(d.Port, SN, EquptType, BlankPassword)
    End Function

    Private Function CardList(l As Link, oInfo As ConnectInfo) As List(Of Card)
        Return l.Achieved(If(CardMode, l.Main.GetCardList(oInfo, CByte(0)), l.Main.GetCardList(oInfo)))("CardList")
    End Function

    <Fact>
    Public Sub Identity()
        Using d = Start(), l As New Link
            Dim oInfo = Info(d)
            Assert.Equal(SN, Part(l.Achieved(l.Main.ReadSN(oInfo, False)), "SN"))
            Assert.Equal(1.02, CDbl(Part(l.Achieved(l.Main.ReadEquptVer(oInfo)), "Software")), 3)
            l.Achieved(l.Main.WriteConnPassword(oInfo, NewPassword))
            oInfo.Password = NewPassword
            Assert.Equal(NewPassword, l.Achieved(l.Main.ReadConnPassword(oInfo, NewPassword, False)))
        End Using
    End Sub

    <Fact>
    Public Sub Clock()
        Using d = Start(), l As New Link
            l.Achieved(l.Main.WriteTimeDefine(Info(d), New Date(2030, 5, 6, 7, 8, 9)))
            Assert.Equal(New Date(2030, 5, 6, 7, 8, 9), CDate(l.Achieved(l.Main.ReadTime(Info(d)))))
        End Using
    End Sub

    <Fact>
    Public Sub CardsWriteReadDeleteClear()
        Using d = Start(), l As New Link
            Dim oInfo = Info(d)
            l.Achieved(l.Main.WriteCardList(oInfo, {1001UI, 1002UI, 1003UI}.Select(Function(c) NewCard(c)).ToList))
            If HasGetCard Then Assert.Equal(1002UI, CType(l.Achieved(l.Main.GetCard(oInfo, 1002)), Card).ma)
            l.Achieved(l.Main.DeleteCardList(oInfo, {NewCard(1002)}.ToList))
            If HasGetCard Then Assert.Null(l.Achieved(l.Main.GetCard(oInfo, 1002)))
            Assert.Equal({1001UI, 1003UI}, CardList(l, oInfo).Select(Function(c) CardNumber(c)))
            l.Achieved(If(CardMode, l.Main.ClearCard(oInfo, CByte(0)), l.Main.ClearCard(oInfo)))
            Assert.Empty(CardList(l, oInfo))
        End Using
    End Sub

    <Fact>
    Public Sub RecordsAndPointer()
        Using d = Start("--records 3"), l As New Link
            Dim oInfo = Info(d)
            Assert.Equal(3, CInt(l.Achieved(l.Main.GetRecordInfo(oInfo))("CardRecordNewRecord")))
            Dim oRecords As List(Of Record) = l.Achieved(l.Main.ReadRecord(oInfo, Record.eRecordType.eCardRecord, 0))("Record")
            Assert.Equal({1UI, 2UI, 3UI}, oRecords.Select(Function(r) r.Card))
            Assert.Equal(0, CInt(l.Achieved(l.Main.GetRecordInfo(oInfo))("CardRecordNewRecord")))
        End Using
    End Sub

    <Fact>
    Public Sub RecordsCountAboveTheNewOnesStopsAtTheNewest()
        Using d = Start("--records 3"), l As New Link
            Dim oInfo = Info(d)
            Dim oRecords As List(Of Record) = l.Achieved(l.Main.ReadRecord(oInfo, Record.eRecordType.eCardRecord, 10))("Record")
            Assert.Equal({1UI, 2UI, 3UI}, oRecords.Select(Function(r) r.Card))
            Assert.Equal(3, CInt(l.Achieved(l.Main.GetRecordInfo(oInfo))("CardRecordUploadAddr")))
        End Using
    End Sub

    <Fact>
    Public Sub ParameterWriteAndRead()
        Using d = Start(), l As New Link
            l.Achieved(l.Main.WriteRecordMode(Info(d), 1))
            Assert.Equal(1, CInt(l.Achieved(l.Main.ReadRecordMode(Info(d)))))
        End Using
    End Sub

    <Fact>
    Public Sub WatchStream()
        Using d = Start("--watch-ms 200"), l As New Link
            l.Achieved(l.Main.BeginWatch(Info(d), False))
            Assert.Equal(1001UI, WatchedRecord(l).Card)
        End Using
    End Sub
End Class

''' <summary>
''' A Reader packet family's jobs through ConnectMain against the device stand-in playing it, addressed by
''' --addr: each family's class names its family, address and equipment type, and adds its own jobs.
''' </summary>
Public MustInherit Class ReaderFamilyTests
    Private Const SN As String = "0000000000000000"
    Protected MustOverride ReadOnly Property FamilyName As String
    Protected MustOverride ReadOnly Property Addr As Integer
    Protected MustOverride ReadOnly Property EquptType As ConnectInfo.e_EquptType

    Protected Function Start(Optional sMore As String = "") As DeviceStandIn
        Return DeviceStandIn.Start("--family " & FamilyName & " --addr " & Addr & " " & sMore & " --tcp 0")
    End Function
    Protected Function Info(d As DeviceStandIn) As ConnectInfo
        Dim o = Family.Info(d.Port, SN, EquptType)
        o.Addr = Addr
        Return o
    End Function

    <Fact>
    Public Sub IdentityAddressAndVersion()
        Using d = Start(), l As New Link
            Assert.Equal(CByte(Addr), l.Run(Info(d), "ReadAddr"))
            Assert.Equal(1.02, CDbl(l.Achieved(l.Main.ReadEquptVer(Info(d)))), 3)
        End Using
    End Sub
End Class

''' <summary>
''' Each family's search by net number against the device stand-in (once over UDP): the number SetEquptNetNum set
''' finds the device, with its SN and, where the family's answer has one, its TCP block; another number finds none.
''' </summary>
Public Class NetNumSearchTests
    <Theory>
    <InlineData("FC8900", ConnectInfo.e_EquptType.FC8900, "FFFFFFFF", True, False)>
    <InlineData("FC8900", ConnectInfo.e_EquptType.FC8900, "FFFFFFFF", True, True)>
    <InlineData("FC8832", ConnectInfo.e_EquptType.FC8832, "FFFFFFFF", True, False)>
    <InlineData("BluetoothReader", ConnectInfo.e_EquptType.BluetoothReader, "FFFFFFFF", True, False)>
    <InlineData("POS", ConnectInfo.e_EquptType.POS, "FFFFFFFFFFFFFFFF", True, False)>
    <InlineData("SafeHouse", ConnectInfo.e_EquptType.SafeHouse, "FFFFFFFFFFFFFFFF", True, False)>
    <InlineData("LANConverter", ConnectInfo.e_EquptType.LANConverter, "FFFFFFFF", True, False)>
    <InlineData("LANConverterV2", ConnectInfo.e_EquptType.LANConverterV2, "FFFFFFFF", True, False)>
    <InlineData("Water", ConnectInfo.e_EquptType.Water, "FFFFFFFF", False, False)>
    Public Sub SetNumberFindsTheDeviceAnotherNone(sFamily As String, iType As ConnectInfo.e_EquptType, sPassword As String, bTCP As Boolean, bUdp As Boolean)
        Const SN As String = "NETNUM0000000007"
        Using d = DeviceStandIn.Start($"--family {sFamily} --sn {SN} --{If(bUdp, "udp", "tcp")} 0"), l As New Link
            Dim o = Family.Info(d.Port, SN, iType, sPassword)
            If bUdp Then o.ConnType = ConnectInfo.e_ConnectType.OnUDP
            o.TimeOutMSEL = 300 : o.RestartCount = 0
            l.Achieved(l.Main.SetEquptNetNum(o, 7, False))
            Dim v = l.Achieved(l.Main.SearchEquptOnNetNum(o, 7, False))
            Assert.Equal(SN, If(TypeOf v Is Collection, v("SN"), v.SN))
            Assert.Equal(bTCP, If(TypeOf v Is Collection, v.Contains("TCP"), v.TCP IsNot Nothing))
            Assert.Equal("Timeout", l.NextEvent().Item1)
            Assert.True(l.Main.SearchEquptOnNetNum(o, 8, False))
            Assert.Equal("Timeout", l.NextEvent().Item1)
        End Using
    End Sub
End Class
