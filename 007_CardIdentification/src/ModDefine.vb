' Converts between application values and fixed card byte layouts. Money amounts are stored as 4
' bytes, and dates and times as BCD bytes or as a 32-bit packed bit field. GetCOMList reads serial
' port names from WMI. The converters come in matched pairs (PriceToByte/ByteToPrice,
' PriceToByteEx/ByteToPriceEx, DateTimeToBit/BitToDateTime, GetBCDTimeHHMM/BCDToTimeHHMM), and
' each pair has to keep the same layout on both sides. Byte-level work is handed to helpers such
' as Int32ToByte, ByteToInt32, BCDToByte and ByteToBCDNUM.
Imports ClownFish
Imports ClownFish.Log

Module ModDefine

    ''' <summary>
    ''' 将金额float，要转为byte
    ''' </summary>
    ''' <param name="iPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PriceToByte(ByVal iPrice As Double) As Byte()

        ''7位整数部分+2位小数部分，4个字节
        Dim bPrice(0 To 3) As Byte
        Dim iTemp As Long
        Dim iDecimal As Long

        ' Int floors the value, so iTemp holds the whole units.
        iTemp = Int(iPrice)
        ' Rounding to 2 places before Int absorbs floating error: 12.34 * 100 can come out as
        ' 1233.999…, which rounds to 1234. Subtracting 12 * 100 then leaves 34 cents.
        iDecimal = Int(Math.Round(iPrice * 100, 2))
        iDecimal = iDecimal - iTemp * 100

        ' Takes bytes 1 to 3 of the 4-byte form from Int32ToByte, so the whole part gets 3 bytes.
        Array.Copy(Int32ToByte(CUInt(iTemp)), 1, bPrice, 0, 3)

        ' The cents value is 0 to 99, so it fits in one byte.
        bPrice(3) = CByte(iDecimal)
        Return bPrice
    End Function

    ''' <summary>
    ''' 将金额Byte，要转float
    ''' </summary>
    ''' <param name="bPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ByteToPrice(ByVal bPrice() As Byte) As Double
        ' Every byte except the last forms the whole part; the last byte holds hundredths.
        Dim TiShu As Double = ByteToInt32(copyOfRange(bPrice, 0, bPrice.Length - 1))
        ' The / operator divides as Double, so a stored byte of 34 gives 0.34.
        Dim XiaoShu As Double = CDbl(bPrice(bPrice.Length - 1) / 100)

        If XiaoShu > 1 Then XiaoShu = XiaoShu - CInt(XiaoShu)

        XiaoShu = XiaoShu + TiShu
        Return XiaoShu

    End Function

    ''' <summary>
    ''' 将金额float，要转为byte
    ''' </summary>
    ''' <param name="iPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PriceToByteEx(ByVal iPrice As Double) As Byte()

        ''6位整数部分+2位小数部分，4个字节
        Dim bPrice(0 To 3) As Byte
        Dim iTemp As Long

        ' Amounts above 999999.99 are stored as 0. This keeps bPrice(0) at 99 or below, so each
        ' byte holds two decimal digits as a plain binary value from 0 to 99.
        If iPrice > 999999.99 Then iPrice = 0

        ' Each step stores one digit pair, then subtracts its weight from iPrice. For 1234.56,
        ' bPrice(0) = 0, then bPrice(1) = 12 and iPrice becomes 34.56.
        bPrice(0) = CByte(Int(iPrice) \ 10000) : iTemp = bPrice(0) : iTemp = iTemp * 10000 : iPrice = iPrice - iTemp
        bPrice(1) = CByte(Int(iPrice) \ 100) : iTemp = bPrice(1) : iTemp = iTemp * 100 : iPrice = iPrice - iTemp
        iTemp = CLng(Int(iPrice))
        ' Continuing the example, bPrice(2) = 34 and iPrice becomes about 0.56.
        bPrice(2) = CByte(iTemp Mod 100)
        iPrice = iPrice - iTemp

        ' 0.56 * 100 can be slightly off from 56, so the value is rounded before Int. The result
        ' for 1234.56 is {0, 12, 34, 56}.
        iTemp = CLng(Int(Math.Round(iPrice * 100, 2)))
        bPrice(3) = CByte(iTemp)
        Return bPrice
    End Function

    ''' <summary>
    ''' 将金额Byte，要转float
    ''' </summary>
    ''' <param name="bPrice"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ByteToPriceEx(ByVal bPrice() As Byte) As Double
        Dim dPrice As Double

        ' This is the inverse of PriceToByteEx: {0, 12, 34, 56} becomes 0 + 1200 + 34 + 0.56 =
        ' 1234.56.
        dPrice = CDbl(bPrice(0)) * 10000
        dPrice += CDbl(bPrice(1)) * 100
        dPrice += CDbl(bPrice(2))
        dPrice += CDbl(bPrice(3)) / 100

        Return dPrice
    End Function

    ''' <summary>
    ''' Fills sCOMs with port names such as "COM3" taken from device names like "USB Serial Port
    ''' (COM3)" and returns how many were kept. A non-empty sKey keeps only devices whose
    ''' description before the last "(" matches it, ignoring case.
    ''' </summary>
    Public Function GetCOMList(ByRef sCOMs() As String, ByVal sKey As String) As Long
        Dim i As Long
        sKey = sKey.ToUpper
        ' From here on, a runtime error, for example from the WMI call, does not raise; execution
        ' carries on at the next statement.
        On Error Resume Next

        Dim objCOMList As Object
        objCOMList = GetObject("winmgmts:{impersonationLevel=impersonate}").ExecQuery("Select * from Win32_PnPEntity Where Name Like '%(COM%'")

        Dim ComObj As Object
        Dim sCOMListString As String = Nothing
        For Each ComObj In objCOMList
            If InStrRev(ComObj.Name, "COM") > 0 Then
                ' Matching names are joined with "|" so they can be split apart again below.
                sCOMListString = sCOMListString & ComObj.Name & "|"
            End If
        Next


        ' When nothing matched, the result is 0 and sCOMs keeps whatever the caller passed in.
        GetCOMList = 0
        If Len(sCOMListString) > 0 Then
            sCOMListString = sCOMListString.Substring(0, sCOMListString.Length - 1)
            Dim sArray() As String
            sArray = sCOMListString.Split("|")

            ' Sized for the case where every device is kept; it is trimmed to k entries below.
            ReDim sCOMs(UBound(sArray))

            Dim j As Long
            Dim sTemp As String
            Dim k As Long
            Dim f As Boolean

            For i = 0 To UBound(sArray)
                j = InStrRev(sArray(i), "(")
                ' For "USB Serial Port (COM3)", this yields "USB SERIAL PORT" to compare with the
                ' upper-cased sKey.
                sTemp = Trim(Mid$(sArray(i), 1, j - 1))
                sTemp = sTemp.ToUpper

                f = False
                If sKey.Length = 0 Then
                    f = True
                Else
                    If sTemp = sKey Then
                        f = True
                    End If
                End If

                If f Then

                    ' Takes the text after the last "(", which is "COM3)"; the next line drops the
                    ' final character.
                    sTemp = Trim$(Mid$(sArray(i), j + 1))
                    sTemp = Mid$(sTemp, 1, Len(sTemp) - 1) ''删除右括号
                    sCOMs(k) = sTemp
                    k = k + 1
                End If
            Next i

            If k = 0 Then
                ' When devices were listed but none matched sKey, sCOMs becomes Nothing and the
                ' result is 0.
                sCOMs = Nothing
            Else
                ReDim Preserve sCOMs(k - 1)
            End If
            GetCOMList = k
        End If
    End Function

    ''' <summary>
    ''' 时间转HHMM，限时段专用
    ''' </summary>
    ''' <param name="oDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBCDTimeHHMM(ByVal oDate As Date) As Byte()
        ' Hour and minute become two bytes before BCD encoding; 9:05 becomes {9, 5}.
        Dim bBuffer() As Byte = {oDate.Hour, oDate.Minute}
        Return ByteToBCDNUM(bBuffer)
    End Function

    ''' <summary>
    ''' BCD2HHMM，限时段专用
    ''' </summary>
    ''' <param name="b"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BCDToTimeHHMM(ByVal b() As Byte) As Date
        ' TimeSerial gives only a time of day. Hour and minute come from the decoded bytes, and
        ' seconds are 0.
        b = BCDToByte(b)
        Return TimeSerial(b(0), b(1), 0)
    End Function

    ''' <summary>
    ''' BCD型的字节数组转成DateTime型(大端模式)
    ''' </summary>
    ''' <param name="bData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ByteToDateTime(ByVal bData() As Byte) As Date

        ' Expects at least 6 BCD bytes in the order yy MM dd HH mm ss, with the year counted from
        ' 2000. Any rejected input returns New Date, that is 01/01/0001 00:00:00.
        Dim rDate As Date
        '验证是不是bcd编码
        For i As Integer = 0 To bData.Length - 1
            ' A byte with a hex digit A–F, such as &H1A giving "1A", is not numeric text, so the
            ' input is rejected as not BCD.
            If Not IsNumeric(bData(i).ToString("X")) Then Return New Date
        Next

        Dim buf() As Byte = BCDToByte(bData)

        If buf.Length < 6 Then Return New Date
        For i As Integer = 0 To 2
            ' A zero year, month or day is treated as no date rather than as an error.
            If buf(i) = 0 Then Return New Date
        Next
        Try
            ' A combination that is out of range, such as month 13 or 31 February, throws and is
            ' turned into New Date.
            rDate = New Date(2000 + buf(0), buf(1), buf(2), buf(3), buf(4), buf(5))
        Catch ex As Exception
            rDate = New Date
        End Try

        Return rDate
    End Function

    ''' <summary>
    ''' Bit字节数组转日期
    ''' </summary>
    ''' <param name="bData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function BitToDateTime(ByVal bData() As Byte) As Date
        ' The 32-bit value is laid out as: bits 0–5 year minus 2000, 6–9 month, 10–14 day, 15–19
        ' hour, 20–25 minute, 26–31 second. This matches the packing done by DateTimeToBit.
        Dim rDate As Date
        Dim z(5) As Byte

        ' The caller's array is reversed in place, so the bytes keep the order DateTimeToBit
        ' produced only until this call.
        Array.Reverse(bData)
        Dim i32 As UInteger = ByteToInt32(bData)

        z(5) = CByte((i32 >> 26) And &H3F)
        z(4) = CByte((i32 >> 20) And &H3F)
        z(3) = CByte((i32 >> 15) And &H1F)
        z(2) = CByte((i32 >> 10) And &H1F)
        z(1) = CByte((i32 >> 6) And &HF)
        z(0) = CByte((i32) And &H3F)
        Try
            rDate = New Date(2000 + z(0), z(1), z(2), z(3), z(4), z(5))
        Catch ex As Exception
            rDate = New Date
        End Try

        Return rDate
    End Function

    ''' <summary>
    ''' 日期转Bit字节数组
    ''' </summary>
    ''' <param name="bDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DateTimeToBit(ByVal bDate As Date) As Byte()
        Dim rData() As Byte
        Dim a As UInteger

        ' For 2014-07-09 18:21, this sums 14 + (7<<6) + (9<<10) + (18<<15) + (21<<20) = 22619598.
        Dim d32 As UInteger = CUInt(CUInt(CUInt(CUInt(CUInt(bDate.Year - 2000) + (bDate.Month << 6)) _
                + (bDate.Day << 10)) + (bDate.Hour << 15)) + (bDate.Minute << 20))

        ' Seconds go through a UInteger before the shift: 59 << 26 is larger than the Integer
        ' maximum, and a UInteger keeps the sum positive. Adding 20 seconds makes the earlier
        ' example 1364796878.
        a = CUInt(bDate.Second)
        rData = Int32ToByte(d32 + (a << 26))
        ' Reversed so that BitToDateTime, which reverses before ByteToInt32, recovers the same
        ' value.
        Array.Reverse(rData)
        Return rData
    End Function

    ''' <summary>
    ''' BCD型的字节数组转成DateTime型
    ''' </summary>
    ''' <param name="bData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ByteToDate(ByVal bData() As Byte) As Date

        ' Expects at least 3 BCD bytes, yy MM dd. It uses the same validation and New Date
        ' fallbacks as ByteToDateTime.
        Dim rDate As Date
        '验证是不是bcd编码
        For i As Integer = 0 To bData.Length - 1
            If Not IsNumeric(bData(i).ToString("X")) Then Return New Date
        Next


        bData = BCDToByte(bData)

        If bData.Length < 3 Then Return New Date
        For i As Integer = 0 To 2
            If bData(i) = 0 Then Return New Date
        Next
        Try
            rDate = New Date(2000 + bData(0), bData(1), bData(2))
        Catch ex As Exception
            rDate = New Date
        End Try
        Return rDate
    End Function

    ''' <summary>
    ''' 取时间，bcd，7字节 140709182120星期三
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBCDTime() As Byte()
        ' Uses the local clock at the moment of the call.
        Return GetBCDTime(Date.Now)
    End Function

    ''' <summary>
    ''' 转日期，bcd，7字节 140709182120星期三
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBCDTime(ByVal oDate As Date) As Byte()
        Dim iDate() As Byte = New Byte(6) {}

        ' The 12 digits, for example "140709182120", are read as hex pairs, so each two-digit
        ' field becomes one BCD byte such as &H14.
        Array.Copy(Format(oDate, "yyMMddHHmmss").HexToByte, iDate, 6)
        ' The last byte is the weekday with Monday = 1 through Sunday = 7, so Wednesday is 3.
        iDate(6) = Weekday(oDate, FirstDayOfWeek.Monday)
        Return iDate
    End Function

    ''' <summary>
    ''' 以系统默认编码从字节数组读取字符串
    ''' </summary>
    ''' <param name="bBuf"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ByteToString(ByVal bBuf() As Byte) As String
        ' A first byte of 0 or &HFF marks an empty field. An empty array makes bBuf(0) throw.
        If bBuf(0) = 0 Or bBuf(0) = &HFF Then Return String.Empty

        ' Decodes the whole buffer with the system default encoding, so any trailing zero bytes
        ' stay in the string as characters.
        Return System.Text.Encoding.Default.GetString(bBuf)
    End Function

End Module
