' Part of the device stand-in (stubs/Device) that the controller families share: the record rings a
' controller keeps (records by 1-based address, each ring's upload pointer) and its cards by number,
' in memory. Each family lays them out on the wire in its own file.
Public Class RecordRings
    Public ReadOnly Rings As New Dictionary(Of Integer, List(Of Byte()))
    Public ReadOnly Upload As New Dictionary(Of Integer, Integer)
    Public ReadOnly Cards As New SortedDictionary(Of UInteger, Byte())
    Public Const Size As Integer = 1000

    Public Sub New(iRings As Integer)
        For i As Integer = 1 To iRings
            Rings(i) = New List(Of Byte())
            Upload(i) = 0
        Next
    End Sub

    ''' <summary>Per ring: size, record pointer, upload pointer (iLen bytes each), circular flag 0.</summary>
    Public Function Info(iLen As Integer) As Byte()
        Return Rings.Keys.SelectMany(Function(i) PacketTool.ToBE(Size, iLen).Concat(PacketTool.ToBE(CULng(Rings(i).Count), iLen)).Concat(PacketTool.ToBE(CULng(Upload(i)), iLen)).Concat({CByte(0)})).ToArray
    End Function

    Public Sub Clear()
        For Each i In Rings.Keys
            Rings(i).Clear() : Upload(i) = 0
        Next
    End Sub

    ''' <summary>The addresses (1-based) of up to iCount stored records from lBegin.</summary>
    Private Function Addresses(iRing As Integer, lBegin As Integer, iCount As Integer) As List(Of Integer)
        Return Enumerable.Range(lBegin, Math.Max(0, iCount)).Where(Function(a) a >= 1 AndAlso a <= Rings(iRing).Count).ToList
    End Function

    ''' <summary>The card list as frames' data: a count (iCountLen bytes), then up to ten cards.</summary>
    Public Function CardFrames(iCountLen As Integer) As List(Of Byte())
        Dim oFrames As New List(Of Byte())
        For i As Integer = 0 To Cards.Count - 1 Step 10
            Dim oPart = Cards.Values.Skip(i).Take(10).ToList
            oFrames.Add(PacketTool.ToBE(CULng(oPart.Count), iCountLen).Concat(oPart.SelectMany(Function(c) c)).ToArray)
        Next
        Return oFrames
    End Function

    ''' <summary>A card write: a count byte, then iLen bytes a card, its number at iNumberAt; each kept as iKeep bytes.</summary>
    Public Sub WriteCards(b As Byte(), iLen As Integer, iNumberAt As Integer, iKeep As Integer)
        For i As Integer = 0 To b(0) - 1
            Cards(CUInt(PacketTool.ReadBE(b, 1 + i * iLen + iNumberAt, 4))) = PacketTool.Fit(PacketTool.Slice(b, 1 + i * iLen, iLen), iKeep)
        Next
    End Sub

    ''' <summary>A card delete: a count byte, then iLen bytes a card, its number at iNumberAt.</summary>
    Public Sub DeleteCards(b As Byte(), iLen As Integer, iNumberAt As Integer)
        For i As Integer = 0 To b(0) - 1
            Cards.Remove(CUInt(PacketTool.ReadBE(b, 1 + i * iLen + iNumberAt, 4)))
        Next
    End Sub

    ''' <summary>The card kept under the number at b(0..3), or iLen bytes of &amp;HFF.</summary>
    Public Function Card(b As Byte(), iLen As Integer) As Byte()
        Dim bCard As Byte() = Nothing
        If Not Cards.TryGetValue(CUInt(PacketTool.ReadBE(b, 0, 4)), bCard) Then bCard = Enumerable.Repeat(CByte(255), iLen).ToArray
        Return bCard
    End Function

    ''' <summary>A record read's data: the count (iCountLen bytes), the first address (iAddrLen), the records; iFound the count.</summary>
    Public Function RecordData(iRing As Integer, lBegin As Long, lCount As Long, iCountLen As Integer, iAddrLen As Integer, ByRef iFound As Integer) As Byte()
        Dim oAddr = Addresses(iRing, CInt(lBegin), CInt(lCount))
        iFound = oAddr.Count
        Return PacketTool.ToBE(CULng(oAddr.Count), iCountLen).Concat(PacketTool.ToBE(CULng(If(oAddr.Count > 0, oAddr(0), 0)), iAddrLen)).Concat(oAddr.SelectMany(Function(a) Rings(iRing)(a - 1))).ToArray
    End Function

    ''' <summary>A card record: code 1, card number (4 bytes), BCD yyMMddHHmmss, zero padded to iLen.</summary>
    Public Shared Function CardRecord(iCard As UInteger, iLen As Integer) As Byte()
        Dim b As Byte() = New Byte(iLen - 1) {}
        b(0) = 1
        PacketTool.ToBE(iCard, 4).CopyTo(b, 1)
        Dim s As String = Date.Now.ToString("yyMMddHHmmss")
        For i As Integer = 0 To 5
            b(5 + i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
        Next
        Return b
    End Function

    ''' <summary>The time in BCD yyMMddHHmmss and the weekday (Monday 1), the form most families use.</summary>
    Public Shared Function BCDTime(t As Date) As Byte()
        Dim s As String = t.ToString("yyMMddHHmmss")
        Return Enumerable.Range(0, 6).Select(Function(i) Convert.ToByte(s.Substring(i * 2, 2), 16)).Concat({CByte(Weekday(t, FirstDayOfWeek.Monday))}).ToArray
    End Function
End Class
