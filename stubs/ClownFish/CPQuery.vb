' Stand-in for ClownFish's CPQuery (a third-party ORM that no registry serves): SQL text joined with
' parameters by "+", e.g. "select * from T where ID = ".AsCPQuery() + 1.AsQueryParameter().
Public Class CPQuery

    ' Text parts and QueryParameter parts, in order.
    Private ReadOnly mParts As New List(Of Object)

    Public Shared Operator +(ByVal q As CPQuery, ByVal s As String) As CPQuery
        q.mParts.Add(s)
        Return q
    End Operator

    Public Shared Operator +(ByVal q As CPQuery, ByVal p As QueryParameter) As CPQuery
        q.mParts.Add(p)
        Return q
    End Operator

    ''' <summary>A command on db: each parameter becomes prefix + "p0", "p1", ...</summary>
    Friend Function ToCommand(ByVal db As DbContext) As DbCommand
        Dim sb As New Text.StringBuilder
        Dim values As New List(Of Object)
        For Each o As Object In mParts
            If TypeOf o Is QueryParameter Then
                sb.Append(db.ParamPrefix & "p" & values.Count)
                values.Add(CType(o, QueryParameter).Value)
            Else
                sb.Append(CStr(o))
            End If
        Next
        Dim cmd As DbCommand = db.CreateCommand(sb.ToString(), CommandType.Text)
        For i As Integer = 0 To values.Count - 1
            db.AddParameter(cmd, "p" & i, values(i))
        Next
        Return cmd
    End Function

End Class

Public Class QueryParameter
    Friend ReadOnly Value As Object
    Friend Sub New(ByVal value As Object)
        Me.Value = value
    End Sub
End Class

Public Module CPQueryExtensions

    <Extension()>
    Public Function AsCPQuery(ByVal s As String) As CPQuery
        Return New CPQuery() + s
    End Function

    <Extension()>
    Public Function AsQueryParameter(ByVal value As Object) As QueryParameter
        Return New QueryParameter(value)
    End Function

End Module
