' Test helper: runs an action on the test thread and answers each message box it shows ("OK", or the result given),
' as a user would; with done, it then pumps the message loop until done(the texts so far) holds or seconds pass,
' calling onTick on every tick (for dialogs). Returns the boxes' texts in order.
' Link it with <Compile Include="..\Shared\MessageBoxes.vb" />.
Public Module MessageBoxes

    Public Function Answer(action As Action, Optional result As DialogResult = DialogResult.OK, Optional done As Func(Of List(Of String), Boolean) = Nothing,
                           Optional seconds As Integer = 60, Optional onTick As Action = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim seen As New HashSet(Of Form)
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                        If f.GetType().Name = "MessageBoxForm" AndAlso seen.Add(f) Then
                            texts.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                            f.DialogResult = result
                        End If
                    Next
                    If onTick IsNot Nothing Then onTick()
                End Sub
            t.Start()
            action()
            Dim sw = Diagnostics.Stopwatch.StartNew()
            While done IsNot Nothing AndAlso Not done(texts) AndAlso sw.Elapsed.TotalSeconds < seconds
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            End While
        End Using
        Return texts
    End Function

End Module
