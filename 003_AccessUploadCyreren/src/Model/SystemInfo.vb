' Key/value pair with an optional byte form of the value; both string setters trim what they are
' given.
Namespace Model
Public Class SystemInfo

    Dim mSystemKey As String
    Dim mSystemValue As String
    Public SystemValueByte() As Byte

    Public Property SystemKey() As String
        Get
            Return mSystemKey
        End Get
        Set(ByVal value As String)
            ' Calling Trim on Nothing throws, so key and value cannot be set to Nothing.
            mSystemKey = value.Trim()
        End Set
    End Property

    Public Property SystemValue() As String
        Get
            Return mSystemValue
        End Get
        Set(ByVal value As String)
            mSystemValue = value.Trim()
        End Set
    End Property

End Class
End Namespace
