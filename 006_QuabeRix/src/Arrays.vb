Public Class Arrays(Of T)

    ''' <summary>
    ''' lLen is the number of elements copied from iBegin, not an end index.
    ''' </summary>
    Shared Function copyOfRange(ByVal src() As T, ByVal iBegin As Integer, ByVal lLen As Integer) As T()
        Dim dst(lLen - 1) As T

        Array.Copy(src, iBegin, dst, 0, lLen)

        Return dst
    End Function

End Class
