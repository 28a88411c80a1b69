' Example of the QuabeRix library: connects to a controller over TCP, reads its SN and clock,
' writes a card and reads it back, and prints what came back.
'   Example.exe [host] [port] [SN]   (defaults: 127.0.0.1 9000 FC-8900A00000001)
Module Program
    ''' <summary>
    ''' The connection's events post either a result or an exception here. Wait takes one item per
    ''' command, in arrival order.
    ''' </summary>
    Private ReadOnly mResults As New Concurrent.BlockingCollection(Of Object)

    Function Main(args As String()) As Integer
        Dim oMain As New ConnectMain
        ' A Nothing value is queued as "(nothing)", so the ToString calls in Main never meet
        ' Nothing.
        AddHandler oMain.CommandAchieve, Sub(i, c, v) mResults.Add(If(v, "(nothing)"))
        AddHandler oMain.CommandTimeout, Sub(i, c, s, v) mResults.Add(New TimeoutException("command " & c & " timed out"))
        AddHandler oMain.PasswordError, Sub(i, c, v) mResults.Add(New UnauthorizedAccessException("wrong password"))
        AddHandler oMain.ConnectError, Sub(i, c, v) mResults.Add(New Exception("connection failed: " & Convert.ToString(v)))
        ' A non-numeric port makes CUShort throw here, before the Try, so Main's Catch does not
        ' handle it.
        Dim oInfo As New Connect.ConnectInfo With {
            .ConnType = Connect.ConnectInfo.e_ConnectType.OnTCPClient,
            .IP = If(args.Length > 0, args(0), "127.0.0.1"), .NetPort = CUShort(If(args.Length > 1, args(1), "9000")),
            .SN = If(args.Length > 2, args(2), "FC-8900A00000001"), .Password = "FFFFFFFF",
            .EquptType = Connect.ConnectInfo.e_EquptType.FC8900}
        Try
            Console.WriteLine("SN:    " & Wait(oMain.ReadSN(oInfo, False)).ToString)
            Console.WriteLine("Clock: " & Wait(oMain.ReadTime(oInfo)).ToString)
            Dim oCard As New FC8900.FC8900Card With {.ma = 12345678, .Password = "1234"}
            Wait(oMain.WriteCardList(oInfo, New List(Of Card) From {oCard}))
            Dim oBack As Card = Wait(oMain.GetCard(oInfo, oCard.ma))
            Console.WriteLine("Card:  " & If(oBack Is Nothing, "not found", oBack.ma.ToString))
            Return 0
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        Finally
            oMain.Release()
        End Try
    End Function

    Private Function Wait(bQueued As Boolean) As Object
        Dim o As Object = Nothing
        ' A command that was not queued, or that gets no event within 20000 ms, ends with a
        ' TimeoutException.
        If Not bQueued OrElse Not mResults.TryTake(o, 20000) Then Throw New TimeoutException("no answer")
        ' Error events arrive as exceptions and are rethrown, so Main prints their message and
        ' returns 1.
        If TypeOf o Is Exception Then Throw CType(o, Exception)
        Return o
    End Function
End Module
