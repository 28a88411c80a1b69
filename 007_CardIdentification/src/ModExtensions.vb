''' <summary>
''' Extension methods on Byte() that let callers write conversions as b.ToHex(), b.ToInt32() and
''' similar, each handing off to an existing helper. GetString applies the same empty-field rule as
''' ByteToString but decodes with ModTool.gASCII. ToInt32Rev reads the bytes in reverse order.
''' </summary>
Module ModExtensions

    <System.Runtime.CompilerServices.Extension()> _
    Public Function GetString(ByVal b() As Byte) As String
        ' A first byte of 0 or &HFF returns an empty string before any decoding.
        If b(0) = 0 Or b(0) = &HFF Then Return String.Empty

        Return ModTool.gASCII.GetString(b)
    End Function
    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToHex(ByVal b() As Byte) As String
        Return ByteToHex(b)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToInt32(ByVal b() As Byte) As UInteger
        Return ByteToInt32(b)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToInt32Rev(ByVal b() As Byte) As UInteger
        ' Reversing a clone leaves the caller's array in its original order, unlike BitToDateTime,
        ' which reverses its argument.
        Dim eb = b.Clone
        Array.Reverse(eb)
        Return ByteToInt32(eb)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToInt16(ByVal b() As Byte) As UInt16
        Return ByteToInt16(b)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function Copy(ByVal b() As Byte, _
                         ByVal iIndex As Integer, ByVal iCount As Integer) As Byte()
        ' iCount is passed straight to copyOfRange as its third argument.
        Return Arrays(Of Byte).copyOfRange(b, iIndex, iCount)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function BytesEquals(ByVal b() As Byte, ByVal eb() As Byte) As Boolean
        Return Arrays(Of Byte).BytesEquals(b, eb)
    End Function

End Module
