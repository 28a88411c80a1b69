Imports CardIdentification.Connect
Imports CardIdentification.Packet

Namespace Command

    Public MustInherit Class IMCommand
        Implements CardIdentification.Command.INCommand

        ''' <summary>
        ''' 连接信息
        ''' </summary>
        ''' <remarks></remarks>
        Protected mInfo As ConnectInfo
        ''' <summary>
        ''' Shares mInfo with every event raised by this command; Release sets it to Nothing.
        ''' </summary>
        Public Property ConnInfo() As ConnectInfo Implements INCommand.ConnInfo
            Get
                Return mInfo
            End Get
            Set(ByVal value As ConnectInfo)
                mInfo = value
            End Set
        End Property
        ''' <summary>
        ''' 主动发包命令参数
        ''' </summary>
        ''' <remarks></remarks>
        Protected mParValue As Object
        ''' <summary>
        ''' 主动发包命令名
        ''' </summary>
        ''' <remarks></remarks>
        Protected mCmdName As String
        ''' <summary>
        ''' 命令所组成的所有包
        ''' </summary>
        ''' <remarks></remarks>
        Protected mPacketDataList As New List(Of IMPacketData)
        ''' <summary>
        ''' 当前需执行的包
        ''' </summary>
        ''' <remarks></remarks>
        Protected mActivityPacket As INPacket
        ''' <summary>
        ''' 当前需执行包的序列
        ''' </summary>
        ''' <remarks></remarks>
        Protected mActivityPacketIndex As Int32 = 0
        ''' <summary>
        ''' 拼接接收 buf
        ''' </summary>
        ''' <remarks></remarks>
        Protected mDatabuf As New List(Of Byte())
        ''' <summary>
        ''' 执行这条命令所需要的次数
        ''' </summary>
        ''' <remarks></remarks>
        Protected mProgressMaxCount As Long
        ''' <summary>
        ''' 执行的次数(用户看到的进度值)
        ''' </summary>
        ''' <remarks></remarks>
        Protected mProgressValue As Double
        ''' <summary>
        ''' 命令码
        ''' </summary>
        ''' <remarks></remarks>
        Protected mCommandCode As Int32
        ''' <summary>
        ''' 新密码
        ''' </summary>
        ''' <remarks></remarks>
        Protected mNewPassword As String
        ''' <summary>
        ''' When True, CheckDataType no longer matches type, index and parameter: the four-argument
        ''' overload accepts any reply, and the five-argument overload checks only the data length.
        ''' </summary>
        Public mOnlyDecompile As Boolean
        ''' <summary>
        ''' Widens the Int32 field; SetCommandCode assigns an Int64 into that field, so a value
        ''' outside the Int32 range throws OverflowException there.
        ''' </summary>
        Public ReadOnly Property CommandCode() As Int64 Implements INCommand.CommandCode
            Get
                Return mCommandCode
            End Get
        End Property
        ''' <summary>
        ''' 最后一次发送这条命令的时间
        ''' </summary>
        ''' <remarks></remarks>
        Protected mSendTime As DateTime
        ''' <summary>
        ''' 发送计数
        ''' </summary>
        ''' <remarks></remarks>
        Protected mSendCount As Int32
        ''' <summary>
        ''' 命令是否完成
        ''' </summary>
        ''' <remarks></remarks>
        Protected mOver As Boolean
        ''' <summary>
        ''' Password Error Receive 
        ''' </summary>
        ''' <remarks></remarks>
        Protected mCheckErrCount As Int32
        ''' <summary>
        ''' 解包器
        ''' </summary>
        ''' <remarks></remarks>
        Protected mDecompile As INPacketDecompile
        ''' <summary>
        ''' 是否广播号
        ''' </summary>
        ''' <remarks></remarks>
        Protected mBroadcast As Boolean = False
        ''' <summary>
        ''' 记录需要记录的序号
        ''' </summary>
        ''' <remarks></remarks>
        Protected mRecordBeginNumList As Dictionary(Of UInt32, Byte)
        ''' <summary>
        ''' 记录上传命令的结束地址
        ''' </summary>
        ''' <remarks></remarks>
        Protected mRecordEndUploadAddr As UInt32
        ''' <summary>
        ''' 只读记录命令的模式字节
        ''' </summary>
        ''' <remarks></remarks>
        Protected mReadRecordModeByte As Byte
        ''' <summary>
        ''' 命令类型
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride ReadOnly Property TypeName() As String Implements INCommand.TypeName
        ''' <summary>
        ''' 创建桢结构
        ''' </summary>
        ''' <param name="iCmdType"></param>
        ''' <param name="iCmdIndex"></param>
        ''' <param name="iCmdPar"></param>
        ''' <param name="iDataLen"></param>
        ''' <param name="bDatas"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected MustOverride Function CreateFrame(ByVal iCmdType As Int32, ByVal iCmdIndex As Int32, _
                                   ByVal iCmdPar As Int32, ByVal iDataLen As Int32, ByVal bDatas() As Byte) As IMPacketData
        ''' <summary>
        ''' 获取发送的数据 和 选择新的包发送，如果返回一个空的 buf 这表示数据已经发送完成了。
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function GetPacketBuf() As Byte() Implements INCommand.GetPacketBuf
        ''' <summary>
        ''' 更新写命令的时间日期段
        ''' </summary>
        ''' <remarks></remarks>
        Protected MustOverride Sub UpdateWriteCmdTimeData()
        ''' <summary>
        ''' 监视解包
        ''' </summary>
        ''' <param name="iRecordCode"></param>
        ''' <param name="bData"></param>
        ''' <param name="oRecord"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public MustOverride Function WatchRecordDecompile(ByVal iRecordCode As Int32, ByVal bData() As Byte, _
                                                          ByRef oRecord As Record) As Boolean Implements INCommand.WatchRecordDecompile
        ''' <summary>
        ''' 当所有的包创建完成后，将由这个函数再创建读取失败的记录
        ''' </summary>
        ''' <param name="iBeginNum"></param>
        ''' <param name="iReadCount"></param>
        ''' <param name="iReocrdMode"></param>
        ''' <remarks></remarks>
        Protected MustOverride Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInt32, ByRef iReadCount As UInt16, ByVal iReocrdMode As Byte)

        ''' <summary>
        ''' Progress starts at 1 of 1 and the send count at 0. mSendTime starts at construction, so
        ''' CheckTimeout measures from here until the first BeginSend resets it.
        ''' </summary>
        Public Sub New(ByVal oInfo As ConnectInfo)
            mInfo = oInfo
            mSendCount = 0 : mSendTime = DateTime.Now : mOver = False
            mCheckErrCount = 0
            mProgressValue = 1 : mProgressMaxCount = 1
        End Sub
        ''' <summary>
        ''' Empties the frame list and receive buffer but keeps the objects, so the command can be
        ''' refilled; Release, by contrast, drops them.
        ''' </summary>
        Public Overridable Sub Unload() Implements INCommand.Unload
            If Me.mPacketDataList.Count > 0 Then
                Me.mPacketDataList.Clear()
            End If
            If Me.mDatabuf.Count > 0 Then
                Me.mDatabuf.Clear()
            End If
        End Sub

        Public Sub SetCommandCode(ByVal i As Int64)
            mCommandCode = i
        End Sub
        ''' <summary>
        ''' The Double progress value is returned through an implicit conversion to String.
        ''' </summary>
        Public ReadOnly Property SendProcessValue() As String Implements INCommand.SendProcessValue
            Get
                Return mProgressValue
            End Get
        End Property
        Public ReadOnly Property ProcessMax() As Long
            Get
                Return mProgressMaxCount
            End Get
        End Property
        Public Function IsCommandOver() As Boolean Implements INCommand.IsCommandOver
            Return mOver
        End Function
        Public Function GetParValue() As Object Implements INCommand.GetParValue
            Return mParValue
        End Function
        Public ReadOnly Property SendCount() As Long Implements INCommand.SendCount
            Get
                Return mSendCount
            End Get
        End Property
        Public Overridable Function GetAllPacket() As List(Of IMPacketData)
            Return mPacketDataList
        End Function
        ''' <summary>
        ''' True when there are no frames or the active index is on the last one; with two frames,
        ''' index 1 gives True.
        ''' </summary>
        Public Overridable Function IsEndPacket() As Boolean
            If mPacketDataList.Count = 0 Then Return True

            Return mActivityPacketIndex = mPacketDataList.Count - 1
        End Function
        ''' <summary>
        ''' Shorthand for frames that carry no data: length 0 and Nothing as the payload.
        ''' </summary>
        Protected Function CreateFrame(ByVal iCmdType As Int32, ByVal iCmdIndex As Int32, _
                                   ByVal iCmdPar As Int32) As IMPacketData
            Return CreateFrame(iCmdType, iCmdIndex, iCmdPar, 0, Nothing)
        End Function
        ''' <summary>
        ''' 通知命令执行下一条
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub CommandNex()
            ' Clearing mActivityPacket makes the next GetPacketBuf build a packet from the frame
            ' at the new index. NormalCommand.GetPacketBuf indexes the list directly, so advancing
            ' past the last frame makes that call throw.
            mActivityPacketIndex += 1
            mActivityPacket = Nothing
        End Sub
        ''' <summary>
        ''' Check Return
        ''' </summary>
        ''' <param name="bData"></param>
        ''' <param name="offset"></param>
        ''' <param name="count"></param>
        ''' <param name="oEvents"></param>
        ''' <param name="bSendNew"></param>
        ''' <param name="bOver"></param>
        ''' <remarks></remarks>
        Public Overridable Sub CheckReturn(ByVal bData As Byte(), ByVal offset As Integer, _
                                           ByVal count As Integer, ByVal oEvents As INConnectEvent, _
                                           ByRef bSendNew As Boolean, ByRef bOver As Boolean) Implements INCommand.CheckReturn
            Dim oPcks As New List(Of INPacket)
            ' With no active packet nothing has been built for sending yet, or CommandNex has just
            ' cleared it, so incoming replies are ignored.
            If Me.mActivityPacket Is Nothing Then Exit Sub

            Try
                ' One buffer may decode into several packets; they are handled in order until the
                ' command is over.
                If Me.mDecompile.DeCompile(bData, offset, count, oPcks, oEvents) Then
                    Dim oPck As INPacket, oData As IMPacketData

                    For i As Integer = 0 To oPcks.Count - 1
                        oPck = oPcks(i)
                        ' Replies are decoded with the password of the packet that was sent.
                        Dim sPassword As String = Me.mActivityPacket.Password
                        ' Only a reply whose code equals the active packet's code reaches the
                        ' command's own handler.
                        If oPck.Code = mActivityPacket.Code Then
                            ' For cmdWriteConnPassword the reply is decoded with mNewPassword
                            ' instead, unless that is empty.
                            If Me.mCommandCode = ConnectMain.eCommandCode.cmdWriteConnPassword Then
                                If Not String.IsNullOrEmpty(Me.mNewPassword) Then
                                    sPassword = Me.mNewPassword
                                End If
                            End If
                            If oPck.DecompileData(sPassword) Then
                                oData = oPck.Data

                                ' Status replies of type &H21 are handled here instead of by the
                                ' handler. For index 3, the first five such replies each undo one
                                ' send count so that retry does not use up RestartCount, and
                                ' TimeOut forces a resend at the next CheckTimeout. Index 2 raises
                                ' a password error and ends the command.
                                If oData.CmdType = &H21 And oData.CmdIndex = &H3 Then
                                    If Me.mCheckErrCount < 5 Then
                                        Me.mCheckErrCount += 1
                                        Me.mSendCount -= 1
                                    End If
                                    Me.TimeOut()
                                ElseIf oData.CmdType = &H21 And oData.CmdIndex = &H2 Then
                                    oEvents.RaisePasswordError(Me.mInfo, Me.mCommandCode, Me.mParValue)
                                    bOver = True
                                Else
                                    ' Any other decoded reply is the command's answer: the end
                                    ' time is stamped and the reply goes to the matching _Return
                                    ' method.
                                    Me.mInfo.EndTime = DateTime.Now
                                    Dim oCmdRtn As New CommandReturn
                                    oCmdRtn.SNByte = oPck.SNByte
                                    ' A "ByBuf" suffix is stripped so both request variants share
                                    ' one handler; for example "ReadSNByBuf" dispatches to
                                    ' "ReadSN_Return".
                                    If mCmdName.EndsWith("ByBuf") Then mCmdName = mCmdName.Substring(0, mCmdName.Length - 5)
                                    ' Late-bound call: the handler must be public and take
                                    ' (events, data, CommandReturn). A missing handler throws, and
                                    ' the Catch below clears both flags.
                                    CallByName(Me, mCmdName & "_Return", CallType.Method, oEvents, oData, oCmdRtn)
                                    bSendNew = oCmdRtn.SendNew : bOver = oCmdRtn.Over
                                    ' A new send restarts the retry count and the timeout clock,
                                    ' so the next frame gets its full budget.
                                    If bSendNew Then
                                        Me.mSendCount = 0 : Me.mSendTime = DateTime.Now
                                    End If
                                End If
                            End If
                            oData = Nothing
                        ElseIf oPck.Code = &HFF00FF00UI Then
                            If oPck.DecompileData(sPassword) Then
                                oData = oPck.Data
                                If oData.CmdType = &H21 And oData.CmdIndex = &H3 Then
                                    If Me.mCheckErrCount < 5 Then
                                        Me.mCheckErrCount += 1
                                        Me.mSendCount -= 1
                                    End If
                                    Me.TimeOut()
                                ElseIf oData.CmdType = &H21 And oData.CmdIndex = &H2 Then
                                    oEvents.RaisePasswordError(Me.mInfo, Me.mCommandCode, Me.mParValue)
                                    bOver = True
                                End If
                            End If
                        End If

                        oPck = Nothing
                        ' Once the command is over, the remaining decoded packets in this buffer
                        ' are discarded.
                        If Me.mOver OrElse bOver Then Exit For
                    Next i
                Else
                    ' A failed decode leaves bSendNew as the caller passed it and reports the
                    ' command as not over.
                    bOver = False
                End If
            Catch ex As Exception
                ' Any exception clears both flags, so the caller keeps waiting and CheckTimeout
                ' will later trigger a resend or give up.
                bSendNew = False : bOver = False
            End Try
        End Sub
        ''' <summary>
        ''' TimeOut
        ''' </summary>
        ''' <remarks></remarks>
        Protected Sub TimeOut()
            ' Moves the last send time back by the timeout in whole seconds plus 10 s, so the next
            ' CheckTimeout sees it expired. For example, TimeOutMSEL 2500 gives 2 + 10 = 12 s
            ' earlier.
            mSendTime = DateAdd("s", -((Me.mInfo.TimeOutMSEL \ 1000) + 10), mSendTime)
        End Sub
        ''' <summary>
        ''' 指示返回的数据是否OK
        ''' </summary>
        ''' <param name="oData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function IsOKData(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData) As Boolean
            Return Me.IsOKData(oEvents, oData, Nothing)
        End Function
        ''' <summary>
        ''' 指示返回的数据是否OK
        ''' </summary>
        ''' <param name="oData"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function IsOKData(ByVal oEvents As INConnectEvent, ByVal oData As IMPacketData, ByVal bReturnValue As Object) As Boolean
            ' Only type &H21 with index 1 counts as success, and only then is completion raised
            ' with bReturnValue; handlers use the result as their Over flag.
            Dim bOk As Boolean = (oData.CmdType = &H21 And oData.CmdIndex = &H1)
            If bOk Then
                oEvents.RaiseCommandAchieve(Me.mInfo, Me.mCommandCode, bReturnValue)
            End If
            Return bOk
        End Function
        ''' <summary>
        ''' 检查接收到的数据是否正确
        ''' </summary>
        ''' <param name="oData"></param>
        ''' <param name="lCmdIndex"></param>
        ''' <param name="lCmdPar"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function CheckDataType(ByVal oData As IMPacketData, ByVal lCmdType As Int32, _
                                         ByVal lCmdIndex As Int32, ByVal lCmdPar As Int32, _
                                         ByVal lLen As Int32) As Boolean
            ' All four fields must match the request; for example, ReadSN's reply needs type &H31,
            ' index 2, parameter 0 and 16 data bytes.
            If mOnlyDecompile Then
                Return oData.DataLen = lLen
            Else
                lCmdType = &H30 + lCmdType 'PC->Reader :"0" + 0x30
                If oData.CmdType = lCmdType And oData.CmdIndex = lCmdIndex _
                    And oData.CmdPar = lCmdPar And oData.DataLen = lLen Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function
        ''' <summary>
        ''' 检查接收到的数据是否正确
        ''' </summary>
        ''' <param name="oData"></param>
        ''' <param name="lCmdIndex"></param>
        ''' <param name="lCmdPar"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function CheckDataType(ByVal oData As IMPacketData, ByVal lCmdType As Int32, _
                                         ByVal lCmdIndex As Int32, ByVal lCmdPar As Int32) As Boolean
            ' Same match as the five-argument overload but without the data length check.
            If mOnlyDecompile Then
                Return True
            Else
                lCmdType = &H30 + lCmdType 'PC->Reader :"0" + 0x30
                If oData.CmdType = lCmdType And oData.CmdIndex = lCmdIndex _
                    And oData.CmdPar = lCmdPar Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' 搜集数据，指示这个命令将要发送了
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub BeginSend() Implements INCommand.BeginSend
            ' Each send restarts the timeout clock and adds to mSendCount, which CheckTimeout
            ' compares with RestartCount. BeginTime is set only while it still holds the default
            ' value, so it records the first send.
            mSendTime = DateTime.Now
            mSendCount += 1
            If Me.mInfo.BeginTime = Nothing Then
                Me.mInfo.BeginTime = DateTime.Now
            End If
        End Sub
        ''' <summary>
        ''' Raise Commmand Event
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <remarks></remarks>
        Public Sub RaiseCommandEvent(ByVal oEvents As INConnectEvent) Implements INCommand.RaiseCommandEvent
            ' A finished command reports completion with no value; otherwise the current progress
            ' and maximum are reported.
            If mOver Then
                oEvents.RaiseCommandAchieve(Me.mInfo, Me.mCommandCode, Nothing)
            Else
                oEvents.RaiseSendProcess(Me.mInfo, Me.mCommandCode, CLng(mProgressValue), mProgressMaxCount)
            End If
        End Sub
        ''' <summary>
        ''' A progress of 0 of 0 signals that the connection is still being made.
        ''' </summary>
        Public Sub RaiseConnectingEvent(ByVal oEvents As INConnectEvent) Implements INCommand.RaiseConnectingEvent
            oEvents.RaiseSendProcess(Me.mInfo, Me.mCommandCode, 0, 0)
        End Sub
        ''' <summary>
        ''' 检查时间超时
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CheckTimeout(ByVal oEvents As INConnectEvent, ByRef bOver As Boolean) As Boolean Implements INCommand.CheckTimeout
            ' True means a resend is due; False means either the timeout has not yet passed or the
            ' command has just been given up. Example: with TimeOutMSEL 2000 and RestartCount 2,
            ' after more than 2 s a send count of 3 ends the command and raises a timeout, while a
            ' count of 2 or less returns True.
            Dim ms As Double = DateTime.Now.Subtract(Me.mSendTime).TotalMilliseconds
            If Me.mInfo Is Nothing Then Return False

            If ms > Me.mInfo.TimeOutMSEL Then
                If mSendCount > Me.mInfo.RestartCount Then
                    bOver = True
                    Me.mOver = True
                    Me.mInfo.EndTime = DateTime.Now
                    oEvents.RaiseCommandTimeout(Me.mInfo, Me.mCommandCode, CInt(Me.mProgressValue), Me.mParValue)
                    Return False
                Else
                    ' Before an upload-record retry, the partly collected receive buffer is
                    ' dropped and progress goes back to 2.
                    If mCommandCode = CmdCode.UploadRecord Then
                        Me.mDatabuf.Clear()
                        Me.mProgressValue = 2
                    End If
                    Return True
                End If
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' ProgressAdd
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <remarks></remarks>
        Protected Sub ProgressAdd(ByVal oEvents As INConnectEvent)
            Me.ProgressAdd(oEvents, 1)
        End Sub
        ''' <summary>
        ''' ProgressAdd Value
        ''' </summary>
        ''' <param name="oEvents"></param>
        ''' <remarks></remarks>
        Protected Sub ProgressAdd(ByVal oEvents As INConnectEvent, ByVal iValue As Int32)
            ' The value is clamped to the maximum: with max 10 and value 9, adding 3 gives 10.
            Me.mProgressValue += iValue
            If Me.mProgressValue > Me.mProgressMaxCount Then
                Me.mProgressValue = Me.mProgressMaxCount
            End If
            oEvents.RaiseSendProcess(Me.mInfo, Me.mCommandCode, CLng(Me.mProgressValue), Me.mProgressMaxCount)
        End Sub

        ''' <summary>
        ''' 用于检查记录的序号是否以及被下载了
        ''' </summary>
        ''' <param name="iNum"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected Function CheckRecordBeginNum(ByVal iNum As UInt32) As Boolean
            ' True while the number is still flagged 0, meaning not yet marked by SetRecordNum. A
            ' number never added throws KeyNotFoundException.
            Return mRecordBeginNumList(iNum) = 0
        End Function
        ''' <summary>
        ''' 按长度添加所有记录的序号
        ''' </summary>
        ''' <param name="iBeginNum">开始 num</param>
        ''' <param name="iCount">添加数量</param>
        ''' <remarks></remarks>
        Protected Sub AddRecordNum(ByVal iBeginNum As UInt32, ByVal iCount As UInt32)
            ' The zero check matters because iCount - 1 on a UInt32 of 0 would overflow. Adding a
            ' number that is already present throws ArgumentException from the dictionary.
            If iCount = 0 Then Exit Sub

            iCount -= 1
            For i As UInt32 = 0 To iCount
                mRecordBeginNumList.Add(iBeginNum + i, 0S)
            Next
        End Sub
        ''' <summary>
        ''' 按长度设置所有记录的序号
        ''' </summary>
        ''' <param name="iBeginNum">开始 num</param>
        ''' <param name="iCount">设置数量</param>
        ''' <remarks></remarks>
        Protected Sub SetRecordNum(ByVal iBeginNum As UInt32, ByVal iCount As UInt32)
            ' Flags count consecutive numbers from iBeginNum as 1; for example (100, 3) marks 100,
            ' 101 and 102. The indexer adds a key that is missing.
            iCount -= 1
            For i As UInt32 = 0 To iCount
                mRecordBeginNumList.Item(iBeginNum + i) = 1S
            Next
        End Sub
        ''' <summary>
        ''' 检查所有记录序号是否已下载，如果这个过程中也创建新的桢
        ''' 这个过程将会自动添加到包列表中
        ''' </summary>
        ''' <returns>得到是不是桢</returns>
        ''' <remarks></remarks>
        Protected Overridable Function CheckRecordNum(ByVal iReocrdMode As Byte, ByVal iPacketRecordMax As Int32) As Boolean
            ' Rebuilds the frame list from scratch. It sorts the record numbers, groups
            ' consecutive unread ones into runs of at most iPacketRecordMax, and turns each run
            ' into a packet through ReReadRecordCommand; iReadBeginNum = 0 means no run is open.
            ' Example with numbers 1–5 and 8, where 2 and 3 are read: runs (1,1), (4,2) and (8,1)
            ' give a total of 4 and return True.
            Dim oNumList As New List(Of UInt32)
            Dim iReadBeginNum As UInt32 = 0, i As UInt16 = 0, iReadRecordTotal As Int32 = 0
            Dim iLastNum As UInt32
            oNumList.AddRange(mRecordBeginNumList.Keys)
            oNumList.Sort()
            mPacketDataList.Clear()
            mActivityPacketIndex = -1
            For Each iNum As UInt32 In oNumList
                ' A gap in the numbering closes the open run, so a packet never spans missing
                ' numbers.
                If iLastNum > 0 And (iLastNum + 1) <> iNum _
                    And iReadBeginNum > 0 Then
                    Call ReReadRecordCommand(iReadBeginNum, i, iReadRecordTotal, iReocrdMode)
                End If
                If mRecordBeginNumList.Item(iNum) = 0S Then
                    If iReadBeginNum = 0 Then iReadBeginNum = iNum
                    i += 1
                    ' A run that reaches the per-packet limit is flushed and the next unread
                    ' number starts a new one.
                    If i >= iPacketRecordMax Then Call ReReadRecordCommand(iReadBeginNum, i, iReadRecordTotal, iReocrdMode)
                Else
                    If iReadBeginNum > 0 Then Call ReReadRecordCommand(iReadBeginNum, i, iReadRecordTotal, iReocrdMode)
                End If
                iLastNum = iNum
            Next
            If iReadBeginNum > 0 Then Call ReReadRecordCommand(iReadBeginNum, i, iReadRecordTotal, iReocrdMode)
            Return iReadRecordTotal > 0
        End Function
        ''' <summary>
        ''' 重新读取失败的记录
        ''' </summary>
        ''' <param name="iBeginNum"></param>
        ''' <param name="iReadCount"></param>
        ''' <param name="iReadRecordTotal"></param>
        ''' <remarks></remarks>
        Protected Overridable Sub ReReadRecordCommand(ByRef iBeginNum As UInt32, ByRef iReadCount As UInt16, ByRef iReadRecordTotal As Int32, ByVal iReocrdMode As Byte)
            ' The subclass adds the packet, and the ByRef counters are reset so that
            ' CheckRecordNum starts a fresh run.
            Call Me.ReReadRecordCommand_CreatePacket(iBeginNum, iReadCount, iReocrdMode)
            iReadRecordTotal += iReadCount
            iBeginNum = 0 : iReadCount = 0
        End Sub

        ''' <summary>
        ''' call command
        ''' </summary>
        ''' <param name="sCmdName">Name</param>
        ''' <param name="sPar">参数</param>
        ''' <returns>true is no errror; or is error.</returns>
        ''' <remarks></remarks>
        Public Function RunCommand(ByVal sCmdName As String, ByVal ParamArray sPar() As Object) As Boolean Implements INCommand.RunCommand
            ' The name is stored first because CheckReturn later builds the reply handler's name
            ' from it. An unknown name throws MissingMemberException.
            Me.mCmdName = sCmdName
            Return CBool(CallByName(Me, sCmdName, CallType.Method, sPar))
        End Function

        ''' <summary>
        ''' Release Object
        ''' </summary>
        ''' <remarks></remarks>
        Public Overridable Sub Release() Implements INCommand.Release
            ' Drops every reference; after this, CheckReturn and GetPacketBuf would fail on
            ' Nothing, so the instance is finished.
            mInfo = Nothing : mParValue = Nothing : mPacketDataList.Clear()
            mPacketDataList = Nothing : mActivityPacket = Nothing : mDatabuf.Clear()
            mDatabuf = Nothing : Me.mRecordBeginNumList = Nothing
            Me.mDecompile = Nothing
        End Sub
        ''' <summary>
        ''' 指示是否为广播号
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsBroadcast() As Boolean Implements INCommand.IsBroadcast
            Return mBroadcast
        End Function
    End Class

    ''' <summary>
    ''' Filled by each _Return handler and read back by CheckReturn: SendNew asks for the next
    ''' frame, Over ends the command, and SNByte carries the reply packet's serial bytes.
    ''' </summary>
    Public Class CommandReturn
        Private mSendNew As Boolean
        Public Property SendNew() As Boolean
            Get
                Return mSendNew
            End Get
            Set(ByVal value As Boolean)
                mSendNew = value
            End Set
        End Property
        Private mOver As Boolean
        Public Property Over() As Boolean
            Get
                Return mOver
            End Get
            Set(ByVal value As Boolean)
                mOver = value
            End Set
        End Property
        Private mSN As Byte()
        ''' <summary>
        ''' SN byte[]
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SNByte() As Byte()
            Get
                ' Both accessors clone the array, so callers cannot change the stored bytes.
                ' Reading before any assignment fails because mSN is still Nothing.
                Return CType(mSN.Clone, Byte())
            End Get
            Set(ByVal value As Byte())
                mSN = CType(value.Clone, Byte())
            End Set
        End Property
        ''' <summary>
        ''' SN String
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SN() As String
            Get
                ' The string form converts through gEncDefault in both directions.
                Return gEncDefault.GetString(mSN)
            End Get
            Set(ByVal value As String)
                mSN = gEncDefault.GetBytes(value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Holds at most one decoder per key and offers every received buffer to each of them, passing
    ''' decoded packets with a copy of the connection info to CheckWatchPacket.
    ''' </summary>
    Public Class CommandWatch
        ''' <summary>
        ''' 负责组织包解包器，多个解包器
        ''' </summary>
        ''' <remarks></remarks>
        Private mDecompileList As Dictionary(Of String, INPacketDecompile)
        ''' <summary>
        ''' 设置连接
        ''' </summary>
        ''' <param name="oConn"></param>
        ''' <remarks></remarks>
        Public Sub SetConnectInfo(ByVal oConn As INConnect)
            Me.SetConnectInfo(oConn, 0)
        End Sub
        Public Sub SetConnectInfo(ByVal oConn As INConnect, ByVal ClientHandle As Int64)
            ' oConn.Port fills both the serial port and the network port; CUShort throws
            ' OverflowException for values outside 0–65535.
            mConnectInfo.ConnType = oConn.GetConnectType
            mConnectInfo.CommPort = oConn.Port
            mConnectInfo.CommBaudrate = oConn.BaudRate
            mConnectInfo.IP = oConn.IP
            mConnectInfo.NetPort = CUShort(oConn.Port)
            mConnectInfo.ClientHandle = ClientHandle
        End Sub
        ''' <summary>
        ''' 设置监视时使用的连接信息
        ''' </summary>
        ''' <param name="oIP"></param>
        ''' <remarks></remarks>
        Public Sub SetConnectServerInfo(ByVal oIP As System.Net.IPEndPoint)
            ' Switches the watch info to a TCP server endpoint; the serial fields keep their
            ' earlier values.
            mConnectInfo.ConnType = ConnectInfo.e_ConnectType.OnTCPServer
            mConnectInfo.IP = oIP.Address.ToString
            mConnectInfo.NetPort = CUShort(oIP.Port)
        End Sub
        ''' <summary>
        ''' 连接的信息
        ''' </summary>
        ''' <remarks></remarks>
        Private mConnectInfo As New ConnectInfo

        Public Sub New()
            ' Initial capacity only; there are three decoder keys.
            mDecompileList = New Dictionary(Of String, INPacketDecompile)(4)
        End Sub
        ''' <summary>
        ''' 添加解包器
        ''' </summary>
        ''' <param name="eEquptType"></param>
        ''' <remarks></remarks>
        Public Sub AddWatchDecompile(ByVal eEquptType As ConnectInfo.e_EquptType)
            ' POS, LANConverter and SafeHouse share the DES decoder, and FC2816M and FC989M share
            ' the FC8800 decoder. A repeated add is ignored, and BluetoothReader or any unlisted
            ' type adds nothing.
            Select Case eEquptType
                Case ConnectInfo.e_EquptType.POS, ConnectInfo.e_EquptType.LANConverter, ConnectInfo.e_EquptType.SafeHouse
                    If mDecompileList.ContainsKey("DESPacketDecompile") Then Exit Sub
                    mDecompileList.Add("DESPacketDecompile", New DESPacket.DESPacketDecompile)
                Case ConnectInfo.e_EquptType.Water
                    If mDecompileList.ContainsKey("NormalPacketDecompile") Then Exit Sub
                    mDecompileList.Add("NormalPacketDecompile", New NormalPacket.NormalPacketDecompile)
                Case ConnectInfo.e_EquptType.FC2816M, ConnectInfo.e_EquptType.FC989M
                    If mDecompileList.ContainsKey("FC8800PacketDecompile") Then Exit Sub

                    mDecompileList.Add("FC8800PacketDecompile", New FC8800Packet.FC8800PacketDecompile)

                Case ConnectInfo.e_EquptType.BluetoothReader
                    Exit Sub
            End Select
        End Sub
        ''' <summary>
        ''' 清除所有解包器
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Clear()
            mDecompileList.Clear()
        End Sub
        ''' <summary>
        ''' 检查收到的数据
        ''' </summary>
        ''' <param name="bIOData"></param>
        ''' <param name="offset"></param>
        ''' <param name="count"></param>
        ''' <remarks></remarks>
        Public Sub CheckIOData(ByVal oEvents As INConnectEvent, ByVal bIOData As Byte(), ByVal offset As Integer, ByVal count As Integer)
            If mDecompileList.Count = 0 Then Exit Sub

            Dim oPcks As New List(Of INPacket)
            ' Cloned once per call, so the packets from this buffer all carry the same snapshot
            ' even if SetConnectInfo runs meanwhile.
            Dim oInfo As ConnectInfo = CType(mConnectInfo.Clone, ConnectInfo)

            For Each vPart As KeyValuePair(Of String, INPacketDecompile) In mDecompileList
                Dim cDecompile As INPacketDecompile = vPart.Value
                ' Cleared for each decoder, so each one passes on only the packets it decoded
                ' itself from the same bytes.
                oPcks.Clear()
                ' Exceptions from one decoder are swallowed so the remaining decoders still see
                ' the data.
                Try
                    If cDecompile.DeCompile(bIOData, offset, count, oPcks, Nothing) Then
                        If oPcks.Count > 0 Then
                            For Each o As INPacket In oPcks
                                cDecompile.CheckWatchPacket(oInfo, o, oEvents)
                            Next
                        End If
                    End If

                Catch ex As Exception
                End Try
            Next
        End Sub
    End Class
End Namespace
