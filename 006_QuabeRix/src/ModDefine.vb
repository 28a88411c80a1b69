''' <summary>
''' Converts prices, dates and times between .NET values and compact byte layouts, and lists serial
''' ports reported by WMI. Prices use two 4-byte forms: a big-endian whole part plus a hundredths
''' byte, or four base-100 digits. Dates use either BCD bytes with the year counted from 2000, or
''' one 32-bit bit-packed value stored little-endian. The BCD decoders pass their input through
''' BCDToByte, which rewrites the caller's array in place. ByteToDateTime, BitToDateTime and
''' ByteToDate return Date.MinValue for bad input instead of throwing.
''' </summary>
Module ModDefine


    ''' <summary>
    ''' The whole part goes into three big-endian bytes, the low three of Int32ToByte's four, and
    ''' the hundredths go into the last byte, so 12.34 gives {0,0,12,34}. Rounding iPrice*100 to two
    ''' places before Int keeps a product like 1233.9999 from being cut to 1233.
    ''' </summary>
    Public Function PriceToByte(ByVal iPrice As Double) As Byte()
        Dim bPrice(3) As Byte
        Dim l0 As Int64 = Int(iPrice)
        Dim l2 As Int64 = Int(Math.Round(iPrice * 100, 2))
        l2 = l2 - l0 * 100
        Array.Copy(QuabeRix.ModTool.Int32ToByte(l0), 1, bPrice, 0, 3)
        bPrice(3) = CByte(l2)
        Return bPrice
    End Function

    ''' <summary>
    ''' Inverse of PriceToByte for any length. Every byte but the last is read as a big-endian whole
    ''' part, which ByteToInt32 caps at four bytes, and the last byte is hundredths: {0,0,12,34}
    ''' gives 12 + 0.34.
    ''' </summary>
    Public Function ByteToPrice(ByVal bPrice() As Byte) As Double
        Dim r0 As Double = QuabeRix.ModTool.ByteToInt32(bPrice, 0, bPrice.Length - 1)
        Dim r1 As Double = bPrice(bPrice.Length - 1)
        Dim r2 As Double = r1 / 100
        If r2 > 1 Then r2 = r2 - CInt(r2)
        r2 = r2 + r0
        Return r2
    End Function

    ''' <summary>
    ''' Splits the price into base-100 digits, one per byte, not BCD: 123456.78 gives {12,34,56,78}.
    ''' Prices above 999999.99 are replaced by zero before encoding.
    ''' </summary>
    Public Function PriceToByteEx(ByVal iPrice As Double) As Byte()
        Dim bPrice(3) As Byte
        If iPrice > 999999.99 Then iPrice = 0
        bPrice(0) = CLng(Int(iPrice)) \ 10000
        Dim l21 As Int64 = bPrice(0)
        l21 = l21 * 10000
        iPrice = iPrice - l21
        bPrice(1) = CLng(Int(iPrice)) \ 100
        Dim l2 As Int64 = bPrice(1)
        l2 = l2 * 100
        iPrice = iPrice - l2
        Dim l0 As Int64 = Int(iPrice)
        bPrice(2) = l0 Mod 100
        iPrice = iPrice - l0
        ' Only the fraction is left here; rounding before Int keeps float error from turning 0.78
        ' into 77 hundredths.
        l2 = Int(Math.Round(iPrice * 100, 2))
        bPrice(3) = l2
        Return bPrice
    End Function

    ''' <summary>
    ''' Inverse of PriceToByteEx: the bytes weigh 10000, 100, 1 and 0.01, so {12,34,56,78} gives
    ''' 123456.78.
    ''' </summary>
    Public Function ByteToPriceEx(ByVal bPrice() As Byte) As Double
        Dim r As Double = bPrice(0)
        r = r * 10000
        Dim r1 As Double = bPrice(1)
        r1 = r1 * 100
        r = r + r1 + bPrice(2)
        r1 = bPrice(3)
        r1 = r1 / 100
        r = r + r1
        Return r
    End Function

    ''' <summary>
    ''' Fills sCOMs with port names such as COM3 for Plug and Play devices whose name contains
    ''' '(COM', and returns how many were kept. With a non-empty sKey, only devices whose
    ''' description before the last '(' equals it, ignoring case, are kept.
    ''' </summary>
    Public Function GetCOMList(ByRef sCOMs() As String, ByVal sKey As String) As Int64
        sKey = sKey.ToUpper
        On Error Resume Next
        Dim objWMIService = GetObject("winmgmts:{impersonationLevel=impersonate}")
        Dim obj = objWMIService.ExecQuery("Select * from Win32_PnPEntity" _
                                          & " Where Name Like '%(COM%'")
        Dim oItem As Object, sTemps As String

        sTemps = Nothing
        For Each oItem In obj
            If InStrRev(oItem.Name, "COM") > 0 Then
                sTemps = sTemps & oItem.Name & "|"
            End If
        Next
        Dim sItems() As String
        Dim i As Int64

        Dim lpos As Int64
        Dim s As String

        Dim p As Int64

        p = 0
        ' When the query found nothing, sCOMs keeps whatever the caller passed in and 0 is
        ' returned.
        If Len(sTemps) > 0 Then
            sTemps = sTemps.Substring(0, sTemps.Length - 1)
            sItems = sTemps.Split("|"c)
            ReDim sCOMs(UBound(sItems))

            For i = 0 To UBound(sItems)
                ' For 'USB Serial Port (COM3)', lpos is the last '('. The trimmed, uppercased text
                ' before it is compared with sKey, and the text after it minus the closing ')'
                ' gives 'COM3'.
                lpos = InStrRev(sItems(i), "(")
                s = Trim(Mid(sItems(i), 1, lpos - 1))
                s = s.ToUpper

                Dim bFind As Boolean
                bFind = False
                If sKey.Length = 0 Then
                    bFind = True
                Else
                    If s = sKey Then bFind = True
                End If

                If bFind Then
                    s = Trim(Mid(sItems(i), lpos + 1))
                    s = Mid(s, 1, Len(s) - 1)
                    sCOMs(p) = s
                    p = p + 1
                End If

            Next

            ' sCOMs was sized for every device; it is trimmed to the p matches, or set to Nothing
            ' when none matched.
            If p = 0 Then
                sCOMs = Nothing
            Else
                ReDim Preserve sCOMs(p - 1)
            End If
        End If

        Return p
    End Function

    ''' <summary>
    ''' Hour and minute as two BCD bytes, so 09:45 gives {&amp;H09,&amp;H45}.
    ''' </summary>
    Public Function GetBCDTimeHHMM(ByVal oDate As Date) As Byte()
        Dim b(1) As Byte
        b(0) = oDate.Hour
        b(1) = oDate.Minute
        Return ByteToBCDNUM(b)
    End Function

    ''' <summary>
    ''' TimeSerial builds a time of day from the decoded hour and minute, with seconds 0.
    ''' </summary>
    Public Function BCDToTimeHHMM(ByVal b() As Byte) As Date
        b = BCDToByte(b)
        Return TimeSerial(b(0), b(1), 0)
    End Function

    Public Function ByteToDateTime(ByVal bData() As Byte) As Date
        ' we have assumed that the date portion of byte array looks like this he has following pattern: 
        ' all six bytes integer values 0 less than 99
        For i As Integer = 0 To bData.Length - 1
            ' A byte whose hex text is not numeric, such as &H1A, is not valid BCD and gives
            ' MinValue.
            If IsNumeric(bData(i).ToString("X")) = False Then
                Return Date.MinValue
            End If
        Next

        bData = BCDToByte(bData)
        If bData.Length < 6 Then Return Date.MinValue
        ' A zero year, month or day counts as an empty field. Impossible values such as month 13
        ' are caught by the DateTime constructor below.
        For i As Integer = 0 To 2
            If bData(i) = 0 Then Return Date.MinValue
        Next

        Try
            Return New DateTime(2000 + bData(0), bData(1), bData(2), bData(3), bData(4), bData(5))
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Unpacks the layout written by DateTimeToBit: year offset in bits 0–5, month 6–9, day 10–14,
    ''' hour 15–19, minute 20–25, second 26–31.
    ''' </summary>
    Public Function BitToDateTime(ByVal bData() As Byte) As Date
        ' we have assumed that the date portion of byte array looks like this he has following pattern: 
        ' all six bytes integer values 0 less than 99
        Dim bTime(5) As Byte
        ' Reverse acts on the caller's array, so it is left in big-endian order after this call.
        Array.Reverse(bData)
        Dim lTemp As UInt32 = QuabeRix.ModTool.ByteToInt32(bData)

        bTime(5) = CByte((lTemp >> 26) And 63)
        bTime(4) = CByte((lTemp >> 20) And 63)
        bTime(3) = CByte((lTemp >> 15) And 31)
        bTime(2) = CByte((lTemp >> 10) And 31)
        bTime(1) = CByte((lTemp >> 6) And 15)
        bTime(0) = CByte(lTemp And 63)

        Try
            Return New DateTime(2000 + bTime(0), bTime(1), bTime(2), bTime(3), bTime(4), bTime(5))
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Fields are added as shifted values without masking, so each must already fit its width;
    ''' month 3, for example, adds 3 &lt;&lt; 6 = 192. Int32ToByte gives big-endian bytes, which are
    ''' reversed to little-endian for BitToDateTime.
    ''' </summary>
    Public Function DateTimeToBit(ByVal bDate As Date) As Byte()
        Dim l0 As UInt32
        l0 = bDate.Year - 2000
        l0 = l0 + (bDate.Month << 6)
        l0 = l0 + (bDate.Day << 10)
        l0 = l0 + (bDate.Hour << 15)
        l0 = l0 + (bDate.Minute << 20)
        Dim l1 As UInt32
        l1 = bDate.Second
        l0 = l0 + (l1 << 26)
        Dim b() As Byte
        b = QuabeRix.ModTool.Int32ToByte(l0)
        Array.Reverse(b)
        Return b
    End Function

    ''' <summary>
    ''' Same checks as ByteToDateTime, applied to three BCD bytes yy MM dd.
    ''' </summary>
    Public Function ByteToDate(ByVal bData() As Byte) As Date
        ' we have assumed that the date portion of byte array looks like this he has following pattern: 
        ' all six bytes integer values 0 less than 99
        Dim i As Integer
        For i = 0 To bData.Length - 1
            If IsNumeric(bData(i).ToString("X")) = False Then
                Return Date.MinValue
            End If
        Next i

        bData = BCDToByte(bData)
        If bData.Length < 3 Then Return Date.MinValue
        For i = 0 To 2
            If bData(i) = 0 Then Return Date.MinValue
        Next

        Try
            Return New DateTime(2000 + bData(0), bData(1), bData(2))
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    Public Function GetBCDTime() As Byte()
        Return GetBCDTime(Date.Now)
    End Function

    ''' <summary>
    ''' The 12 decimal digits are parsed as hex, which turns each digit pair into one BCD byte: '25'
    ''' becomes &amp;H25. Byte 6 is the weekday, with Monday as 1 and Sunday as 7.
    ''' </summary>
    Public Function GetBCDTime(ByVal oDate As Date) As Byte()
        Dim bTime(6) As Byte
        Dim sTemp As String = Format(oDate, "yyMMddHHmmss")
        Array.Copy(HexToByte(sTemp), bTime, 6)
        bTime(6) = Weekday(oDate, FirstDayOfWeek.Monday)

        Return bTime
    End Function

    ''' <summary>
    ''' A leading 0 or 255 marks an unset buffer. Otherwise the whole buffer, trailing zeros
    ''' included, is decoded with the system default code page.
    ''' </summary>
    Public Function ByteToString(ByVal bBuf() As Byte) As String
        If bBuf(0) = 0 Or bBuf(0) = 255 Then Return String.Empty
        Return System.Text.Encoding.Default.GetString(bBuf)
    End Function
End Module
