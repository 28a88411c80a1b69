Option Strict On
Option Explicit On


Namespace Model
''' <summary>
''' Key/value row of the SystemInfo table; AutoDalsarex holds the schema version. Both setters trim,
''' so setting Nothing throws.
''' </summary>
Public Class SystemInfo


    Private mSystemKey As String
    Private mSystemValue As String

    Public Property SystemKey() As String
        Get
            Return mSystemKey
        End Get
        Set(ByVal value As String)
            mSystemKey = value.Trim
        End Set
    End Property

    Public Property SystemValue() As String
        Get
            Return mSystemValue
        End Get
        Set(ByVal value As String)
            mSystemValue = value.Trim
        End Set
    End Property

End Class

End Namespace
