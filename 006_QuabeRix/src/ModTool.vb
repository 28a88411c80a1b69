' Shared byte-level helpers for building and reading fixed-layout buffers: integer packing, hex
' text, BCD digits, single bits, two's-complement bytes and padded text fields. Integers are
' big-endian unless the name ends in Rev. Several routines change the caller's array instead of
' copying it: the array forms of BCDToByte and ByteToBCDNUM, BCDToDate_FC8800, StrToBuf and
' HEXToBuf. HexToByte fills the module-level mByteDigits table on its first call and reuses it
' afterwards.
Imports System.Collections
Imports System.Text

Module ModTool
    Public ASCII As Encoding = Encoding.ASCII
    Public gASCII As Encoding = Encoding.ASCII
    Public gEncDefault As Encoding = Encoding.Default
    ''' <summary>
    ''' Uppercase hex digit codes indexed by nibble value, used by ByteToHex.
    ''' </summary>
    Private mHexDigits As Byte() = gASCII.GetBytes("0123456789ABCDEF")

    ''' <summary>
    ''' Maps an ASCII code to its hex digit value; it is built by HexToByte on first use, and every
    ''' non-hex code stays 0.
    ''' </summary>
    Private mByteDigits As Byte()
    Public UTF8 As Encoding = Encoding.UTF8

    ''' <summary>
    ''' Reads up to 8 bytes big-endian: {1,2} gives (1 &lt;&lt; 8) + 2 = 258. Longer arrays and
    ''' empty arrays both return 0.
    ''' </summary>
    Public Function BytesToLong(ByVal b() As Byte) As UInt64
        Dim lResult As UInt64 = 0UL
        ' Within current implementation lValue can be max. 8 bytes long
        If b.Length > 8 Then
            Return 0UL
        End If
        If b.Length = 0 Then Return 0UL

        ' Reconstitute b left to right in MSB -> LSB form
        Dim i As Byte
        For i = 0 To b.GetUpperBound(0)
            lResult += CULng(b(i))
            ' Shifting only between bytes leaves the last byte in the low 8 bits.
            If i <> b.GetUpperBound(0) Then
                lResult = lResult << 8
            End If
        Next i

        Return lResult
    End Function

    ''' <summary>
    ''' Always returns 8 big-endian bytes; 258 gives {0,0,0,0,0,0,1,2}. The loop stops once the rest
    ''' is zero, leaving the leading bytes at their initial 0.
    ''' </summary>
    Function LongToBytes(ByVal lValue As UInt64) As Byte()
        ' load the temporary buffer from right to left
        Dim b() As Byte = New Byte(7) {}
        For i As Integer = 7 To 0 Step -1
            ' Keep 8 lower bits...
            b(i) = lValue And (255)
            ' ... and shift 8 bits to the right
            lValue = lValue >> 8
            If lValue = 0 Then
                Exit For
            End If
        Next i
        Return b
    End Function

    ''' <summary>
    ''' 字节转换为16进制字符
    ''' </summary>
    ''' <param name="bData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Function ByteToHex(ByVal bData As Byte()) As String
        ' Unlike BufToHEX, an empty array gives '00', not empty text.
        If bData.Length = 0 Then
            Return "00"
        End If
        ' Two ASCII digits per byte, high nibble first: {&H0A,&HFF} gives '0AFF'.
        Dim t((UBound(bData)) * 2 + 1) As Byte
        Dim m As Int64
        Dim n As Int64
        n = 0
        For m = 0 To UBound(bData)
            t(n) = mHexDigits(bData(m) \ 16)
            n = n + 1
            t(n) = mHexDigits(bData(m) Mod 16)
            n = n + 1
        Next

        Return gASCII.GetString(t)
    End Function

    ''' <summary>
    ''' 16进制字符串转换为字符
    ''' </summary>
    ''' <param name="sHex"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function HexToByte(ByVal sHex As String) As Byte()
        Dim u As Int64
        Dim bResult(0) As Byte
        ' Blank input returns the one-byte array {0}, not an empty array.
        If String.IsNullOrWhiteSpace(sHex) = True Then
            Return bResult
        End If
        ' We know that length is always a multiple of 2
        If Len(sHex) Mod 2 = 1 Then
            sHex = "0" & sHex
        End If
        If Len(sHex) = 0 Then
            Return bResult
        End If
        ' Does the target array exists yet, and does it need to be initialized?
        If mByteDigits Is Nothing Then
            ReDim mByteDigits(255)

            Dim byTemp() As Byte = gASCII.GetBytes("0123456789ABCDEF")

            For u = 0 To byTemp.GetUpperBound(0)
                mByteDigits(byTemp(u)) = u
            Next
            byTemp = gASCII.GetBytes("abcdef")
            For u = 0 To byTemp.GetUpperBound(0)
                mByteDigits(byTemp(u)) = u + 10
            Next
        End If
        ' Load the string into a byte array directly instead of
        ' using substrings and converting from string to byte, or
        ' by parsing the string into the integers representing each digit
        ' and then still having to do math to obtain the proper byte
        ' value.
        bResult = gASCII.GetBytes(sHex)
        Dim byTemp2() As Byte
        ' After padding, UBound is odd, so (UBound - 1) / 2 is exact: 4 characters give UBound 3
        ' and indices 0 to 1.
        ReDim byTemp2((((bResult.GetUpperBound(0) - 1) / 2)))
        Dim n As UInt64 = 0
        Dim y As Byte

        ' u also advances inside the body, so each pass consumes two characters: '1A' gives 1 * 16
        ' + 10 = 26.
        For u = 0 To bResult.GetUpperBound(0)
            y = CByte(mByteDigits(bResult(u)) * 16)
            u = u + 1
            y = y + mByteDigits(bResult(u))
            byTemp2(n) = y
            n += 1
        Next
        Return byTemp2
    End Function
    ''' <summary>
    ''' BitArray enumerates the least significant bit first, so byRet(0) is bit 0: 6 gives
    ''' {0,1,1,0,0,0,0,0}.
    ''' </summary>
    Function ByteToBit(ByVal iNum As Byte) As Byte()
        Dim ba As New System.Collections.BitArray(New Byte() {iNum})
        Dim byRet(7) As Byte
        Dim q As Byte = 0
        For Each bit As Boolean In ba
            byRet(q) = IIf(bit, 1, 0)
            q = q + 1
        Next
        Return byRet
    End Function

    Function BitToByte(ByVal iBits() As Byte) As Byte
        Dim bsData As New BitArray(8)
        Dim iB() As Byte = New Byte() {0}
        For I As Byte = 0 To 7
            bsData(I) = iBits(I) = 1
        Next
        bsData.CopyTo(iB, 0)
        Return iB(0)
    End Function
    ''' <summary>
    ''' Packs two decimal digits into one BCD byte: 45 gives 4 * 16 + 5 = &amp;H45. Only 0–99
    ''' produce valid BCD.
    ''' </summary>
    Function ByteToBCDNUM(ByVal iNum As Byte) As Byte
        Return (iNum \ 10) * 16 + iNum Mod 10
    End Function

    ''' <summary>
    ''' Converts every element in place and returns the same array, so the caller's data changes.
    ''' </summary>
    Function ByteToBCDNUM(ByVal iNum() As Byte) As Byte()
        Dim I As Integer
        For I = 0 To iNum.Length - 1
            iNum(I) = (iNum(I) \ 10) * 16 + iNum(I) Mod 10
        Next
        Return iNum
    End Function

    ''' <summary>
    ''' &amp;H45 gives 4 * 10 + 5 = 45; nibbles above 9 are not checked.
    ''' </summary>
    Function BCDToByte(ByVal iNum As Byte) As Byte
        Return (iNum \ 16) * 10 + iNum Mod 16
    End Function

    ''' <summary>
    ''' Also works in place and returns the same array it was given.
    ''' </summary>
    Function BCDToByte(ByVal iNum() As Byte) As Byte()
        Dim I As Integer
        For I = 0 To iNum.Length - 1
            iNum(I) = (iNum(I) \ 16) * 10 + iNum(I) Mod 16
        Next
        Return iNum
    End Function

    ''' <summary>
    ''' Reads BCD yy MM dd with the year counted from 2000; a zero or out-of-range field gives
    ''' MinValue. The caller's bytes are decoded in place.
    ''' </summary>
    Function BCDToDateYYMMdd(ByVal bData() As Byte) As DateTime
        Dim bNum() As Byte
        bNum = BCDToByte(bData)
        If bNum(0) > 99 Or bNum(0) = 0 Then Return Date.MinValue
        If bNum(1) > 12 Or bNum(1) = 0 Then Return Date.MinValue
        If bNum(2) > 31 Or bNum(2) = 0 Then Return Date.MinValue
        Return New DateTime(bNum(0) + 2000, bNum(1), bNum(2))
    End Function

    ''' <summary>
    ''' Three BCD bytes, hh mm ss, placed on a fixed date. An out-of-range field gives MinValue.
    ''' </summary>
    Function BCDToTimeYYMMdd(ByVal bData() As Byte) As DateTime
        Dim bNum() As Byte
        ' BCDToByte changes bData itself, so the caller sees plain numbers afterwards.
        bNum = BCDToByte(bData)
        If bNum(0) > 23 Then Return Date.MinValue
        If bNum(1) > 59 Then Return Date.MinValue
        If bNum(2) > 59 Then Return Date.MinValue
        Return New DateTime(2017, 1, 1, bNum(0), bNum(1), bNum(2))
    End Function

    ''' <summary>
    ''' Reinterprets the byte as two's complement: 200 gives -(128 - 72) = -56, the same as 200 -
    ''' 256.
    ''' </summary>
    Function ByteToSByte(ByVal bValue As Byte) As SByte
        Dim hDefault As SByte = 0
        If bValue > 128 Then
            hDefault = -(128 - (bValue - 128))
        ElseIf bValue = 128 Then
            hDefault = -128
        Else
            hDefault = bValue
        End If
        Return hDefault
    End Function



    ''' <summary>
    ''' Inverse of ByteToSByte: -56 gives 128 - 56 + 128 = 200, and non-negative values pass
    ''' through.
    ''' </summary>
    Function SBytetobyte(ByVal b As SByte) As Byte
        If b < 0 Then
            If b = -128 Then
                Return 128
            Else
                Dim lidx As Byte = -b
                lidx = 128 - lidx + 128
                Return lidx
            End If

        End If
        Return b
    End Function

    ''' <summary>
    ''' Big-endian over the first two bytes: {1,2} gives 258.
    ''' </summary>
    Public Function ByteToInt16(ByVal bData() As Byte) As UInt16
        Dim bTemp As UInt16
        bTemp = bData(0)
        bTemp = (bTemp << 8) + bData(1)
        Return bTemp
    End Function

    Function ByteToInt16(ByVal bData() As Byte, ByVal iBeginIndex As Integer) As UInt16
        Dim bTemp As UInt16
        bTemp = bData(iBeginIndex)
        bTemp = (bTemp << 8) + bData(iBeginIndex + 1)
        Return bTemp
    End Function

    ''' <summary>
    ''' Big-endian over at most the first four bytes: {1,2,3} gives &amp;H010203 = 66051, and an
    ''' empty array gives 0.
    ''' </summary>
    Function ByteToInt32(ByVal bData() As Byte) As UInt32
        ' We're assuming that the value has 4 bytes max

        Dim iTemp As UInt32 = 0
        Dim i As Integer
        Dim iLen As Integer = bData.Length - 1
        For i = 0 To iLen
            iTemp = iTemp << 8
            iTemp = iTemp + bData(i)
            If i = 3 Then
                Exit For
            End If
        Next
        Return iTemp
    End Function

    ''' <summary>
    ''' Same reading, starting at bData(iBeginIndex). An iLen above 4 is cut to 4, and bData is only
    ''' read even though it is passed ByRef.
    ''' </summary>
    Function ByteToInt32(ByRef bData() As Byte, ByVal iBeginIndex As Integer, ByVal iLen As Integer) As UInt32
        ' We're assuming that the value has 4 bytes max

        Dim iTemp As UInt32 = 0
        If iLen > 4 Then iLen = 4
        For i As Integer = 0 To iLen - 1
            iTemp = iTemp << 8
            iTemp = iTemp + bData(iBeginIndex + i)
        Next
        Return iTemp
    End Function

    ''' <summary>
    ''' Little-endian read: the bytes are reversed on a clone, so {1,0,0,0} gives 1 and the caller's
    ''' array is untouched. For arrays longer than four bytes, the last four bytes are the ones
    ''' used.
    ''' </summary>
    Function ByteToInt32Rev(ByVal bData() As Byte) As UInt32
        ' We're assuming that the value has 4 bytes max

        Dim bTempData = bData.Clone
        Array.Reverse(bTempData)

        Dim iTemp As UInt32 = 0
        Dim i As Integer
        Dim iLen As Integer = bTempData.Length - 1
        For i = 0 To iLen
            iTemp = iTemp << 8
            iTemp = iTemp + bTempData(i)
            If i = 3 Then
                Exit For
            End If
        Next
        Return iTemp
    End Function

    ''' <summary>
    ''' Big-endian four bytes: 258 gives {0,0,1,2}. Stopping when the rest is zero leaves the
    ''' leading bytes at their initial 0.
    ''' </summary>
    Function Int32ToByte(ByVal iValue As UInt32) As Byte()
        Dim bResult(3) As Byte
        For i As Integer = 3 To 0 Step -1
            bResult(i) = (iValue And 255)
            iValue = iValue >> 8
            If iValue = 0 Then
                Exit For
            End If
        Next
        Return bResult
    End Function

    ''' <summary>
    ''' Little-endian counterpart: 258 gives {2,1,0,0}.
    ''' </summary>
    Function Int32ToByteRev(ByVal iValue As UInt32) As Byte()
        Dim bResult(3) As Byte
        For i As Integer = 0 To 3
            bResult(i) = (iValue And 255)
            iValue = iValue >> 8
            If iValue = 0 Then
                Exit For
            End If
        Next
        Return bResult
    End Function

    ''' <summary>
    ''' Keeps only the low three bytes, big-endian; any higher bits are dropped.
    ''' </summary>
    Function Int32To3Byte(ByVal iValue As UInt32) As Byte()
        Dim bResult(2) As Byte
        For i As Integer = 2 To 0 Step -1
            bResult(i) = (iValue And 255)
            iValue = iValue >> 8
            If iValue = 0 Then
                Exit For
            End If
        Next
        Return bResult
    End Function

    ''' <summary>
    ''' Big-endian: 258 gives {1,2}.
    ''' </summary>
    Function Int16ToByte(ByVal iValue As UInt16) As Byte()
        Dim bResult(1) As Byte
        bResult(1) = iValue Mod 256
        iValue = iValue >> 8
        bResult(0) = iValue Mod 256
        Return bResult
    End Function

    Function copyOfRange(ByVal src() As Byte, ByVal iBegin As Integer, ByVal lLen As Integer) As Byte()
        Return Arrays(Of Byte).copyOfRange(src, iBegin, lLen)
    End Function

    ''' <summary>
    ''' Forces text to exactly iLength characters, cutting it or padding on the right with the first
    ''' character of sNullString: ('AB', 4) gives 'AB  '. Empty input becomes all fill characters.
    ''' </summary>
    Function CheckStringLen(ByVal sValue As String, ByVal iLength As Integer, Optional ByVal sNullString As String = " ") As String
        If String.Equals(sValue, String.Empty) Then
            sValue = New String(CChar(sNullString), iLength)
        End If
        If sValue.Length > iLength Then
            sValue = sValue.Substring(0, iLength)
        End If
        If sValue.Length < iLength Then
            sValue = sValue & New String(CChar(sNullString), iLength - sValue.Length)
        End If
        Return sValue
    End Function

    ''' <summary>
    ''' Case-insensitive check that every character is 0–9 or A–F; empty text is not hex.
    ''' </summary>
    Function IsHex(ByVal sValue As String) As Boolean
        If String.Equals(sValue, String.Empty) Then Return False
        sValue = sValue.ToUpper
        Dim sHex As String = "1234567890ABCDEF"
        For I As Integer = 0 To sValue.Length - 1
            If InStr(sHex, sValue.Substring(I, 1)) = 0 Then Return False
        Next
        Return True
    End Function

    Function IsNum(ByVal sValue As String) As Boolean
        If String.Equals(sValue, String.Empty) Then Return False
        sValue = sValue.ToUpper
        Dim sHex As String = "1234567890"
        For I As Integer = 0 To sValue.Length - 1
            If InStr(sHex, sValue.Substring(I, 1)) = 0 Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Uppercases the text, then cuts it or right-pads it with 'F' to iLen; any non-hex character
    ''' turns the whole result into F's. ('12', 4) gives '12FF', and ('1G', 2) gives 'FF'.
    ''' </summary>
    Function CheckHexLen(ByVal sHex As String, ByVal iLen As Integer) As String
        sHex = sHex.ToUpper
        If sHex.Length > iLen Then
            sHex = sHex.Substring(0, iLen)
        End If
        If sHex.Length < iLen Then
            sHex = sHex & New String("F"c, iLen - sHex.Length)
        End If
        If Not IsHex(sHex) Then sHex = New String("F"c, iLen)
        Return sHex
    End Function

    ''' <summary>
    '''检测缓冲区是否有效，无效返回新的缓冲区
    ''' </summary>
    ''' <param name="bBuf"></param>
    ''' <param name="iMax"></param>
    ''' <returns></returns>
    Function CheckBuffLen(ByVal bBuf() As Byte, ByVal iMax As Integer) As Byte()
        ' Nothing gives a new zero-filled buffer of iMax bytes.
        If bBuf Is Nothing Then
            Dim byBuffae(iMax - 1) As Byte
            Return byBuffae
        Else
            ' A buffer of the right size comes back as the same instance, not a copy. Longer
            ' buffers are cut, and shorter ones get zeros appended, so 3 bytes with iMax 5 gain
            ' two trailing zeros.
            If bBuf.Length = iMax Then Return bBuf
            If bBuf.Length > iMax Then
                bBuf = copyOfRange(bBuf, 0, iMax)
            ElseIf bBuf.Length < iMax Then
                Dim iList As New List(Of Byte)
                iList.Capacity = iMax
                iList.AddRange(bBuf)
                Dim bTemp(iMax - bBuf.Length - 1) As Byte
                iList.AddRange(bTemp)
                bBuf = iList.ToArray
                iList = Nothing
            End If
            Return bBuf
        End If
    End Function

    ''' <summary>
    ''' Fills the placeholders %1 to %9, then %A to %Z, from sValue in order.
    ''' </summary>
    Public Function ReplaceEx(ByVal sSur As String, ByVal sValue() As String) As String
        Return ReplaceEx(sSur, "%1,%2,%3,%4,%5,%6,%7,%8,%9,%A,%B,%C,%D,%E,%F,%G,%H,%I,%J,%K,%L,%M,%N,%O,%P,%Q,%R,%S,%T,%U,%V,%W,%X,%Y,%Z", sValue)
    End Function
    ''' <summary>
    ''' The I-th key is replaced by the I-th value, and values beyond the key list are ignored:
    ''' ('%1-%2', {'a','b'}) gives 'a-b'. Replacements run one after another, so a value that
    ''' contains a later key is itself replaced.
    ''' </summary>
    Public Function ReplaceEx(ByVal sSur As String, ByVal sExKeyList As String, ByVal sValue() As String) As String
        Dim ls() As String = Split(sExKeyList, ",")
        Dim I As Int64
        For I = 0 To sValue.GetUpperBound(0)
            If I > ls.GetUpperBound(0) Then Exit For
            sSur = sSur.Replace(ls(I), sValue(I))
        Next
        Return sSur
    End Function

    ''' <summary>
    ''' Appends one line to a fixed log file, creating the file first if it does not exist.
    ''' </summary>
    Public Sub ShowDebugText(ByVal sText As String)
        Dim sFileName As String = "d:\log.txt"
        If System.IO.File.Exists(sFileName) = False Then
            Dim sw As System.IO.StreamWriter = System.IO.File.CreateText(sFileName)
            sw.Close()
        End If
        Dim sr As System.IO.StreamWriter = System.IO.File.AppendText(sFileName)
        sr.WriteLine(sText)
        sr.Flush()
        sr.Close()
    End Sub

    ''' <summary>
    ''' Writes into the caller's buffer: it is cleared, then the default-code-page bytes are copied
    ''' up to its length. The cut is by bytes, so a multi-byte character at the end can be split.
    ''' </summary>
    Public Sub StrToBuf(ByVal sStr As String, ByVal bBuf() As Byte)
        If String.IsNullOrEmpty(sStr) Then
            Array.Clear(bBuf, 0, bBuf.Length)
            Exit Sub
        End If
        Dim bStr() As Byte = gEncDefault.GetBytes(sStr)
        Dim iLen As Integer = bStr.Length
        If iLen > bBuf.Length Then iLen = bBuf.Length
        Array.Clear(bBuf, 0, bBuf.Length)
        Array.Copy(bStr, bBuf, iLen)
    End Sub

    Public Function BufToStr(ByVal bBuf() As Byte) As String
        ' iZeroPt starts at the full length, so the whole buffer is used when no zero byte is
        ' found.
        Dim iZeroPt As Integer = bBuf.Length
        For I = 0 To bBuf.Length - 1
            If bBuf(I) = 0 Then
                iZeroPt = I
                Exit For
            End If
        Next

        ' A buffer that starts with zero gives empty text. One with no zero byte is decoded whole.
        If iZeroPt = 0 Then Return String.Empty
        Dim bTemp(iZeroPt - 1) As Byte
        Array.Copy(bBuf, bTemp, iZeroPt)
        Return gEncDefault.GetString(bTemp)
    End Function

    ''' <summary>
    ''' The same in-place fill as StrToBuf, but from hex text; blank text gives HexToByte's {0}, so
    ''' the buffer ends up all zeros.
    ''' </summary>
    Public Sub HEXToBuf(ByVal sStr As String, ByVal bBuf() As Byte)
        Dim bStr() As Byte = HexToByte(sStr)
        Dim iLen As Integer = bStr.Length
        If iLen > bBuf.Length Then iLen = bBuf.Length
        Array.Clear(bBuf, 0, bBuf.Length)
        Array.Copy(bStr, bBuf, iLen)
    End Sub

    ''' <summary>
    ''' Hex of the first iLen bytes; an iLen of 0 gives empty text, unlike the '00' that ByteToHex
    ''' gives for an empty array.
    ''' </summary>
    Function BufToHEX(ByVal bBuf() As Byte, ByVal iLen As Integer) As String
        If iLen = 0 Then Return String.Empty
        Dim bTemp(iLen - 1) As Byte
        Array.Copy(bBuf, bTemp, iLen)
        Return ByteToHex(bTemp)
    End Function

    Public Function BoolToByte(ByVal b As Boolean) As Byte
        If b Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' One byte per flag, 1 for True and 0 for False, in the same order.
    ''' </summary>
    Public Function BoolToByte(ByVal bDoors() As Boolean) As Byte()
        Dim iLen As Integer = bDoors.Length - 1
        Dim bResult(iLen) As Byte
        For I As Integer = 0 To iLen
            If bDoors(I) Then
                bResult(I) = 1
            End If
        Next
        Return bResult
    End Function

    Public Function ByteToBool(ByVal b As Byte) As Boolean
        Return Not b = 0
    End Function

    ''' <summary>
    ''' Takes the 7-byte layout written by DateToBCD (ss mm HH dd MM weekday yy). The year replaces
    ''' the weekday slot, and the first six bytes are copied and reversed into yy MM dd HH mm ss for
    ''' ByteToDateTime. The caller's bTime(5) is overwritten.
    ''' </summary>
    Public Function BCDToDate_FC8800(ByVal bTime() As Byte) As DateTime
        bTime(5) = bTime(6)
        bTime = copyOfRange(bTime, 0, 6)
        Array.Reverse(bTime)
        Return ByteToDateTime(bTime)
    End Function

    ''' <summary>
    ''' The 12 digits parsed as hex give BCD bytes yy MM dd HH mm ss, reversed to ss mm HH dd MM yy.
    ''' The year then moves to index 6, and index 5 takes the weekday (Monday 1 to Sunday 7).
    ''' </summary>
    Public Function DateToBCD(ByVal oDate As DateTime) As Byte()
        Dim bResult(6) As Byte
        Dim sDate As String = Format(oDate, "yyMMddHHmmss")
        Dim bTemp() As Byte = QuabeRix.ModTool.HexToByte(sDate)
        Array.Reverse(bTemp)
        Array.Copy(bTemp, bResult, 6)
        bResult(6) = bResult(5)
        bResult(5) = Weekday(oDate, FirstDayOfWeek.Monday)

        Return bResult
    End Function

End Module
