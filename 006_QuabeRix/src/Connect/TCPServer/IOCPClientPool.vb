Namespace Connect.TCPServer
''' <summary>
''' 对象池
''' </summary>
Public Class IOCPClientPool
    ''' <summary>
    ''' A last-in-first-out store of idle clients. Every member except Count locks on this stack.
    ''' </summary>
    Dim m_pool As Stack(Of IOCPClient)
    Sub New(capacity As Integer)
        m_pool = New Stack(Of IOCPClient)(capacity)
    End Sub
    Public Sub Push(item As IOCPClient)
        If item Is Nothing Then Return
        SyncLock m_pool
            ' Contains is a linear scan that stops the same client from being pushed twice.
            If Not m_pool.Contains(item) Then m_pool.Push(item)
        End SyncLock
    End Sub
    Public Function Pop() As IOCPClient
        SyncLock m_pool
            ' Stack.Pop throws InvalidOperationException when the stack is empty.
            Return m_pool.Pop()
        End SyncLock
    End Function
    Public Function Count() As Integer
        Return m_pool.Count
    End Function
    Public Sub Clear()
        SyncLock m_pool
            Do While m_pool.Count > 0
                Dim mClient = m_pool.Pop()
                ' Each pooled client's socket is disposed as it is removed.
                mClient.Client.Dispose()
            Loop
        End SyncLock
    End Sub
End Class
End Namespace
