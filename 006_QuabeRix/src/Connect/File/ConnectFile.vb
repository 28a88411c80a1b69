' Channel for file mode that talks to no device. Connecting and closing only set the state, and
' reading and sending do nothing, so queued commands stay in mCommands. GetData joins the data of
' every non-empty packet of every queued command, in queue order, into one byte array, and
' ClearBuff releases and drops them.
Imports QuabeRix.Server
Imports QuabeRix.Connect

Namespace Connect.File
    ''' <summary>文件通道自动连接操作</summary>
    Public Class ConnectFile
        Inherits IMConnect

        Public Overrides Function GetConnectType() As ConnectInfo.e_ConnectType
            Return ConnectInfo.e_ConnectType.OnFile
        End Function

        Protected Overrides Sub ConnectChannel(ByVal oEvents As INConnectEvent)
            mState = e_ConnState.tConnConnected
        End Sub

        Protected Overrides Sub CloseChannel()
            mState = e_ConnState.tConnClosed
        End Sub
        Protected Overrides Sub ReadBuff(ByVal oEvents As INConnectEvent)
        End Sub
        ''' <summary>
        ''' Empty, so while connected with commands queued, CheckState calls this each time and the
        ''' commands are neither sent nor removed.
        ''' </summary>
        Protected Overrides Sub SendCommand(ByVal oEvents As INConnectEvent)
        End Sub

        '清除命令缓冲区
        Public Sub ClearBuff()
            Me.ClearCommand()
        End Sub
        '获取命令缓冲区
        Public Function GetData() As Byte()
            ' 20000 is only the starting capacity; the list grows past it.
            Dim cmds As New List(Of Byte)(20000)
            Dim oComm As Command.IMCommand
            ' Each queued command is converted to IMCommand to reach GetAllPacket, so any other
            ' implementation fails the conversion; a Nothing packet list is skipped.
            For Each tmp As Command.INCommand In mCommands
                oComm = tmp
                Dim lst As List(Of Packet.IMPacketData) = oComm.GetAllPacket()
                If lst IsNot Nothing Then
                    For Each oPacket As Packet.IMPacketData In lst
                        If oPacket.DataLen > 0 Then
                            cmds.AddRange(oPacket.CmdData)
                        End If
                    Next
                End If
            Next
            Return cmds.ToArray
        End Function
    End Class
End Namespace
