''' <summary>
''' Holds the details of one connection event as settable properties: the connection info, raw byte
''' payload, event kind, command code, transfer progress and an extra parameter. Every property
''' simply stores or returns its backing field, with no checks or conversions, so callers can set
''' and read them in any order.
''' </summary>
Public Class ConnectEvnet
    Private mInfo As Connect.ConnectInfo
    Private mEventData() As Byte
    Private mEventType As Integer
    Private mCommandCode As Integer
    Private mProcessValue As Long
    Private mProcessMax As Long
    Private mParValue As Object
    ''' <summary>
    ''' Event kinds numbered 0 to 8. EventType stores a plain Integer, so a member must be converted
    ''' to be stored, e.g. CInt(eEventType.eSendProcess) gives 4, and any other integer is also
    ''' accepted.
    ''' </summary>
    Public Enum eEventType As Integer
        '接收到数据
        eDataArrivalEvent = 0
        '发送数据
        eSendEvent = 1
        '命令超时
        eCommandTimeout = 2
        '命令完成
        eCommandAchieve = 3
        '发送进度通知
        eSendProcess = 4
        '连接错误事件
        eConnectError = 5
        '解释文本事件
        eDecompileText = 6
        '会看
        eWatchEvent = 7
        '密码错误
        ePasswordError = 8
    End Enum


    Public Property ConnInfo() As Connect.ConnectInfo
        Get
            Return mInfo
        End Get
        Set(ByVal value As Connect.ConnectInfo)
            mInfo = value
        End Set
    End Property

    Public Property EventData() As Byte()
        Get
            ' Returns the same array reference that was set, so changing its bytes changes the
            ' data this event carries.
            Return mEventData
        End Get
        Set(ByVal value() As Byte)
            mEventData = value
        End Set
    End Property

    Public Property EventType() As Integer
        Get
            Return mEventType
        End Get
        Set(ByVal value As Integer)
            mEventType = value
        End Set
    End Property
    ''' <summary>
    ''' 命令代号
    ''' </summary>

    Public Property CommandCode() As Integer
        Get
            Return mCommandCode
        End Get
        Set(ByVal value As Integer)
            mCommandCode = value
        End Set
    End Property
    ''' <summary>
    ''' 传输流程进度
    ''' </summary>
    Public Property ProcessValue() As Long
        Get
            Return mProcessValue
        End Get
        Set(ByVal value As Long)
            mProcessValue = value
        End Set
    End Property

    Public Property ProcessMax() As Long
        Get
            ' Not checked against ProcessValue, so a percentage such as ProcessValue * 100 \
            ' ProcessMax must first guard against ProcessMax being 0.
            Return mProcessMax
        End Get
        Set(ByVal value As Long)
            mProcessMax = value
        End Set
    End Property

    ''' <summary>
    '''  事件的时规定传递的参数
    ''' </summary>
    Public Property ParValue() As Object
        Get
            ' Typed as Object, so a reader must cast it back to the type that was stored.
            Return mParValue
        End Get
        Set(ByVal value As Object)
            mParValue = value
        End Set
    End Property

End Class
