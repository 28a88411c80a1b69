' Base for commands that use the encryption packet family. Frames are built as
' EncryptionPacketData, flagged for encryption from the connection info, and queued in
' mPacketDataList. GetPacketBuf wraps the frame at mActivityPacketIndex in an EncryptionPacket on
' first use. CheckReturn decodes incoming bytes, opens each packet with the sent packet's password
' and dispatches it by name to the subclass's _Return method. That method's CommandReturn then
' decides whether to send again and whether the command is over.
Namespace Command
    Public MustInherit Class EncryptionCommand
        Inherits IMCommand
        Public Sub New(ByVal oInfo As Connect.ConnectInfo)
            MyBase.New(oInfo)
            mDecompile = New QuabeRix.Packet.Encryption.EncryptionPacketDecompile
        End Sub
        Protected Overrides Function CreateFrame(ByVal iCmdType As Integer, ByVal iCmdIndex As Integer, ByVal iCmdPar As Integer, ByVal iDataLen As Integer, ByVal bDatas() As Byte) As QuabeRix.Packet.IMPacketData
            Dim oData As New QuabeRix.Packet.Encryption.EncryptionPacketData(iCmdType, iCmdIndex, iCmdPar, iDataLen, bDatas)
            ' The Boolean is copied when the frame is created, so a later change to
            ' CommandIsEncrypt affects only frames created afterwards.
            oData.DataEncrypt = mInfo.CommandIsEncrypt
            mPacketDataList.Add(oData)
            Return oData
        End Function
        Public Overrides Function GetPacketBuf() As Byte()
            If mPacketDataList.Count = 0 Then Return Nothing
            ' The packet is built once for the active frame; repeat calls return the same bytes
            ' until mActivityPacket is set back to Nothing.
            If mActivityPacket Is Nothing Then
                Dim oData As QuabeRix.Packet.Encryption.EncryptionPacketData = mPacketDataList.Item(mActivityPacketIndex)
                mActivityPacket = New QuabeRix.Packet.Encryption.EncryptionPacket(mInfo, oData)
            End If
            Return mActivityPacket.PacketData
        End Function

        Public Overrides Sub CheckReturn(ByVal bData() As Byte, ByVal offset As Integer, ByVal count As Integer, ByVal oEvents As INConnectEvent, ByRef bSendNew As Boolean, ByRef bOver As Boolean)
            Dim Rlist As New List(Of Packet.INPacket)

            ' Without a sent packet there is no password to decode with, so input is ignored and
            ' the ByRef flags keep the values the caller passed.
            If mActivityPacket Is Nothing Then Return
            Try
                If mDecompile.DeCompile(bData, offset, count, Rlist, oEvents) = True Then
                    Dim oPacket As Packet.INPacket
                    Dim oData As Packet.IMPacketData
                    For index As Integer = 0 To Rlist.Count - 1
                        oPacket = Rlist(index)

                        ' The reply is decoded with the sent packet's password. For
                        ' cmdWriteConnPassword with mNewPassword set, mNewPassword is used instead.
                        ' With encryption off, an empty password is used.
                        Dim tPsw As String = mActivityPacket.Password
                        If mCommandCode = ConnectMain.eCommandCode.cmdWriteConnPassword Then
                            If String.IsNullOrEmpty(mNewPassword) = False Then
                                tPsw = mNewPassword
                            End If
                        End If
                        If mInfo.CommandIsEncrypt = False Then
                            tPsw = String.Empty
                        End If
                        If oPacket.DecompileData(tPsw) = False Then
                        Else
                            oData = oPacket.Data
                            ' A reply of type &H21, index &H3 is treated as an error and TimeOut
                            ' always runs. While mCheckErrCount is below 5, mSendCount is also
                            ' lowered. For example, at count 4 it becomes 5 and mSendCount drops;
                            ' at count 5 only TimeOut runs.
                            If oData.CmdType = &H21 And oData.CmdIndex = &H3 Then
                                If mCheckErrCount < 5 Then
                                    mCheckErrCount += 1
                                    '错误，重发命令
                                    mSendCount -= 1
                                End If
                                TimeOut()
                            Else
                                mInfo.EndTime = DateTime.Now
                                Dim ocmd_ret As New CommandReturn
                                ocmd_ret.SNByte = oPacket.SNByte

                                ' Example: "WriteTimeByBuf" becomes "WriteTime", so both forms
                                ' dispatch to WriteTime_Return. The trimmed name is stored, so
                                ' later packets skip this step.
                                If mCmdName.EndsWith("ByBuf") Then
                                    mCmdName = mCmdName.Substring(0, mCmdName.Length - 5)
                                End If

                                ' Late-bound call: the subclass needs a public method named
                                ' mCmdName followed by "_Return" that takes events, data and the
                                ' CommandReturn. If that method is missing, the call throws and
                                ' the Catch clears both flags.
                                CallByName(Me, mCmdName & "_Return", CallType.Method, oEvents, oData, ocmd_ret)
                                bSendNew = ocmd_ret.SendNew
                                bOver = ocmd_ret.Over
                                ' A request for a new send restarts the send counter and the send
                                ' clock.
                                If bSendNew Then
                                    mSendCount = 0
                                    mSendTime = DateTime.Now
                                End If

                            End If
                        End If
                        oData = Nothing
                        oPacket = Nothing
                        ' The exit checks the mOver field, not the bOver just set from the
                        ' handler; once it is set, the remaining packets in Rlist are not handled.
                        If mOver Then
                            Exit For
                        End If
                    Next
                Else
                    ' An undecodable or incomplete chunk clears bOver but leaves bSendNew as it
                    ' was.
                    bOver = False
                End If
            Catch ex As Exception
                bSendNew = False
                bOver = False
            End Try
        End Sub
    End Class
End Namespace
