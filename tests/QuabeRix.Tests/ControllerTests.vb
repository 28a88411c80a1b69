Imports QuabeRix.Connect

''' <summary>
''' An access controller's jobs through ConnectMain against the device stand-in playing its family;
''' each family's class names its family, SN, equipment type and card class.
''' </summary>
Public MustInherit Class ControllerTests
    ''' <summary>
    ''' Each subclass supplies these four members, and the Fact methods below run once for each
    ''' subclass, against that family's device.
    ''' </summary>
    Protected MustOverride ReadOnly Property Family As String
    Protected MustOverride ReadOnly Property SN As String
    Protected MustOverride ReadOnly Property EquptType As ConnectInfo.e_EquptType
    Protected MustOverride Function NewCard(iCard As UInteger) As Card

    Protected Function Start(Optional sMore As String = "") As DeviceStandIn
        ' --tcp 0 goes last, after extra switches such as --records 3 or --watch-ms 200.
        Return DeviceStandIn.Start("--family " & Family & " --sn " & SN & " " & sMore & " --tcp 0")
    End Function

    Protected Function Info(iPort As Integer) As ConnectInfo
        ' The module is named in full because this class's Family property hides the name Family.
        Return Global.QuabeRix.Tests.Family.Info(iPort, SN, EquptType)
    End Function

    ''' <summary>A member of a result: a Collection's item or an object's property.</summary>
    Protected Shared Function Field(o As Object, sName As String) As Object
        ' Families return results in different shapes: some use a Collection keyed by name, others
        ' an object with properties. Field reads either one by the same name.
        If TypeOf o Is Collection Then Return CType(o, Collection)(sName)
        Return CallByName(o, sName, CallType.Get)
    End Function

    ''' <summary>A card record pointer of the record info: a RecordInfo's field or the family's own key.</summary>
    Private Shared Function Pointer(oInfo As Collection, sName As String) As Object
        ' If the record info has a CardRecord item, the pointer is read as that object's property.
        ' Otherwise it is a flat key: for example, NewRecord reads "CardRecordNewRecord".
        If oInfo.Contains("CardRecord") Then Return CallByName(oInfo("CardRecord"), sName, CallType.Get)
        Return oInfo("CardRecord" & sName)
    End Function

    Private Function Cards(ParamArray iCards() As UInteger) As List(Of Card)
        ' NewCard lets each family supply its own Card subclass, with ma set to the given number.
        Return iCards.Select(Function(c) NewCard(c)).ToList
    End Function

    <Fact>
    Public Sub Identity()
        Using d = Start(), l As New Link
            Dim oInfo = Info(d.Port)
            Assert.Equal(SN, l.Achieved(l.Main.ReadSN(oInfo, False)))
            ' The version is compared as a number to three decimal places.
            Assert.Equal(1.02, CDbl(l.Achieved(l.Main.ReadEquptVer(oInfo))), 3)
            ' The new password is written while oInfo still has the old one. oInfo is then
            ' switched, so ReadConnPassword authenticates with the new password.
            l.Achieved(l.Main.WriteConnPassword(oInfo, "12345678"))
            oInfo.Password = "12345678"
            Assert.Equal("12345678", l.Achieved(l.Main.ReadConnPassword(oInfo, "0", False)))
        End Using
    End Sub

    <Fact>
    Public Sub Clock()
        Using d = Start(), l As New Link
            Dim oInfo = Info(d.Port)
            ' The device clock keeps running after the write, so any read within ten seconds of
            ' the written time passes.
            l.Achieved(l.Main.WriteTimeDefine(oInfo, New Date(2030, 5, 6, 7, 8, 9)))
            Dim t As Date = l.Achieved(l.Main.ReadTime(oInfo))
            Assert.InRange(t, New Date(2030, 5, 6, 7, 8, 9), New Date(2030, 5, 6, 7, 8, 19))
        End Using
    End Sub

    <Fact>
    Public Sub CardsWriteReadDeleteClear()
        Using d = Start(), l As New Link
            Dim oInfo = Info(d.Port)
            l.Achieved(l.Main.WriteCardList(oInfo, Cards(1001, 1002, 1003, 1004)))
            Assert.Equal(1002UI, CType(l.Achieved(l.Main.GetCard(oInfo, 1002)), Card).ma)
            l.Achieved(l.Main.DeleteCardList(oInfo, Cards(1002)))
            ' After deletion, GetCard achieves Nothing rather than raising an error event.
            Assert.Null(l.Achieved(l.Main.GetCard(oInfo, 1002)))
            Dim oList As List(Of Card) = Field(l.Achieved(l.Main.GetCardList(oInfo, CByte(0))), "CardList")
            ' The remaining cards come back in written order, with 1002 gone.
            Assert.Equal({1001UI, 1003UI, 1004UI}, oList.Select(Function(c) c.ma))
            l.Achieved(l.Main.ClearCard(oInfo, CByte(0)))
            Assert.Empty(CType(Field(l.Achieved(l.Main.GetCardList(oInfo, CByte(0))), "CardList"), List(Of Card)))
        End Using
    End Sub

    <Fact>
    Public Sub RecordsAndPointer()
        ' --records 3 preloads three card records whose Card values are 1, 2 and 3.
        Using d = Start("--records 3"), l As New Link
            Dim oInfo = Info(d.Port)
            Assert.Equal(3, CInt(Pointer(l.Achieved(l.Main.GetRecordInfo(oInfo)), "NewRecord")))
            Dim oRecords As List(Of Record) = Field(l.Achieved(l.Main.ReadRecord(oInfo, Record.eRecordType.eCardRecord, 0)), "Record")
            Assert.Equal({1UI, 2UI, 3UI}, oRecords.Select(Function(r) r.Card))
            ' Reading moves the pointers: afterwards UploadAddr is 3 and NewRecord is 0, down from
            ' 3.
            Dim oAfter As Collection = l.Achieved(l.Main.GetRecordInfo(oInfo))
            Assert.Equal(3, CInt(Pointer(oAfter, "UploadAddr")))
            Assert.Equal(0, CInt(Pointer(oAfter, "NewRecord")))
        End Using
    End Sub

    <Fact>
    Public Sub ParameterWriteAndRead()
        Using d = Start(), l As New Link
            Dim oInfo = Info(d.Port)
            l.Achieved(l.Main.WriteRecordMode(oInfo, 1))
            Assert.Equal(1, CInt(l.Achieved(l.Main.ReadRecordMode(oInfo))))
        End Using
    End Sub

    <Fact>
    Public Sub WatchStream()
        Using d = Start("--watch-ms 200"), l As New Link
            Dim oInfo = Info(d.Port)
            ' Achieved drops any Watch event that arrives before the Achieve, so the event read
            ' next comes after watching began.
            l.Achieved(l.Main.BeginWatch(oInfo, False))
            Dim e = l.NextEvent()
            Assert.Equal("Watch", e.Item1)
            Dim oWatch As Tuple(Of ConnectInfo, Byte()) = e.Item3
            Assert.Equal(SN, oWatch.Item1.SN)
            Assert.Equal(EquptType, oWatch.Item1.EquptType)
            Dim oRecord As Record = Nothing
            ' The record is decoded from the raw bytes, chosen by equipment type and by the event
            ' code in Item2.
            Assert.True(l.Main.WatchRecordDecompile(oWatch.Item1.EquptType, e.Item2, oWatch.Item2, oRecord))
            Assert.Equal(1001UI, oRecord.Card)
        End Using
    End Sub
End Class

Public Class FC8832Tests
    Inherits ControllerTests
    Protected Overrides ReadOnly Property Family As String = "FC8832"
    Protected Overrides ReadOnly Property SN As String = "FC-8832A00000001"
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.FC8832
    Protected Overrides Function NewCard(iCard As UInteger) As Card
        Return New FC8832Card With {.ma = iCard}
    End Function

    <Fact>
    Public Sub ParametersReadFreshAndRoundTrip()
        Using d = Start(), l As New Link
            Dim o = Info(d.Port)
            ' A fresh device reads as reader 1 with card 0, relay info of 65 zero bytes (New
            ' Byte(64) has 65 elements), and state check False.
            Assert.Equal(0, CInt(l.Run(o, "GetReaderInfo", CByte(1))("Card")))
            Assert.Equal(New Byte(64) {}, l.Run(o, "GetRelayInfo"))
            Assert.False(l.Run(o, "GetReaderStateCheck"))
            ' Run passes boxed arguments by name, so CByte and UInteger make them match the
            ' command's parameter types.
            l.Run(o, "SetReaderInfo", CByte(1), True, 1234UI)
            Assert.Equal(1234, CInt(l.Run(o, "GetReaderInfo", CByte(1))("Card")))
            Dim b = Enumerable.Range(1, 65).Select(Function(i) CByte(i)).ToArray
            l.Run(o, "SetRelayInfo", b)
            Assert.Equal(b, l.Run(o, "GetRelayInfo"))
            l.Run(o, "SetReaderStateCheck", True)
            Assert.True(l.Run(o, "GetReaderStateCheck"))
            ' Item 0 of GetReaderInfoAll is reader 1, which was set to 1234 above.
            Assert.Equal(1234, CInt(l.Run(o, "GetReaderInfoAll")(0)("Card")))
        End Using
    End Sub
End Class
