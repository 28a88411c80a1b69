' Stand-in for a controller or reader (none can be had here): the part every device family shares.
' It reads request frames with 006's own packet classes, checks SN and password, lets the family
' answer, and seals each reply with the request's Code. A family is one small class (see
' FC8900Device.vb) that names its packet classes and answers its commands from a store: a write
' keeps its data, the matching read returns it. No device job is rebuilt beyond that store.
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

    Protected MustOverride Function NewDecompile() As INPacketDecompile
    Protected MustOverride Function NewPacket() As INPacket
    Protected MustOverride Function NewData() As IMPacketData
    ''' <summary>The e_EquptType number a pushed record names.</summary>
    Protected MustOverride ReadOnly Property EquptType As Integer
    ''' <summary>The replies to one request (checked, decrypted), in order.</summary>
    Protected MustOverride Function Answer(d As IMPacketData) As IEnumerable(Of IMPacketData)
    ''' <summary>The next record to push while watch is on (CmdIndex: record code), or Nothing.</summary>
    Protected Overridable Function NextWatchRecord() As IMPacketData
        Return Nothing
    End Function
    ''' <summary>Stores iCount records, as if cards had been swiped.</summary>
    Public Overridable Sub AddRecords(iCount As Integer)
    End Sub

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
        If mDecompile Is Nothing Then mDecompile = NewDecompile()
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
        Dim p As INPacket = NewPacket()
        p.CreatePacket(lCode, New QuabeRix.Connect.ConnectInfo With {.SN = SN, .Password = sPassword, .Addr = Addr}, r)
        Return p.PacketData
    End Function

    Protected Function Make(iType As Integer, iIndex As Integer, iPar As Integer, b As Byte()) As IMPacketData
        Dim r As IMPacketData = NewData()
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
        Dim b As Byte() = Nothing
        If Not Store.TryGetValue(sKey, b) Then b = bDefault
        Return Reply(d, PacketTool.Fit(b, iLen))
    End Function

    Protected Shared Function ToBCD(s As String) As Byte()
        Return Enumerable.Range(0, s.Length \ 2).Select(Function(i) Convert.ToByte(s.Substring(i * 2, 2), 16)).ToArray
    End Function

    Protected Shared Function BE(l As Long, n As Integer) As Byte()
        Return PacketTool.ToBE(CULng(l), n)
    End Function
End Class
