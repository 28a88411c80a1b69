' Converts between byte arrays and numbers, BCD digits, hex text, bit arrays, fixed-width strings
' and dates. Multi-byte integers are packed and read most significant byte first, except in the
' methods whose names end in Rev. String buffers are zero-terminated and encoded with gEncDefault.
' Dates travel either as BCD bytes or as six date/time bytes handed to ByteToDateTime. The array
' overloads of the BCD converters rewrite the array they receive, so BCDToDateYYMMdd and
' BCDToTimeYYMMdd alter their caller's data as well.
Imports System.Text

Module ModTool
    Private mByteDigits As Byte()
    Public ASCII As Encoding = System.Text.Encoding.ASCII
    Public gEncDefault As Encoding = System.Text.Encoding.Default
    Public gASCII As Encoding = System.Text.Encoding.ASCII
    Public UTF8 As Encoding = System.Text.Encoding.UTF8

    ''' <summary>
    ''' Folds up to eight bytes into one number, most significant byte first, shifting left after
    ''' every byte except the last. For example, {&amp;H01, &amp;H02} gives 258. An empty array, or
    ''' one longer than eight bytes, gives 0.
    ''' </summary>
    Public Function BytesToLong(ByVal b() As Byte) As ULong '4294967295
        Dim lResult As ULong = 0
        If b.Length > 8 Then Return 0
        If b.Length = 0 Then Return 0
        For i As Byte = 0 To b.GetUpperBound(0)
            lResult += b(i)
            If i <> b.GetUpperBound(0) Then
                lResult = lResult << 8
            End If
        Next

        Return lResult

    End Function
    ''' <summary>
    ''' Always returns eight bytes, most significant first. The loop stops once the remaining value
    ''' is zero, because the leading bytes are already zero. For example, 258 gives
    ''' {0,0,0,0,0,0,1,2}.
    ''' </summary>
    Public Function LongToBytes(ByVal lValue As ULong) As Byte()
        Dim iPos As Integer
        Dim bTemp(7) As Byte
        For iPos = 7 To 0 Step -1
            bTemp(iPos) = lValue And &HFF
            lValue = lValue >> 8
            If lValue = 0 Then Exit For
        Next
        Return bTemp

    End Function

    Private mHexDigits As Byte() = gASCII.GetBytes("0123456789ABCDEF")

    ''' <summary>
    ''' Emits two uppercase hex characters per byte, high nibble first, so {&amp;H0A, &amp;HFF}
    ''' gives "0AFF". An empty array yields "00".
    ''' </summary>
    Public Function ByteToHex(ByVal bData() As Byte) As String
        If bData.Length = 0 Then Return "00"
        Dim bTemp(UBound(bData) * 2 + 1) As Byte
        Dim j As Long = 0
        For i As Long = 0 To UBound(bData)
            bTemp(j) = mHexDigits(bData(i) \ 16)
            j += 1
            bTemp(j) = mHexDigits(bData(i) Mod 16)
            j += 1
        Next i
        Return gASCII.GetString(bTemp)
    End Function

    Public Function ByteToBit(ByVal iNum As Byte) As Byte()

        ' A BitArray built from a byte enumerates its bits least significant first, so bRes(0) is
        ' bit 0. For example, &H05 gives {1,0,1,0,0,0,0,0}.
        Dim temp As New BitArray(New Byte() {iNum})
        Dim bRes(7) As Byte, iPos As Byte = 0
        For Each bit As Boolean In temp
            bRes(iPos) = IIf(bit, 1, 0) : iPos += 1
        Next
        Return bRes
    End Function

    ''' <summary>
    ''' Inverse of ByteToBit. Bit i is set only when iBits(i) equals 1, any other value clears it,
    ''' and iBits needs at least eight elements.
    ''' </summary>
    Public Function BitToByte(ByVal iBits As Byte()) As Byte
        Dim temp As New BitArray(8), bRes(0) As Byte
        For i As Byte = 0 To 7
            temp(i) = iBits(i) = 1
        Next
        temp.CopyTo(bRes, 0) : Return bRes(0)
    End Function

    ''' <summary>
    ''' Packs a value from 0 to 99 into BCD, with the tens in the high nibble: 45 becomes &amp;H45,
    ''' which is 69.
    ''' </summary>
    Public Function ByteToBCDNUM(ByVal iNum As Byte) As Byte
        Return CType(CType(iNum \ 10, Byte) * 16 + iNum Mod 10, Byte)
    End Function
    ''' <summary>
    ''' Converts each element in place and returns the same array instance.
    ''' </summary>
    Public Function ByteToBCDNUM(ByVal iNum As Byte()) As Byte()
        For i = 0 To iNum.Length - 1
            iNum(i) = CType(CType(iNum(i) \ 10, Byte) * 16 + iNum(i) Mod 10, Byte)
        Next
        Return iNum
    End Function
    ''' <summary>
    ''' Unpacks BCD as the high nibble times ten plus the low nibble, so &amp;H45 gives 45. Nibbles
    ''' above 9 are not rejected, so &amp;H1A gives 20.
    ''' </summary>
    Public Function BCDToByte(ByVal iNum As Byte) As Byte
        Return (iNum \ 16) * 10 + iNum Mod 16
    End Function
    ''' <summary>
    ''' Rewrites the passed array in place and returns it.
    ''' </summary>
    Public Function BCDToByte(ByVal iNum As Byte()) As Byte()
        For i = 0 To iNum.Length - 1
            iNum(i) = (iNum(i) \ 16) * 10 + iNum(i) Mod 16
        Next
        Return iNum
    End Function
    Public Function BCDToDateYYMMdd(ByVal bData As Byte()) As DateTime
        ' The caller's array is overwritten with the decoded binary values.
        bData = BCDToByte(bData)
        ' Zero is rejected for the year as well as for the month and day, so results fall in
        ' 2001–2099. A rejected field returns Nothing, which for DateTime is its default value.
        If bData(0) > 99 Or bData(0) = 0 Then Return Nothing
        If bData(1) > 12 Or bData(1) = 0 Then Return Nothing
        If bData(2) > 31 Or bData(2) = 0 Then Return Nothing
        Return New DateTime(bData(0) + 2000, bData(1), bData(2))
    End Function

    ''' <summary>
    ''' Reads hour, minute and second. The date part is a fixed constant, so compare only the time
    ''' of day. An out-of-range field returns Nothing.
    ''' </summary>
    Public Function BCDToTimeYYMMdd(ByVal bData As Byte()) As DateTime
        bData = BCDToByte(bData)
        If bData(0) > 23 Then Return Nothing
        If bData(1) > 59 Then Return Nothing
        If bData(2) > 59 Then Return Nothing
        Return New DateTime(2017, 1, 1, bData(0), bData(1), bData(2))
    End Function


    ''' <summary>
    ''' Reinterprets the byte as two's complement. Values up to 127 are unchanged, &amp;H80 gives
    ''' -128, and &amp;HFF gives -(128 - 127) = -1.
    ''' </summary>
    Public Function ByteToSByte(ByVal bValue As Byte) As SByte
        Dim bRes As SByte = 0

        If bValue > &H80 Then
            bRes = -(&H80 - (bValue - &H80))
        ElseIf bValue = &H80 Then
            bRes = -&H80
        Else
            bRes = CType(bValue, SByte)
        End If

        Return bRes
    End Function

    ''' <summary>
    ''' Inverse of ByteToSByte. For example, -1 becomes 1 and then 128 - 1 + 128 = 255.
    ''' </summary>
    Public Function SBytetobyte(ByVal b As SByte) As Byte
        Dim Ret As Byte

        If b < 0 Then
            If b = -&H80 Then
                Ret = &H80
            Else
                Ret = CType(-b, Byte)
                Ret = &H80 - Ret + &H80
            End If
        Else
            Ret = CType(b, Byte)
        End If

        Return Ret
    End Function

    ''' <summary>
    ''' Reads the first two bytes big-endian, so {&amp;H12, &amp;H34} gives &amp;H1234.
    ''' </summary>
    Public Function ByteToInt16(ByVal bData As Byte()) As UInt16
        Return (CType(bData(0), UInt16) << 8) + bData(1)
    End Function
    ''' <summary>
    ''' Reads at most the first four bytes, big-endian. For example, {1, 2} gives &amp;H0102.
    ''' </summary>
    Public Function ByteToInt32(ByVal bData As Byte()) As UInt32
        Dim iRes As UInt32 = 0
        For i As Integer = 0 To bData.Length - 1
            iRes <<= 8 : iRes += bData(i)
            If i = 3 Then Exit For
        Next
        Return iRes
    End Function
    ''' <summary>
    ''' Works on a clone, so the caller's array is left untouched. The whole clone is reversed
    ''' before four bytes are read, so {&amp;H78,&amp;H56,&amp;H34,&amp;H12} gives &amp;H12345678. A
    ''' longer array contributes its last four bytes.
    ''' </summary>
    Public Function ByteToInt32Rev(ByVal bData As Byte()) As UInt32
        Dim bd As Object = bData.Clone
        Array.Reverse(bd)
        Dim iRes As UInt32 = 0
        For i As Integer = 0 To bd.Length - 1
            iRes <<= 8 : iRes += bd(i)
            If i = 3 Then Exit For
        Next
        Return iRes
    End Function

    ''' <summary>
    ''' Writes the value into four bytes, big-endian, so &amp;H1234 gives {0,0,&amp;H12,&amp;H34}.
    ''' </summary>
    Public Function Int32ToByte(ByVal iValue As UInt32) As Byte()
        Dim rData(3) As Byte
        For pos As Integer = 3 To 0 Step -1
            rData(pos) = iValue And &HFF
            iValue >>= 8
            If iValue = 0 Then Exit For
        Next
        Return rData
    End Function
    Public Function Int32ToByteRev(ByVal iValue As UInt32) As Byte()
        Dim rData(3) As Byte
        For pos As Integer = 0 To 3
            rData(pos) = iValue And &HFF
            iValue >>= 8
            If iValue = 0 Then Exit For
        Next
        Return rData
    End Function
    ''' <summary>
    ''' Keeps only the low 24 bits: &amp;H01020304 gives {2,3,4}.
    ''' </summary>
    Public Function Int32To3Byte(ByVal iValue As UInt32) As Byte()
        Dim rData(2) As Byte
        For pos As Integer = 2 To 0 Step -1
            rData(pos) = iValue And &HFF
            iValue >>= 8
            If iValue = 0 Then Exit For
        Next
        Return rData
    End Function
    Public Function Int16ToByte(ByVal iValue As UInt16) As Byte()
        Dim rData() As Byte = {0, iValue Mod &H100}
        iValue >>= 8
        rData(0) = iValue Mod &H100
        Return rData
    End Function

    ''' <summary>
    ''' The range must lie inside src, or Array.Copy throws.
    ''' </summary>
    Public Function copyOfRange(ByVal src() As Byte, ByVal iBegin As Integer, ByVal lLen As Integer) As Byte()
        Return Arrays(Of Byte).copyOfRange(src, iBegin, lLen)
    End Function

    ''' <summary>
    ''' Forces the result to exactly iLength characters, truncating or right-padding with the first
    ''' character of sNullString. For example, ("AB", 4) gives "AB  ".
    ''' </summary>
    Public Function CheckStringLen(ByVal sValue As String, ByVal iLength As Integer, Optional ByVal sNullString As String = " ") As String
        If String.Equals(sValue, String.Empty) Then sValue = New String(CChar(sNullString), iLength)
        If sValue.Length > iLength Then sValue = sValue.Substring(0, iLength)
        If sValue.Length < iLength Then sValue &= New String(CChar(sNullString), iLength - sValue.Length)
        Return sValue
    End Function

    Public Function IsHex(ByVal sValue As String) As Boolean
        If String.Equals(sValue, String.Empty) Then Return False
        sValue = sValue.ToUpper
        Const hexChars As String = "1234567890ABCDEF"
        For i As Integer = 0 To sValue.Length - 1
            If InStr(hexChars, sValue.Substring(i, 1)) = 0 Then Return False
        Next
        Return True
    End Function

    Public Function IsNum(ByVal sValue As String) As Boolean
        If String.Equals(sValue, String.Empty) Then Return False
        sValue = sValue.ToUpper
        Const Chars As String = "1234567890"
        For i As Integer = 0 To sValue.Length - 1
            If InStr(Chars, sValue.Substring(i, 1)) = 0 Then Return False
        Next
        Return True
    End Function


    ''' <summary>
    ''' Normalises to exactly iLen uppercase hex characters, padded with F. Any non-hex character
    ''' turns the whole result into F's, so ("1a", 4) gives "1AFF" and ("1G", 4) gives "FFFF".
    ''' </summary>
    Public Function CheckHexLen(ByVal sHex As String, ByVal iLen As Integer) As String

        sHex = sHex.ToUpper
        If sHex.Length > iLen Then sHex = sHex.Substring(0, iLen)
        If sHex.Length < iLen Then sHex &= New String("F"c, iLen - sHex.Length)
        If Not IsHex(sHex) Then sHex = New String("F"c, iLen)
        Return sHex
    End Function
    ''' <summary>
    ''' Returns exactly iMax bytes. Nothing gives a new zeroed buffer, an input of exact length
    ''' comes back as the same instance, a longer input is truncated, and a shorter one is padded
    ''' with zero bytes.
    ''' </summary>
    Public Function CheckBuffLen(ByVal bBuf As Byte(), ByVal iMax As Integer) As Byte()
        If bBuf Is Nothing Then Return New Byte(iMax - 1) {}
        If bBuf.Length = iMax Then Return bBuf
        If bBuf.Length > iMax Then bBuf = copyOfRange(bBuf, 0, iMax)
        If bBuf.Length < iMax Then
            Dim lst As New List(Of Byte) With {.Capacity = iMax}
            lst.AddRange(bBuf) : Dim bFF(iMax - bBuf.Length - 1) As Byte
            lst.AddRange(bFF) : bBuf = lst.ToArray
        End If
        Return bBuf
    End Function

    Public Function ReplaceEx(ByVal sSur As String, ByVal sValue() As String) As String

        Return ReplaceEx(sSur, "%1,%2,%3,%4,%5,%6,%7,%8,%9,%A,%B,%C,%D,%E,%F,%G,%H,%I,%J,%K,%L,%M,%N,%O,%P,%Q,%R,%S,%T,%U,%V,%W,%X,%Y,%Z", sValue)
    End Function
    ''' <summary>
    ''' Keys are applied in order to the growing result, so a value that contains a later key is
    ''' replaced again. Values beyond the key count are ignored. For example, ("Door %1 at %2",
    ''' {"3","9"}) gives "Door 3 at 9".
    ''' </summary>
    Public Function ReplaceEx(ByVal sSur As String, ByVal sExKeyList As String, ByVal sValue() As String) As String

        Dim arrKey() As String = Split(sExKeyList, ","), iPos As Long
        For iPos = 0 To sValue.GetUpperBound(0)
            If iPos > arrKey.GetUpperBound(0) Then Exit For
            sSur = sSur.Replace(arrKey(iPos), sValue(iPos))
        Next
        Return sSur
    End Function

    ''' <summary>
    ''' Opens the log file, appends one line and closes the file on every call.
    ''' </summary>
    Public Sub ShowDebugText(ByVal sText As String)
        Dim sFile As String = "d:\log.txt"
        If Not System.IO.File.Exists(sFile) Then System.IO.File.CreateText(sFile).Close()
        Dim s As IO.StreamWriter = System.IO.File.AppendText(sFile)
        s.WriteLine(sText) : s.Flush() : s.Close()
    End Sub

    ''' <summary>
    ''' Copies the encoded text into a fixed buffer, truncating it and zero-filling the rest. Text
    ''' that fills the whole buffer leaves no terminating zero.
    ''' </summary>
    Public Sub StrToBuf(ByVal sStr As String, ByVal bBuf As Byte())
        If String.IsNullOrEmpty(sStr) Then Array.Clear(bBuf, 0, bBuf.Length) : Exit Sub
        Dim bData As Byte() = gEncDefault.GetBytes(sStr), iLen As Integer = bData.Length
        If iLen > bBuf.Length Then iLen = bBuf.Length
        Array.Clear(bBuf, 0, bBuf.Length)
        Array.Copy(bData, bBuf, iLen)
    End Sub

    ''' <summary>
    ''' Reads up to the first zero byte, or the whole buffer when there is none, which matches how
    ''' StrToBuf fills buffers.
    ''' </summary>
    Public Function BufToStr(ByVal bBuf As Byte()) As String
        Dim iStrLen As Integer = bBuf.Length
        For i = 0 To bBuf.Length - 1
            If bBuf(i) = 0 Then iStrLen = i : Exit For
        Next
        If iStrLen = 0 Then Return String.Empty
        Dim bStr(iStrLen - 1) As Byte
        Array.Copy(bBuf, bStr, iStrLen)
        Return gEncDefault.GetString(bStr)
    End Function

    Public Sub HEXToBuf(ByVal sStr As String, ByVal bBuf As Byte())
        Dim bData As Byte() = sStr.HexToByte, iLen As Integer = bData.Length
        If iLen > bBuf.Length Then iLen = bBuf.Length
        Array.Clear(bBuf, 0, bBuf.Length)
        Array.Copy(bData, bBuf, iLen)
    End Sub

    ''' <summary>
    ''' When iLen is 0 this returns an empty string, not the "00" that ByteToHex gives.
    ''' </summary>
    Public Function BufToHEX(ByVal bBuf As Byte(), ByVal iLen As Integer) As String
        Dim iStrLen As Integer = iLen
        If iStrLen = 0 Then Return String.Empty
        Dim bStr(iStrLen - 1) As Byte
        Array.Copy(bBuf, bStr, iStrLen)
        Return ByteToHex(bStr)
    End Function

    Public Function BoolToByte(ByVal b As Boolean) As Byte
        If b Then Return 1 Else Return 0
    End Function

    Public Function BoolToByte(ByVal bDoors() As Boolean) As Byte()
        Dim iMax As Integer = bDoors.Length - 1
        Dim bData(iMax) As Byte
        For i As Integer = 0 To iMax
            If bDoors(i) Then bData(i) = 1
        Next
        Return bData
    End Function

    Public Function ByteToBool(ByVal b As Byte) As Boolean
        Return b <> 0
    End Function

    ''' <summary>
    ''' Expects DateToBCD's layout {ss, mm, HH, dd, MM, weekday, yy}. Copying byte 6 over the
    ''' weekday and reversing the first six bytes yields {yy, MM, dd, HH, mm, ss}. The caller's
    ''' array is modified at index 5.
    ''' </summary>
    Public Function BCDToDate_FC8800(ByVal bTime() As Byte) As DateTime
        bTime(5) = bTime(6)
        bTime = copyOfRange(bTime, 0, 6) : Array.Reverse(bTime)
        Return ByteToDateTime(bTime)
    End Function

    ''' <summary>
    ''' The six yyMMddHHmmss bytes are reversed and the year is moved from index 5 to index 6. Index
    ''' 5 then takes the weekday, with Monday as 1 and Sunday as 7.
    ''' </summary>
    Public Function DateToBCD(ByVal oDate As DateTime) As Byte()
        Dim bData(6) As Byte, bTime As Byte() = Format(oDate, "yyMMddHHmmss").HexToByte
        Array.Reverse(bTime) : Array.Copy(bTime, bData, 6)
        bData(6) = bData(5) : bData(5) = Weekday(oDate, FirstDayOfWeek.Monday)
        Return bData
    End Function

End Module

Public Class Arrays(Of T)
    Public Shared Function copyOfRange(ByVal src() As T, ByVal iBegin As Integer, ByVal lLen As Integer) As T()
        ' When lLen is 0 the upper bound is -1, giving an empty array.
        Dim retArray(lLen - 1) As T
        Array.Copy(src, iBegin, retArray, 0, lLen)
        Return retArray
    End Function
    Public Shared Function BytesEquals(ByVal b() As Byte, ByVal eb() As Byte) As Boolean
        Return b.SequenceEqual(eb)
    End Function
End Class
