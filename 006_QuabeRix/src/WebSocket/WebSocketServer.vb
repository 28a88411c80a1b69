Imports QuabeRix.Connect.TCPServer

Namespace WebSocket
	''' <summary>
	''' Server end of one accepted connection over an IOCPClient. CheckHandshakePacket extracts the
	''' client's key, and SendHandshakePacket answers it, creates mClient and raises OnClientLogin.
	''' WebServerReceive then parses masked client frames. The Send methods build unmasked frames
	''' queued through Send.
	''' </summary>
	Friend Class WebSocketServer
		Implements IDisposable
		Private mIOCPClient As IOCPClient
		Private mClient As WebSocketDetils
		''' <summary>
		''' Set once the 101 reply is queued and cleared by SocketError.
		''' </summary>
		Private mIsConnect As Boolean
		''' <summary>
		''' Set by CloseWebSocket.
		''' </summary>
		Private mIsClose As Boolean
		Public ReadOnly Property IsConnect() As Boolean
			Get
				Return mIsConnect
			End Get
		End Property
		Public ReadOnly Property IsClose() As Boolean
			Get
				Return mIsClose
			End Get
		End Property
		Public OnClientLogin As Action(Of WebSocketDetils)
		Public OnMessage As WebSocketDetils.MsgAction
		Public OnClose As WebSocketDetils.MsgAction
		Public OnError As WebSocketDetils.MsgAction
		Public Sub New(ByVal oIOCPClient As IOCPClient)
			mIOCPClient = oIOCPClient
			mIsConnect = False
			mIsClose = False
		End Sub
		Private Sub CreateWebSocketDetils()
			mClient = New WebSocketDetils(mIOCPClient)
			mClient.IsClient = True
			mClient.CloseWebSocket = AddressOf CloseWebSocket
			mClient.Send = AddressOf SendText
			mClient.SendPing = AddressOf SendPing
			mClient.SendClose = AddressOf SendClose
		End Sub
		''' <summary>
		''' Requires the text to start exactly, with matching case, with a GET of path "/". It also
		''' requires an Upgrade value of websocket and a non-blank Sec-WebSocket-Key, which is
		''' returned through sWebSocketKey for SendHandshakePacket.
		''' </summary>
		Public Function CheckHandshakePacket(ByVal bBuf() As Byte, ByRef sWebSocketKey As String) As Boolean
			Dim sAll As String = ModTool.UTF8.GetString(bBuf)
			If sAll.StartsWith("GET / HTTP/1.1") Then
				Dim d = New Dictionary(Of String, String)(10)

				Dim s = sAll.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
				For Each sC In s
					' Header parsing matches the client: only the text between the first and
					' second colon is kept, names are lower-cased, and later duplicates win.
					Dim ss() As String = sC.Split(":".ToCharArray)
					If ss.Length > 1 Then
						d(ss(0).Trim.ToLower) = ss(1).Trim
					End If
				Next
				Dim sUp As String = String.Empty
				If d.ContainsKey("upgrade") Then sUp = d("upgrade")
				If sUp.ToLower = "websocket" Then
					sWebSocketKey = String.Empty
					If d.ContainsKey("sec-websocket-key") Then sWebSocketKey = d("sec-websocket-key")
					If String.IsNullOrWhiteSpace(sWebSocketKey) Then
						Return False
					End If
					Return True
				Else
					Return False
				End If
			Else
				Return False
			End If
		End Function
		''' <summary>
		''' The accept value is the Base64 SHA-1 of the key plus the protocol's fixed GUID. After
		''' queuing the reply, the connected flag and mClient are set before OnClientLogin runs, so
		''' the callback can send.
		''' </summary>
		Public Sub SendHandshakePacket(ByVal sWebSocketKey As String)
			Dim a As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
			Dim b() As Byte = a.ComputeHash(System.Text.Encoding.ASCII.GetBytes(sWebSocketKey & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"))
			Dim key As String = Convert.ToBase64String(b)


			Dim sb As New System.Text.StringBuilder
			sb.Append("HTTP/1.1 101 Switching Protocols").Append(vbCrLf)
			sb.Append("Connection:Upgrade").Append(vbCrLf)
			sb.Append("Upgrade: websocket").Append(vbCrLf)
			' The Date header uses the "r" date pattern.
			sb.Append(String.Format("Date:{0}", Now.ToString("r"))).Append(vbCrLf)
			sb.Append("Sec-WebSocket-Accept: " & key).Append(vbCrLf)
			sb.Append(vbCrLf)
			Dim s As String = sb.ToString
			Send(ModTool.UTF8.GetBytes(s))
			mIsConnect = True
			CreateWebSocketDetils()
			If OnClientLogin IsNot Nothing Then
				OnClientLogin(mClient)
			End If
		End Sub

		''' <summary>
		''' Saved header bytes are placed in front of the new data, then AnalyzeClientData runs
		''' until the whole buffer is consumed.
		''' </summary>
		Public Sub WebServerReceive(ByVal bBuf() As Byte, ByVal iBufLen As Integer)
			Dim iBeginLen As Integer = 0
			If mHeaderRemain IsNot Nothing Then
				Dim bJoin(mHeaderRemain.Length + iBufLen - 1) As Byte
				Buffer.BlockCopy(mHeaderRemain, 0, bJoin, 0, mHeaderRemain.Length)
				Buffer.BlockCopy(bBuf, 0, bJoin, mHeaderRemain.Length, iBufLen)
				bBuf = bJoin
				iBufLen = bJoin.Length
				mHeaderRemain = Nothing
			End If
			Do
				AnalyzeClientData(bBuf, iBeginLen, iBufLen)

				If iBeginLen = iBufLen Then
					Return
				End If
			Loop
		End Sub
		Private mWebSocketPacketBuf As WebSocketPackets
		''' <summary>
		''' Holds a frame header split across reads.
		''' </summary>
		Private mHeaderRemain() As Byte
		Private Sub AnalyzeClientData(ByVal bBuf() As Byte, ByRef iBeginLen As Integer, ByVal iBufLen As Integer)
			Dim iCurrBufLen As Integer = iBufLen - iBeginLen
			Dim wp As WebSocketPackets
			If mWebSocketPacketBuf Is Nothing Then
				wp = New WebSocketPackets
				wp.packet = New List(Of WebSocketPacket)(10)
				mWebSocketPacketBuf = wp
			Else
				wp = mWebSocketPacketBuf
			End If


			Dim pak As WebSocketPacket = wp.activatePacket
			If pak Is Nothing Then
				' Client frames must be masked, so the header length includes the 4 mask-key
				' bytes. Example: a masked frame with a 16-bit length has 2 + 2 + 4 = 8 header
				' bytes.
				Dim iHeadLen As Integer = 2
				If iCurrBufLen >= 2 Then
					Dim iLenFlag As Integer = bBuf(iBeginLen + 1)
					If (iLenFlag And &H7F) = 126 Then
						iHeadLen += 2
					ElseIf (iLenFlag And &H7F) = 127 Then
						iHeadLen += 8
					End If
					If (iLenFlag >> 7) = 1 Then iHeadLen += 4
				End If
				If iCurrBufLen < iHeadLen Then
					ReDim mHeaderRemain(iCurrBufLen - 1)
					Buffer.BlockCopy(bBuf, iBeginLen, mHeaderRemain, 0, iCurrBufLen)
					iBeginLen = iBufLen
					Return
				End If
				Dim n As Integer = iBeginLen

				' The fields sit at the same bit positions as in the client parser.
				Dim tmp As Integer = bBuf(n)
				Dim IsEnd As Boolean = ((tmp >> 7) = 1)
				Dim Opcode As Integer = tmp And &HF
				n += 1
				Dim sLen As Integer = bBuf(n)

				Dim IsMask As Boolean = ((sLen >> 7) = 1)
				sLen = sLen And &H7F
				n += 1
				Dim iLen As Integer
				' Extended lengths are big-endian and reversed before BitConverter reads them.
				If sLen = 126 Then
					Dim lenBuf(1) As Byte
					Buffer.BlockCopy(bBuf, n, lenBuf, 0, 2)
					Array.Reverse(lenBuf)
					iLen = BitConverter.ToUInt16(lenBuf, 0)
					n += 2
				ElseIf sLen = 127 Then
					Dim lenBuf(7) As Byte
					Buffer.BlockCopy(bBuf, n, lenBuf, 0, 8)
					Array.Reverse(lenBuf)
					Dim uLen As ULong = BitConverter.ToUInt64(lenBuf, 0)
					n += 8
					' A length over Integer.MaxValue closes the connection and discards the rest
					' of the buffer.
					If uLen > CULng(Integer.MaxValue) Then
						CloseWebSocket("Frame Too Large")
						mIOCPClient.ClientDisconnect()
						iBeginLen = iBufLen
						Return
					End If
					iLen = CInt(uLen)
				Else
					iLen = sLen
				End If
				Dim bMaskBuf(3) As Byte



				' The mask key follows the length. An unmasked frame raises the close callbacks,
				' disconnects and discards the buffer.
				If IsMask Then
					Buffer.BlockCopy(bBuf, n, bMaskBuf, 0, 4)
					n += 4
				End If
				If IsMask = False Then
					CloseWebSocket("No Mask")
					mIOCPClient.ClientDisconnect()
					iBeginLen = iBufLen
					Return
				End If
				Dim pt As New WebSocketPacket
				pt.IsEnd = IsEnd
				pt.Opcode = Opcode
				pt.IsMask = IsMask
				pt.PackageLength = iLen
				If IsMask Then
					pt.MaskBuf = bMaskBuf
				End If


				' Only the payload present in this read is copied. Anything missing is appended on
				' later calls through the Else branch.
				If iLen > 0 Then
					Dim iCurPakLen As Integer = iBufLen - n


					If iCurPakLen > iLen Then
						iCurPakLen = iLen
					End If
					pt.Buf = New List(Of Byte)(iCurPakLen)
					Dim iLastBuf(iCurPakLen - 1) As Byte
					Buffer.BlockCopy(bBuf, n, iLastBuf, 0, iCurPakLen)
					n += iCurPakLen


					pt.Buf.AddRange(iLastBuf)
				End If
				iBeginLen = n
				wp.packet.Add(pt)
				wp.activatePacket = pt
			Else
				Dim pLen As Integer = pak.PackageLength - pak.Buf.Count
				If pLen > iCurrBufLen Then
					pLen = iCurrBufLen
				End If

				If pLen = iCurrBufLen Then
					pak.Buf.AddRange(bBuf)
				Else
					Dim iLastBuf(pLen - 1) As Byte
					Buffer.BlockCopy(bBuf, iBeginLen, iLastBuf, 0, pLen)
					pak.Buf.AddRange(iLastBuf)
				End If
				iBeginLen += pLen
			End If

			' Unmasking waits until all payload bytes are present, because each byte's mask index
			' depends on its position from the payload start.
			pak = wp.activatePacket
			If pak.PackageLength > 0 Then
				If pak.PackageLength = pak.Buf.Count Then
					AnalyzeMaskData(pak)
					wp.activatePacket = Nothing
				End If
			Else
				wp.activatePacket = Nothing
			End If


			' Dispatch happens only when a final frame completes, and it resets the shared buffer
			' first.
			If pak.IsEnd And (wp.activatePacket Is Nothing) Then
				mWebSocketPacketBuf = Nothing

				iCurrBufLen = 0


				For i = 0 To wp.packet.Count - 1
					Dim p As WebSocketPacket = wp.packet(i)
					iCurrBufLen += p.PackageLength
					Select Case p.Opcode
						' A close frame raises the close callbacks and disconnects before any data
						' is delivered.
						Case &H8
							CloseWebSocket("Close Packet")
							mIOCPClient.ClientDisconnect()
							iBeginLen = iBufLen
							Return
						Case &H9
							' A ping of up to 125 bytes is echoed as an unmasked pong with the
							' same payload.
							If p.PackageLength <= 125 Then
								Dim bPong As New List(Of Byte)(2 + p.PackageLength)
								bPong.Add(&H8A)
								bPong.Add(CByte(p.PackageLength))
								If p.PackageLength > 0 Then bPong.AddRange(p.Buf)
								Send(bPong.ToArray)
							Else
								SendPong()
							End If
						Case &HA
							'对PONG暂时不做任何处理
						Case Else
					End Select

					p = Nothing
				Next


				Dim bBuF2 As New List(Of Byte)(iCurrBufLen)
				For i = 0 To wp.packet.Count - 1
					Dim ReceiveBuffer As WebSocketPacket = wp.packet(i)
					' Payloads of continuation, text and binary frames are joined and decoded as
					' UTF-8, then passed to OnMessage and to mClient.OnMessage.
					If ReceiveBuffer.Opcode = &H0 Or ReceiveBuffer.Opcode = &H1 Or ReceiveBuffer.Opcode = &H2 Then
						If ReceiveBuffer.PackageLength > 0 Then
							bBuF2.AddRange(ReceiveBuffer.Buf)
						End If
					End If
					ReceiveBuffer = Nothing
				Next
				If bBuF2.Count > 0 Then
					Dim sData As String = ModTool.UTF8.GetString(bBuF2.ToArray)
					If OnMessage IsNot Nothing Then
						Call OnMessage(mClient, sData)
					End If
					If mClient.OnMessage IsNot Nothing Then
						Call mClient.OnMessage(mClient, sData)
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' XORs the whole payload with the 4-byte key and replaces Buf's contents. Nothing is done
		''' for unmasked or empty frames.
		''' </summary>
		Private Sub AnalyzeMaskData(ByVal pak As WebSocketPacket)
			Dim iLen As Integer = pak.PackageLength
			If pak.IsMask And iLen > 0 Then
				Dim iData() As Byte = pak.Buf.ToArray

				Dim mask() As Byte = pak.MaskBuf

				For i = 0 To iLen - 1
					iData(i) = iData(i) Xor mask(i Mod 4)
				Next
				pak.Buf.Clear()
				pak.Buf.AddRange(iData)
			End If
		End Sub
		''' <summary>
		''' Sends an unmasked pong with a one-byte payload of 1.
		''' </summary>
		Public Sub SendPong()
			Dim b() As Byte = {&H8A, 1, 1}
			Call Send(b)
		End Sub
		''' <summary>
		''' Server frames are unmasked: 0x89, the length, then the payload. Text is cut to 125
		''' bytes, and empty text sends a 2-byte frame.
		''' </summary>
		Public Sub SendPing(ByVal sText As String)
			If String.IsNullOrEmpty(sText) Then
				Send(New Byte() {&H89, 0})
			Else
				Dim mb() As Byte = ModTool.UTF8.GetBytes(sText)
				If mb.Length > 125 Then ReDim Preserve mb(124)
				Dim b As New Generic.List(Of Byte)(2 + mb.Length)

				b.AddRange(New Byte() {&H89, CByte(mb.Length)})

				b.AddRange(mb)
				Call Send(b.ToArray)
			End If
		End Sub

		''' <summary>
		''' The close frame is queued first and the close callbacks run after. The socket is not
		''' disconnected here.
		''' </summary>
		Public Sub SendClose(ByVal sText As String)
			If String.IsNullOrEmpty(sText) Then
				Call Send(New Byte() {&H88, 0})
				CloseWebSocket("Send Close Packet")
			Else
				Dim mb() As Byte = ModTool.UTF8.GetBytes(sText)
				If mb.Length > 125 Then ReDim Preserve mb(124)
				Dim b As New Generic.List(Of Byte)(2 + mb.Length)

				b.AddRange(New Byte() {&H88, CByte(mb.Length)})

				b.AddRange(mb)
				Call Send(b.ToArray)
				CloseWebSocket("Send Close Packet")
			End If

		End Sub


		''' <summary>
		''' Fragments are the IOCP client's ReceiveBufferSize minus 4 bytes. Example: 8192 gives
		''' 8188-byte fragments. The first-byte scheme matches the client's SendText, but there is
		''' no mask.
		''' </summary>
		Public Sub SendText(ByVal sText As String)
			Dim bBuf() As Byte = ModTool.UTF8.GetBytes(sText)
			Dim iSendLen As Integer = mIOCPClient.ReceiveBufferSize - 4
			Dim iTotalLen As Integer = bBuf.Length
			Dim iBeginLen As Integer = 0
			Dim iNum As Integer = iTotalLen \ iSendLen
			Dim iLastLen As Integer = iTotalLen Mod iSendLen
			If iLastLen > 0 Then
				iNum += 1
			End If

			Dim iPakNum As Integer = 1
			Dim data As New Generic.List(Of Byte)(iSendLen + 8)
			Dim iSendBuf() As Byte = Nothing
			Do
				data.Clear()
				If iBeginLen >= iTotalLen Then
					Return
				End If

				Dim iPayloadLen As Integer

				If iPakNum = iNum Then
					If iNum = 1 Then
						data.Add(&H81)
					Else
						data.Add(&H80)
					End If

				Else

					If iPakNum = 1 Then
						data.Add(&H1)
					Else
						data.Add(&H0)
					End If

				End If

				iPayloadLen = iTotalLen - iBeginLen
				If iPayloadLen > iSendLen Then
					iPayloadLen = iSendLen
				End If

				' For 126 and above, 0x7E (no mask bit) is followed by a 16-bit big-endian length.
				If iPayloadLen >= 126 Then
					data.Add(&H7E)
					data.Add(CByte(iPayloadLen >> 8))
					data.Add(CByte(iPayloadLen Mod 256))
				Else
					Dim b As Byte = CByte(iPayloadLen)
					data.Add(b)
				End If

				' The array is reallocated whenever the fragment size changes, so exactly
				' iPayloadLen bytes are appended.
				If iSendBuf Is Nothing Then
					ReDim iSendBuf(iPayloadLen - 1)
				Else
					If iSendBuf.Count <> iPayloadLen Then
						ReDim iSendBuf(iPayloadLen - 1)
					End If
				End If
				Buffer.BlockCopy(bBuf, iBeginLen, iSendBuf, 0, iPayloadLen)
				data.AddRange(iSendBuf)
				Call Send(data.ToArray)

				iBeginLen += iPayloadLen
				iPakNum += 1

			Loop
		End Sub

		''' <summary>
		''' Queues the bytes on the IOCP client as a ByteDataCommand.
		''' </summary>
		Public Sub Send(ByVal bBuf() As Byte)
			mIOCPClient.AddCommand(GetByteCommand(bBuf))
		End Sub
		Private Function GetByteCommand(ByVal buf() As Byte) As ByteDataCommand
			Dim cmd As New ByteDataCommand(Nothing)
			cmd.SendBufEx(buf)
			Return cmd
		End Function

		''' <summary>
		''' Runs this object's OnClose and then mClient's, and sets IsClose. It does not disconnect;
		''' the callers handle that.
		''' </summary>
		Public Sub CloseWebSocket(ByVal sMsg As String)

			If OnClose IsNot Nothing Then
				OnClose(mClient, sMsg)
			End If
			If mClient IsNot Nothing Then
				If mClient.OnClose IsNot Nothing Then
					mClient.OnClose(mClient, sMsg)
				End If
			End If
			mIsClose = True

		End Sub
		''' <summary>
		''' Notifies both error callbacks, then clears the connected flag.
		''' </summary>
		Public Sub SocketError(ByVal sMsg As String)

			If OnError IsNot Nothing Then
				OnError(mClient, sMsg)
			End If
			If mClient IsNot Nothing Then
				If mClient.OnError IsNot Nothing Then
					mClient.OnError(mClient, sMsg)
				End If
			End If
			mIsConnect = False
		End Sub

#Region "IDisposable Support"
		Private disposedValue As Boolean ' 检测冗余的调用

		' IDisposable
		Protected Overridable Sub Dispose(disposing As Boolean)
			' Disposes mClient and drops every reference, callback and partial message. Repeated
			' calls do nothing.
			If Not Me.disposedValue Then
				mWebSocketPacketBuf = Nothing
				OnError = Nothing
				OnClientLogin = Nothing
				OnMessage = Nothing
				OnClose = Nothing
				If mClient IsNot Nothing Then
					mClient.Dispose()
				End If

				mClient = Nothing
				mIOCPClient = Nothing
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
