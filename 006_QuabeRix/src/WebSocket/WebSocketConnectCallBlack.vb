Namespace WebSocket
	''' <summary>
	''' Carries open and error callbacks; OnError receives two strings.
	''' </summary>
	Public Class WebSocketConnectCallBlack
		Public OnError As Action(Of String, String)
		Public OnOpen As Action(Of WebSocketDetils)
	End Class
End Namespace
