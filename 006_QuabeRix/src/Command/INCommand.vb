' Declares the members a command object exposes: connection info, packet bytes, send progress and
' code, and checks of returned bytes and timeouts that report to an INConnectEvent sink passed in
' by the caller.
Option Explicit On


Namespace Command
    Public Interface INCommand
        ''' <summary>
        ''' All of these error codes are negative.
        ''' </summary>
        Enum e_CommandErrCode
            errPort = -100
            errStop = -101
            errTCPErr = -102
        End Enum

        Property ConnInfo() As Connect.ConnectInfo
        ReadOnly Property SendProcessValue() As String
        Function GetParValue() As Object

        ReadOnly Property SendCount As Long
        ''' <summary>
        ''' The bytes to inspect are bData from offset for count bytes; results come back through
        ''' the ByRef flags bSendNew and bOver.
        ''' </summary>
        Sub CheckReturn(bData As Byte(), offset As Integer, count As Integer, oEvents As INConnectEvent, ByRef bSendNew As Boolean, ByRef bOver As Boolean)
        Sub BeginSend()
        Sub RaiseCommandEvent(oEvents As INConnectEvent)
        Sub RaiseConnectingEvent(oEvents As INConnectEvent)

        Function IsCommandOver() As Boolean
        Function CheckTimeout(oEvents As INConnectEvent, ByRef bOver As Boolean) As Boolean
        ReadOnly Property TypeName() As String

        Sub Unload()

        Function RunCommand(sCmdName As String, ParamArray sPar As Object()) As Boolean
        Function GetPacketBuf() As Byte()
        ReadOnly Property CommandCode() As Long

        Function IsBroadcast() As Boolean '是否是广播

        Sub Release()
        Function WatchRecordDecompile(iRecordCode As Integer, bData As Byte(), ByRef oRecord As Record) As Boolean
    End Interface
End Namespace
