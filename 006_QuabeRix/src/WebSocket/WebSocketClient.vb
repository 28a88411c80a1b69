Imports QuabeRix.Connect
Imports QuabeRix.Connect.TCPServer
Imports QuabeRix.Connect.TCPClient

Namespace WebSocket
	''' <summary>
	''' Client end of one WebSocket connection over a ConnectTCPClient. SendHandshakePacket must run
	''' before CheckHandshakePacket, because it stores the key that the server's reply is checked
	''' against. After a verified reply, WebServerReceive parses incoming frames. The Send methods
	''' build masked frames, and every outgoing byte is queued as a command through Send.
	''' </summary>
	Friend Class WebSocketClient
		Implements IDisposable
		'指令发送接口
		Private mTCPClient As ConnectTCPClient
		''' <summary>
		''' Only a matching accept key in CheckHandshakePacket sets this. SendHandshakePacket and
		''' SocketError clear it.
		''' </summary>
		Private mIsConnect As Boolean 'true握手成功，允许发送数据。false握手不成功，不允许发送数据
		''' <summary>
		''' CloseWebSocket sets this. It runs on a received close frame, on a rejected frame, and
		''' from SendClose.
		''' </summary>
		Private mIsClosed As Boolean 'true表示已关闭，不允许发送数据
		''' <summary>
		''' Built only after a verified handshake, so it is Nothing before then. CloseWebSocket and
		''' SocketError pass it to their callbacks even when it is Nothing.
		''' </summary>
		Private mServer As WebSocketDetils
		''' <summary>
		''' Each of these callbacks runs before the callback of the same name on mServer. OnOpen
		''' receives mServer once the handshake is accepted.
		''' </summary>
		Public OnOpen As Action(Of WebSocketDetils)
		Public OnMessage As WebSocketDetils.MsgAction
		Public OnClose As WebSocketDetils.MsgAction
		Public OnError As WebSocketDetils.MsgAction
		Public Sub New(ByVal sck As ConnectTCPClient)
			mTCPClient = sck
			mIsClosed = False
		End Sub
		Public ReadOnly Property IsConnect() As Boolean
			Get
				Return mIsConnect
			End Get
		End Property
		Public ReadOnly Property IsClosed() As Boolean
			Get
				Return mIsClosed
			End Get
		End Property

		''' <summary>
		''' Routes the shared WebSocketDetils delegates to this object's send and close methods, so
		''' application code can reach this connection through mServer. IsClient is False here,
		''' while WebSocketServer sets it True on its own object.
		''' </summary>
		Private Sub CreateWebSocketDetils()
			mServer = New WebSocketDetils(mTCPClient)
			mServer.IsClient = False
			mServer.CloseWebSocket = AddressOf CloseWebSocket
			mServer.Send = AddressOf SendText
			mServer.SendPing = AddressOf SendPing
			mServer.SendClose = AddressOf SendClose
		End Sub
		''' <summary>
		''' The Base64 form of 16 random nonzero bytes, set by SendHandshakePacket and read back by
		''' CheckHandshakePacket.
		''' </summary>
		Dim mWebSocketKey As String
		''' <summary>
		''' Returns True only when the reply starts with the 101 status line (case ignored), has an
		''' Upgrade value of websocket, and has a Sec-WebSocket-Accept equal to the value derived
		''' from mWebSocketKey. Every other input returns False and changes no state.
		''' </summary>
		Public Function CheckHandshakePacket(ByVal bBuf() As Byte) As Boolean
			Dim sAll As String = ModTool.UTF8.GetString(bBuf)
			Dim sStart As String = sAll.ToLower
			Dim sHTTP = "HTTP/1.1 101 Switching Protocols".ToLower

			If sStart.StartsWith(sHTTP) Then
				Dim d = New Dictionary(Of String, String)(10)

				' Each line is split at every colon, and only the text between the first and
				' second colon is kept as the value. Names are trimmed and lower-cased, and a
				' repeated name overwrites the earlier one. The status line has no colon, so it is
				' skipped.
				Dim s = sAll.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
				For Each sC In s
					Dim ss() As String = sC.Split(":".ToCharArray)
					If ss.Length > 1 Then
						d(ss(0).Trim.ToLower) = ss(1).Trim
					End If
				Next
				Dim sUp As String = String.Empty
				If d.ContainsKey("upgrade") Then sUp = d("upgrade")
				If sUp.ToLower = "websocket" Then
					Dim sSecWebSocket_Accept As String = String.Empty
					If d.ContainsKey("sec-websocket-accept") Then sSecWebSocket_Accept = d("sec-websocket-accept")
					If String.IsNullOrWhiteSpace(sSecWebSocket_Accept) Then
						Return False
					Else
						Dim a As System.Security.Cryptography.SHA1 = System.Security.Cryptography.SHA1.Create()
						' The expected accept value is the SHA-1 hash of the ASCII key followed by
						' the protocol's fixed GUID, encoded in Base64. The comparison is exact
						' and case-sensitive.
						Dim mb() As Byte = a.ComputeHash(System.Text.Encoding.ASCII.GetBytes(mWebSocketKey & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"))
						Dim key As String = Convert.ToBase64String(mb)
						If key = sSecWebSocket_Accept Then

							' The connected flag and mServer are set before OnOpen, so the
							' callback can already send through mServer.
							mIsConnect = True
							CreateWebSocketDetils()
							If OnOpen IsNot Nothing Then
								OnOpen(mServer)
							End If
							Return True
						Else
							Return False
						End If


					End If
				Else
					Return False
				End If
			Else
				Return False
			End If
		End Function

		''' <summary>
		''' 16 random bytes encode to a 24-character key. The Host header is built from the TCP
		''' client's IP and Port. The connected flag stays False until CheckHandshakePacket verifies
		''' the reply.
		''' </summary>
		Public Sub SendHandshakePacket()
			Dim bKeyBuf(15) As Byte
			GetRandomBuf(bKeyBuf)

			mWebSocketKey = Convert.ToBase64String(bKeyBuf)


			Dim sb As New System.Text.StringBuilder
			sb.Append("GET / HTTP/1.1").Append(vbCrLf)
			sb.Append(String.Format("Host:{0}:{1}", mTCPClient.IP, mTCPClient.Port)).Append(vbCrLf)
			sb.Append("Connection:Upgrade").Append(vbCrLf)
			sb.Append("Origin:null").Append(vbCrLf)
			sb.Append("Sec-WebSocket-Extensions:x-webkit-deflate-frame").Append(vbCrLf)
			sb.Append("Sec-WebSocket-Key: " & mWebSocketKey).Append(vbCrLf)
			sb.Append("Sec-WebSocket-Version:13").Append(vbCrLf)
			sb.Append("Upgrade: websocket").Append(vbCrLf)
			sb.Append(vbCrLf)
			Dim s As String = sb.ToString
			Send(ModTool.UTF8.GetBytes(s))
			mIsConnect = False
		End Sub

		''' <summary>
		''' Header bytes left from the previous read are placed in front of the new data. Example: 3
		''' saved bytes plus 10 new bytes give a 13-byte buffer. AnalyzeData then runs until
		''' iBeginLen reaches iBufLen. Each call consumes one frame header plus the payload bytes
		''' that are available, or continues the frame still waiting for payload.
		''' </summary>
		Public Sub WebServerReceive(ByVal bBuf() As Byte, ByVal iBufLen As Integer)
			Dim iBeginLen As Integer = 0
			If mHeadBuf IsNot Nothing Then
				Dim bAll(mHeadBuf.Length + iBufLen - 1) As Byte
				Buffer.BlockCopy(mHeadBuf, 0, bAll, 0, mHeadBuf.Length)
				Buffer.BlockCopy(bBuf, 0, bAll, mHeadBuf.Length, iBufLen)
				iBufLen = bAll.Length
				bBuf = bAll
				mHeadBuf = Nothing
			End If
			Do
				AnalyzeData(bBuf, iBeginLen, iBufLen)

				If iBeginLen = iBufLen Then
					Return
				End If
			Loop
		End Sub
		''' <summary>
		''' Holds the frames of the message being assembled, plus the frame still waiting for
		''' payload. It is reset to Nothing once a final frame completes.
		''' </summary>
		Private mWebSocketPacketBuf As WebSocketPackets
		''' <summary>
		''' Holds a frame header that was split across reads, until the next call to
		''' WebServerReceive joins it with the new data.
		''' </summary>
		Private mHeadBuf() As Byte
		Private Sub AnalyzeData(ByVal bBuf() As Byte, ByRef iBeginLen As Integer, ByVal iBufLen As Integer)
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
				Dim n As Integer = iBeginLen
				' The header length comes from the 7-bit length field: 2 bytes, 4 with a 16-bit
				' extended length, or 10 with a 64-bit one. The mask bit is not counted because
				' masked server frames are rejected below.
				Dim iHeadLen As Integer = 2
				If iCurrBufLen >= 2 Then
					If (bBuf(n + 1) And &H7F) = 126 Then iHeadLen = 4
					If (bBuf(n + 1) And &H7F) = 127 Then iHeadLen = 10
				End If
				' Example: if only 1 of the 2 header bytes has arrived, that byte is saved and the
				' whole buffer is marked as consumed.
				If iCurrBufLen < iHeadLen Then
					mHeadBuf = New Byte(iCurrBufLen - 1) {}
					Buffer.BlockCopy(bBuf, n, mHeadBuf, 0, iCurrBufLen)
					iBeginLen = iBufLen
					Return
				End If

				' In the first byte, bit 7 is the final-frame flag and the low 4 bits are the
				' opcode. In the second byte, bit 7 is the mask flag and the low 7 bits are the
				' length.
				Dim tmp As Integer = bBuf(n)
				Dim IsEnd As Boolean = ((tmp >> 7) = 1)
				Dim Opcode As Integer = tmp And &HF
				n += 1
				Dim sLen As Integer = bBuf(n)

				Dim IsMask As Boolean = ((sLen >> 7) = 1)
				sLen = sLen And &H7F
				n += 1
				Dim iLen As Integer
				' Extended lengths arrive big-endian, so the bytes are reversed before
				' BitConverter reads them on a little-endian machine.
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
					' A length over Integer.MaxValue cannot be stored in PackageLength. The
					' connection is closed and the rest of the buffer is discarded.
					If uLen > CULng(Integer.MaxValue) Then
						CloseWebSocket("Frame Too Large")
						mTCPClient.CloseWebSocket()
						iBeginLen = iBufLen
						Return
					End If
					iLen = CInt(uLen)
				Else
					iLen = sLen
				End If

				' A masked frame from the server raises the close callbacks, closes the socket and
				' discards the rest of the buffer.
				If IsMask Then
					CloseWebSocket("No Mask")
					mTCPClient.CloseWebSocket()
					iBeginLen = iBufLen
					Return
				End If
				Dim pt As New WebSocketPacket
				pt.IsEnd = IsEnd
				pt.Opcode = Opcode
				pt.IsMask = IsMask
				pt.PackageLength = iLen


				' Only the payload present in this read is copied. Example: a 300-byte frame with
				' 100 bytes available stores 100 and stays active, so the Else branch appends the
				' remaining 200 on later calls.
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
				' Continuing an active frame: the bytes still needed, clipped to what remains in
				' this buffer.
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

			' A frame stops being active once Buf holds PackageLength bytes, or at once if its
			' length is zero.
			pak = wp.activatePacket
			If pak.PackageLength > 0 Then
				If pak.PackageLength = pak.Buf.Count Then
					wp.activatePacket = Nothing
				End If
			Else
				wp.activatePacket = Nothing
			End If


			' A message is dispatched only when its final frame is complete. The shared buffer is
			' cleared first, so the next frame starts a new message.
			If pak.IsEnd And (wp.activatePacket Is Nothing) Then
				mWebSocketPacketBuf = Nothing

				iCurrBufLen = 0
				For i = 0 To wp.packet.Count - 1
					Dim p As WebSocketPacket = wp.packet(i)
					iCurrBufLen += p.PackageLength
					Select Case p.Opcode
						' A close frame raises the close callbacks and closes the socket, then
						' returns before any data in the message is delivered.
						Case &H8
							CloseWebSocket("Server Close")
							mTCPClient.CloseWebSocket()
							iBeginLen = iBufLen
							Return
						Case &H9
							' A ping of up to 125 bytes is answered with a masked pong carrying
							' the same payload.
							If p.PackageLength <= 125 Then SendPongData(If(p.Buf Is Nothing, New Byte() {}, p.Buf.ToArray)) Else SendPong()
						Case &HA
							'对PONG暂时不做任何处理
						Case Else
					End Select
					p = Nothing
				Next

				' Payloads of every frame with an opcode below 8 are joined in arrival order and
				' decoded as UTF-8. The same string goes to OnMessage and then to
				' mServer.OnMessage, and because msg is ByRef, a change made by the first handler
				' is seen by the second.
				Dim bBuF2 As New List(Of Byte)(iCurrBufLen)
				For i = 0 To wp.packet.Count - 1
					Dim ReceiveBuffer As WebSocketPacket = wp.packet(i)
					If ReceiveBuffer.PackageLength > 0 AndAlso ReceiveBuffer.Opcode < &H8 Then
						bBuF2.AddRange(ReceiveBuffer.Buf)
					End If
					ReceiveBuffer = Nothing
				Next
				If bBuF2.Count > 0 Then
					Dim sData As String = ModTool.UTF8.GetString(bBuF2.ToArray)
					If OnMessage IsNot Nothing Then
						Call OnMessage(mServer, sData)
					End If
					If mServer.OnMessage IsNot Nothing Then
						Call mServer.OnMessage(mServer, sData)
					End If
				End If
			End If
		End Sub

		''' <summary>
		''' Fills the array in place with cryptographically random nonzero bytes. It supplies the
		''' handshake key and every mask key.
		''' </summary>
		Private Sub GetRandomBuf(ByVal bBuf() As Byte)
			Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider()
				rng.GetNonZeroBytes(bBuf)
			End Using
		End Sub
		''' <summary>
		''' Sends a masked pong whose payload is the UTF-8 text "ping".
		''' </summary>
		Public Sub SendPong()
			Dim sFrame As String = "ping"
			Dim mb() As Byte = ModTool.UTF8.GetBytes(sFrame)
			SendPongData(mb)
		End Sub
		''' <summary>
		''' Frame layout: 0x8A (final flag plus pong opcode), then 0x80 plus the length (mask bit
		''' set), the 4 mask bytes, and the masked payload. mb must be at most 125 bytes to fit the
		''' 7-bit length, and MaskBuf changes it in place.
		''' </summary>
		Private Sub SendPongData(ByVal mb() As Byte)
			Dim b As New Generic.List(Of Byte)(6 + mb.Length)
			b.AddRange(New Byte() {&H8A, CByte(&H80 + mb.Length)})
			Dim mask() As Byte = New Byte(3) {}
			GetRandomBuf(mask)
			b.AddRange(mask)
			MaskBuf(mask, mb, mb.Length)
			b.AddRange(mb)
			Call Send(b.ToArray)
		End Sub
		''' <summary>
		''' Empty text sends a zero-length masked ping with the mask bytes 1, 2, 3, 4. Longer text
		''' is cut to 125 bytes, which can split a multi-byte UTF-8 character.
		''' </summary>
		Public Sub SendPing(ByVal sText As String)
			If String.IsNullOrEmpty(sText) Then
				Send(New Byte() {&H89, &H80, 1, 2, 3, 4})
			Else
				Dim mb() As Byte = ModTool.UTF8.GetBytes(sText)
				If mb.Length > 125 Then ReDim Preserve mb(124)
				Dim b As New Generic.List(Of Byte)(6 + mb.Length)
				b.AddRange(New Byte() {&H89, CByte(&H80 + mb.Length)})
				Dim mask() As Byte = New Byte(3) {}
				GetRandomBuf(mask)
				b.AddRange(mask)
				MaskBuf(mask, mb, mb.Length)
				b.AddRange(mb)
				Call Send(b.ToArray)
			End If
		End Sub
		''' <summary>
		''' The close callbacks run and IsClosed is set before the close frame is queued. The frame
		''' uses the same layout as SendPing.
		''' </summary>
		Public Sub SendClose(ByVal sText As String)
			CloseWebSocket("Client Close")
			If String.IsNullOrEmpty(sText) Then
				Call Send(New Byte() {&H88, &H80, 1, 2, 3, 4})
			Else
				Dim mb() As Byte = ModTool.UTF8.GetBytes(sText)
				If mb.Length > 125 Then ReDim Preserve mb(124)
				Dim b As New Generic.List(Of Byte)(6 + mb.Length)
				b.AddRange(New Byte() {&H88, CByte(&H80 + mb.Length)})
				Dim mask() As Byte = New Byte(3) {}
				GetRandomBuf(mask)
				b.AddRange(mask)
				MaskBuf(mask, mb, mb.Length)
				b.AddRange(mb)
				Call Send(b.ToArray)
			End If
		End Sub
		''' <summary>
		''' The UTF-8 text is split into fragments of at most 2040 bytes. The first byte is 0x81 for
		''' a single frame, 0x01 for the first of several, 0x00 for a middle one and 0x80 for the
		''' last. Example: 5000 bytes give iNum 3 and frames of 2040, 2040 and 920 bytes. Empty text
		''' sends nothing.
		''' </summary>
		Public Sub SendText(ByVal sText As String)
			Dim bBuf() As Byte = ModTool.UTF8.GetBytes(sText)
			Dim iSendLen As Integer = 2040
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

				' 0xFE is the mask bit plus 126, followed by a 16-bit big-endian length. Below
				' 126, the mask bit is added to the length itself.
				If iPayloadLen >= 126 Then
					data.Add(&HFE)
					data.Add(CByte(iPayloadLen >> 8))
					data.Add(CByte(iPayloadLen Mod 256))
				Else
					Dim b As Byte = CType(iPayloadLen, Byte)
					b = CByte(b + &H80)
					data.Add(b)
				End If


				Dim bKeyBuf(3) As Byte
				GetRandomBuf(bKeyBuf)
				data.AddRange(bKeyBuf)

				' The array is reallocated whenever the fragment size changes, so AddRange appends
				' exactly iPayloadLen bytes.
				If iSendBuf Is Nothing Then
					ReDim iSendBuf(iPayloadLen - 1)
				Else
					If iSendBuf.Count <> iPayloadLen Then
						ReDim iSendBuf(iPayloadLen - 1)
					End If
				End If

				Buffer.BlockCopy(bBuf, iBeginLen, iSendBuf, 0, iPayloadLen)
				MaskBuf(bKeyBuf, iSendBuf, iPayloadLen)
				data.AddRange(iSendBuf)
				Call Send(data.ToArray)

				iBeginLen += iPayloadLen
				iPakNum += 1

			Loop
		End Sub


		''' <summary>
		''' XORs each byte in place with the mask, cycling through the 4 mask bytes. Applying it
		''' twice restores the data.
		''' </summary>
		Private Sub MaskBuf(ByVal bMask() As Byte, ByVal bData() As Byte, ByVal iLen As Integer)
			For n = 0 To iLen - 1
				bData(n) = bData(n) Xor bMask(n Mod 4)
			Next
		End Sub

		''' <summary>
		''' Bytes are not written directly; each call wraps them in a ByteDataCommand queued on the
		''' TCP client.
		''' </summary>
		Public Sub Send(ByVal bBuf As Byte())
			mTCPClient.AddCommand(GetByteCommand(bBuf))
		End Sub
		Private Function GetByteCommand(ByVal buf() As Byte) As ByteDataCommand
			Dim cmd As New ByteDataCommand(Nothing)
			cmd.SendBufEx(buf)
			Return cmd
		End Function

		''' <summary>
		''' Runs this object's OnClose and then mServer's. It does not close the socket; the frame
		''' parser follows it with mTCPClient.CloseWebSocket.
		''' </summary>
		Public Sub CloseWebSocket(ByVal sMsg As String)

			If OnClose IsNot Nothing Then
				OnClose(mServer, sMsg)
			End If
			If mServer IsNot Nothing Then
				If mServer.OnClose IsNot Nothing Then
					mServer.OnClose(mServer, sMsg)
				End If
			End If
			mIsClosed = True

		End Sub
		''' <summary>
		''' Notifies both error callbacks, then clears the connected flag.
		''' </summary>
		Public Sub SocketError(ByVal sMsg As String)

			If OnError IsNot Nothing Then
				OnError(mServer, sMsg)
			End If
			If mServer IsNot Nothing Then
				If mServer.OnError IsNot Nothing Then
					mServer.OnError(mServer, sMsg)
				End If
			End If
			mIsConnect = False
		End Sub


#Region "IDisposable Support"
		Private disposedValue As Boolean ' 检测冗余的调用

		' IDisposable
		Protected Overridable Sub Dispose(disposing As Boolean)
			' Disposes mServer and drops every reference and callback. Repeated calls do nothing.
			If Not Me.disposedValue Then
				mTCPClient = Nothing
				If mServer IsNot Nothing Then
					mServer.Dispose()
				End If

				mServer = Nothing
				OnOpen = Nothing

				OnMessage = Nothing
				OnClose = Nothing
				OnError = Nothing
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



	''' <summary>
	''' State for one message: every frame received so far, plus the frame still collecting payload.
	''' </summary>
	Friend Class WebSocketPackets

		Public activatePacket As WebSocketPacket
		Public packet As Generic.List(Of WebSocketPacket)
	End Class
	''' <summary>
	''' One frame. PackageLength is the declared payload length, and Buf fills toward it across
	''' reads. Only the server parser fills MaskBuf.
	''' </summary>
	Friend Class WebSocketPacket

		Public IsEnd As Boolean
		Public Opcode As Integer
		Public IsMask As Boolean
		Public MaskBuf() As Byte
		Public PackageLength As Integer
		Public Buf As Generic.List(Of Byte)
	End Class
End Namespace
