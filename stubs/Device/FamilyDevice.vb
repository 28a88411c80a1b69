' Stand-in for a controller or reader (none can be had here): the part every device family shares.
' It reads request frames with 006's own packet classes, checks SN and password, lets the family
' answer, and seals each reply with the request's Code. A family is one small class (see
' FC8900Device.vb) that names its PacketFamily and answers its commands from a store: a write
' keeps its data, the matching read returns it. No device job is rebuilt beyond that store.
' A command the family's Answer doesn't name goes by one rule (Stored): the family lists its reads
' with the reply length their _Return checks (Reads); a read answers what its write kept, else zero
' bytes of that length; a write keeps its data under the key of the read it pairs with (ReadsOf);
' anything else is acknowledged with &H21/&H01. A family's week time groups (TimeGroups) are kept by
' their number and read one or all 64 at a time. A search by net number answers only for the number
' last set (SearchData).
Public MustInherit Class FamilyDevice
    Public SN As String = "0000000000000000"
    Public Password As String = "FFFFFFFF"
    Public Addr As Integer
    Public WatchOn As Boolean
    ''' <summary>What the writes stored, by the family's key.</summary>
    Public ReadOnly Store As New Dictionary(Of String, Byte())
    Private mDecompile As INPacketDecompile
    ''' <summary>The password that seals the replies; a command setting a new one may change it.</summary>
    Protected SealWith As String

    Private mNextCard As UInteger = 1000

    ''' <summary>The family's packet classes.</summary>
    Protected MustOverride ReadOnly Property Packets As PacketFamily
    ''' <summary>The e_EquptType number a pushed record names.</summary>
    Protected MustOverride ReadOnly Property EquptType As Integer
    ''' <summary>The replies to one request (checked, decrypted), in order.</summary>
    Protected MustOverride Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
    ''' <summary>The record rings and cards of a family that keeps them in a RecordRings, else Nothing.</summary>
    Protected Overridable ReadOnly Property Records As RecordRings
    ''' <summary>The family's record (ring 1 of Records) of card iCard, swiped now.</summary>
    Protected Overridable Function CardRecord(iCard As UInteger) As Byte()
        Return Nothing
    End Function
    ''' <summary>The next record to push while watch is on (CmdIndex: record code), or Nothing; by default
    ''' the next card swiped, where the family keeps Records.</summary>
    Protected Overridable Function NextWatchRecord() As IMPacketData
        If Records Is Nothing Then Return Nothing
        Return Make(0, 1, 0, NextCardRecord())
    End Function
    ''' <summary>Stores iCount records, as if cards had been swiped.</summary>
    Public Overridable Sub AddRecords(iCount As Integer)
        If Records Is Nothing Then Return
        For i As Integer = 1 To iCount
            Records.Rings(1).Add(CardRecord(CUInt(i)))
        Next
    End Sub
    ''' <summary>The next card swiped: its record, kept in ring 1.</summary>
    Protected Function NextCardRecord() As Byte()
        mNextCard += 1UI
        Dim b As Byte() = CardRecord(mNextCard)
        Records.Rings(1).Add(b)
        Return b
    End Function

    Protected Overridable Function IsBroadcast(p As INPacket) As Boolean
        Return p.Code = &HFF00FF00UI OrElse p.Code = FC8800Packet.FC8800Packet.BroadcastCode
    End Function
    Protected Overridable Function IsForMe(p As INPacket) As Boolean
        Return p.SN = SN
    End Function

    ''' <summary>Bytes received; returns the frames to send back.</summary>
    Public Function Receive(b As Byte(), iCount As Integer) As List(Of Byte())
        Dim oOut As New List(Of Byte())
        Dim oList As New List(Of INPacket)
        If mDecompile Is Nothing Then mDecompile = Packets.NewDecompile()
        SyncLock Me
            mDecompile.DeCompile(b, 0, iCount, oList, Nothing)
            For Each p As INPacket In oList
                Dim bBroadcast As Boolean = IsBroadcast(p)
                If Not (bBroadcast OrElse IsForMe(p)) Then Continue For
                If p.DecompileData(Password) Then
                    SealWith = Password
                    For Each r As IMPacketData In Answer(p.Data).ToList
                        r.DataEncrypt = p.Data.DataEncrypt
                        oOut.Add(Seal(p.Code, r, SealWith))
                    Next
                ElseIf bBroadcast AndAlso p.DecompileData(p.Password) Then
                    For Each r As IMPacketData In Answer(p.Data).ToList
                        oOut.Add(Seal(p.Code, r, p.Password))
                    Next
                Else
                    Dim r As IMPacketData = Make(&H21, 2, 0, Nothing)
                    r.DataEncrypt = False
                    oOut.Add(Seal(p.Code, r, p.Password))
                End If
            Next
        End SyncLock
        Return oOut
    End Function

    ''' <summary>A record frame to push, or Nothing.</summary>
    Public Function WatchFrame() As Byte()
        SyncLock Me
            If Not WatchOn Then Return Nothing
            Dim r As IMPacketData = NextWatchRecord()
            If r Is Nothing Then Return Nothing
            r.CmdType = IMPacket.WatchCmdType
            r.CmdPar = CByte(EquptType)
            r.DataEncrypt = False
            Return Seal(0, r, Password)
        End SyncLock
    End Function

    Protected Function Seal(lCode As UInteger, r As IMPacketData, sPassword As String) As Byte()
        Dim p As INPacket = Packets.NewPacket()
        p.CreatePacket(lCode, New QuabeRix.Connect.ConnectInfo With {.SN = SN, .Password = sPassword, .Addr = Addr}, r)
        Return p.PacketData
    End Function

    Protected Function Make(iType As Integer, iIndex As Integer, iPar As Integer, b As Byte()) As IMPacketData
        Dim r As IMPacketData = Packets.NewData()
        r.CmdType = CByte(iType) : r.CmdIndex = CByte(iIndex) : r.CmdPar = CByte(iPar)
        r.CmdData = If(b, New Byte() {})
        r.DataLen = CUInt(r.CmdData.Length)
        Return r
    End Function

    ''' <summary>The reply of a read: type + &amp;H30, same index, the given (or same) parameter.</summary>
    Protected Function Reply(d As IMPacketData, b As Byte(), Optional iPar As Integer = -1) As IMPacketData
        Return Make(d.CmdType + &H30, d.CmdIndex, If(iPar < 0, d.CmdPar, iPar), b)
    End Function

    Protected Function Ok() As IMPacketData
        Return Make(&H21, 1, 0, Nothing)
    End Function

    ''' <summary>A write: keeps the data under sKey and answers OK.</summary>
    Protected Function Keep(sKey As String, d As IMPacketData) As IMPacketData
        Store(sKey) = d.CmdData
        Return Ok()
    End Function

    ''' <summary>A read: what the write kept under sKey (or sDefault), cut or zero padded to iLen bytes.</summary>
    Protected Function Give(sKey As String, d As IMPacketData, iLen As Integer, Optional bDefault As Byte() = Nothing) As IMPacketData
        Return Reply(d, Kept(sKey, iLen, bDefault))
    End Function

    ''' <summary>The family's reads that Answer doesn't name, "type.index.par=length" apart by spaces: the
    ''' length its _Return checks, with "+" after it where the reply may be longer (then answered as kept).</summary>
    Protected Overridable ReadOnly Property Reads As String = ""
    Private mReads As Dictionary(Of String, String)

    ''' <summary>The reads ("type.index.par") a write may pair with, the first one in Reads taken: by default
    ''' the same type and index with the parameter + &amp;H80, or with its lowest bit flipped (0 with 1, 2 with 3).</summary>
    Protected Overridable Function ReadsOf(t As Integer, i As Integer, p As Integer) As String()
        Return {$"{t}.{i}.{p + &H80}", $"{t}.{i}.{p Xor 1}"}
    End Function

    ''' <summary>A command Answer doesn't name: a read in Reads answers what its write kept (else zeros), a
    ''' write pairing with one keeps its data under the read's key, anything else is acknowledged.</summary>
    Protected Function Stored(d As IMPacketData) As IEnumerable(Of IMPacketData)
        If d.CmdType = 1 AndAlso d.CmdIndex = 254 Then Return NetNumAnswer(d)
        If TimeGroups IsNot Nothing AndAlso d.CmdType = TimeGroups.Value.Type AndAlso d.CmdPar = 0 Then
            If d.CmdIndex = 3 Then Return {Keep("TimeGroup" & d.CmdData(0), d)}
            If d.CmdIndex = 2 Then Return TimeGroupAnswer(d)
        End If
        If mReads Is Nothing Then mReads = Reads.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).ToDictionary(Function(s) s.Split("="c)(0), Function(s) s.Split("="c)(1))
        Dim sKey As String = $"{d.CmdType}.{d.CmdIndex}.{d.CmdPar}", sLen As String = Nothing, b As Byte() = Nothing
        If mReads.TryGetValue(sKey, sLen) Then
            If sLen.EndsWith("+") AndAlso Store.TryGetValue(sKey, b) Then Return {Reply(d, b)}
            Return {Give(sKey, d, CInt(sLen.TrimEnd("+"c)))}
        End If
        sKey = ReadsOf(d.CmdType, d.CmdIndex, d.CmdPar).FirstOrDefault(Function(k) mReads.ContainsKey(k))
        Return {If(sKey Is Nothing, Ok(), Keep(sKey, d))}
    End Function

    ''' <summary>The net number (1,254,1 sets its 2 bytes; a fresh device's is 0): a search (1,254,0) for it is
    ''' answered with the family's SearchData, a search for another number not at all.</summary>
    Private Function NetNumAnswer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        If d.CmdPar = 1 Then Return {Keep("NetNum", d)}
        If d.CmdData.SequenceEqual(Kept("NetNum", 2)) Then Return {Reply(d, SearchData())}
        Return {}
    End Function

    ''' <summary>The data of the family's answer to a search for its net number (by default none).</summary>
    Protected Overridable Function SearchData() As Byte()
        Return {}
    End Function

    ''' <summary>What a write kept under sKey (or bDefault, else zeros), cut or zero padded to iLen bytes.</summary>
    Protected Function Kept(sKey As String, iLen As Integer, Optional bDefault As Byte() = Nothing) As Byte()
        Dim b As Byte() = Nothing
        If Not Store.TryGetValue(sKey, b) Then b = bDefault
        Return PacketTool.Fit(b, iLen)
    End Function

    ''' <summary>The family's week time groups, or Nothing: their command type (index 3 writes a group, its
    ''' number first; index 2 reads one or all), the reply length and where the group's number stands in it,
    ''' and the length of the end frame (par &amp;HFF, the count) after the groups read.</summary>
    Protected Overridable ReadOnly Property TimeGroups As (Type As Integer, Len As Integer, At As Integer, EndLen As Integer)?

    ''' <summary>A time group read: group n (the first data byte) as written, else zeros with its number, or for
    ''' group 0 (or none given) all 64; then the count.</summary>
    Private Function TimeGroupAnswer(d As IMPacketData) As IEnumerable(Of IMPacketData)
        Dim g = TimeGroups.Value, iGroup As Integer = If(d.CmdData.Length > 0, d.CmdData(0), 0)
        Dim oReplies As New List(Of IMPacketData)
        For Each i As Integer In If(iGroup = 0, Enumerable.Range(1, 64), {iGroup})
            Dim b As Byte() = New Byte(g.Len - 1) {}, bKept As Byte() = Nothing
            If Not Store.TryGetValue("TimeGroup" & i, bKept) Then bKept = {CByte(i)}
            Array.Copy(bKept, 0, b, g.At, Math.Min(bKept.Length, g.Len - g.At))
            oReplies.Add(Reply(d, b))
        Next
        oReplies.Add(Reply(d, BE(oReplies.Count, g.EndLen), &HFF))
        Return oReplies
    End Function

    ''' <summary>The SN read: 16 ASCII bytes.</summary>
    Protected Function ReplySN(d As IMPacketData) As IMPacketData
        Return Reply(d, SNBytes())
    End Function

    ''' <summary>The SN as 16 ASCII bytes.</summary>
    Protected Function SNBytes() As Byte()
        Return PacketTool.Fit(Text.Encoding.ASCII.GetBytes(SN), 16)
    End Function

    ''' <summary>The SN write: 16 ASCII bytes from iAt.</summary>
    Protected Function TakeSN(d As IMPacketData, Optional iAt As Integer = 0) As IMPacketData
        SN = Text.Encoding.ASCII.GetString(d.CmdData, iAt, 16)
        Return Ok()
    End Function

    ''' <summary>The version read: what a write kept, else sVersion's ASCII, sVersion's length.</summary>
    Protected Function Version(d As IMPacketData, Optional sVersion As String = "0102") As IMPacketData
        Return Give("Ver", d, sVersion.Length, Text.Encoding.ASCII.GetBytes(sVersion))
    End Function

    ''' <summary>The card list (type 7, index 3, par 0) of a family keeping Records: frames of a count
    ''' (iCountLen bytes) and up to ten cards, then the count (par &amp;HFF).</summary>
    Protected Function CardList(d As IMPacketData, iCountLen As Integer) As IEnumerable(Of IMPacketData)
        Return Records.CardFrames(iCountLen).Select(Function(f) Reply(d, f)).Concat({Reply(d, BE(Records.Cards.Count, iCountLen), &HFF)}).ToList
    End Function

    ''' <summary>The record commands of a family keeping Records, by index: 2 clear, 3 upload pointer (ring,
    ''' address), 4 read (ring, first address, count 2 bytes; the count, first address and records, then the
    ''' count). Request addresses are iAddrLen bytes, reply counts iCountLen and reply addresses iReplyAddrLen.</summary>
    Protected Function RecordAnswer(d As IMPacketData, iAddrLen As Integer, iCountLen As Integer, iReplyAddrLen As Integer) As IEnumerable(Of IMPacketData)
        Dim b As Byte() = d.CmdData
        Select Case d.CmdIndex
            Case 2 : Records.Clear() : Return {Ok()}
            Case 3 : Records.Upload(b(0)) = CInt(PacketTool.ReadBE(b, 1, iAddrLen)) : Return {Ok()}
        End Select
        Dim n As Integer
        Dim bData As Byte() = Records.RecordData(b(0), PacketTool.ReadBE(b, 1, iAddrLen), PacketTool.ReadBE(b, 1 + iAddrLen, 2), iCountLen, iReplyAddrLen, n)
        Return {Reply(d, bData), Reply(d, BE(n, 2), &HFF)}
    End Function

    Protected Shared Function ToBCD(s As String) As Byte()
        Return Enumerable.Range(0, s.Length \ 2).Select(Function(i) Convert.ToByte(s.Substring(i * 2, 2), 16)).ToArray
    End Function

    Protected Shared Function BE(l As Long, n As Integer) As Byte()
        Return PacketTool.ToBE(CULng(l), n)
    End Function
End Class

''' <summary>A packet family's classes (006's): the decompiler that reads request frames, the packet that
''' seals a reply and the data a reply carries.</summary>
Public Class PacketFamily
    Public ReadOnly NewDecompile As Func(Of INPacketDecompile)
    Public ReadOnly NewPacket As Func(Of INPacket)
    Public ReadOnly NewData As Func(Of IMPacketData)

    Private Sub New(oDecompile As Func(Of INPacketDecompile), oPacket As Func(Of INPacket), oData As Func(Of IMPacketData))
        NewDecompile = oDecompile : NewPacket = oPacket : NewData = oData
    End Sub

    Public Shared ReadOnly FC8800 As New PacketFamily(Function() New FC8800Packet.FC8800PacketDecompile, Function() New FC8800Packet.FC8800Packet, Function() New FC8800Packet.FC8800PacketData)
    Public Shared ReadOnly DES As New PacketFamily(Function() New DESPacket.DESPacketDecompile, Function() New DESPacket.DESPacket, Function() New DESPacket.DESPacketData)
    Public Shared ReadOnly Normal As New PacketFamily(Function() New NormalPacket.NormalPacketDecompile, Function() New NormalPacket.NormalPacket, Function() New NormalPacket.NormalData)
    Public Shared ReadOnly Reader As New PacketFamily(Function() New ReaderPacket.ReaderPacketDecompile, Function() New ReaderPacket.ReaderPacket, Function() New ReaderPacket.ReaderPacketData)
    Public Shared ReadOnly Encryption As New PacketFamily(Function() New QuabeRix.Packet.Encryption.EncryptionPacketDecompile, Function() New QuabeRix.Packet.Encryption.EncryptionPacket, Function() New QuabeRix.Packet.Encryption.EncryptionPacketData)
    Public Shared ReadOnly RALVIRIO As New PacketFamily(Function() New DYJPacket.RALVIRIOPacketDecompile, Function() New DYJPacket.RALVIRIOPacket, Function() New DYJPacket.RALVIRIOPacketData)
End Class
