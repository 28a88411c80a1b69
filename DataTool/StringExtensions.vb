' DataTool: the maker's own utility library (not served by any registry), written from its callers.
' String extensions used by the parts.
Public Module StringExtensions

    ''' <summary>The number the text holds, or 0 when it holds none (blanks and NUL padding are ignored).</summary>
    <Extension()>
    Public Function ToInt32(ByVal s As String) As Integer
        Dim i As Integer
        If s Is Nothing Then Return 0
        Integer.TryParse(s.Trim(" "c, ChrW(0), vbTab, vbCr, vbLf), i)
        Return i
    End Function

    ''' <summary>Splits on the whole separator string (not on its characters), trims each piece and drops empty pieces.</summary>
    <Extension()>
    Public Function SplitTrim(ByVal s As String, ByVal sSeparator As String) As String()
        If s Is Nothing Then Return New String() {}
        Return s.Split(New String() {sSeparator}, StringSplitOptions.None).
            Select(Function(x) x.Trim()).Where(Function(x) x.Length > 0).ToArray()
    End Function

    ''' <summary>String.Format with the text as the format.</summary>
    <Extension()>
    Public Function SF(ByVal s As String, ByVal ParamArray args() As Object) As String
        Return String.Format(s, args)
    End Function

    ''' <summary>Equal, ignoring case.</summary>
    <Extension()>
    Public Function IsSame(ByVal s As String, ByVal sOther As String) As Boolean
        Return String.Equals(s, sOther, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Non-empty and only 0-9, A-F, a-f.</summary>
    <Extension()>
    Public Function IsHex(ByVal s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        Return s.All(Function(c) Uri.IsHexDigit(c))
    End Function

    ''' <summary>Non-empty and only the digits 0-9.</summary>
    <Extension()>
    Public Function IsNum(ByVal s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        Return s.All(Function(c) c >= "0"c AndAlso c <= "9"c)
    End Function

    ''' <summary>Pads on the right with sFill up to iLen characters, or cuts to iLen: "12".FillString(4, "F") = "12FF".</summary>
    <Extension()>
    Public Function FillString(ByVal s As String, ByVal iLen As Integer, ByVal sFill As String) As String
        If s Is Nothing Then s = String.Empty
        If s.Length >= iLen Then Return s.Substring(0, iLen)
        Return s.PadRight(iLen, sFill(0))
    End Function

    ''' <summary>Hex text to bytes, two digits a byte: "0A1B" = {&amp;H0A, &amp;H1B}; an odd length gets a leading 0.</summary>
    <Extension()>
    Public Function HexToByte(ByVal s As String) As Byte()
        If String.IsNullOrEmpty(s) Then Return New Byte() {}
        If s.Length Mod 2 = 1 Then s = "0" & s
        Dim b(s.Length \ 2 - 1) As Byte
        For i As Integer = 0 To b.Length - 1
            b(i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
        Next
        Return b
    End Function

End Module
