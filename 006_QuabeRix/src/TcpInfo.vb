' Holds network settings and converts them between text properties and fixed byte layouts. TCPInfo
' reads a 135-byte block through SetByte and writes it through GetBytes, which composes it from
' GetByte_IPInfo and GetByte_ServerInfo. A 104-byte server-only block goes through
' SetByte_ServerEx and GetByte_ServerInfoEx. In the server field, mServerAddrType 1 means
' mServerIP holds a 4-byte address, and other types mean a text name of up to 100 bytes.
' TCPInfo_FC8000 overrides both directions with its own 138-byte layout and keeps the server name
' in a separate array.
Imports System.Text

''' <summary>
''' Every array starts at its full size, so GetBytes works on a fresh instance and writes all-zero
''' fields.
''' </summary>
Public Class TCPInfo
    Implements ICloneable

    Protected mMac(-1 + 6) As Byte
    Protected mAutoIP As Boolean
    Protected mIP(-1 + 4) As Byte
    Protected mIPMask(-1 + 4) As Byte
    Protected mIPGateway(-1 + 4) As Byte
    Protected mTCPPort As UInt16
    Protected mUDPPort As UInt16

    Protected mServerAddrType As Byte
    Protected mServerProtocolType As Byte
    ''' <summary>
    ''' Sized 100 for the name form; SetByte and the ServerIP setter replace it with a 4-byte array
    ''' for the address form.
    ''' </summary>
    Protected mServerIP(-1 + 100) As Byte
    Protected mServerPort As UInt16
    Protected mDNS(-1 + 4) As Byte
    Protected mDNSBackup(-1 + 4) As Byte

    ''' <summary>
    ''' Copy of the raw bytes given to the last SetByte or SetByte_ServerEx call, exposed as
    ''' ByteData and left Nothing before either.
    ''' </summary>
    Protected mSetData() As Byte

    Property MAC() As String
        Get
            Return ByteToMAC(mMac)
        End Get
        Set(ByVal value As String)
            mMac = MACToByte(value)
        End Set
    End Property


    Property AutoIP() As Boolean
        Get
            Return mAutoIP
        End Get
        Set(ByVal value As Boolean)
            mAutoIP = value
        End Set
    End Property

    Property IP() As String
        Get
            Return ByteToIP(mIP)
        End Get
        Set(ByVal value As String)
            mIP = IPToByte(value)
        End Set
    End Property

    Property IPMask() As String
        Get
            Return ByteToIP(mIPMask)
        End Get
        Set(ByVal value As String)
            mIPMask = IPToByte(value)
        End Set
    End Property

    Property IPGateway() As String
        Get
            Return ByteToIP(mIPGateway)
        End Get
        Set(ByVal value As String)
            mIPGateway = IPToByte(value)
        End Set
    End Property

    Property TCPPort() As UInt16
        Get
            Return mTCPPort
        End Get
        Set(ByVal value As UInt16)
            mTCPPort = value
        End Set
    End Property

    Property UDPPort() As UInt16
        Get
            Return mUDPPort
        End Get
        Set(ByVal value As UInt16)
            mUDPPort = value
        End Set
    End Property


    Property ServerAddrType() As Byte
        Get
            Return mServerAddrType
        End Get
        Set(ByVal value As Byte)
            mServerAddrType = value
        End Set
    End Property

    Property ServerProtocolType() As Byte
        Get
            Return mServerProtocolType
        End Get
        Set(ByVal value As Byte)
            mServerProtocolType = value
        End Set
    End Property


    ''' <summary>
    ''' The getter formats the first four bytes of mServerIP whatever mServerAddrType holds, so
    ''' after a name is stored it shows the name's first four bytes as numbers. The setter forces
    ''' type 1.
    ''' </summary>
    Property ServerIP() As String
        Get
            Return ByteToIP(mServerIP)
        End Get
        Set(ByVal value As String)
            mServerAddrType = 1
            mServerIP = IPToByte(value)
        End Set
    End Property

    ''' <summary>
    ''' The setter marks the server as a name (type 2) and writes the text into the existing
    ''' mServerIP buffer through ModTool.StrToBuf. The getter decodes the whole buffer with BufToStr
    ''' and returns empty text for Nothing or a zero-length array.
    ''' </summary>
    Property ServerAddr() As String
        Get
            If mServerIP Is Nothing Then
                Return String.Empty
            ElseIf mServerIP.Length = 0 Then
                Return String.Empty
            Else
                Return ModTool.BufToStr(mServerIP)
            End If

        End Get
        Set(ByVal value As String)
            mServerAddrType = 2
            ModTool.StrToBuf(value, mServerIP)
        End Set
    End Property

    Property ServerPort() As UInt16
        Get
            Return mServerPort
        End Get
        Set(ByVal value As UInt16)
            mServerPort = value
        End Set
    End Property
    Property DNS() As String
        Get
            Return ByteToIP(mDNS)
        End Get
        Set(ByVal value As String)
            mDNS = IPToByte(value)
        End Set
    End Property

    Property DNSBuckup() As String
        Get
            Return ByteToIP(mDNSBackup)
        End Get
        Set(ByVal value As String)
            mDNSBackup = IPToByte(value)
        End Set
    End Property

    ''' <summary>
    ''' Splits on dots and parses up to four parts as bytes. A part that fails to parse, such as
    ''' 300, becomes 0, and missing parts stay 0. For example, 192.168.1 gives {192, 168, 1, 0}, and
    ''' empty or Nothing input gives four zeros.
    ''' </summary>
    Shared Function IPToByte(ByVal sIP As String) As Byte()
        Dim bRet(-1 + 4) As Byte


        If (String.IsNullOrEmpty(sIP)) Then Return bRet

        Dim aIP() As String = Split(sIP, ".")
        sIP = Nothing
        Dim iTemp As Byte
        Dim iLoop As Integer
        For iLoop = 0 To aIP.Length - 1
            iTemp = 0
            Byte.TryParse(aIP(iLoop), iTemp)
            bRet(iLoop) = iTemp
            ' Stopping after the fourth part keeps a fifth number from indexing past bRet.
            If (iLoop = 3) Then Exit For
        Next


        Return bRet
    End Function

    ''' <summary>
    ''' Writes the first four bytes as decimals joined by dots, so {10, 0, 0, 1} gives 10.0.0.1.
    ''' Nothing or an empty array gives empty text, and an array of one to three bytes raises
    ''' IndexOutOfRangeException.
    ''' </summary>
    Shared Function ByteToIP(ByVal bData() As Byte) As String
        Dim sRet As String = String.Empty
        Dim iLoop As Byte

        If bData Is Nothing Then Return String.Empty
        If bData.Length = 0 Then Return String.Empty

        For iLoop = 0 To 3
            sRet += bData(iLoop).ToString + "."
        Next

        ' Drops the dot added after the fourth number.
        sRet = sRet.Substring(0, sRet.Length - 1)

        Return sRet
    End Function

    ''' <summary>
    ''' Turns each byte into a two-digit hex pair and joins the pairs with hyphens, trimming the
    ''' trailing one; a six-byte array gives 17 characters.
    ''' </summary>
    Shared Function ByteToMAC(ByVal bData() As Byte) As String
        Dim i As Long
        Dim sHex As String
        Dim sMac As String

        If bData Is Nothing Then Return String.Empty
        If bData.Length = 0 Then Return String.Empty
        sHex = ModTool.ByteToHex(bData)

        sMac = String.Empty
        For i = 0 To sHex.Length - 1 Step 2
            sMac += sHex.Substring(CInt(i), 2) + "-"
        Next

        If sMac.Length > 0 And Right(sMac, 1) = "-" Then
            sMac = sMac.Substring(0, sMac.Length - 1)
        End If

        Return sMac
    End Function

    ''' <summary>
    ''' Upper-cases the text, removes hyphens and fits it to 12 hex digits with CheckHexLen before
    ''' decoding. Hyphenated and plain forms of the same address therefore give the same bytes.
    ''' </summary>
    Shared Function MACToByte(ByVal value As String) As Byte()
        value = value.ToUpper
        value = Replace(value, "-", String.Empty)
        Return ModTool.HexToByte(ModTool.CheckHexLen(value, 6 * 2))
    End Function


    ''' <summary>
    ''' Every array declared in TCPInfo is copied, so the clone shares none of those buffers with
    ''' this instance. The clone has the same runtime type as this instance.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim aTemp As TCPInfo = DirectCast(MemberwiseClone(), TCPInfo)
        With aTemp
            ' The raw SetByte copy is not carried over, so the clone's ByteData is Nothing. Arrays
            ' declared in subclasses, such as TCPInfo_FC8000's server name, stay shared with this
            ' instance through MemberwiseClone.
            .mSetData = Nothing
            If mMac IsNot Nothing Then .mMac = DirectCast(mMac.Clone, Byte())
            .mAutoIP = mAutoIP

            If mIP IsNot Nothing Then .mIP = DirectCast(mIP.Clone, Byte())
            If mIPMask IsNot Nothing Then .mIPMask = DirectCast(mIPMask.Clone, Byte())
            If mIPGateway IsNot Nothing Then .mIPGateway = DirectCast(mIPGateway.Clone, Byte())

            .mTCPPort = mTCPPort
            .mUDPPort = mUDPPort

            .mServerAddrType = mServerAddrType
            If mServerIP IsNot Nothing Then .mServerIP = DirectCast(mServerIP.Clone, Byte())
            .mServerPort = mServerPort
            If mDNS IsNot Nothing Then .mDNS = DirectCast(mDNS.Clone, Byte())
            If mDNSBackup IsNot Nothing Then .mDNSBackup = DirectCast(mDNSBackup.Clone, Byte())
        End With

        Return aTemp
    End Function

    Public ReadOnly Property ByteData() As Byte()
        Get
            Return mSetData
        End Get
    End Property

    ''' <summary>
    ''' Layout read: 0-5 MAC, 6 AutoIP (1 means on), 7-10 IP, 11-14 mask, 15-18 gateway, 19-20 TCP
    ''' port, 21-22 UDP port, 23 server address type, 24 protocol, 25-124 server field, 125-126
    ''' server port, 127-130 DNS, 131-134 backup DNS. These offsets match GetBytes, so a block read
    ''' here and written back keeps them.
    ''' </summary>
    Public Overridable Sub SetByte(bData() As Byte)
        mSetData = DirectCast(bData.Clone, Byte())

        mMac = copyOfRange(bData, 0, 6)
        mAutoIP = bData(6) = 1
        mIP = copyOfRange(bData, 7, 4)
        mIPMask = copyOfRange(bData, 11, 4)
        mIPGateway = copyOfRange(bData, 15, 4)
        mTCPPort = ByteToInt16(bData, 19)
        mUDPPort = ByteToInt16(bData, 21)
        mServerAddrType = bData(23)
        mServerProtocolType = bData(24)
        ' Type 1 keeps only the 4 address bytes; any other type keeps all 100 bytes as a name.
        If (mServerAddrType = 1) Then
            mServerIP = copyOfRange(bData, 25, 4)
        Else
            mServerIP = copyOfRange(bData, 25, 100)
        End If
        mServerPort = ByteToInt16(bData, 125)
        mDNS = copyOfRange(bData, 127, 4)
        ' A block shorter than 135 bytes carries no backup DNS, so mDNSBackup keeps its earlier
        ' value.
        If (bData.Length < 135) Then Return
        mDNSBackup = copyOfRange(bData, 131, 4)
    End Sub

    ''' <summary>
    ''' Reads the 104-byte block written by GetByte_ServerInfoEx: 0 type, 1 protocol, 2-101 server
    ''' field, 102-103 port. mSetData is replaced by this block, so ByteData no longer holds a full
    ''' SetByte block.
    ''' </summary>
    Public Sub SetByte_ServerEx(bData() As Byte)
        mSetData = DirectCast(bData.Clone, Byte())

        mServerAddrType = (bData(0))
        mServerProtocolType = (bData(1))
        If (mServerAddrType = 1) Then
            mServerIP = copyOfRange(bData, 2, 4)
        Else
            mServerIP = copyOfRange(bData, 2, 100)
        End If
        mServerPort = (ByteToInt16(bData, 102))
    End Sub


    ''' <summary>
    ''' Builds the 135-byte block that SetByte reads: the MAC at 0, the 17-byte IP block at 6, and
    ''' the 112-byte server block at 23 (6 + 17).
    ''' </summary>
    Public Overridable Function GetBytes() As Byte()
        Dim Data(-1 + 135) As Byte
        Dim pData() As Byte


        Array.Copy(mMac, 0, Data, 0, 6)

        pData = GetByte_IPInfo()
        Array.Copy(pData, 0, Data, 6, 17)


        pData = GetByte_ServerInfo()
        Array.Copy(pData, 0, Data, 6 + 17, 112)


        Return Data
    End Function

    ''' <summary>
    ''' 17 bytes: 0 AutoIP flag (1 or 0), 1-4 IP, 5-8 mask, 9-12 gateway, 13-14 TCP port, 15-16 UDP
    ''' port. Int16ToByte sets the port byte order.
    ''' </summary>
    Public Function GetByte_IPInfo() As Byte()
        Dim Data(-1 + 17) As Byte

        If mAutoIP Then
            Data(0) = 1
        End If
        Array.Copy(mIP, 0, Data, 1, 4)
        Array.Copy(mIPMask, 0, Data, 1 + 4, 4)
        Array.Copy(mIPGateway, 0, Data, 1 + 4 + 4, 4)
        Array.Copy(Int16ToByte(mTCPPort), 0, Data, 1 + 4 + 4 + 4, 2)
        Array.Copy(Int16ToByte(mUDPPort), 0, Data, 1 + 4 + 4 + 4 + 2, 2)

        Return Data
    End Function
    ''' <summary>
    ''' 112 bytes: 0 type, 1 protocol, 2-101 server field, 102-103 port, 104-107 DNS, 108-111 backup
    ''' DNS. A 4-byte address leaves bytes 6 to 101 zero.
    ''' </summary>
    Public Function GetByte_ServerInfo() As Byte()
        Dim Data(-1 + 112) As Byte
        Dim iByteLen As Integer

        Data(0) = mServerAddrType
        Data(1) = mServerProtocolType
        iByteLen = mServerIP.Length
        If (iByteLen > 0) Then
            ' Caps the copy at the 100-byte field, so a longer buffer is cut rather than running
            ' into the port bytes.
            If iByteLen > 100 Then iByteLen = 100
            Array.Copy(mServerIP, 0, Data, 2, iByteLen)
        End If

        Array.Copy(Int16ToByte(mServerPort), 0, Data, 100 + 2, 2)
        Array.Copy(mDNS, 0, Data, 100 + 2 + 2, 4)
        Array.Copy(mDNSBackup, 0, Data, 100 + 2 + 2 + 4, 4)

        Return Data
    End Function
    ''' <summary>
    ''' Same first 104 bytes as GetByte_ServerInfo without the DNS entries; SetByte_ServerEx reads
    ''' this form.
    ''' </summary>
    Public Function GetByte_ServerInfoEx() As Byte()
        Dim Data(-1 + 104) As Byte
        Dim iByteLen As Integer


        Data(0) = mServerAddrType
        Data(1) = mServerProtocolType
        iByteLen = mServerIP.Length
        If (iByteLen > 0) Then
            If iByteLen > 100 Then iByteLen = 100
            Array.Copy(mServerIP, 0, Data, 2, iByteLen)
        End If

        Array.Copy(Int16ToByte(mServerPort), 0, Data, 100 + 2, 2)

        Return Data
    End Function
End Class

''' <summary>
''' Replaces the 135-byte layout with a 138-byte one and keeps the server name in mServerAddr,
''' leaving mServerIP for a 4-byte address only.
''' </summary>
Public Class TCPInfo_FC8000
    Inherits TCPInfo

    Private mServerAddr() As Byte

    ''' <summary>
    ''' Overloads with the same signature hides the base ServerAddr only for calls through a
    ''' TCPInfo_FC8000 reference; through a TCPInfo reference, the base version on mServerIP runs.
    ''' Text is converted with gEncDefault.
    ''' </summary>
    Public Overloads Property ServerAddr() As String
        Get
            If mServerAddr Is Nothing Then
                Return String.Empty
            ElseIf mServerAddr.Length = 0 Then
                Return String.Empty
            Else
                Return gEncDefault.GetString(mServerAddr)
            End If

        End Get
        Set(ByVal value As String)
            mServerAddr = gEncDefault.GetBytes(value)
        End Set
    End Property

    ''' <summary>
    ''' Layout read: 0-5 MAC, 6-9 IP, 10-13 mask, 14-17 gateway, 18-21 DNS, 22-25 backup DNS, 27-28
    ''' TCP port, 29-30 UDP port, 31-32 server port, 33-36 server address, 37 AutoIP, 38-136 server
    ''' name. Byte 26 is skipped, and mSetData is not updated here.
    ''' </summary>
    Public Overrides Sub SetByte(bData() As Byte)
        mMac = copyOfRange(bData, 0, 6)
        mIP = copyOfRange(bData, 6, 4)
        mIPMask = copyOfRange(bData, 6 + 4, 4)
        mIPGateway = copyOfRange(bData, 6 + 4 + 4, 4)
        mDNS = copyOfRange(bData, 6 + 4 + 4 + 4, 4)
        mDNSBackup = copyOfRange(bData, 6 + 4 + 4 + 4 + 4, 4)

        mTCPPort = ByteToInt16(bData, 27)
        mUDPPort = ByteToInt16(bData, 29)
        mServerPort = ByteToInt16(bData, 31)
        ' This layout has only the address form, so the type is forced to 1.
        mServerAddrType = 1
        mServerIP = copyOfRange(bData, 33, 4)
        mAutoIP = bData(37) = 1
        Dim bC() As Byte = copyOfRange(bData, 38, 99)
        Dim iLoop As Integer
        ' The name ends at the first zero byte. A zero at index 0 clears mServerAddr; no zero in
        ' all 99 bytes leaves mServerAddr at its previous value.
        For iLoop = 0 To bC.Length - 1
            If bC(iLoop) = 0 Then
                If iLoop > 0 Then
                    mServerAddr = copyOfRange(bC, 0, iLoop)
                Else
                    mServerAddr = Nothing
                End If
                Exit For
            End If
        Next
    End Sub
    Public Overrides Function GetBytes() As Byte()
        Dim Data(-1 + 138) As Byte
        Array.Copy(mMac, 0, Data, 0, 6)
        Array.Copy(mIP, 0, Data, 6, 4)
        Array.Copy(mIPMask, 0, Data, 6 + 4, 4)
        Array.Copy(mIPGateway, 0, Data, 6 + 4 + 4, 4)
        Array.Copy(mDNS, 0, Data, 6 + 4 + 4 + 4, 4)
        Array.Copy(mDNSBackup, 0, Data, 6 + 4 + 4 + 4 + 4, 4)
        ' Byte 26 is always written as 1, and SetByte does not read it back.
        Data(6 + 4 + 4 + 4 + 4 + 4) = 1
        Array.Copy(Int16ToByte(mTCPPort), 0, Data, 27, 2)
        Array.Copy(Int16ToByte(mUDPPort), 0, Data, 29, 2)
        Array.Copy(Int16ToByte(mServerPort), 0, Data, 31, 2)
        Array.Copy(mServerIP, 0, Data, 33, 4)
        If mAutoIP Then
            Data(37) = 1
        End If
        ' The name must fit the 100 bytes from index 38 to the end, or Array.Copy throws. A name
        ' of at most 99 bytes leaves a zero inside the 99 bytes SetByte scans, so it reads back
        ' unchanged.
        If mServerAddr IsNot Nothing Then
            Array.Copy(mServerAddr, 0, Data, 38, mServerAddr.Length)
        End If
        Return Data
    End Function
End Class
