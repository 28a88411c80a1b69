Imports CardIdentification.Connect

''' <summary>
''' Carrier passed with connection events. It holds the connection, the event type, the command
''' code and any raw bytes, progress values or result object.
''' </summary>
Public Class ConnectEvnet

#Region "事件类型"

    ''' <summary>
    ''' EventType stores these values as a plain Integer, so existing members must keep their
    ''' numbers.
    ''' </summary>
    Public Enum e_ConnectEventType As Integer
        ''' <summary>
        ''' 读到数据事件
        ''' </summary>
        ''' <remarks></remarks>
        tDataArrival = 0
        ''' <summary>
        ''' 发送数据事件
        ''' </summary>
        ''' <remarks></remarks>
        tSend = 1
        ''' <summary>
        ''' 命令块超时事件
        ''' </summary>
        ''' <remarks></remarks>
        tCommandTimeout = 2
        ''' <summary>
        ''' 命令块完成动作事件(成功或失败)
        ''' </summary>
        ''' <remarks></remarks>
        tCommandAchieve = 3

        ''' <summary>
        ''' 发送文件过程事件
        ''' </summary>
        ''' <remarks></remarks>
        tSendProcess = 4

        ''' <summary>
        ''' 连接事件
        ''' </summary>
        ''' <remarks></remarks>
        tConnectError = 5

        ''' <summary>
        ''' 二进制转文本事件
        ''' </summary>
        ''' <remarks></remarks>
        tDecompile = 6

        ''' <summary>
        ''' 监视事件
        ''' </summary>
        ''' <remarks></remarks>
        tWatchEvent = 7

        ''' <summary>
        ''' 密码错误
        ''' </summary>
        ''' <remarks></remarks>
        tPasswordError = 8


    End Enum

#End Region


    Private mInfo As ConnectInfo
    Private mEventData() As Byte
    ''' <summary>
    ''' Holds an e_ConnectEventType value as Integer. Nothing here limits it to the defined members.
    ''' </summary>
    Private mEventType As Integer
    Private mCommandCode As Integer

    ''' <summary>
    ''' The fields are Long, but they are written only through Integer setters. The stored value
    ''' therefore always stays within Integer range, and the getters' narrowing cannot overflow.
    ''' </summary>
    Private mProcessValue As Long
    Private mProcessMax As Long
    Private mParValue As Object


    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' 连接信息
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ConnInfo() As ConnectInfo
        Get
            Return mInfo
        End Get
        Set(ByVal value As ConnectInfo)
            mInfo = value
        End Set
    End Property


    ''' <summary>
    ''' 事件数据
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EventData() As Byte()
        Get
            Return mEventData
        End Get
        Set(ByVal value As Byte())
            ' Stores the caller's array reference, so later changes to that array show through
            ' this property.
            mEventData = value
        End Set
    End Property


    ''' <summary>
    ''' 事件类型
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EventType() As Integer
        Get
            Return mEventType
        End Get
        Set(ByVal value As Integer)
            mEventType = value
        End Set
    End Property


    ''' <summary>
    ''' 命令代码
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CommandCode() As Integer
        Get
            Return mCommandCode
        End Get
        Set(ByVal value As Integer)
            mCommandCode = value
        End Set
    End Property


    ''' <summary>
    ''' 进度值
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ProcessValue() As Integer
        Get
            Return mProcessValue
        End Get
        Set(ByVal value As Integer)
            mProcessValue = value
        End Set
    End Property


    ''' <summary>
    ''' 进度的最大值
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' 主要用于命令发包完成后超时命令包的处理
    ''' </remarks>
    Public Property ProcessMax() As Integer
        Get
            Return mProcessMax
        End Get
        Set(ByVal value As Integer)
            mProcessMax = value
        End Set
    End Property


    ''' <summary>
    ''' 传出变量
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ParValue() As Object
        Get
            ' The value is untyped, so readers must know from CommandCode which type to cast
            ' it to.
            Return mParValue
        End Get
        Set(ByVal value As Object)
            mParValue = value
        End Set
    End Property


End Class
