' Wraps a raw, unframed byte buffer as a command for the connection layer. SendBuf or SendBufEx
' stores the bytes that GetPacketBuf returns, and each reply goes to a caller-supplied callback
' that decides whether to finish or send a new buffer. BeginSend and CheckTimeout share the send
' time and attempt count to choose between resending and a final timeout. Most other interface
' members return fixed values.
Option Strict On

Imports System.DateTime

Public Class ByteDataCommand
	Implements Command.INCommand

	Protected mSendPacketBuf() As Byte
	Protected mReadCallBlack As DegReadCallBlack
	Protected mInfo As Connect.ConnectInfo
	Protected mSendTime As DateTime
	Protected mSendCount As Integer
	Protected mOver As Boolean

	''' <summary>
	''' The callback receives the received slice and sets, by reference, whether to send again,
	''' whether the command is over, and the next buffer to send.
	''' </summary>
	Public Delegate Sub DegReadCallBlack(ByVal bData As Byte(), ByVal offset As Integer, ByVal count As Integer, ByRef bSendNew As Boolean, ByRef bOver As Boolean, ByRef bSendNewBuf As Byte())

	Public Sub New(ByVal oInfo As QuabeRix.Connect.ConnectInfo)
		mInfo = oInfo
		mSendCount = 0
		mSendTime = DateTime.Now
		mOver = False
	End Sub

	#Region "READ PORTPerTY"

	Public ReadOnly Property CommandCode() As Long Implements QuabeRix.Command.INCommand.CommandCode
		Get
			' This fixed code is also the one passed with the timeout event.
			Return 1
		End Get
	End Property
	Public Property ConnInfo() As QuabeRix.Connect.ConnectInfo Implements QuabeRix.Command.INCommand.ConnInfo
		Get
			Return mInfo
		End Get
		Set(ByVal value As QuabeRix.Connect.ConnectInfo)
			mInfo = value
		End Set
	End Property


	Public ReadOnly Property ProcessMax() As Long
		Get
			Return 1
		End Get
	End Property

	Public ReadOnly Property SendCount() As Long Implements QuabeRix.Command.INCommand.SendCount
		Get
			Return 1
		End Get
	End Property

	Public ReadOnly Property SendProcessValue() As String Implements QuabeRix.Command.INCommand.SendProcessValue
		Get
			Return String.Empty
		End Get
	End Property

	Public ReadOnly Property TypeName() As String Implements QuabeRix.Command.INCommand.TypeName
		Get
			Return "ByteDataCommand"
		End Get
	End Property
	#End Region

	Public Sub BeginSend() Implements QuabeRix.Command.INCommand.BeginSend
		mSendTime = DateTime.Now
		mSendCount += 1
		If mInfo Is Nothing Then
			Return
		End If

		' Only the first send writes BeginTime, so it marks the start of the whole exchange, not
		' each retry.
		If mInfo.BeginTime = DateTime.MinValue Then
			mInfo.BeginTime = DateTime.Now
		End If
	End Sub

	Public Sub CheckReturn(ByVal bData() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal oEvents As INConnectEvent, ByRef bSendNew As Boolean, ByRef bOver As Boolean) Implements Command.INCommand.CheckReturn
		Dim bSendNewBuf() As Byte = Nothing
		' SendBuf must have set a callback before replies arrive, because the callback alone
		' decides both flags and the next buffer.
		mReadCallBlack(bData, offset, count, bSendNew, bOver, bSendNewBuf)
		' The buffer is replaced only when a resend is requested, so GetPacketBuf then returns the
		' new bytes.
		If bSendNew Then
			mSendPacketBuf = bSendNewBuf
		End If
		mOver = bOver
	End Sub

	Public Sub RaiseCommandEvent(ByVal oEvents As INConnectEvent) Implements QuabeRix.Command.INCommand.RaiseCommandEvent
	End Sub

	Public Sub RaiseConnectingEvent(ByVal oEvents As INConnectEvent) Implements QuabeRix.Command.INCommand.RaiseConnectingEvent
	End Sub

	Public Sub Release() Implements QuabeRix.Command.INCommand.Release
		' Release also drops the buffer and callback, while Unload clears only the connection
		' info.
		mInfo = Nothing
		mSendPacketBuf = Nothing
		mReadCallBlack = Nothing
	End Sub

	Public Sub Unload() Implements QuabeRix.Command.INCommand.Unload
		mInfo = Nothing
	End Sub

	Public Function CheckTimeout(ByVal oEvents As INConnectEvent, ByRef bOver As Boolean) As Boolean Implements Command.INCommand.CheckTimeout
		Dim d As Double = DateTime.Now.Subtract(mSendTime).TotalMilliseconds
		If mInfo Is Nothing Then
			' With no connection info, the command ends after 100 ms and is never resent or
			' reported.
			If d > 100 Then
				bOver = True
				Return False
			Else
				Return False
			End If
		End If

		If d > mInfo.TimeOutMSEL Then
			' Example: with RestartCount 2, timeouts after sends 1 and 2 return True for a resend.
			' After send 3, mSendCount is 3, which exceeds 2, so the command ends and the timeout
			' event is raised.
			If mSendCount > mInfo.RestartCount Then
				bOver = True
				mOver = True
				mInfo.EndTime = DateTime.Now
				oEvents.RaiseCommandTimeout(mInfo, CInt(CommandCode), 1, Nothing)
				Return False
			Else
				Return True
			End If
		Else
			Return False
		End If
	End Function

	Public Function GetPacketBuf() As Byte() Implements Command.INCommand.GetPacketBuf
		Return mSendPacketBuf
	End Function

	Public Function GetParValue() As Object Implements QuabeRix.Command.INCommand.GetParValue
		Return Nothing
	End Function

	Public Function IsBroadcast() As Boolean Implements QuabeRix.Command.INCommand.IsBroadcast
		Return False
	End Function

	Public Function IsCommandOver() As Boolean Implements QuabeRix.Command.INCommand.IsCommandOver
		Return mOver
	End Function

	Public Function RunCommand(ByVal sCmdName As String, ByVal ParamArray sPar() As Object) As Boolean Implements QuabeRix.Command.INCommand.RunCommand
		Return False
	End Function

	Public Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean Implements QuabeRix.Command.INCommand.WatchRecordDecompile
		Return False
	End Function

	#Region "public method"

	''' <summary>
	''' 发送Byte
	''' </summary>
	Public Sub SendBuf(ByVal bBuf() As Byte, ByVal oCallBlack As DegReadCallBlack)
		mSendPacketBuf = bBuf
		mReadCallBlack = oCallBlack

		' With no callback, the command is marked over at once and no reply is awaited.
		If oCallBlack = Nothing Then
			mOver = True
		End If
	End Sub


	''' <summary>
	''' 发送Byte
	''' </summary>
	Public Sub SendBufEx(ByVal bBuf() As Byte)
		' Same as SendBuf without a callback.
		mSendPacketBuf = bBuf
		mReadCallBlack = Nothing
		mOver = True
	End Sub

	#End Region

End Class
