' Test helper: runs an action on the test thread and answers each message box it shows ("OK"), as a user would;
' returns the boxes' texts in order. Link it with <Compile Include="..\Shared\MessageBoxes.vb" />.
Public Module MessageBoxes

    Public Function Answer(action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim seen As New HashSet(Of Form)
        Using t As New Timer With {.Interval = 50}
            AddHandler t.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                        If f.GetType().Name = "MessageBoxForm" AndAlso seen.Add(f) Then
                            texts.Add(CStr(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)))
                            f.DialogResult = DialogResult.OK
                        End If
                    Next
                End Sub
            t.Start()
            action()
        End Using
        Return texts
    End Function

End Module
