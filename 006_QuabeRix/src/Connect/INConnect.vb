' Declares connection states and the members a connection exposes: endpoint settings, current
' state, commands added through AddCommand and counted by GetCommandCount, forced open and close,
' and task begin and end calls, with events reported to a caller-supplied INConnectEvent.
Option Explicit On

Imports System.Net.Sockets

Imports QuabeRix.Command

Namespace Connect
    ''' <summary>
    ''' Values run from 0 to 8; tConnClosed is 0, so it is the value an unset e_ConnState variable
    ''' holds.
    ''' </summary>
    Public Enum e_ConnState '连接状态
        tConnClosed = 0
        tConnConnecting = 1
        tConnConnected = 2
        tConnSending = 3
        tConnError = 4
        tConnSendEvent = 5
        tHostDNS = 6
        tConnInvalid = 7
        tListening = 8
    End Enum

    Public Interface INConnect
        Function GetConnectType() As ConnectInfo.e_ConnectType
        Property IP() As String
        Property Port() As Long
        Property BaudRate() As Long
        Function IsServer() As Boolean

        Function GetCommandCount() As Long

        Function IsForciblyConnect() As Boolean
        Function GetState() As e_ConnState

        Sub AddCommand(oCmd As INCommand)
        Sub AddWatchDecompile(iEquptType As ConnectInfo.e_EquptType)

        Sub Release()

        Sub OpenConnForcibly()
        Sub CloseConnForcibly()

        Sub StopCommand(oEvents As INConnectEvent, oInfo As ConnectInfo, lCommandCode As Integer)
        Sub CheckState(oEvents As INConnectEvent)

        Function CheckChannelWatchStatus(oInfo As ConnectInfo) As Boolean

        Function IsRunTask() As Boolean
        Sub BeginTask()
        Sub EndTask()
    End Interface


End Namespace
