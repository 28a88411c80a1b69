' DataTool: the maker's own utility library (not served by any registry), written from its callers.
Public Class Conversion

    ''' <summary>A number 0-99 as one packed BCD byte: 12 = &amp;H12.</summary>
    Public Shared Function ByteToBCDNUM(ByVal b As Byte) As Byte
        Return CByte(((b \ 10) Mod 10) * 16 + b Mod 10)
    End Function

End Class
