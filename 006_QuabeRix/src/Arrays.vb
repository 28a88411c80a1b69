''' <summary>
''' Generic array helpers. copyOfRange copies lLen elements starting at iBegin into a new array.
''' BytesEquals compares the arrays element by element and treats two Nothing arrays as equal.
''' </summary>
Public Class Arrays(Of T)

    Shared Function copyOfRange(ByVal src() As T, ByVal iBegin As Integer, ByVal lLen As Integer) As T()
        Dim dst(lLen - 1) As T

        Array.Copy(src, iBegin, dst, 0, lLen)

        Return dst
    End Function

    Shared Function BytesEquals(ByVal a() As T, ByVal b() As T) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return a Is b
        Return a.SequenceEqual(b)
    End Function

End Class
