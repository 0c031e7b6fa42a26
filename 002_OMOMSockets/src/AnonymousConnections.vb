''' <summary>
''' Holds the connections that have not logged in, each under the id that Add gives it, until
''' they log in or close. Dispose closes those still held.
''' </summary>
Public Class AnonymousConnections
    Private Shared ReadOnly _connections As New Dictionary(Of Long, OMConnection)
    Private Shared _lastId As Long

    Public Shared Sub Add(ByVal c As OMConnection)
        SyncLock _connections
            _lastId += 1
            c.AnonymousConnectionId = _lastId
            _connections(_lastId) = c
        End SyncLock
    End Sub

    Public Shared Sub Remove(ByVal id As Long)
        SyncLock _connections
            _connections.Remove(id)
        End SyncLock
    End Sub

    Public Shared Sub Dispose()
        Dim held As List(Of OMConnection)
        SyncLock _connections
            held = New List(Of OMConnection)(_connections.Values)
            _connections.Clear()
        End SyncLock
        For Each c In held
            Try
                c.CloseConnection()
            Catch
            End Try
        Next
    End Sub
End Class
