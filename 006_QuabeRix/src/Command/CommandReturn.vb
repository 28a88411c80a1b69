' Carries the outcome a command's reply handler reports back: the reply's serial number as bytes
' or text, whether to send the next frame (SendNew) and whether the command is finished (Over).
' EncryptionCommand.CheckReturn creates one per decoded reply, passes it to the matching _Return
' handler and copies SendNew and Over into its ByRef results.
Namespace Command
    Public Class CommandReturn
        Private mSendNew As Boolean
        Private mOver As Boolean
        Private mSN() As Byte

        Public Property SN() As String
            Get
                Return gEncDefault.GetString(mSN)
            End Get
            Set(ByVal Value As String)
                mSN = gEncDefault.GetBytes(Value)
            End Set
        End Property
        ''' <summary>
        ''' Both accessors clone, so the caller and this object never share the array; SN instead
        ''' converts text through the shared gEncDefault encoding.
        ''' </summary>
        Public Property SNByte() As Byte()
            Get
                Return mSN.Clone
            End Get
            Set(ByVal Value() As Byte)
                mSN = Value.Clone
            End Set
        End Property

        Public Property SendNew() As Boolean
            Get
                Return mSendNew
            End Get
            Set(ByVal Value As Boolean)
                mSendNew = Value
            End Set
        End Property
        Public Property Over() As Boolean
            Get
                Return mOver
            End Get
            Set(ByVal Value As Boolean)
                mOver = Value
            End Set
        End Property
    End Class


End Namespace
