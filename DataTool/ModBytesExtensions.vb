' DataTool: the maker's own utility library (not served by any registry), written from its callers.
' Byte array extensions used by the parts.
Public Module ModBytesExtensions

    ''' <summary>Upper-case hex, two digits a byte: {&amp;H0A, &amp;HFF} = "0AFF".</summary>
    <Extension()>
    Public Function ToHex(ByVal b() As Byte) As String
        Dim sb As New StringBuilder(b.Length * 2)
        For Each x As Byte In b
            sb.Append(x.ToString("X2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>iLen bytes from iStart (a length, not an end index).</summary>
    <Extension()>
    Public Function Copy(ByVal b() As Byte, ByVal iStart As Integer, ByVal iLen As Integer) As Byte()
        Dim r(iLen - 1) As Byte
        Array.Copy(b, iStart, r, 0, iLen)
        Return r
    End Function

    ''' <summary>The bytes as ASCII text, up to the first NUL byte.</summary>
    <Extension()>
    Public Function GetString(ByVal b() As Byte) As String
        Dim s As String = Encoding.ASCII.GetString(b)
        Dim i As Integer = s.IndexOf(ChrW(0))
        If i >= 0 Then s = s.Substring(0, i)
        Return s
    End Function

    ''' <summary>Big-endian number of the first four bytes at most: {1, 0} = 256.</summary>
    <Extension()>
    Public Function ToInt32(ByVal b() As Byte) As UInt32
        Dim r As UInt32 = 0
        For i As Integer = 0 To Math.Min(b.Length, 4) - 1
            r = (r << 8) Or b(i)
        Next
        Return r
    End Function

End Module
