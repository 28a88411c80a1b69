Imports System.Net.Sockets

Namespace Connect.TCPServer
''' <summary>
''' 对象池
''' </summary>
Public Class SocketAsyncEventArgsPool
    ''' <summary>
    ''' A last-in-first-out store of reusable args. Every member except Count locks on this stack.
    ''' </summary>
    Dim m_pool As Stack(Of SocketAsyncEventArgs)
    Sub New(capacity As Integer)
        m_pool = New Stack(Of SocketAsyncEventArgs)(capacity)
    End Sub
    Public Sub Push(item As SocketAsyncEventArgs)
        If item Is Nothing Then Return
        SyncLock m_pool
            ' Stops one args from being stored twice, which would hand it to two operations at the
            ' same time.
            If Not m_pool.Contains(item) Then m_pool.Push(item)
        End SyncLock
    End Sub
    Public Function Pop() As SocketAsyncEventArgs
        SyncLock m_pool
            ' Throws InvalidOperationException when empty. PopOrNew below makes a fresh args
            ' instead.
            Return m_pool.Pop()
        End SyncLock
    End Function
    Public Function PopOrNew() As SocketAsyncEventArgs
        SyncLock m_pool
            If m_pool.Count = 0 Then
                ' A new instance is returned when the pool is empty. It has no buffer assigned
                ' yet.
                Return New SocketAsyncEventArgs
            End If
            Return m_pool.Pop()
        End SyncLock
    End Function
    Public Function Count() As Integer
        Return m_pool.Count
    End Function
    Public Sub Clear()
        SyncLock m_pool
            Do While m_pool.Count > 0
                Dim args = m_pool.Pop()
                ' Each args is disposed as it is removed, so none can be reused after Clear.
                args.Dispose()
            Loop
        End SyncLock
    End Sub
End Class
End Namespace
