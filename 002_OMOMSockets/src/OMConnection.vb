''' <summary>
''' One connection, as the server's users see it: data before login goes to the
''' ProcessAnonymousDataDeligate, data after it is raised as Received. Sends go through a FIFO
''' write queue, in which the message being sent still counts until the next is pulled.
''' </summary>
Public MustInherit Class OMConnection
    Public Delegate Sub ProcessAnonymousDataDeligate(ByVal s As OMConnection, ByVal b() As Byte)

    Public Event Received(ByVal s As OMConnection, ByVal b() As Byte)
    Public Event Disconnected(ByVal s As OMConnection, ByVal e As EventArgs)

    Public Property Authenticated As Boolean
    Public Property AnonymousConnectionId As Long

    Private ReadOnly _writeQueue As New Queue(Of OM.OMCommon.Message)
    Private _sending As Boolean
    Private _disconnectRaised As Boolean

    Public MustOverride Function RemoteEndPoint() As IPEndPoint
    Public MustOverride Sub CloseConnection()
    Public MustOverride Function isConnected() As Boolean
    Public MustOverride Sub Send(ByVal b() As Byte)
    Public MustOverride Sub Send(ByVal s As String)
    Public MustOverride Sub Send(ByVal m As OM.OMCommon.Message)

    Protected Sub RaiseEvent_Received(ByVal b() As Byte)
        RaiseEvent Received(Me, b)
    End Sub

    ''' <summary>
    ''' Raised once, however many paths find the connection gone.
    ''' </summary>
    Protected Sub RaiseEvent_Disconnected(ByVal e As EventArgs)
        SyncLock _writeQueue
            If _disconnectRaised Then Return
            _disconnectRaised = True
        End SyncLock
        RaiseEvent Disconnected(Me, e)
    End Sub

    Protected Function WriteQueueCount() As Integer
        SyncLock _writeQueue
            Return _writeQueue.Count + If(_sending, 1, 0)
        End SyncLock
    End Function

    ''' <summary>
    ''' maxQueued bounds the messages waiting: a peer that reads no more is not allowed to fill
    ''' the server's memory, and a message past the bound is refused with an exception. Returns
    ''' WriteQueueCount as it was just before the add, read under the same lock.
    ''' </summary>
    Protected Function WriteQueueAdd(ByVal m As OM.OMCommon.Message, ByVal maxQueued As Integer) As Integer
        SyncLock _writeQueue
            If _writeQueue.Count >= maxQueued Then Throw New InvalidOperationException("Write queue full")
            WriteQueueAdd = WriteQueueCount()
            _writeQueue.Enqueue(m)
        End SyncLock
    End Function

    Protected Function WriteQueuePull() As OM.OMCommon.Message
        SyncLock _writeQueue
            _sending = _writeQueue.Count > 0
            Return If(_sending, _writeQueue.Dequeue(), Nothing)
        End SyncLock
    End Function
End Class
