' DataTool: the maker's own utility library (not served by any registry), written from its callers.
Public Module DateExtensions

    ''' <summary>"yyyy-MM-dd HH:mm:ss", e.g. 2016-05-03 14:07:09.</summary>
    <Extension()>
    Public Function ToDateTimeStr(ByVal d As Date) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
