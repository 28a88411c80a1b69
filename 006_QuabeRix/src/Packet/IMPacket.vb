' The packet families' shared frame code: a command's data (IMPacketData), the frame built from it
' (IMPacket), the splitting of received bytes into frames (IMPacketDecompile) and the checksums.
' No device shows its wire format here, so the layout below is this library's own design; each family
' file says which of the fields it has, its start byte and its checksum.
'
'   field     bytes  (numbers big-endian)
'   Head      1      the family's start byte
'   SN        16     device serial number, ASCII, zero padded
'   Password  4      connection password: its first 8 hex digits as 4 bytes
'   Code      4      transaction code; a reply carries its request's code
'   CmdType   1      a reply's type is its request's + &H30; type &H21 answers index 1 OK, 2 bad password, 3 resend
'   CmdIndex  1
'   CmdPar    1
'   Flag      1      bit 0: Data is encrypted
'   DataLen   4      length of the plain data
'   Data             DataLen bytes; encrypted, it is DES-CBC (zero IV, key: the first 8 bytes of the MD5 of the
'                    password's 8 bytes) of Code + plain data, zero padded to a multiple of 8 bytes
'   Check            the family's checksum over every byte after Head up to the end of Data
'
' A frame of CmdType &H19 is a record the device pushes while watch is on: CmdIndex is the record
' code, CmdPar the equipment type (e_EquptType), Data the record's bytes.
Namespace Packet
    ''' <summary>The fields a family's frame has, and its checksum.</summary>
    Public Class PacketLayout
        Public Head As Byte
        Public SNLen As Integer = 16
        Public PwdLen As Integer = 4
        Public CodeLen As Integer = 4
        Public HasIndex As Boolean = True
        Public HasPar As Boolean = True
        Public HasFlag As Boolean
        Public LenLen As Integer = 4
        ''' <summary>1 XOR byte, 2 byte sum (16 bit), 3 CRC-16/CCITT-FALSE, 4 CRC-32 (IEEE 802.3)</summary>
        Public CheckKind As Integer
        Public CheckLen As Integer

        Public ReadOnly Property HeaderLen As Integer
            Get
                Return 2 + SNLen + PwdLen + CodeLen + If(HasIndex, 1, 0) + If(HasPar, 1, 0) + If(HasFlag, 1, 0) + LenLen
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A command's data: type, index, parameter and DataLen bytes of data.
    ''' </summary>
    Public MustInherit Class IMPacketData
        Public Property CmdType As Byte
        Public Property CmdIndex As Byte
        Public Property CmdPar As Byte
        Public Property DataLen As UInt32
        Public Property CmdData As Byte()
        ''' <summary>Families that encrypt send this data encrypted with the password unless it is False.</summary>
        Public Property DataEncrypt As Boolean = True

        Protected Sub New()
            CmdData = New Byte() {}
        End Sub

        Protected Sub New(iCmdType As Integer, iCmdIndex As Integer, iCmdPar As Integer, iDataLen As Integer, bDatas As Byte())
            CmdType = CByte(iCmdType And 255)
            CmdIndex = CByte(iCmdIndex And 255)
            CmdPar = CByte(iCmdPar And 255)
            DataLen = CUInt(iDataLen)
            CmdData = PacketTool.Fit(bDatas, iDataLen)
        End Sub

        Default Public ReadOnly Property Item(i As Integer) As Byte
            Get
                Return CmdData(i)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A frame of one family, built from a command's data or read from received bytes.
    ''' </summary>
    Public MustInherit Class IMPacket
        Implements INPacket

        Public Const WatchCmdType As Byte = &H19
        Private Shared mCodeSeed As Integer = Environment.TickCount And &HFFFFFF

        Protected mLayout As PacketLayout
        Protected mSN As Byte() = New Byte(15) {}
        Protected mPassword As String = String.Empty
        Protected mCode As UInt32
        Protected mData As IMPacketData
        Protected mPacket As Byte()
        Protected mCheck As Int64
        ''' <summary>The received Data is still encrypted (Code + data).</summary>
        Protected mEncrypted As Boolean
        Protected mBody As Byte()

        Protected Sub New(oLayout As PacketLayout)
            mLayout = oLayout
        End Sub

        ''' <summary>An empty data object of the family, filled when a frame is read.</summary>
        Protected MustOverride Function NewData() As IMPacketData

        Protected Shared Function NextCode() As UInt32
            Return CUInt(Threading.Interlocked.Increment(mCodeSeed) And &H7FFFFFFF)
        End Function

#Region "INPacket"
        Public Property SN As String Implements INPacket.SN
            Get
                Return Text.Encoding.ASCII.GetString(mSN).TrimEnd(ChrW(0))
            End Get
            Set(value As String)
                mSN = PacketTool.Fit(Text.Encoding.ASCII.GetBytes(If(value, String.Empty)), 16)
            End Set
        End Property

        Public Property SNByte As Byte() Implements INPacket.SNByte
            Get
                Return mSN
            End Get
            Set(value As Byte())
                mSN = PacketTool.Fit(value, 16)
            End Set
        End Property

        Public Property Code As UInt32 Implements INPacket.Code
            Get
                Return mCode
            End Get
            Set(value As UInt32)
                mCode = value
                mPacket = Nothing
            End Set
        End Property

        Public Property Password As String Implements INPacket.Password
            Get
                Return mPassword
            End Get
            Set(value As String)
                mPassword = If(value, String.Empty)
            End Set
        End Property

        Public Property DataLen As UInt32 Implements INPacket.DataLen
            Get
                Return mData.DataLen
            End Get
            Set(value As UInt32)
                mData.DataLen = value
                mPacket = Nothing
            End Set
        End Property

        Public Sub SetDataBufSize(iSize As Integer) Implements INPacket.SetDataBufSize
            mData.DataLen = CUInt(iSize)
            mData.CmdData = PacketTool.Fit(mData.CmdData, iSize)
            mPacket = Nothing
        End Sub

        Public Sub CreateCheck() Implements INPacket.CreateCheck
            CreatePacket()
        End Sub

        Public Property Data As IMPacketData Implements INPacket.Data
            Get
                Return mData
            End Get
            Set(value As IMPacketData)
                mData = value
                mPacket = Nothing
            End Set
        End Property

        Public ReadOnly Property Check As Long Implements INPacket.Check
            Get
                Return mCheck
            End Get
        End Property

        Public ReadOnly Property PacketData As Byte() Implements INPacket.PacketData
            Get
                If mPacket Is Nothing Then CreatePacket()
                Return mPacket
            End Get
        End Property

        ''' <summary>
        ''' Checks a read frame against the password (families with a password field) and decrypts its
        ''' data. False when the password differs or the data does not decrypt with it.
        ''' </summary>
        Public Function DecompileData(sPassword As String) As Boolean Implements INPacket.DecompileData
            If mLayout.PwdLen > 0 AndAlso Not PacketTool.SamePassword(mPassword, sPassword) Then Return False
            If Not mEncrypted Then Return True
            Dim bPlain As Byte() = PacketTool.DESDecrypt(sPassword, mBody)
            If bPlain.Length < 4 + mData.DataLen OrElse PacketTool.ReadBE(bPlain, 0, 4) <> mCode Then Return False
            mData.CmdData = PacketTool.Fit(PacketTool.Slice(bPlain, 4, CInt(mData.DataLen)), CInt(mData.DataLen))
            mEncrypted = False
            Return True
        End Function

        Public Overridable Sub CreatePacket(lCode As UInteger, oInfo As Connect.ConnectInfo, oData As IMPacketData) Implements INPacket.CreatePacket
            mCode = lCode
            SN = oInfo.SN
            Password = oInfo.Password
            mData = oData
            CreatePacket()
        End Sub

        Public Overridable Sub CreatePacket(oInfo As Connect.ConnectInfo, oData As IMPacketData) Implements INPacket.CreatePacket
            CreatePacket(NextCode(), oInfo, oData)
        End Sub

        Public Function Clone() As Object Implements ICloneable.Clone
            Return MemberwiseClone()
        End Function
#End Region

        ''' <summary>Builds the frame again from the current fields and data.</summary>
        Public Sub CreatePacket()
            Dim L As PacketLayout = mLayout
            Dim iLen As Integer = CInt(mData.DataLen)
            Dim bBody As Byte() = PacketTool.Fit(mData.CmdData, iLen)
            Dim bEncrypt As Boolean = L.HasFlag AndAlso mData.DataEncrypt
            If bEncrypt Then
                bBody = PacketTool.DESEncrypt(mPassword, PacketTool.Join(PacketTool.ToBE(mCode, 4), bBody))
            End If
            Dim b As New List(Of Byte)(L.HeaderLen + bBody.Length + L.CheckLen)
            b.Add(L.Head)
            If L.SNLen > 0 Then b.AddRange(mSN)
            If L.PwdLen > 0 Then b.AddRange(PacketTool.PasswordBytes(mPassword, L.PwdLen))
            b.AddRange(PacketTool.ToBE(mCode, L.CodeLen))
            b.Add(mData.CmdType)
            If L.HasIndex Then b.Add(mData.CmdIndex)
            If L.HasPar Then b.Add(mData.CmdPar)
            If L.HasFlag Then b.Add(If(bEncrypt, CByte(1), CByte(0)))
            b.AddRange(PacketTool.ToBE(CUInt(iLen), L.LenLen))
            b.AddRange(bBody)
            Dim bFrame As Byte() = b.ToArray
            mCheck = PacketTool.Checksum(L.CheckKind, bFrame, 1, bFrame.Length - 1)
            b.AddRange(PacketTool.ToBE(CULng(mCheck), L.CheckLen))
            mPacket = b.ToArray
        End Sub

        ''' <summary>
        ''' Reads a frame starting at bBuf(iOffset). Returns its length, 0 when its bytes have not all
        ''' arrived, -1 when no valid frame starts there (wrong start byte or checksum).
        ''' </summary>
        Public Function ReadFrame(bBuf As Byte(), iOffset As Integer, iCount As Integer) As Integer
            Dim L As PacketLayout = mLayout
            If iCount < 1 OrElse bBuf(iOffset) <> L.Head Then Return -1
            If iCount < L.HeaderLen Then Return 0
            Dim p As Integer = iOffset + 1
            Dim bSN As Byte() = PacketTool.Slice(bBuf, p, L.SNLen) : p += L.SNLen
            Dim bPwd As Byte() = PacketTool.Slice(bBuf, p, L.PwdLen) : p += L.PwdLen
            Dim lCode As UInt32 = CUInt(PacketTool.ReadBE(bBuf, p, L.CodeLen)) : p += L.CodeLen
            Dim oData As IMPacketData = NewData()
            oData.CmdType = bBuf(p) : p += 1
            If L.HasIndex Then oData.CmdIndex = bBuf(p) : p += 1
            If L.HasPar Then oData.CmdPar = bBuf(p) : p += 1
            Dim bEncrypt As Boolean = False
            If L.HasFlag Then bEncrypt = (bBuf(p) And 1) = 1 : p += 1
            Dim lLen As Long = PacketTool.ReadBE(bBuf, p, L.LenLen) : p += L.LenLen
            If lLen > &H100000 Then Return -1
            Dim iBody As Integer = CInt(lLen)
            If bEncrypt Then iBody = ((4 + iBody + 7) \ 8) * 8
            Dim iTotal As Integer = L.HeaderLen + iBody + L.CheckLen
            If iCount < iTotal Then Return 0
            Dim lCheck As Long = PacketTool.ReadBE(bBuf, p + iBody, L.CheckLen)
            If lCheck <> PacketTool.Checksum(L.CheckKind, bBuf, iOffset + 1, L.HeaderLen - 1 + iBody) Then Return -1

            If L.SNLen > 0 Then mSN = bSN
            mPassword = PacketTool.ToHex(bPwd)
            mCode = lCode
            oData.DataLen = CUInt(lLen)
            oData.DataEncrypt = bEncrypt
            mBody = PacketTool.Slice(bBuf, p, iBody)
            oData.CmdData = If(bEncrypt, New Byte(CInt(lLen) - 1) {}, mBody)
            mEncrypted = bEncrypt
            mData = oData
            mCheck = lCheck
            mPacket = PacketTool.Slice(bBuf, iOffset, iTotal)
            Return iTotal
        End Function

        ''' <summary>The equipment type a pushed record of this family names.</summary>
        Public Overridable Function WatchEquptType() As Connect.ConnectInfo.e_EquptType
            Return CType(mData.CmdPar, Connect.ConnectInfo.e_EquptType)
        End Function
    End Class

    ''' <summary>
    ''' Splits received bytes into the family's frames. Serial and TCP deliver arbitrary pieces, so a
    ''' frame not yet complete is kept and finished by the next chunk.
    ''' </summary>
    Public MustInherit Class IMPacketDecompile(Of TPacket As {IMPacket, New})
        Implements INPacketDecompile

        Private mPending As New List(Of Byte)

        Private Shared Function NewPacket() As IMPacket
            Return New TPacket
        End Function

        Public Function DeCompile(bData() As Byte, offset As Integer, count As Integer, oPacketList As List(Of INPacket), oEvents As INConnectEvent) As Boolean Implements INPacketDecompile.DeCompile
            Dim iFound As Integer = 0
            SyncLock mPending
                For i As Integer = offset To offset + count - 1
                    mPending.Add(bData(i))
                Next
                Dim b As Byte() = mPending.ToArray
                Dim iPos As Integer = 0
                Do While iPos < b.Length
                    Dim oPacket As IMPacket = NewPacket()
                    Dim n As Integer = oPacket.ReadFrame(b, iPos, b.Length - iPos)
                    If n > 0 Then
                        oPacketList.Add(oPacket)
                        iFound += 1
                        iPos += n
                    ElseIf n < 0 Then
                        iPos += 1
                    Else
                        ' Still incomplete: unless a whole frame follows, which shows this start byte was noise.
                        Dim j As Integer = iPos + 1
                        Do While j < b.Length AndAlso NewPacket().ReadFrame(b, j, b.Length - j) <= 0
                            j += 1
                        Loop
                        If j >= b.Length Then Exit Do
                        iPos = j
                    End If
                Loop
                mPending.RemoveRange(0, iPos)
            End SyncLock
            Return iFound > 0
        End Function

        ''' <summary>
        ''' A record the device pushed (CmdType &amp;H19) raises the watch event, with the device's SN and
        ''' equipment type set in a copy of the channel's info.
        ''' </summary>
        Public Sub CheckWatchPacket(oInfo As Connect.ConnectInfo, oPacket As INPacket, oEvents As INConnectEvent) Implements INPacketDecompile.CheckWatchPacket
            Dim p As IMPacket = TryCast(oPacket, IMPacket)
            If p Is Nothing OrElse oEvents Is Nothing OrElse p.Data.CmdType <> IMPacket.WatchCmdType Then Return
            If p.Data.DataEncrypt AndAlso Not p.DecompileData(oEvents.SearchEncryptionPasswrod(p.SN)) Then Return
            Dim oWatchInfo As Connect.ConnectInfo = CType(oInfo.Clone, Connect.ConnectInfo)
            oWatchInfo.SN = p.SN
            oWatchInfo.EquptType = p.WatchEquptType()
            oEvents.RaiseWatchEvent(oWatchInfo, p.Data.CmdIndex, p.Data.CmdData)
        End Sub
    End Class

    ''' <summary>Byte, checksum and cipher helpers of the packet families.</summary>
    Public NotInheritable Class PacketTool
        ''' <summary>bData cut or zero padded to iLen bytes (a new array).</summary>
        Public Shared Function Fit(bData As Byte(), iLen As Integer) As Byte()
            Dim b As Byte() = New Byte(Math.Max(iLen, 0) - 1) {}
            If bData IsNot Nothing Then Array.Copy(bData, b, Math.Min(bData.Length, b.Length))
            Return b
        End Function

        Public Shared Function Slice(bData As Byte(), iOffset As Integer, iLen As Integer) As Byte()
            Dim b As Byte() = New Byte(iLen - 1) {}
            Array.Copy(bData, iOffset, b, 0, iLen)
            Return b
        End Function

        Public Shared Function Join(a As Byte(), b As Byte()) As Byte()
            Dim r As Byte() = New Byte(a.Length + b.Length - 1) {}
            a.CopyTo(r, 0)
            b.CopyTo(r, a.Length)
            Return r
        End Function

        Public Shared Function ToBE(lValue As ULong, iLen As Integer) As Byte()
            Dim b As Byte() = New Byte(iLen - 1) {}
            For i As Integer = iLen - 1 To 0 Step -1
                b(i) = CByte(lValue And 255UL)
                lValue >>= 8
            Next
            Return b
        End Function

        Public Shared Function ReadBE(bData As Byte(), iOffset As Integer, iLen As Integer) As Long
            Dim l As Long = 0
            For i As Integer = 0 To iLen - 1
                l = (l << 8) Or bData(iOffset + i)
            Next
            Return l
        End Function

        Public Shared Function ToHex(bData As Byte()) As String
            Return BitConverter.ToString(bData).Replace("-", String.Empty)
        End Function

        ''' <summary>The password's hex digits as iLen bytes, zero padded ("" gives zeros).</summary>
        Public Shared Function PasswordBytes(sPassword As String, iLen As Integer) As Byte()
            Dim sHex As String = String.Empty
            For Each c As Char In If(sPassword, String.Empty)
                If Uri.IsHexDigit(c) Then sHex &= c
            Next
            sHex = sHex.PadRight(iLen * 2, "0"c).Substring(0, iLen * 2)
            Dim b As Byte() = New Byte(iLen - 1) {}
            For i As Integer = 0 To iLen - 1
                b(i) = Convert.ToByte(sHex.Substring(i * 2, 2), 16)
            Next
            Return b
        End Function

        Public Shared Function SamePassword(a As String, b As String) As Boolean
            Return ToHex(PasswordBytes(a, 4)) = ToHex(PasswordBytes(b, 4))
        End Function

        Public Shared Function Checksum(iKind As Integer, bData As Byte(), iOffset As Integer, iCount As Integer) As Long
            Select Case iKind
                Case 1
                    Dim x As Integer = 0
                    For i As Integer = iOffset To iOffset + iCount - 1
                        x = x Xor bData(i)
                    Next
                    Return x
                Case 2
                    Dim s As Integer = 0
                    For i As Integer = iOffset To iOffset + iCount - 1
                        s = (s + bData(i)) And &HFFFF
                    Next
                    Return s
                Case 3
                    Return CRC16(bData, iOffset, iCount)
                Case Else
                    Dim c As UInteger = &HFFFFFFFFUI
                    For i As Integer = iOffset To iOffset + iCount - 1
                        c = c Xor bData(i)
                        For k As Integer = 0 To 7
                            c = If((c And 1UI) <> 0, (c >> 1) Xor &HEDB88320UI, c >> 1)
                        Next
                    Next
                    Return c Xor &HFFFFFFFFUI
            End Select
        End Function

        ''' <summary>CRC-16/CCITT-FALSE: polynomial &amp;H1021, initial &amp;HFFFF, no reflection, no final XOR.</summary>
        Public Shared Function CRC16(bData As Byte(), iOffset As Integer, iCount As Integer) As UShort
            Dim c As Integer = &HFFFF
            For i As Integer = iOffset To iOffset + iCount - 1
                c = c Xor (CInt(bData(i)) << 8)
                For k As Integer = 0 To 7
                    c = If((c And &H8000) <> 0, ((c << 1) Xor &H1021) And &HFFFF, (c << 1) And &HFFFF)
                Next
            Next
            Return CUShort(c)
        End Function

        Private Shared Function DESOf(sPassword As String) As Security.Cryptography.DES
            Dim oDES As Security.Cryptography.DES = Security.Cryptography.DES.Create()
            Using oMD5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
                oDES.Key = Slice(oMD5.ComputeHash(PasswordBytes(sPassword, 8)), 0, 8)
            End Using
            oDES.IV = New Byte(7) {}
            oDES.Mode = Security.Cryptography.CipherMode.CBC
            oDES.Padding = Security.Cryptography.PaddingMode.None
            Return oDES
        End Function

        Public Shared Function DESEncrypt(sPassword As String, bPlain As Byte()) As Byte()
            Dim b As Byte() = Fit(bPlain, ((bPlain.Length + 7) \ 8) * 8)
            Using oDES As Security.Cryptography.DES = DESOf(sPassword)
                Return oDES.CreateEncryptor().TransformFinalBlock(b, 0, b.Length)
            End Using
        End Function

        Public Shared Function DESDecrypt(sPassword As String, bCipher As Byte()) As Byte()
            Using oDES As Security.Cryptography.DES = DESOf(sPassword)
                Return oDES.CreateDecryptor().TransformFinalBlock(bCipher, 0, bCipher.Length)
            End Using
        End Function
    End Class
End Namespace
