Namespace RALVIRIO
Public Class RALVIRIOCommand
    Inherits Command.IMCommand
    ''' <summary>
    ''' Frames queued by the command methods; GetPacketBuf takes the one at mActivityPacketIndex.
    ''' </summary>
    Protected mPacketData As List(Of Packet.INPacket)
    Public Sub New(oInfo As Connect.ConnectInfo)
        MyBase.New(oInfo)
        Me.mPacketData = New List(Of Packet.INPacket)
        mDecompile = New Packet.DYJPacket.RALVIRIOPacketDecompile
    End Sub
    ''' <summary>
    ''' Upload state shared by UploadFile, UploadFile_Return and CreateFilePacket: the whole file,
    ''' the offset of the next chunk, the file length, the step (1 to 3) and a scratch buffer for
    ''' one chunk payload.
    ''' </summary>
    Private mFileBuf() As Byte
    Private mFileIndex As Integer
    Private mFileLen As Integer
    Private mFileStep As Integer
    Private mFileSendBuf As List(Of Byte)

    Public Overrides ReadOnly Property TypeName As String
        Get
            Return "RALVIRIO"
        End Get
    End Property

    Public Overrides Sub Unload()
        If mPacketData.Count > 0 Then mPacketData.Clear()
        If mDatabuf.Count > 0 Then mDatabuf.Clear()
    End Sub

    Public Overrides Function GetAllPacket() As System.Collections.Generic.List(Of Packet.IMPacketData)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when nothing is queued, or when the active index points at the last queued
    ''' frame.
    ''' </summary>
    Public Overrides Function IsEndPacket() As Boolean
        If mPacketData.Count = 0 Then
            Return True
        Else
            Return Me.mActivityPacketIndex = mPacketData.Count - 1
        End If
    End Function

    Public Overrides Sub Release()
        Me.mInfo = Nothing
        mParValue = Nothing
        mPacketData.Clear()
        mPacketData = Nothing
        Me.mActivityPacket = Nothing
        Me.mDatabuf.Clear()
        Me.mDatabuf = Nothing
        mRecordBeginNumList = Nothing
        Me.mDecompile = Nothing
    End Sub

    Protected Overloads Overrides Function CreateFrame(ByVal iCmdType As Integer, ByVal iCmdIndex As Integer, ByVal iCmdPar As Integer, ByVal iDataLen As Integer, ByVal bDatas() As Byte) As Packet.IMPacketData
        Return Nothing
    End Function

    Protected Overloads Sub CreateFrame(command As Byte)
        Dim oPacket As New Packet.DYJPacket.RALVIRIOPacket
        oPacket.CreatePacket(command)
        mPacketData.Add(oPacket)
    End Sub
    Protected Overloads Sub CreateFrame(command As Byte, iDataLen As UInt16, ByVal DataBuf() As Byte)
        Dim oPacket As New Packet.DYJPacket.RALVIRIOPacket
        oPacket.CreatePacket(command, iDataLen, DataBuf)
        mPacketData.Add(oPacket)
    End Sub

    Public Overrides Function GetPacketBuf() As Byte()
        If mPacketData.Count = 0 Then
            Return Nothing
        Else
            ' Caches the active packet on first use, so CheckReturn compares replies against this
            ' same object and upload chunks written into it are what the next send returns.
            If mActivityPacket Is Nothing Then mActivityPacket = mPacketData(Me.mActivityPacketIndex)
            Return mActivityPacket.PacketData
        End If
    End Function

    Protected Overrides Sub ReReadRecordCommand_CreatePacket(ByRef iBeginNum As UInteger, ByRef iReadCount As UShort, iReocrdMode As Byte)
    End Sub

    Protected Overrides Sub UpdateWriteCmdTimeData()
    End Sub

    Public Overrides Sub CheckReturn(bData() As Byte, offset As Integer, count As Integer, oEvents As INConnectEvent, ByRef bSendNew As Boolean, ByRef bOver As Boolean)
        Dim oPacketColl As New List(Of Packet.INPacket)
        If Me.mActivityPacket Is Nothing Then Exit Sub
        Try
            If mDecompile.DeCompile(bData, offset, count, oPacketColl, oEvents) Then
                Dim mP As Packet.DYJPacket.RALVIRIOPacket
                For i = 0 To oPacketColl.Count - 1
                    mP = oPacketColl(i)
                    ' Replies of another packet type, or with a code different from the active
                    ' packet's code, are skipped without changing the flags.
                    If mP.Code = Me.mActivityPacket.Code And mP.PacketType = 2 Then
                        Me.mInfo.EndTime = Date.Now
                        Dim oRtn As New Command.CommandReturn
                        ' The call is late-bound, so a command name with no matching _Return
                        ' method throws, and the Catch below handles it.
                        CallByName(Me, Me.mCmdName & "_Return", CallType.Method, oEvents, mP, oRtn)
                        bSendNew = oRtn.SendNew
                        bOver = oRtn.Over
                        If bSendNew Then
                            ' Restarts the send counter and send time for the packet the handler
                            ' just prepared.
                            mSendCount = 0
                            mSendTime = Date.Now
                        End If
                    End If
                    mP = Nothing
                    ' Once a handler finishes the command, the remaining packets from the same
                    ' read are ignored.
                    If Me.mOver Then Exit For
                Next
            Else
                bOver = False
            End If
        Catch ex As Exception
            bSendNew = False
            bOver = False
        End Try
    End Sub

    Public Overrides Function WatchRecordDecompile(iRecordCode As Integer, bData() As Byte, ByRef oRecord As Record) As Boolean
        Return False
    End Function

    Public Function Connect() As Boolean
        Me.mCommandCode = ConnectMain.eCommandCode.cmdConnect
        ' Connect sends code 0x80 with no payload; its reply handler, like those for baud rate and
        ' print, ends the command and raises completion with no data.
        Me.CreateFrame(&H80)
        Return True
    End Function
    Public Sub Connect_Return(oEvents As INConnectEvent, oPacket As Packet.DYJPacket.RALVIRIOPacket, oRtn As Command.CommandReturn)
        oRtn.Over = True
        Me.mOver = oRtn.Over
        oEvents.RaiseCommandAchieve(Me.mInfo, Me.mCommandCode, Nothing)
    End Sub

    Public Function SetBaudRate(iType As Byte) As Boolean
        Me.mCommandCode = ConnectMain.eCommandCode.cmdSetBaudRate
        ' Only 1 or 2 is accepted; other values return False without queuing a frame, though the
        ' command code is already set.
        If iType = 0 Or iType > 2 Then Return False
        Me.CreateFrame(&H81, 1, {iType})
        Return True
    End Function
    Public Sub SetBaudRate_Return(oEvents As INConnectEvent, oPacket As Packet.DYJPacket.RALVIRIOPacket, oRtn As Command.CommandReturn)
        oRtn.Over = True
        Me.mOver = oRtn.Over
        oEvents.RaiseCommandAchieve(Me.mInfo, Me.mCommandCode, Nothing)
    End Sub
    Public Function PrintString(sTest As String) As Boolean
        Me.mCommandCode = ConnectMain.eCommandCode.cmdPrintString
        ' The text is encoded as GB2312, and the encoded byte count becomes the frame's data
        ' length.
        Dim B() As Byte = Text.Encoding.GetEncoding("GB2312").GetBytes(sTest)
        Me.CreateFrame(&H82, B.Length, B)
        Return True
    End Function
    Public Sub PrintString_Return(oEvents As INConnectEvent, oPacket As Packet.DYJPacket.RALVIRIOPacket, oRtn As Command.CommandReturn)
        oRtn.Over = True
        Me.mOver = oRtn.Over
        oEvents.RaiseCommandAchieve(Me.mInfo, Me.mCommandCode, Nothing)
    End Sub
    Public Function UploadFile(ByVal bFileBuf() As Byte) As Boolean
        Me.mCommandCode = ConnectMain.eCommandCode.cmdUploadFile
        mFileBuf = bFileBuf
        mFileIndex = 0
        mFileLen = bFileBuf.Length
        ' Progress maximum is 3 plus the number of full 256-byte blocks; for example, a 1000-byte
        ' file gives 3 + 3 = 6.
        Me.mProgressMaxCount = 3 + (mFileLen \ 256)
        mFileStep = 1
        Me.CreateFrame(&H90)
        Return True
    End Function
    Public Sub UploadFile_Return(oEvents As INConnectEvent, oPacket As Packet.DYJPacket.RALVIRIOPacket, oRtn As Command.CommandReturn)
        oRtn.Over = False
        ' Step 1 answers the 0x90 start, step 2 answers each chunk, and step 3 answers the final
        ' CRC packet.
        Select Case mFileStep
            Case 1
                ' Capacity 259 holds the 3-byte offset plus a full 256-byte chunk.
                mFileSendBuf = New List(Of Byte)(259)
                CreateFilePacket()
                mFileStep = 2
                oRtn.SendNew = True
                Me.ProgressAdd(oEvents)
            Case 2
                ' mFileIndex grows by 256 per chunk, so after the last partial chunk it is past
                ' the end; with 1000 bytes it reaches 1024, and the CRC packet follows.
                If mFileIndex >= mFileLen Then
                    CreateFileOverPacket()

                    ' Before the 0x92 packet is sent, the timeout is raised to 20000 ms and
                    ' RestartCount is set to 0.
                    Me.mInfo.TimeOutMSEL = 20000
                    Me.mInfo.RestartCount = 0
                    mFileStep = 3
                Else
                    CreateFilePacket()
                End If
                oRtn.SendNew = True
                Me.ProgressAdd(oEvents)
            Case 3
                oRtn.Over = True
                ' The first data byte of the final reply is passed as the command result.
                oEvents.RaiseCommandAchieve(Me.mInfo, Me.mCommandCode, oPacket.DataBuf(0))
        End Select
        Me.mOver = oRtn.Over
    End Sub
    Private Sub CreateFilePacket()
        Dim iLen As Integer = 256
        ' The last chunk is shortened to the remaining bytes; at index 768 of a 1000-byte file,
        ' iLen becomes 232.
        If mFileIndex + iLen > mFileLen Then iLen = mFileLen - mFileIndex
        mFileSendBuf.Clear()
        mFileSendBuf.AddRange(QuabeRix.Int32To3Byte(mFileIndex))
        mFileSendBuf.AddRange(mFileBuf.Copy(mFileIndex, iLen))
        mFileIndex += 256
        ' Rewrites the active packet instead of queuing a new one, so the queue length, and with
        ' it IsEndPacket, does not change during the upload.
        With TryCast(mActivityPacket, Packet.DYJPacket.RALVIRIOPacket)
            .Code = &H91
            .DataLen = mFileSendBuf.Count
            .DataBuf = mFileSendBuf.ToArray
        End With
    End Sub
    Private Sub CreateFileOverPacket()
        With TryCast(mActivityPacket, Packet.DYJPacket.RALVIRIOPacket)
            .Code = &H92
            .DataLen = 2
            ' The CRC16 covers the whole file buffer and is sent as a 2-byte payload.
            .DataBuf = Int16ToByte(CRC16_C.CreateCRC16(mFileBuf))
        End With
    End Sub
End Class
End Namespace
