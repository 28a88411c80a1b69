Imports QuabeRix.Connect

''' <summary>The POS's jobs through ConnectMain against the device stand-in: the controller jobs, and its lists.</summary>
Public Class FamiliesTests_POS
    Inherits FamilyControllerTests
    Protected Overrides ReadOnly Property FamilyName As String = "POS"
    Protected Overrides ReadOnly Property SN As String = "POS0000000000001"
    Protected Overrides ReadOnly Property EquptType As ConnectInfo.e_EquptType = ConnectInfo.e_EquptType.POS
    ''' <summary>
    ''' POS uses a 16-digit new password and a blank password of all F digits, for the inherited
    ''' controller tests.
    ''' </summary>
    Protected Overrides ReadOnly Property NewPassword As String = "1122334455667788"
    Protected Overrides ReadOnly Property BlankPassword As String = "FFFFFFFFFFFFFFFF"
    Protected Overrides Function NewCard(iCard As UInteger) As Card
        Return New POSCard With {.ma = iCard}
    End Function

    <Fact>
    Public Sub MenusWriteReadList()
        Using d = Start(), l As New Link
            Dim oInfo = Info(d)
            ' Only the first menu sets Money. GetMenu finds it by code and returns 500, and the
            ' list comes back in the order written.
            l.Run(oInfo, "WriteMenuList", {New POSMenu("1234") With {.Money = 500}, New POSMenu("5678")}.ToList)
            Assert.Equal(500UI, CType(l.Run(oInfo, "GetMenu", "1234"), POSMenu).Money)
            Dim oMenus As List(Of POSMenu) = l.Run(oInfo, "GetMenuList")("MenuList")
            Assert.Equal({"1234", "5678"}, oMenus.Select(Function(m) m.Code))
        End Using
    End Sub

    <Fact>
    Public Sub ReservationAndSubsidyLists()
        Using d = Start(), l As New Link
            Dim oInfo = Info(d)
            ' One reservation is written, with all 8 flags set; Single fails unless exactly one
            ' comes back.
            l.Run(oInfo, "WriteReservationList", {New POSReservationList(1001, New Date(2030, 1, 2), New BitArray(8, True))}.ToList)
            Assert.Equal(1001UI, CType(l.Run(oInfo, "GetReservationList")("ReservationList"), List(Of POSReservationList)).Single.Card)
            ' One subsidy with Money 300 is written, and the read must return exactly that one.
            l.Run(oInfo, "WriteSubsidyList", {New POSSubsidy With {.Card = 1002, .Money = 300, .SubsidyDate = New Date(2030, 1, 2)}}.ToList)
            Assert.Equal(300UI, CType(l.Run(oInfo, "GetSubsidyList")("SubsidyList"), List(Of POSSubsidy)).Single.Money)
        End Using
    End Sub

    <Fact>
    Public Sub ParametersReadFreshAndRoundTrip()
        Using d = Start(), l As New Link
            Dim o = Info(d)
            ' A fresh device has HoldTime 0 and a name of twenty zero bytes.
            Assert.Equal(0, CInt(l.Run(o, "GetRelayInfo")("HoldTime")))
            Assert.Equal(New Byte(19) {}, l.Run(o, "GetControllerName"))
            ' HoldTime reads back the third argument, 15.
            l.Run(o, "SetRelayInfo", True, CByte(2), 15US)
            Assert.Equal(15, CInt(l.Run(o, "GetRelayInfo")("HoldTime")))
            ' Twenty bytes, 1 to 20, fill the whole name that a fresh device reports as twenty
            ' zeros.
            Dim b = Enumerable.Range(1, 20).Select(Function(i) CByte(i)).ToArray
            l.Run(o, "SetControllerName", b)
            Assert.Equal(b, l.Run(o, "GetControllerName"))
            l.Run(o, "SetAutoSubsidy", True, False, CByte(7))
            ' Recharge reads back the third argument of SetAutoSubsidy, 7.
            Assert.Equal(CByte(7), l.Run(o, "GetAutoSubsidy")("Recharge"))
            TimeGroupRoundTrip(l, o, {0}, True)
            ' A fresh device reports an uploadCount of 0. After one card type is written, it can
            ' be found by its number (3) and is the first entry in the list.
            Assert.Equal(0, CInt(l.Run(o, "GetCardTypeList")("uploadCount")))
            l.Run(o, "WriteCardTypeList", New List(Of POSCardType) From {New POSCardType(3) With {.Discount = 80}})
            Assert.Equal(CByte(80), l.Run(o, "GetCardType", CByte(3)).Discount)
            Assert.Equal(CByte(3), l.Run(o, "GetCardTypeList")("CardTypeList")(0).CardType)
        End Using
    End Sub

    <Fact>
    Public Sub RecordPointerUpdate()
        Using d = Start("--records 3"), l As New Link
            ' With three records and the pointer set to 2, one new record is left. POS reports it
            ' under CardRecordNewRecord, not NewRecord.
            l.Achieved(l.Main.UpdateReocrdFlag(Info(d), Record.eRecordType.eCardRecord, 2, False))
            Assert.Equal(1UI, CUInt(l.Achieved(l.Main.GetRecordInfo(Info(d)))("CardRecordNewRecord")))
        End Using
    End Sub
End Class
