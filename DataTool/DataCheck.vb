' DataTool: the maker's own utility library (not served by any registry), written from its callers.
Imports System.Text.RegularExpressions

Public Class DataCheck

    ''' <summary>A password stored as DES bytes (POS f_Operator.Password), decrypted under the library's key, as text.</summary>
    Public Shared Function DESArrToString(ByVal b() As Byte) As String
        If b Is Nothing OrElse b.Length = 0 Then Return String.Empty
        Return Encoding.UTF8.GetString(DES_y.Run(False, b, Encoding.ASCII.GetBytes(DES_y.FileKey))).TrimEnd(ChrW(0))
    End Function

    ''' <summary>
    ''' The serial ports "COMn" of this machine, sorted by n, into sList; returns their count.
    ''' On Windows the description filter (e.g. "USB-SERIAL CH340") picked the ports through WMI; here
    ''' the ports are the framework's COMn names plus the COMn files or links in the current directory,
    ''' which Mono opens for "COMn" (see the serial pty helper), so every port is listed.
    ''' </summary>
    Public Shared Function GetCOMList(ByRef sList() As String, ByVal sFilter As String) As Integer
        Dim names As New List(Of String)(IO.Ports.SerialPort.GetPortNames())
        names.AddRange(Directory.GetFiles(Directory.GetCurrentDirectory(), "COM*").Select(Function(f) Path.GetFileName(f)))
        sList = names.Where(Function(n) Regex.IsMatch(n, "^COM\d+$", RegexOptions.IgnoreCase)).
            Select(Function(n) n.ToUpperInvariant()).Distinct().
            OrderBy(Function(n) CInt(n.Substring(3))).ToArray()
        Return sList.Length
    End Function

End Class
