Imports QuabeRix.Connect.TCPServer
Imports QuabeRix.Connect.TCPClient

Namespace WebSocket
	''' <summary>
	''' Handed to application code for one WebSocket peer. The owning client or server fills its
	''' send and close delegates, and Dispose clears them.
	''' </summary>
	Public Class WebSocketDetils
		Implements IDisposable
		''' <param name="w">发送消息的客户端</param>
		''' <param name="msg">收受到的消息</param>
		Public Delegate Sub MsgAction(ByVal w As WebSocketDetils, ByRef msg As String)

		Public ClientHandle As Int64
		Public IP As String
		''' <summary>
		''' WebSocketServer sets this True and WebSocketClient sets it False.
		''' </summary>
		Public IsClient As Boolean
		Public UserObj As Object
		Public OnMessage As MsgAction
		Public OnClose As MsgAction
		Public OnError As MsgAction
		Public CloseWebSocket As Action(Of String)
		Public Send As Action(Of String)
		Public SendPing As Action(Of String)

		Public SendClose As Action(Of String)
		''' <summary>
		''' For an IOCPClient, ClientHandle is taken from the underlying socket handle.
		''' </summary>
		Public Sub New(ByVal sck As IOCPClient)
			With sck
				ClientHandle = .Client.Handle.ToInt64
				IP = .RemoteEndPoint
			End With
		End Sub
		Public Sub New(ByVal sck As ConnectTCPClient)
			With sck
				ClientHandle = .ClientHandle
				IP = .RemoteEndPoint
			End With
		End Sub

#Region "IDisposable Support"
		Private disposedValue As Boolean ' 检测冗余的调用

		' IDisposable
		Protected Overridable Sub Dispose(disposing As Boolean)
			If Not Me.disposedValue Then
				ClientHandle = 0
				IP = String.Empty
				UserObj = Nothing
				OnMessage = Nothing
				OnClose = Nothing
				OnError = Nothing
				CloseWebSocket = Nothing
				Send = Nothing
				SendPing = Nothing
				SendClose = Nothing
			End If
			Me.disposedValue = True
		End Sub

		' Visual Basic 添加此代码是为了正确实现可处置模式。
		Public Sub Dispose() Implements IDisposable.Dispose
			' 请勿更改此代码。将清理代码放入上面的 Dispose(disposing As Boolean) 中。
			Dispose(True)
		End Sub
#End Region
	End Class
End Namespace
