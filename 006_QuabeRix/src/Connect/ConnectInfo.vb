' Holds the addressing and settings for one device connection: connection kind, serial port and
' baud, IP and port, device address, serial number, equipment type and password, plus timing,
' error and callback fields. Commands carry one as ConnInfo. ConnectSerialPort reads CommBaudrate
' and PacketSendInterval from the head command's info. IMConnect writes ErrNumber, ErrDescription,
' BeginTime and EndTime into it before raising a connect error, and matches commands by EquptType
' and SN. Equals compares connection kind, address, equipment type and SN, Clone copies the value
' fields into a new instance, and Dispose drops the callbacks and strings.
Namespace Connect
    ''' <summary>
    ''' 连接信息
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ConnectInfo
        Implements ICloneable, IDisposable

#Region "连接设备类型定义"
        ''' <summary>
        ''' Numbered 0 to 6. ConnectSerialPort reports OnComm and ConnectFile reports OnFile. Equals
        ''' compares OnComm, OnTCPClient and OnUDP infos by address, but any other kind only by
        ''' reference.
        ''' </summary>
        Public Enum e_ConnectType
            '通道连接方式
            ''' <summary>串口方式，连接串口设备</summary>
            OnComm = 0
            ''' <summary>网络连接客户端，连接设备</summary>
            OnTCPClient = 1
            ''' <summary>网络连接服务器端，接收来自设备的连接请求</summary>
            OnTCPServer = 2
            ''' <summary>网络UDP方式，连接互联网设备</summary>
            OnUDP = 3
            ''' <summary>离线文件方式，数据全部采用离线文件生成</summary>
            OnFile = 4
            ''' <summary>网络连接服务器端，接收来自设备的连接请求,IOCP方式</summary>
            OnIOCPTCPServer = 5
            ''' <summary>网络连接客户端，连接设备,IOCP方式</summary>
            OnIOCPClient = 6
        End Enum
#End Region

#Region "操作类型定义"
        ''' <summary>
        ''' Codes are explicit and sparse, 9 and then 32 to 42. IMConnect hands a command's type to
        ''' the command watch in AddCommand and matches it in StopCommand, and Equals requires it to
        ''' be equal.
        ''' </summary>
        Public Enum e_EquptType
            FC8832 = 9
            POS = 32
            Water = 33
            SafeHouse = 34
            BluetoothReader = 35
            LANConverter = 36
            FC8900 = 37
            ByteData = 38
            FC532M = 39
            AutoTestControl = 40
            RALVIRIO = 41
            LANConverterV2 = 42
        End Enum
#End Region

        ''' <summary>
        ''' Every callback signature receives this info and a command code; the timeout one adds a
        ''' step, and the progress one adds a current and a maximum value as Long.
        ''' </summary>
        Public Delegate Sub DegCommandAchieve(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, ByVal oValue As Object)
        Public Delegate Sub DegCommandTimeout(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, ByVal iStep As Integer, ByVal oValue As Object)
        Public Delegate Sub DegPasswordError(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, ByVal oValue As Object)
        Public Delegate Sub DegSendProcess(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, ByVal iProcessValue As Long, ByVal iProcessMax As Long)
        Public Delegate Sub DegConnectError(ByVal oInfo As ConnectInfo, ByVal iCommandCode As Integer, ByVal oValue As Object)
        Public CommandIsEncrypt As Boolean
        ''' <summary>
        ''' Public delegate fields set directly by callers; Dispose sets each back to Nothing.
        ''' </summary>
        Public CommandTimeout As DegCommandTimeout
        Public PasswordError As DegPasswordError
        Public CommandAchieve As DegCommandAchieve
        Public SendProcess As DegSendProcess
        Public ConnectError As DegConnectError
        Private m_Desc As String   '通道描述
        Private m_ID As Long       '系统序号(服务器专用)
        Private m_Name As String   '连接名称(服务器专用)
        ''' <summary>
        ''' Opaque to this class: carried as is and dropped by Dispose.
        ''' </summary>
        Private mUserPar As Object '用户参数

        Public Sub New()
            ' Assigning Nothing to a Date yields Date.MinValue, the value the error paths of
            ' IMConnect test before stamping BeginTime.
            m_BeginTime = Nothing
            m_EndTime = Nothing
        End Sub

        Private m_EndTime As Date
        Private m_BeginTime As Date
        ''' <summary>
        ''' The error fields are written by IMConnect.StopCommand and RaiseErrEvent just before a
        ''' connect error is raised, so handlers read the cause here.
        ''' </summary>
        Private m_ErrDesc As String   '错误描述(服务器专用)
        Private m_ErrNum As Long      '错误代码(服务器专用)
        Private mAddr As Integer      '设备地址
        ''' <summary>
        ''' SN is the key Equals compares, StopCommand uses to pick commands, and
        ''' CheckChannelWatchStatus looks up in the watch list.
        ''' </summary>
        Private mSN As String         '设备序列号
        Private mSNHEX As String      '设备序列号HEX
        Private mSNIsHex As Boolean   '序列号是否是Hex格式
        Private m_EquptType As e_EquptType '设备类型
        Private m_Password As String  '通讯密码
        ''' <summary>通道连接方法</summary>
        Private m_ConnType As e_ConnectType
        Private m_IP As String        '设备的IP
        ''' <summary>
        ''' UInt16 keeps the port within 0 to 65535.
        ''' </summary>
        Private m_NetPort As UInt16   '设备的端口
        ''' <summary>客户端的通道号</summary>
        Private m_ClientHandle As Long
        ''' <summary>
        ''' Compared by Equals for OnComm infos; ConnectSerialPort fills it from the channel's port
        ''' number on received data.
        ''' </summary>
        Private m_CommPort As Integer 'COM端口号
        ''' <summary>
        ''' ConnectSerialPort treats 0 as 19200 too, so both values open the port at the same rate.
        ''' </summary>
        Private m_CommBaudrate As Long = 19200 'COM波特率
        ''' <summary>
        ''' Defaults are 8000, 1, 300 and 3; Clone copies all four, and nothing in this class reads
        ''' them.
        ''' </summary>
        Private mConnectionTimeout As Long = 8000     ' '等待连接超时时间毫秒
        Private mConnectionTimeoutCount As Long = 1  '  '连接超时重试次数
        Private mTimeOutMSEL As Long = 300            '超时重试次数
        Private mRestartCount As Long = 3             '重启重试次数
        ''' <summary>获取或者设置数据包发送的时间间隔</summary>
        Private mPacketSendInterval As UInt16 = 50
        ''' <summary>获取或者设置数据包发送的时间间隔</summary>
        ''' <value>UInt16</value>
        ''' <returns>UInt16</returns>
        Public Property PacketSendInterval As UInt16
            Get
                ' ConnectSerialPort.SendCommand compares the milliseconds elapsed since the last
                ' send or reply with this value; with 0 the check does not hold a send back.
                Return mPacketSendInterval
            End Get
            Set(ByVal value As UInt16)
                mPacketSendInterval = value
            End Set
        End Property

#Region "属性定义"
        ''' <summary>获取或者设置命令结束的时间</summary>
        ''' <value>命令结束的时间</value>
        ''' <returns>命令结束的时间</returns>
        Public Property EndTime() As Date
            Get
                ' IMConnect sets this to Date.Now whenever it stops or fails a command.
                Return m_EndTime
            End Get
            Set(ByVal value As Date)
                m_EndTime = value
            End Set
        End Property
        ''' <summary>获取或者设置命令开始的时间</summary>
        ''' <value>命令开始的时间</value>
        ''' <returns>命令开始的时间</returns>
        Public Property BeginTime() As Date
            Get
                ' Stays MinValue until set; the error paths of IMConnect fill it with Date.Now
                ' only while it is still MinValue, so an earlier start time is kept.
                Return m_BeginTime
            End Get
            Set(ByVal value As Date)
                m_BeginTime = value
            End Set
        End Property


        ''' <summary>获取或者设置通道连接方法</summary>
        ''' <value>e_ConnectType</value>
        ''' <returns>e_ConnectType</returns>
        Public Property ConnType() As e_ConnectType
            Get
                ' Selects which comparison Equals uses; infos of different kinds never compare
                ' equal.
                Return m_ConnType
            End Get
            Set(ByVal value As e_ConnectType)
                m_ConnType = value
            End Set
        End Property

        ''' <summary>获取或者设置网络通道的IP地址</summary>
        ''' <value>密钥通道IP地址</value>
        ''' <returns>密钥通道IP地址</returns>
        Public Property IP() As String
            Get
                ' Together with NetPort, this is the address Equals compares for TCP client and
                ' UDP infos.
                Return m_IP
            End Get
            Set(ByVal value As String)
                m_IP = value
            End Set
        End Property

        ''' <summary>获取或者设置密钥通道端口</summary>
        ''' <value>密钥通道端口</value>
        ''' <returns>密钥通道端口</returns>
        Public Property NetPort() As UInt16
            Get
                Return m_NetPort
            End Get
            Set(ByVal value As UInt16)
                m_NetPort = value
            End Set
        End Property
        ''' <summary>客户端通道号(服务器专用)</summary>
        ''' <value>长整形</value>
        ''' <returns>长整形</returns>
        ''' <remarks></remarks>
        Public Property ClientHandle() As Long
            Get
                ' Copied by Clone through the property rather than the field; nothing else here
                ' reads it.
                Return m_ClientHandle
            End Get
            Set(ByVal value As Long)
                m_ClientHandle = value
            End Set
        End Property
        ''' <summary>获取密钥通道的对应的串口号</summary>
        ''' <value>串口号</value>
        ''' <returns>串口号</returns>
        Public Property CommPort() As Integer
            Get
                Return m_CommPort
            End Get
            Set(ByVal value As Integer)
                m_CommPort = value
            End Set
        End Property

        ''' <summary>获取密钥通道的波特率</summary>
        ''' <value>波特率</value>
        ''' <returns>波特率</returns>
        Public Property CommBaudrate() As Long
            Get
                ' Long, while SerialPort.BaudRate is Integer; ConnectSerialPort assigns it
                ' directly, so a value beyond the Integer range raises an overflow there.
                Return m_CommBaudrate
            End Get
            Set(ByVal value As Long)
                m_CommBaudrate = value
            End Set
        End Property

        ''' <summary>获取设备类型</summary>
        ''' <value>设备类型</value>
        ''' <returns>设备类型</returns>
        Public Property EquptType() As e_EquptType
            Get
                ' Equals requires equal types, and StopCommand stops only commands whose type and
                ' SN both match.
                Return m_EquptType
            End Get
            Set(ByVal value As e_EquptType)
                m_EquptType = value
            End Set
        End Property
        ''' <summary>获取或者设置密钥设备的十六进制序列号</summary>
        ''' <value>密钥设备的十六进制序列号</value>
        ''' <returns>密钥设备的十六进制序列号</returns>
        Public Property SNHex() As String
            Get
                ' Stored and copied only; Equals ignores SNHex and SNIsHex and compares SN alone.
                Return mSNHEX
            End Get
            Set(ByVal value As String)
                mSNHEX = value
            End Set
        End Property
        ''' <summary>SN是否是采用Hex数组传递</summary>
        ''' <value>Boolean</value>
        ''' <returns>Boolean</returns>
        Public Property SNIsHex() As Boolean
            Get
                Return mSNIsHex
            End Get
            Set(ByVal value As Boolean)
                mSNIsHex = value
            End Set
        End Property
        ''' <summary>获取或者设置密钥设备的十进制序列号</summary>
        ''' <value>密钥设备的十进制序列号</value>
        ''' <returns>密钥设备的十进制序列号</returns>
        Public Property SN() As String
            Get
                Return mSN
            End Get
            Set(ByVal value As String)
                mSN = value
            End Set
        End Property

        ''' <summary>获取密钥设备的地址</summary>
        ''' <value>无</value>
        ''' <returns>密钥设备的地址</returns>
        Public Property Addr() As Integer
            Get
                ' Not part of Equals: two infos that differ only in Addr compare equal.
                Return mAddr
            End Get
            Set(ByVal value As Integer)
                mAddr = value
            End Set
        End Property

        ''' <summary>获取设置密码(16进制串)</summary>
        ''' <value>密码(16进制串)</value>
        ''' <returns>密码(16进制串)</returns>
        ''' <remarks> </remarks>
        Public Property Password() As String
            Get
                ' Copied by Clone and cleared by Dispose.
                Return m_Password
            End Get
            Set(ByVal value As String)
                m_Password = value
            End Set
        End Property

        ''' <summary>获取或者设置连接信息系统序号(服务器专用)</summary>
        ''' <value>系统序号</value>
        ''' <returns>系统序号</returns>
        Public Property ID() As Long
            Get
                ' Kept by Dispose, which clears only reference fields.
                Return m_ID
            End Get
            Set(ByVal value As Long)
                m_ID = value
            End Set
        End Property

        ''' <summary>获取或者设置连接信息连接名称(服务器专用)</summary>
        ''' <value>连接名称</value>
        ''' <returns>连接名称</returns>
        Public Property Name() As String
            Get
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property

        ''' <summary>获取或者设置通道描述</summary>
        ''' <value>通道描述</value>
        ''' <returns>通道描述</returns>
        Public Property Desc() As String
            Get
                Return m_Desc
            End Get
            Set(ByVal oValue As String)
                m_Desc = oValue
            End Set
        End Property

        ''' <summary>获取或者设置用户参数</summary>
        ''' <value>Object</value>
        ''' <returns>Object</returns>
        Public Property UserPar() As Object
            Get
                Return mUserPar
            End Get
            Set(ByVal oValue As Object)
                mUserPar = oValue
            End Set
        End Property

        ''' <summary>获取或者设置等待通道建立的超时时间，单位毫秒</summary>
        ''' <value>Long</value>
        ''' <returns>Long</returns>
        Public Property ConnectionTimeout() As Long
            Get
                ' Value settings such as this survive Dispose and are copied by Clone.
                Return mConnectionTimeout
            End Get
            Set(ByVal value As Long)
                mConnectionTimeout = value
            End Set
        End Property

        ''' <summary>获取或者设置连接错误时重试的次数</summary>
        ''' <value>Long</value>
        ''' <returns>Long</returns>
        Public Property ConnectionTimeoutCount() As Long
            Get
                Return mConnectionTimeoutCount
            End Get
            Set(ByVal value As Long)
                mConnectionTimeoutCount = value
            End Set
        End Property

        ''' <summary>获取或者设置超时时间</summary>
        ''' <value>Long</value>
        ''' <returns>Long</returns>
        Public Property TimeOutMSEL() As Long
            Get
                Return mTimeOutMSEL
            End Get
            Set(ByVal value As Long)
                mTimeOutMSEL = value
            End Set
        End Property

        ''' <summary>获取或者设置重试次数</summary>
        ''' <value>Long</value>
        ''' <returns>Long</returns>
        Public Property RestartCount() As Long
            Get
                Return mRestartCount
            End Get
            Set(ByVal value As Long)
                mRestartCount = value
            End Set
        End Property

        ''' <summary>获取或者设置错误描述(服务器专用)</summary>
        ''' <value>错误描述</value>
        ''' <returns>错误描述</returns>
        Public Property ErrDescription() As String
            Get
                Return m_ErrDesc
            End Get
            Set(ByVal value As String)
                m_ErrDesc = value
            End Set
        End Property

        ''' <summary>获取或者设置错误代码(服务器专用)</summary>
        ''' <value>长整型</value>
        ''' <returns>长整型</returns>
        Public Property ErrNumber() As Long
            Get
                ' IMConnect stores an INCommand error code here: errStop when a command is
                ' stopped, or errPort from the serial channel.
                Return m_ErrNum
            End Get
            Set(ByVal value As Long)
                m_ErrNum = value
            End Set
        End Property

        ''' <summary>获取或者设置UDP是否是广播方式，如果是广播方式，则不等待返回</summary>
        ''' <value>Boolean</value>
        ''' <returns>Boolean</returns>
        Public Property UDPBroadcast As Boolean

#End Region


        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As ConnectInfo = obj
            ' Two infos are equal only with the same connection kind, address, equipment type and
            ' SN. A serial address is the port alone, so baud rate is ignored, while TCP client
            ' and UDP compare IP and NetPort. Any other kind matches only the same instance.
            If other.ConnType = Me.ConnType Then
                Select Case other.ConnType
                    Case e_ConnectType.OnComm
                        If other.CommPort <> Me.CommPort Then Return False
                        Exit Select
                    Case e_ConnectType.OnTCPClient
                        ' And is the VB operator that does not short-circuit, so both comparisons
                        ' run; for Booleans the result matches AndAlso.
                        If Not (other.IP = Me.IP And other.NetPort = Me.NetPort) Then Return False
                        Exit Select
                    Case e_ConnectType.OnUDP
                        If Not (other.IP = Me.IP And other.NetPort = Me.NetPort) Then Return False
                        Exit Select
                    Case Else
                        ' For any other kind, equal fields are not enough: only the same object
                        ' matches, and type and SN are not checked.
                        Return Object.ReferenceEquals(other, Me)
                End Select
                ' Reached only for the three address-compared kinds once the address matched. Two
                ' OnComm infos on port 3, one at 9600 and one at 19200 baud, with the same type
                ' and SN, are equal.
                If other.EquptType <> Me.EquptType Then Return False
                If other.SN <> Me.SN Then Return False
                Return True
            End If
            Return False
        End Function

#Region "Clone功能"

        ''' <summary>Clone</summary>
        ''' <returns>Object</returns>
        Public Function Clone() As Object Implements ICloneable.Clone
            ' Returns a new instance with copied values. Callbacks, UserPar, CommandIsEncrypt and
            ' UDPBroadcast are not copied.
            Dim oInfo As New ConnectInfo
            ' The private fields of the new instance are set directly, which VB allows within the
            ' same class.
            With oInfo
                .m_Desc = Me.m_Desc
                .m_ID = Me.m_ID
                .m_Name = Me.m_Name
                .m_EndTime = Me.m_EndTime
                .m_BeginTime = Me.m_BeginTime
                .m_ErrDesc = Me.m_ErrDesc
                .m_ErrNum = Me.m_ErrNum
                .mAddr = Me.mAddr
                .mPacketSendInterval = Me.mPacketSendInterval
                .mSN = Me.mSN
                .mSNHEX = Me.mSNHEX
                .mSNIsHex = Me.mSNIsHex
                .m_EquptType = Me.m_EquptType
                .m_Password = Me.m_Password
                .m_ConnType = Me.m_ConnType
                .m_IP = Me.m_IP
                .m_NetPort = Me.m_NetPort
                .m_CommPort = Me.m_CommPort
                .m_CommBaudrate = Me.m_CommBaudrate
                .mConnectionTimeout = Me.mConnectionTimeout
                .mConnectionTimeoutCount = Me.mConnectionTimeoutCount
                .mTimeOutMSEL = Me.mTimeOutMSEL
                .mRestartCount = Me.mRestartCount
                .ClientHandle = Me.ClientHandle
            End With
            Return oInfo
        End Function
#End Region

        Private disposedValue As Boolean

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' References are cleared only when disposing is True, and the flag is set either way,
            ' so a second call does nothing. Value fields keep their values, so a disposed info
            ' still reports its ports and numbers.
            If Not Me.disposedValue Then
                If disposing Then
                    CommandTimeout = Nothing
                    PasswordError = Nothing
                    CommandAchieve = Nothing
                    SendProcess = Nothing
                    ConnectError = Nothing
                    mUserPar = Nothing
                    m_Desc = Nothing
                    m_Name = Nothing
                    m_ErrDesc = Nothing
                    mSN = Nothing
                    mSNHEX = Nothing
                    m_Password = Nothing
                    m_IP = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub


        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub
    End Class
End Namespace
