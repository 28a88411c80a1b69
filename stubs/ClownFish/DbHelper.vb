' Stand-in for ClownFish's DbHelper (a third-party ORM that no registry serves): commands, scalars
' and lists of model objects over a DbContext.
Public Enum CommandKind
    SqlTextWithParams = 1
    StoreProcedure = 2
    SqlTextNoParams = 3
End Enum

Public Class DbContextDefaultSetting
    ''' <summary>Output parameters: no caller reads any, so this changes nothing here.</summary>
    Public Shared AutoRetrieveOutputValues As Boolean
    ''' <summary>The starting capacity of the lists FillList makes.</summary>
    Public Shared ListResultCapacity As Integer = 50
End Class

Public Class DbHelper

    ''' <summary>The kind of the (text, params, db) calls that name none.</summary>
    Public Shared DefaultCommandKind As CommandKind = CommandKind.SqlTextWithParams

    Public Shared Function FillList(Of T As New)(ByVal sql As String, ByVal params As Object, ByVal db As DbContext) As List(Of T)
        Using cmd As DbCommand = Build(sql, params, db, DefaultCommandKind)
            Return Fill(Of T)(cmd)
        End Using
    End Function

    Public Shared Function FillList(Of T As New)(ByVal query As CPQuery, ByVal db As DbContext) As List(Of T)
        Using cmd As DbCommand = query.ToCommand(db)
            Return Fill(Of T)(cmd)
        End Using
    End Function

    Public Shared Function ExecuteNonQuery(ByVal sql As String, ByVal params As Object, ByVal db As DbContext) As Integer
        Return ExecuteNonQuery(sql, params, db, DefaultCommandKind)
    End Function

    Public Shared Function ExecuteNonQuery(ByVal sql As String, ByVal params As Object, ByVal db As DbContext, ByVal kind As CommandKind) As Integer
        Using cmd As DbCommand = Build(sql, params, db, kind)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Shared Function ExecuteNonQuery(ByVal query As CPQuery, ByVal db As DbContext) As Integer
        Using cmd As DbCommand = query.ToCommand(db)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>The first column of the first row as T; Nothing when there is no row or it is NULL.</summary>
    Public Shared Function ExecuteScalar(Of T)(ByVal query As CPQuery, ByVal db As DbContext) As T
        Using cmd As DbCommand = query.ToCommand(db)
            Return CType(Base.ModelFiller.ConvertTo(cmd.ExecuteScalar(), GetType(T)), T)
        End Using
    End Function

    ''' <summary>
    ''' A text that is a bare name calls that procedure, whatever the kind (SQL Server runs a batch of one
    ''' name as a call); other texts run as SQL, also under StoreProcedure (callers that set it as the
    ''' default still pass SQL statements). The params object's public properties and fields become
    ''' parameters, except with SqlTextNoParams.
    ''' </summary>
    Private Shared Function Build(ByVal sql As String, ByVal params As Object, ByVal db As DbContext, ByVal kind As CommandKind) As DbCommand
        Dim isProc As Boolean = Text.RegularExpressions.Regex.IsMatch(sql, "^\s*[\w\.\[\]]+\s*$")
        Dim cmd As DbCommand = db.CreateCommand(sql, If(isProc, CommandType.StoredProcedure, CommandType.Text))
        If params IsNot Nothing AndAlso kind <> CommandKind.SqlTextNoParams Then
            For Each p As PropertyInfo In params.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                db.AddParameter(cmd, p.Name, p.GetValue(params, Nothing))
            Next
            For Each f As FieldInfo In params.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
                db.AddParameter(cmd, f.Name, f.GetValue(params))
            Next
        End If
        Return cmd
    End Function

    Private Shared Function Fill(Of T As New)(ByVal cmd As DbCommand) As List(Of T)
        Dim lst As New List(Of T)(Math.Max(DbContextDefaultSetting.ListResultCapacity, 0))
        Using r As DbDataReader = cmd.ExecuteReader()
            Do While r.Read()
                Dim o As New T
                For i As Integer = 0 To r.FieldCount - 1
                    If Not r.IsDBNull(i) Then Base.ModelFiller.SetMember(o, r.GetName(i), r.GetValue(i))
                Next
                lst.Add(o)
            Loop
        End Using
        Return lst
    End Function

End Class
