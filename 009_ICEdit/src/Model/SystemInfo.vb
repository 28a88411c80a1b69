Namespace Model
Public Class SystemInfo

    Private mSystemKey As String
    Public SystemValue As String
    Public SystemValueByte() As Byte

    Public Property SystemKey() As String
        Get
            Return mSystemKey
        End Get
        Set(value As String)
            ' The value is always stored trimmed; assigning Nothing throws, because Trim is called
            ' on it.
            mSystemKey = value.Trim()
        End Set
    End Property

End Class
End Namespace
