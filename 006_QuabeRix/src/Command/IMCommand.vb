' Base for commands that send a sequence of framed requests and decode the replies. Subclasses
' queue frames into mPacketDataList with CreateFrame and build the active one in GetPacketBuf;
' CommandNex moves to the next frame by clearing the cached packet. CheckReturn decodes incoming
' bytes, matches them to the active packet, and handles the device's status errors. Other replies
' are sent by name to a "_Return" handler, which says through CommandReturn whether to send again
' or finish. BeginSend and CheckTimeout share mSendTime and mSendCount to drive resends, and a
' record-number map lets record reads find and re-request gaps.
Imports System.DateTime
Imports System.Math

Imports QuabeRix.Packet

Namespace Command
	''' <summary>
	''' 所有基于CRC计算校验类型的命令类都继承于下面的类
	''' </summary>
	Public MustInherit Class IMCommand
		Implements INCommand

		#Region "Filed"

		Protected mInfo As Connect.ConnectInfo
		Protected mParValue As Object
		Protected mCmdName As String

		''' <summary>
		''' 数
		''' </summary>
		Protected mPacketDataList As New List(Of IMPacketData)

		''' <summary>
		''' 组帧
		''' </summary>
		Protected mActivityPacket As INPacket

		''' <summary>
		''' Index of the frame being sent. CheckRecordNum sets it to -1 so that the next CommandNex
		''' selects frame 0.
		''' </summary>
		Protected mActivityPacketIndex As Integer = 0

		''' <summary>
		''' Collected reply data; it is emptied when a cmdGetCardList send is retried.
		''' </summary>
		Protected mDatabuf As New List(Of Byte())

		''' <summary>
		''' 数:接收大量数据的命令在发送完数据请求后，会收到一个返回值，告诉主机一共有多少个数据包
		''' 这个数据包的数量就赋值在这个变
		''' </summary>
		Protected mProgressMaxCount As Long

		''' <summary>
		''' Starts at 1, and ProgressAdd caps it at mProgressMaxCount. It is a Double but is
		''' reported as Long or as text.
		''' </summary>
		Protected mProgressValue As Double

		Protected mCommandCode As Integer
		Protected mNewPassword As String
		''' <summary>
		''' When True, CheckDataType skips the header match and checks at most the data length.
		''' </summary>
		Public mOnlyDecompile As Boolean


		''' <summary>
		''' 发送的起始时间
		''' </summary>
		Protected mSendTime As DateTime

		''' <summary>
		''' 发送次数
		''' </summary>
		Protected mSendCount As Integer

		Protected mOver As Boolean

		''' <summary>
		''' Counts data-error replies; only the first 5 are excused from the retry count.
		''' </summary>
		Protected mCheckErrCount As Integer

		''' <summary>
		''' 反编译
		''' </summary>
		Protected mDecompile As INPacketDecompile

		Protected mBroadcast As Boolean = False

		''' <summary>
		''' Maps each expected record number to 0 (not yet received) or 1 (received). A subclass
		''' must assign it before the record-number methods run, because nothing in this class
		''' creates it.
		''' </summary>
		Protected mRecordBeginNumList As Dictionary(Of UInteger, Byte)
		Protected mRecordEndUploadAddr As UInteger
		Protected mReadRecordModeByte As Byte

		#End Region

		#Region "Read PortPerty"

		Public Property ConnInfo() As QuabeRix.Connect.ConnectInfo Implements QuabeRix.Command.INCommand.ConnInfo
			Get
				Return mInfo
			End Get
			Set(ByVal value As QuabeRix.Connect.ConnectInfo)
				mInfo = value
			End Set
		End Property

		Public MustOverride ReadOnly Property TypeName() As String Implements QuabeRix.Command.INCommand.TypeName

		#End Region

		''' <summary>
		''' Sub New
		''' </summary>
		Sub New(ByVal oInfo As QuabeRix.Connect.ConnectInfo)
			mInfo = oInfo
			mSendCount = 0
			mSendTime = DateTime.Now
			mOver = False
			mCheckErrCount = 0

			' Progress starts at 1 of 1, so a command that never sets a maximum reports full
			' progress.
			mProgressValue = 1
			mProgressMaxCount = 1
		End Sub

		Public Overridable Sub Unload() Implements QuabeRix.Command.INCommand.Unload
			If mPacketDataList.Count > 0 Then
				mPacketDataList.Clear()
			End If
			If mDatabuf.Count > 0 Then
				mDatabuf.Clear()
			End If
		End Sub

		#Region "prOTEcted method"

		''' <summary>
		''' 创建Frame: 标准的ContorlFrame
		''' </summary>
		Protected MustOverride Function CreateFrame(ByVal iCmdType As Integer, ByVal iCmdIndex As Integer, ByVal iCmdPar As Integer, ByVal iDataLen As Integer, ByVal bDatas As Byte()) As IMPacketData

		Public MustOverride Function GetPacketBuf() As Byte() Implements Command.INCommand.GetPacketBuf

		Protected MustOverride Sub UpdateWriteCmdTimeData()

		Protected Function CreateFrame(ByVal iCmdType As Integer, ByVal iCmdIndex As Integer, ByVal iCmdPar As Integer) As IMPacketData
			Return CreateFrame(iCmdType, iCmdIndex, iCmdPar, 0, Nothing)
		End Function

		''' <summary>
		''' 下一步命令
		''' </summary>
		Protected Sub CommandNex()
			' Clearing the cached packet makes the next GetPacketBuf build the frame at the new
			' index. IsEndPacket tells whether a next frame exists.
			mActivityPacketIndex += 1
			mActivityPacket = Nothing
		End Sub

		Public Overridable Sub CheckReturn(ByVal bData() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal oEvents As INConnectEvent, ByRef bSendNew As Boolean, ByRef bOver As Boolean) Implements Command.INCommand.CheckReturn
			Dim oList As New List(Of INPacket)
			' Bytes that arrive before any packet was built are ignored, and both ByRef flags are
			' left untouched.
			If mActivityPacket Is Nothing Then
				Return
			End If

			Try
				' The decoder may split one buffer into several packets, which are handled in
				' order.
				If mDecompile.DeCompile(bData, offset, count, oList, oEvents) Then
					Dim oPacket As INPacket
					Dim oInCmd As IMPacketData
					For index As Integer = 0 To oList.Count - 1
						oPacket = oList.Item(index)

						' Each reply is decoded with the active packet's password unless the
						' password-change case below applies.
						Dim sPassword As String = mActivityPacket.Password
						If oPacket.Code = mActivityPacket.Code Then
							' For cmdWriteConnPassword with a new password set, replies are
							' decoded with mNewPassword instead.
							If mCommandCode = ConnectMain.eCommandCode.cmdWriteConnPassword AndAlso Not String.IsNullOrEmpty(mNewPassword) Then
								'修改密码命令
								sPassword = mNewPassword
							End If

							If oPacket.DecompileData(sPassword) Then
								oInCmd = oPacket.Data

								' Type &H21 is a status reply: index 3 means a data error, 2 a
								' password error, and 1 (see IsOKData) success.
								If oInCmd.CmdType = &H21 And oInCmd.CmdIndex = &H3 Then
									'数据错误
									If mCheckErrCount < 5 Then
										mCheckErrCount += 1
										' Undoing the count means the forced resend does not use
										' up a retry, for up to 5 data errors; after that, each
										' one counts as a normal attempt.
										mSendCount -= 1
									End If
									' Backdating the send time makes the next CheckTimeout treat
									' this send as timed out, so it resends or gives up.
									TimeOut()
								ElseIf oInCmd.CmdType = &H21 And oInCmd.CmdIndex = &H2 Then
									' A password error ends the exchange through bOver, but mOver
									' is not set here.
									oEvents.RaisePasswordError(mInfo, mCommandCode, mParValue)

									bOver = True
								Else
									mInfo.EndTime = Date.Now
									Dim oRe As New CommandReturn
									oRe.SNByte = oPacket.SNByte
									' A command run as "XByBuf" is answered by the handler of "X",
									' so both variants share X_Return.
									If mCmdName.EndsWith("ByBuf") Then
										mCmdName = mCmdName.Substring(0, mCmdName.Length - 5)
									End If
									' The handler is found by name at run time and called with
									' (oEvents, oInCmd, oRe). If it is missing or throws, control
									' lands in the Catch below, which reports neither a resend nor
									' completion.
									CallByName(Me, mCmdName & "_Return", CallType.Method, oEvents, oInCmd, oRe)
									bSendNew = oRe.SendNew
									bOver = oRe.Over

									' A new step gets a fresh timer and retry count, so each frame
									' of a multi-frame command has its full set of retries.
									If bSendNew Then
										mSendCount = 0
										mSendTime = DateTime.Now
									End If
								End If
							End If
							oInCmd = Nothing
						ElseIf oPacket.Code = &HFF00FF00UI Then
							If oPacket.DecompileData(sPassword) Then
								oInCmd = oPacket.Data

								If oInCmd.CmdType = &H21 And oInCmd.CmdIndex = &H3 Then
									'数据错误
									If mCheckErrCount < 5 Then
										mCheckErrCount += 1
										mSendCount -= 1
									End If
									TimeOut()
								ElseIf oInCmd.CmdType = &H21 And oInCmd.CmdIndex = &H2 Then
									oEvents.RaisePasswordError(mInfo, mCommandCode, mParValue)

									bOver = True
								End If
							End If
						End If
						oPacket = Nothing

						' Packets left in the same buffer are skipped once the command has been
						' marked over.
						If mOver Then
							Exit For
						End If
					Next
				Else
					' No complete packet was found, so the command stays open and waits for more
					' bytes.
					bOver = False
				End If
			Catch ex As Exception
				' Any exception in decoding or in a handler is absorbed and reported as neither a
				' resend nor completion.
				bSendNew = False
				bOver = False
			End Try
		End Sub

		Protected Sub TimeOut()
			' Example: with TimeOutMSEL 3000, the send time moves back 3000\1000+10 = 13 s, well
			' past the 3 s limit.
			mSendTime = DateAdd("s", -(mInfo.TimeOutMSEL \ 1000 + 10), mSendTime)
		End Sub

		Protected Function IsOKData(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData) As Boolean
			Return IsOKData(oEvents, oData, Nothing)
		End Function

		Protected Function IsOKData(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal bReturnValue As Object) As Boolean
			' Success is status type &H21 with index 1; only then is the achieve event raised with
			' bReturnValue.
			Dim b As Boolean = oData.CmdType = &H21 And oData.CmdIndex = &H1
			If b Then
				oEvents.RaiseCommandAchieve(mInfo, mCommandCode, bReturnValue)
			End If
			Return b
		End Function

		''' <summary>
		''' 检查数据类型
		''' </summary>
		Protected Function CheckDataType(ByVal oData As IMPacketData, ByVal lCmdType As Integer, ByVal lCmdIndex As Integer, ByVal lCmdPar As Integer, ByVal lLen As Integer) As Boolean
			If mOnlyDecompile Then
				Return oData.DataLen = lLen
			End If

			' Replies carry the request's type plus &H30, so a type &H01 request must be answered
			' with type &H31 and the same index, parameter and length.
			lCmdType = lCmdType + &H30
			If oData.CmdType = lCmdType And oData.CmdIndex = lCmdIndex And oData.CmdPar = lCmdPar And oData.DataLen = lLen Then
				Return True
			End If

			Return False
		End Function

		Protected Function CheckDataType(ByVal oData As IMPacketData, ByVal lCmdType As Integer, ByVal lCmdIndex As Integer, ByVal lCmdPar As Integer) As Boolean
			If mOnlyDecompile Then
				Return True
			End If

			lCmdType = lCmdType + &H30
			If oData.CmdType = lCmdType And oData.CmdIndex = lCmdIndex And oData.CmdPar = lCmdPar Then
				Return True
			End If

			Return False
		End Function

		#End Region

		#Region "INCommand"

		Public Sub BeginSend() Implements Command.INCommand.BeginSend
			mSendTime = DateTime.Now
			mSendCount += 1

			' BeginTime is written only on the command's first send, not on retries.
			If mInfo.BeginTime = DateTime.MinValue Then
				mInfo.BeginTime = DateTime.Now
			End If
		End Sub

		Public Sub RaiseCommandEvent(ByVal oEvents As INConnectEvent) Implements Command.INCommand.RaiseCommandEvent
			If mOver Then
				'已完成
				oEvents.RaiseCommandAchieve(mInfo, mCommandCode, Nothing)
			Else
				'数据处理
				oEvents.RaiseSendProcess(mInfo, mCommandCode, CLng(mProgressValue), mProgressMaxCount)
			End If
		End Sub

		Public Sub RaiseConnectingEvent(ByVal oEvents As INConnectEvent) Implements Command.INCommand.RaiseConnectingEvent
			oEvents.RaiseSendProcess(mInfo, mCommandCode, 0, 0)
		End Sub

		Public Function CheckTimeout(ByVal oEvents As INConnectEvent, ByRef bOver As Boolean) As Boolean Implements Command.INCommand.CheckTimeout
			' mSendTime comes from BeginSend or from a handler asking to send again, or has been
			' pushed back by TimeOut.
			Dim d As Double = DateTime.Now.Subtract(mSendTime).TotalMilliseconds
			If mInfo Is Nothing Then
				Return False
			End If

			If d > mInfo.TimeOutMSEL Then
				' Example: with RestartCount 3, timeouts after sends 1–3 are resent. When send 4
				' times out, 4 exceeds 3, so the command ends and the event carries the current
				' progress.
				If mSendCount > mInfo.RestartCount Then
					'!!在服务器程序中，可判断为连接中断
					bOver = True
					mOver = True

					mInfo.EndTime = Date.Now
					oEvents.RaiseCommandTimeout(mInfo, mCommandCode, CInt(mProgressValue), mParValue)

					' A False result with bOver set means give up; True means send again.
					Return False
				Else
					' A resend of cmdGetCardList drops the data collected so far and restarts
					' progress at 2.
					If mCommandCode = ConnectMain.eCommandCode.cmdGetCardList Then
						' A resend of the card list throws away partial data and restarts progress
						' at 2.
						mDatabuf.Clear()
						mProgressValue = 2
					End If

					Return True
				End If
			Else
				Return False
			End If
		End Function

		Public Function GetParValue() As Object Implements Command.INCommand.GetParValue
			Return mParValue
		End Function

		Public Function IsCommandOver() As Boolean Implements Command.INCommand.IsCommandOver
			Return mOver
		End Function

		Public ReadOnly Property SendCount() As Long Implements Command.INCommand.SendCount
			Get
				Return mSendCount
			End Get
		End Property

		Public ReadOnly Property ProcessMax() As Long
			Get
				Return mProgressMaxCount
			End Get
		End Property

		Public ReadOnly Property SendProcessValue() As String Implements Command.INCommand.SendProcessValue
			Get
				' The Double progress is converted to text on return.
				Return mProgressValue
			End Get
		End Property

		Public ReadOnly Property CommandCode() As Long Implements Command.INCommand.CommandCode
			Get
				Return mCommandCode
			End Get
		End Property

		Public Sub SetCommandCode(ByVal i As Long)
			mCommandCode = CInt(i)
		End Sub

		#End Region

		#Region "public method"

		Public Overridable Function GetAllPacket() As List(Of IMPacketData)
			Return mPacketDataList
		End Function

		Public Overridable Function IsEndPacket() As Boolean
			' An empty frame list counts as already being at the end.
			If mPacketDataList.Count = 0 Then
				Return True
			End If

			' True while the active index is on the last queued frame.
			Return mActivityPacketIndex = mPacketDataList.Count - 1
		End Function

		Protected Sub ProgressAdd(ByVal oEvents As INConnectEvent)
			ProgressAdd(oEvents, 1)
		End Sub

		Protected Sub ProgressAdd(ByVal oEvents As INConnectEvent, ByVal iValue As Integer)
			mProgressValue += iValue
			' Example: at 9 of 10, adding 3 gives 12, which is capped to 10 before the event is
			' raised.
			If mProgressValue > mProgressMaxCount Then
				mProgressValue = mProgressMaxCount
			End If
			oEvents.RaiseSendProcess(mInfo, mCommandCode, CLng(mProgressValue), mProgressMaxCount)
		End Sub

		''' <summary>
		''' 检查记录编
		''' </summary>
		''' <param name="iNum">检查的记录</param>
		''' <returns>未存记录编号返回 TRUE</returns>
		Protected Function CheckRecordBeginNum(ByVal iNum As UInteger) As Boolean
			' Dictionary.Item throws KeyNotFoundException for a number that AddRecordNum never
			' added.
			Return mRecordBeginNumList.Item(iNum) = 0
		End Function

		''' <summary>
		''' 添加记录
		''' </summary>
		''' <param name="iBeginNum">起始编号</param>
		''' <param name="iCount">记录数</param>
		Protected Sub AddRecordNum(ByVal iBeginNum As UInteger, ByVal iCount As UInteger)
			If iCount = 0 Then
				Return
			End If

			' Zero is returned early above, because 0 - 1 would overflow UInteger. Example: begin
			' 100 with count 3 adds 100, 101 and 102, each marked 0.
			iCount -= 1

			Dim i As UInteger
			For i = 0 To iCount
				' Dictionary.Add throws if a number is already present, so added ranges must not
				' overlap.
				mRecordBeginNumList.Add(iBeginNum + i, &H0)
			Next
		End Sub

		''' <summary>
		''' 设置记录
		''' </summary>
		Protected Sub SetRecordNum(ByVal iBeginNum As UInteger, ByVal iCount As UInteger)
			' Needs a count of at least 1. Example: begin 100 with count 2 marks 100 and 101 as
			' received; the indexer adds any number not yet present.
			iCount -= 1

			Dim i As UInteger

			For i = 0 To iCount
				mRecordBeginNumList.Item(iBeginNum + i) = &H1
			Next
		End Sub

		''' <summary>
		''' Replaces the frame list with re-read requests for each run of unreceived numbers, in
		''' ascending order, and returns True if any are queued. Example: numbers 1–6 with only 3
		''' received gives a run 1–2 closed at 3 and a run 4–6 closed at the end, a total of 5.
		''' </summary>
		Protected Overridable Function CheckRecordNum(ByVal iReocrdMode As Byte, ByVal iPacketRecordMax As Integer) As Boolean
			Dim olist As New List(Of UInteger)
			olist.AddRange(mRecordBeginNumList.Keys)

			olist.Sort()

			Dim iReReadBeginNum As UInteger = 0
			Dim iReReadCount As UShort = 0
			Dim iReadRecordTotal As Integer = 0

			'创建编号组
			Me.mPacketDataList.Clear()
			Me.mActivityPacketIndex = -1

			Dim oPreNum As UInteger = 0

			For Each iNum As UInteger In olist
				' A jump in numbering closes the open run, because one request covers consecutive
				' numbers only. A begin number of 0 means no run is open.
				If oPreNum > 0 And oPreNum + 1 <> iNum And iReReadBeginNum > 0 Then
					ReReadRecordCommand(iReReadBeginNum, iReReadCount, iReadRecordTotal, iReocrdMode)
				End If

				If mRecordBeginNumList.Item(iNum) = 0 Then
					If iReReadBeginNum = 0 Then
						iReReadBeginNum = iNum
					End If

					iReReadCount += 1S
					' A run that reaches iPacketRecordMax is requested on its own, and the next
					' number starts a new run.
					If iReReadCount >= iPacketRecordMax Then
						ReReadRecordCommand(iReReadBeginNum, iReReadCount, iReadRecordTotal, iReocrdMode)
					End If
				Else
					If iReReadBeginNum > 0 Then
						ReReadRecordCommand(iReReadBeginNum, iReReadCount, iReadRecordTotal, iReocrdMode)
					End If
				End If

				oPreNum = iNum
			Next

			'+ 最后一个
			If iReReadBeginNum > 0 Then
				ReReadRecordCommand(iReReadBeginNum, iReReadCount, iReadRecordTotal, iReocrdMode)
			End If

			If iReadRecordTotal > 0 Then
				Return True
			End If

			Return False
		End Function

		Protected Overridable Sub ReReadRecordCommand(ByRef iBeginNum As UInteger, ByRef iReadCount As UShort, ByRef iReadRecordTotal As Integer, ByVal iReocrdMode As Byte)
			' The total grows by the run length, then the ByRef values are zeroed, which closes
			' the run in CheckRecordNum's loop.
			ReReadRecordCommand_CreatePacket(iBeginNum, iReadCount, iReocrdMode)
			iReadRecordTotal = iReadRecordTotal + iReadCount
			iBeginNum = 0
			iReadCount = 0
		End Sub

		Protected MustOverride Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInteger, ByRef iReadCount As UShort, ByVal iReocrdMode As Byte)

		''' <summary>
		''' 执行当前命令
		''' </summary>
		''' <param name="sCmdName">命令名称，将通过名称动态执行它</param>
		Public Function RunCommand(ByVal sCmdName As String, ByVal ParamArray sPar() As Object) As Boolean Implements Command.INCommand.RunCommand
			mCmdName = sCmdName
			' The name is kept so that CheckReturn can route replies to its "_Return" handler; the
			' invoked method's result is converted to Boolean.
			Return CallByName(Me, sCmdName, CallType.Method, sPar)
		End Function

		Public MustOverride Function WatchRecordDecompile(ByVal iRecordCode As Integer, ByVal bData() As Byte, ByRef oRecord As Record) As Boolean Implements Command.INCommand.WatchRecordDecompile

		Public Overridable Sub Release() Implements Command.INCommand.Release
			mInfo = Nothing
			mParValue = Nothing

			mPacketDataList.Clear()
			' After Release the lists and decoder are Nothing, so the object cannot be reused;
			' Unload only empties the lists.
			mPacketDataList = Nothing
			mActivityPacket = Nothing

			mDatabuf.Clear()
			mDatabuf = Nothing

			mRecordBeginNumList = Nothing
			mDecompile = Nothing
		End Sub

		Public Function IsBroadcast() As Boolean Implements Command.INCommand.IsBroadcast
			Return mBroadcast
		End Function

		#End Region
	End Class
End Namespace
