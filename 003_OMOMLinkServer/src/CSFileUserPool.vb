' Keeps a shared pool of connected CSFileUser objects for reuse, all guarded by one lock. New
' connections first sit in a waiting list through WaitAndAdd. When one of them receives a packet
' whose first byte is 16, its handlers are detached and it moves into the ready queue through Add.
' Pull hands out the oldest ready connection that is still connected. Add caps the queue at
' Constants.gMAX_POOL_CONNECTIONS by closing the oldest entry.
Imports OM.OMUser
Imports OM.OMCommon

Public Class CSFileUserPool

    Private Shared _readyConnections As New Queue(Of CSFileUser)
    Private Shared _waitCollection As New SafeList(Of CSFileUser)

    Private Shared ReadOnly _lock As New Object

    Shared Sub Add(c As CSFileUser)
        SyncLock (_lock)

            Try
                If c Is Nothing Then Return

                ' Disconnected objects are never queued, so the queue is meant to hold only live
                ' connections.
                If Not c.isConnected Then
                    Return
                End If


                _readyConnections.Enqueue(c)

                ' With a limit of 5, enqueuing a sixth connection makes Count 6, so the oldest is
                ' dequeued and closed, and the queue stays at 5.
                If _readyConnections.Count > Constants.gMAX_POOL_CONNECTIONS Then
                    Dim cw = _readyConnections.Dequeue()
                    If Not cw Is Nothing Then
                        cw.CloseConnection()
                    End If
                End If



            Catch ex As Exception

            End Try

        End SyncLock
    End Sub

    Shared Function Pull() As CSFileUser
        SyncLock (_lock)

            Try
                If _readyConnections.Count > 0 Then

                    Dim u = _readyConnections.Dequeue()
                    ' A dead connection is discarded here, neither requeued nor closed.
                    If u.isConnected Then Return u

                    If _readyConnections.Count > 0 Then
                        ' The recursion takes the lock again on the same thread, which Monitor
                        ' allows. Each pass removes one entry, so the depth is at most the queue
                        ' length. Nothing is returned when every entry is dead.
                        Return Pull()
                    End If

                End If

            Catch ex As Exception
                Func.AppendFile("*** Error in WriteQueuePull: " & ex.Message)
            End Try

        End SyncLock

        Return Nothing
    End Function

    Shared Sub WaitAndAdd(c As CSFileUser)
        AddHandler c.Received, AddressOf WaitConnection_onReceived
        AddHandler c.Disconnected, AddressOf WaitConnection_onDisconnected
        ' The waiting list is changed outside _lock.
        _waitCollection.Add(c)
    End Sub

    Private Shared Sub WaitConnection_onDisconnected(s As User, e As EventArgs)
        RemoveHandler s.Received, AddressOf WaitConnection_onReceived
        RemoveHandler s.Disconnected, AddressOf WaitConnection_onDisconnected
        _waitCollection.Remove(CType(s, CSFileUser))
    End Sub

    Private Shared Sub WaitConnection_onReceived(s As User, b() As Byte)
        ' Any other first byte, or an empty packet, is ignored and the connection keeps waiting.
        ' The handlers are removed first, so later data is no longer inspected by the pool.
        If b.Length > 0 AndAlso b(0) = 16 Then
            RemoveHandler s.Received, AddressOf WaitConnection_onReceived
            RemoveHandler s.Disconnected, AddressOf WaitConnection_onDisconnected
            Add(CType(s, CSFileUser))
            _waitCollection.Remove(CType(s, CSFileUser))
            Return
        End If
    End Sub
End Class
