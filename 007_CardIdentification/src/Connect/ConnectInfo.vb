' Describes one device endpoint and the outcome of the command addressed to it. It holds the
' connection type with its COM or IP address, the device type and serial number, timing and error
' fields, and per-command timeout and pacing settings. Channels read these values when sending,
' and they fill BeginTime, EndTime, ErrNumber and ErrDescription when a command fails or is
' stopped. Equals identifies the same device on the same port or address, and Clone copies the
' data fields but not the callback delegates. The nested enums fix the connection and device type
' numbers, and the nested delegates are public fields that callers assign directly.
Namespace Connect

    ''' <summary>
    ''' 通讯信道类
    ''' <example>
    ''' FC989  公传密码[8 Bytes] = 密码[2 Bytes] ,  密码[2 Bytes]
    ''' </example>
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ConnectInfo
        Implements ICloneable, IDisposable

        ' ''' <summary>
        ' ''' 附加参数
        ' ''' </summary>
        ' ''' <remarks></remarks>
        Private m_Desc As String
        ' ''' <summary>
        ' ''' 节点编号
        ' ''' </summary>
        ' ''' <remarks></remarks>
        Private m_ID As Long
        ''' <summary>
        ''' 节点名称
        ''' </summary>
        ''' <remarks></remarks>
        Private m_Name As String
        ''' <summary>
        ''' 用户自定义参数
        ''' </summary>
        ''' <remarks></remarks>
        Private mUserPar As Object

        ''' <summary>
        ''' MinValue marks "not yet set". The channel error paths fill BeginTime only while it still
        ''' holds MinValue, so a failed command ends up with both times.
        ''' </summary>
        Private m_EndTime As DateTime = DateTime.MinValue
        Private m_BeginTime As DateTime = DateTime.MinValue

        ''' <summary>
        ''' Filled by the channel error paths, for example "Stop Command" for a stopped command.
        ''' </summary>
        Private m_ErrDesc As String
        ''' <summary>
        ''' Filled by the channel error paths: -100 when the serial port cannot be opened, -101 when
        ''' a command is stopped.
        ''' </summary>
        Private m_ErrNum As Long

        ''' <summary>
        ''' 设备普通地址
        ''' </summary>
        ''' <remarks></remarks>
        Private mAddr As Integer
        ''' <summary>
        ''' 设备4字节序列号（十进制）
        ''' </summary>
        ''' <remarks></remarks>
        Private mSN As String
        ''' <summary>
        ''' 设备4字节序列号（十六进制）
        ''' </summary>
        ''' <remarks></remarks>
        Private mSNHEX As String
        ''' <summary>
        ''' 序列号是否为16机制
        ''' </summary>
        ''' <remarks></remarks>
        Private mSNIsHex As Boolean
        ''' <summary>
        ''' 设备类型
        ''' </summary>
        ''' <remarks></remarks>
        Private m_EquptType As e_EquptType
        ''' <summary>
        ''' 设备密码 8 Bytes
        ''' </summary>
        ''' <remarks></remarks>
        Private m_Password As String

        ''' <summary>
        ''' 通讯连接类型
        ''' </summary>
        ''' <remarks></remarks>
        Private m_ConnType As e_ConnectType

        ''' <summary>
        ''' IP地址
        ''' </summary>
        ''' <remarks></remarks>
        Private m_IP As String
        ''' <summary>
        ''' IP端口
        ''' </summary>
        ''' <remarks></remarks>
        Private m_NetPort As UShort

        ''' <summary>
        ''' 客户端句柄(Socket的 HashCode)，在作为Socket服务端的时候，用于标识客户端的唯一性
        ''' </summary>
        ''' <remarks></remarks>
        Private m_ClientHandle As Long

        ''' <summary>
        ''' COM管脚号
        ''' </summary>
        ''' <remarks></remarks>
        Private m_CommPort As Integer
        ''' <summary>
        ''' 通讯端口波特率
        ''' </summary>
        ''' <remarks></remarks>
        Private m_CommBaudrate As Long = 19200

        ''' <summary>
        ''' 连接超时间隔，单位毫秒.超时后会自动重连，无论接条多少次
        ''' </summary>
        ''' <remarks></remarks>
        Private mConnectionTimeout As Long = 8000
        ''' <summary>
        ''' 连续多少次连接失败后会停止发送数据，然后触发连接错误事件
        ''' </summary>
        ''' <remarks></remarks>
        Private mConnectionTimeoutCount As Long = 1

        ''' <summary>
        ''' 命令发送后，收到设备回应的超时时间，单位毫秒
        ''' </summary>
        ''' <remarks></remarks>
        Private mTimeOutMSEL As Long = 300
        ''' <summary>
        ''' 命令发送后，超时多少次后判断为设备操作过程中突然断电
        ''' </summary>
        ''' <remarks></remarks>
        Private mRestartCount As Long = 3
        ''' <summary>
        ''' 数据发送的数据包间隔，默认50毫秒
        ''' </summary>
        ''' <remarks></remarks>
        Private mPacketSendInterval As UShort = 50


        ''' <summary>
        ''' 数据包发送间隔，单位：毫秒
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property PacketSendInterval As UShort
            Get
                ' UShort limits the interval to 0..65535 ms. With 0 the serial channel's gap check
                ' never holds a send back, because no elapsed time is below zero.
                Return mPacketSendInterval
            End Get
            Set(value As UShort)
                mPacketSendInterval = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，命令结束时间
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EndTime As DateTime
            Get
                ' Set together with ErrNumber when a command is stopped or its channel fails.
                Return m_EndTime
            End Get
            Set(value As DateTime)
                m_EndTime = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，命令开始执行时间
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property BeginTime As DateTime
            Get
                ' Left at MinValue until something starts the command. The error paths then set it
                ' to the failure time.
                Return m_BeginTime
            End Get
            Set(value As DateTime)
                m_BeginTime = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，连接信道的连接类型
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ConnType() As e_ConnectType
            Get
                ' Chooses which address fields Equals compares. Infos of different types are never
                ' equal.
                Return m_ConnType
            End Get
            Set(ByVal value As e_ConnectType)
                m_ConnType = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，如果连接信道的连接类型是网络，设置IP地址
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property IP As String
            Get
                ' Equals compares IP only for OnTCPClient and OnUDP, and only together with
                ' NetPort.
                Return m_IP
            End Get
            Set(ByVal value As String)
                m_IP = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，IP端口号
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property NetPort As UShort
            Get
                ' Must match together with IP for OnTCPClient and OnUDP equality. UShort keeps it
                ' within 0..65535.
                Return m_NetPort
            End Get
            Set(ByVal value As UShort)
                m_NetPort = value
            End Set
        End Property

        ''' <summary>
        ''' 客户端句柄(Socket的 HashCode)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ClientHandle As Long
            Get
                ' Copied by Clone but not part of Equals.
                Return m_ClientHandle
            End Get
            Set(ByVal value As Long)
                m_ClientHandle = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，如果连接信道的连接类型是COM端口，它的端口是几
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CommPort As Integer
            Get
                ' The only address field Equals compares for OnComm. The serial channel fills it
                ' from its own Port when it reports received data.
                Return m_CommPort
            End Get
            Set(ByVal value As Integer)
                m_CommPort = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，如果连接信道的连接类型是COM端口，它的波特率是多少
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property CommBaudrate As Long
            Get
                ' Defaults to 19200. The serial channel treats 0 as 19200, and a head command
                ' whose rate differs from the open rate makes the channel reopen the port.
                Return m_CommBaudrate
            End Get
            Set(ByVal value As Long)
                m_CommBaudrate = value
            End Set
        End Property


        ''' <summary>
        ''' 获取或设置，设备类型
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property EquptType As e_EquptType
            Get
                ' Part of Equals, and also of the match StopCommand uses to pick which queued
                ' commands to stop.
                Return m_EquptType
            End Get
            Set(ByVal value As e_EquptType)
                m_EquptType = value
            End Set
        End Property

        ''' <summary>
        ''' 设备编号(十六进制字符串)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SNHex As String
            Get
                ' Only stored and cloned here. Equals compares SN, not this field.
                Return mSNHEX
            End Get
            Set(ByVal value As String)
                mSNHEX = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，设备编号是否16机制
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SNIsHex() As Boolean
            Get
                ' Stored and cloned only, and no shown code reads it.
                Return mSNIsHex
            End Get
            Set(ByVal value As Boolean)
                mSNIsHex = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，设备编号
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SN As String
            Get
                ' Compared as a plain string by Equals and StopCommand, and used as the watch-list
                ' key for a begin-watch command. So "0123" and "123" count as different devices.
                Return mSN
            End Get
            Set(ByVal value As String)
                mSN = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，设备的普通地址是几
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Addr As Integer
            Get
                ' Copied by Clone, not part of Equals.
                Return mAddr
            End Get
            Set(ByVal value As Integer)
                mAddr = value
            End Set
        End Property


        ''' <summary>
        ''' 获取或设置，设备的普通密码是多少
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Password As String
            Get
                ' Copied by Clone and set to Nothing by Dispose.
                Return m_Password
            End Get
            Set(ByVal value As String)
                m_Password = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，ID
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property ID() As Long
            Get
                ' Copied by Clone. Dispose leaves numeric fields like this one untouched.
                Return m_ID
            End Get
            Set(ByVal value As Long)
                m_ID = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，名称
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Name() As String
            Get
                ' Copied by Clone and cleared by Dispose.
                Return m_Name
            End Get
            Set(ByVal value As String)
                m_Name = value
            End Set
        End Property

        ''' <summary>
        ''' 获取或设置，附加参数
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property Desc() As String
            Get
                ' Copied by Clone and cleared by Dispose.
                Return m_Desc
            End Get
            Set(ByVal value As String)
                m_Desc = value
            End Set
        End Property


        ''' <summary>
        ''' 获取或设置，用户自定义参数
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property UserPar As Object
            Get
                Return mUserPar
            End Get
            Set(ByVal value As Object)
                mUserPar = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes mConnectionTimeout (default 8000 ms). It is stored without validation and copied
        ''' by Clone.
        ''' </summary>
        Public Property ConnectionTimeout As Long
            Get
                Return mConnectionTimeout
            End Get
            Set(value As Long)
                mConnectionTimeout = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes mConnectionTimeoutCount (default 1). It is stored without validation and copied
        ''' by Clone.
        ''' </summary>
        Public Property ConnectionTimeoutCount As Long
            Get
                Return mConnectionTimeoutCount
            End Get
            Set(value As Long)
                mConnectionTimeoutCount = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes mTimeOutMSEL (default 300 ms). It is stored without validation and copied by
        ''' Clone.
        ''' </summary>
        Public Property TimeOutMSEL As Long
            Get
                Return mTimeOutMSEL
            End Get
            Set(value As Long)
                mTimeOutMSEL = value
            End Set
        End Property

        ''' <summary>
        ''' Exposes mRestartCount (default 3). It is stored without validation and copied by Clone.
        ''' </summary>
        Public Property RestartCount As Long
            Get
                Return mRestartCount
            End Get
            Set(value As Long)
                mRestartCount = value
            End Set
        End Property

        ''' <summary>
        ''' Written with EndTime by the channel error paths before the ConnectError event is raised,
        ''' so handlers can read it.
        ''' </summary>
        Public Property ErrDescription As String
            Get
                Return m_ErrDesc
            End Get
            Set(value As String)
                m_ErrDesc = value
            End Set
        End Property
        ''' <summary>
        ''' Holds the error code set by the channel, and is copied by Clone.
        ''' </summary>
        Public Property ErrNumber As Long
            Get
                Return m_ErrNum
            End Get
            Set(value As Long)
                m_ErrNum = value
            End Set
        End Property


        ''' <summary>
        ''' 返回是否为广播命令
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property UDPBroadcast As Boolean

        ''' <summary>
        ''' Two infos are equal when the connection type matches, the address for that type matches,
        ''' and device type and SN match. Example: two OnComm infos on port 3 with the same device
        ''' type and SN "123" are equal even if their baud rates differ.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            Dim oInfo As ConnectInfo
            ' obj must be a ConnectInfo. CType raises InvalidCastException for any other type.
            oInfo = CType(obj, ConnectInfo)


            If oInfo.ConnType = ConnType Then
                Select Case oInfo.ConnType
                    Case e_ConnectType.OnComm
                        'COM管脚号是否相同
                        If oInfo.CommPort <> CommPort Then Return False
                    Case e_ConnectType.OnTCPClient
                        'IP和端口是否相同
                        If Not (oInfo.IP = IP And oInfo.NetPort = NetPort) Then Return False
                    Case e_ConnectType.OnUDP
                        'IP和端口是否相同
                        If Not (oInfo.IP = IP And oInfo.NetPort = NetPort) Then Return False
                    ' For OnTCPServer, OnFile, OnIOCPTCPServer and OnIOCPClient the result is
                    ' True only when the instance is compared with itself.
                    Case Else
                        Return Object.ReferenceEquals(oInfo, Me)
                End Select

                '设备类型是否相同
                If oInfo.EquptType <> EquptType Then Return False

                'sn是否相同
                If oInfo.SN <> SN Then Return False

                ' Reached only for OnComm, OnTCPClient and OnUDP after every compared field
                ' matched.
                Return True
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Copies the connection and device fields and the error state. UserPar, UDPBroadcast
        ''' and the callback fields are not copied. The clone has UDPBroadcast False, no user
        ''' parameter and no callbacks.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone

            Dim oInfo As ConnectInfo
            oInfo = New ConnectInfo

            oInfo.m_Desc = m_Desc
            oInfo.m_ID = m_ID
            oInfo.m_Name = m_Name


            ' Timing and error state go with the clone, so it reports the same BeginTime, EndTime
            ' and error as its source.
            oInfo.m_EndTime = m_EndTime
            oInfo.m_BeginTime = m_BeginTime
            oInfo.m_ErrDesc = m_ErrDesc
            oInfo.m_ErrNum = m_ErrNum

            oInfo.mAddr = mAddr
            ' Pacing and timeout settings are copied too, so a cloned info sends with the same
            ' interval and limits.
            oInfo.mPacketSendInterval = mPacketSendInterval
            oInfo.mSN = mSN
            oInfo.mSNHEX = mSNHEX
            oInfo.mSNIsHex = mSNIsHex

            oInfo.m_EquptType = m_EquptType
            oInfo.m_Password = m_Password

            oInfo.m_ConnType = m_ConnType
            oInfo.m_IP = m_IP
            oInfo.m_NetPort = m_NetPort
            oInfo.m_CommPort = m_CommPort
            oInfo.m_CommBaudrate = m_CommBaudrate


            oInfo.mConnectionTimeout = mConnectionTimeout
            oInfo.mConnectionTimeoutCount = mConnectionTimeoutCount
            oInfo.mTimeOutMSEL = mTimeOutMSEL
            oInfo.mRestartCount = mRestartCount


            ' ClientHandle is copied through its property, while the other fields are assigned
            ' directly.
            oInfo.ClientHandle = ClientHandle

            Return oInfo
        End Function


#Region " IDisposable Support "
        ' 检测冗余的调用
        Private disposedValue As Boolean
        ' 为正确实现 Dispose，请添加一个或多个重载，
        '具有将执行对象清理的非托管资源的类
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' The clearing happens on the first call when disposing is True. disposedValue is set
            ' whatever the argument, so any later call does nothing.
            If Not Me.disposedValue Then
                ' 首先释放资源，通过确定类型
                If disposing Then
                    ' Setting the delegate fields to Nothing drops the references to the handler
                    ' targets that callers assigned.
                    CommandTimeout = Nothing
                    PasswordError = Nothing
                    CommandAchieve = Nothing
                    SendProcess = Nothing
                    ConnectError = Nothing

                    ' Only reference-type fields are cleared, and numeric fields keep their values
                    ' after Dispose.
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

        ' 此代码正确实现该 Dispose 模式。
        ''' <summary>
        ''' 释放资源
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' 不要更改它。请将清理代码置入上面的 Dispose(ByVal disposing As Boolean)中。
            Me.Dispose(True)
        End Sub

#End Region


        ''' <summary>
        ''' 连接类型
        ''' </summary>
        ''' <remarks></remarks>
        Public Enum e_ConnectType
            ''' <summary>
            ''' Equals compares addresses only for OnComm, OnTCPClient and OnUDP. The numbers are
            ''' what the channels return from GetConnectType and store in ConnType.
            ''' </summary>
            OnComm = 0
            OnTCPClient = 1
            OnTCPServer = 2
            OnUDP = 3
            OnFile = 4
            OnIOCPTCPServer = 5
            OnIOCPClient = 6
        End Enum


        ''' <summary>
        ''' 设备类型
        ''' </summary>
        ''' <remarks></remarks>
        <CLSCompliant(False)>
        Public Enum e_EquptType
            ''' <summary>
            ''' Numbering starts at 9 and then runs from 32 to 43. Equals and StopCommand compare
            ''' these numbers, so renumbering changes which devices match.
            ''' </summary>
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

            FC989M = 42

            FC2816M = 43
        End Enum

#Region "事件命令定义"

        ''' <summary>
        ''' 命令超时事件
        ''' </summary>
        ''' <param name="oInfo"></param>
        ''' <param name="iCommandCode">触发事件的命令代码</param>
        ''' <param name="iStep">超时的次数</param>
        ''' <param name="oValue">命令所对应的命令参数，可通过获取命令参数了解命令的具体含义</param>
        ''' <remarks></remarks>
        Public Delegate Sub DegCommandTimeout(ByVal oInfo As ConnectInfo _
                                        , ByVal iCommandCode As Integer _
                                        , ByVal iStep As Integer _
                                        , ByVal oValue As Object)
        ''' <summary>
        ''' A public delegate field, not an event. Plain assignment replaces any earlier handler,
        ''' and Clone leaves it Nothing on the copy.
        ''' </summary>
        Public CommandTimeout As DegCommandTimeout

        ''' <summary>
        ''' 密码错误事件
        ''' </summary>
        ''' <param name="oInfo"></param>
        ''' <param name="iCommandCode">触发事件的命令代码</param>
        ''' <param name="oValue">命令所对应的命令参数，可通过获取命令参数了解命令的具体含义</param>
        ''' <remarks></remarks>
        Public Delegate Sub DegPasswordError(ByVal oInfo As ConnectInfo _
                                        , ByVal iCommandCode As Integer _
                                        , ByVal oValue As Object)
        ''' <summary>
        ''' Public field assigned by callers. It is cleared by Dispose and not copied by Clone.
        ''' </summary>
        Public PasswordError As DegPasswordError

        ''' <summary>
        ''' 命令完成事件
        ''' </summary>
        ''' <param name="oInfo"></param>
        ''' <param name="iCommandCode">触发事件的命令代码</param>
        ''' <param name="oValue">命令所对应的命令参数，可通过获取命令参数了解命令的具体含义</param>
        ''' <remarks></remarks>
        Public Delegate Sub DegCommandAchieve(ByVal oInfo As ConnectInfo _
                                         , ByVal iCommandCode As Integer _
                                         , ByVal oValue As Object)
        ''' <summary>
        ''' Public field assigned by callers. It is cleared by Dispose and not copied by Clone.
        ''' </summary>
        Public CommandAchieve As DegCommandAchieve

        ''' <summary>
        ''' 命令发送进度事件
        ''' </summary>
        ''' <param name="oInfo"></param>
        ''' <param name="iCommandCode">触发事件的命令代码</param>
        ''' <param name="iProcessValue">发送进度值</param>
        ''' <param name="iProcessMax">发送进度最大</param>
        ''' <remarks></remarks>
        Public Delegate Sub DegSendProcess(ByVal oInfo As ConnectInfo _
                                     , ByVal iCommandCode As Integer _
                                     , ByVal iProcessValue As Long _
                                     , ByVal iProcessMax As Long)
        ''' <summary>
        ''' Progress is passed as value and maximum, both Long, so the handler computes any ratio
        ''' itself.
        ''' </summary>
        Public SendProcess As DegSendProcess

        ''' <summary>
        ''' 命令错误事件
        ''' </summary>
        ''' <param name="oInfo"></param>
        ''' <param name="iCommandCode">触发事件的命令代码</param>
        ''' <param name="oValue">命令所对应的命令参数，可通过获取命令参数了解命令的具体含义</param>
        ''' <remarks></remarks>
        Public Delegate Sub DegConnectError(ByVal oInfo As ConnectInfo _
                                        , ByVal iCommandCode As Integer _
                                        , ByVal oValue As Object)
        ''' <summary>
        ''' Public field assigned by callers. It is cleared by Dispose and not copied by Clone.
        ''' </summary>
        Public ConnectError As DegConnectError


#End Region

    End Class

End Namespace
