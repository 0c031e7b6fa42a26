' Wraps one accepted TCP socket with an asynchronous receive loop and a queued send chain. Each
' receive fills a pooled buffer, copies out exactly the bytes read, and then posts the next
' receive. Data goes to the Received event once the connection is authenticated; until then it
' goes to the anonymous handler on the thread pool. Send adds to the base class write queue, and
' each completed send continues with the rest of the message or the next queued one. Failures in
' the receive and send callbacks close the connection and raise Disconnected.
Imports System.Net.Sockets
Imports System.Net
Imports System.Threading

Public Class WinSocket
    Inherits OMConnection

    Protected _connection As Socket
    Private _processAnonymousData As OMConnection.ProcessAnonymousDataDeligate
    ''' <summary>
    ''' One pooled buffer is reused across receives; CloseConnection disposes it, which ends the
    ''' receive loop.
    ''' </summary>
    Private recvBuffer As OM.BufferManagement.IBuffer
    Private _pool As OM.BufferManagement.BufferPool

    Public Sub New(ByVal ClientConnection As Socket, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate, ByVal pool As OM.BufferManagement.BufferPool)
        _connection = ClientConnection
        _processAnonymousData = processAnonymousData
        _pool = pool

        If ClientConnection IsNot Nothing Then
            ReceiveBegin()
        End If
    End Sub

    Private Sub ReceiveBegin()
        Try
            ' A new Message is made for each receive and travels as the async state to
            ' ReceiveCallBack, which fills it.
            Dim m = New OMCommon.Message(1024)
            ' The buffer is replaced from the pool when it is missing, disposed by the previous
            ' callback, or smaller than 1024 bytes; otherwise it is reused.
            If recvBuffer Is Nothing OrElse recvBuffer.IsDisposed Then
                recvBuffer = _pool.GetBuffer(1024)
            Else
                If recvBuffer.Size < 1024 Then
                    recvBuffer.Dispose()
                    recvBuffer = _pool.GetBuffer(1024)
                End If
            End If
            _connection.BeginReceive(recvBuffer.GetSegments(), _
                                         SocketFlags.None, _
                                         AddressOf ReceiveCallBack, _
                                         m)
        Catch ex As System.Exception
            OMCommon.Func.AppendFile("*** Error on ReceiveBegin: " & ex.Message)
            CloseConnection()
        End Try
    End Sub

    Private Sub ReceiveCallBack(ByVal asyn As IAsyncResult)

        Dim count As Integer
        Try
            If _connection Is Nothing Then
                Exit Sub
            End If

            Dim m = CType(asyn.AsyncState, OMCommon.Message)
            count = _connection.EndReceive(asyn)
            ' Exactly count bytes are copied out so the pooled buffer can be reused. When count is 0
            ' the upper bound is -1, which gives an empty array.
            Dim buffer(If(count > 0, count, 0) - 1) As Byte
            ' If CloseConnection disposed the buffer meanwhile, nothing is processed and no new
            ' receive is posted; when data was read, count stays above 0, so this call raises no
            ' disconnect.
            If recvBuffer IsNot Nothing AndAlso Not recvBuffer.IsDisposed Then
                If count > 0 Then
                    recvBuffer.CopyTo(buffer, 0, count)
                    m.Buffer = buffer
                    m.Length = count
                    ReceiveCallBackProcessing(m)
                End If
                ' A buffer larger than 1024 bytes is given back after one use, so ReceiveBegin
                ' sees it disposed and fetches a fresh one.
                If recvBuffer.Size > 1024 Then
                    recvBuffer.Dispose()
                End If
                ReceiveBegin()
            End If
        Catch ex As Exception
            count = 0
        End Try
        ' count is 0 when the peer closed the connection, or when EndReceive or the handler of the
        ' data threw. Either way the connection is closed and a disconnect is raised.
        If count = 0 Then
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End If
    End Sub

    Private Sub ReceiveCallBackProcessing(ByVal m As OMCommon.Message)
        ' Authenticated data is raised on the receive thread, so an exception from a handler
        ' reaches ReceiveCallBack and closes the connection; anonymous data runs on the thread
        ' pool, where exceptions are dropped.
        If Authenticated = True Then
            RaiseEvent_Received(m.Buffer)
        Else
            ThreadPool.QueueUserWorkItem(AddressOf ProcessAnonymous, m.Buffer)
        End If
    End Sub

    Private Sub ProcessAnonymous(ByVal b() As Byte)
        Try
            _processAnonymousData.Invoke(Me, b)
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function RemoteEndPoint() As System.Net.IPEndPoint
        Return _connection.RemoteEndPoint
    End Function

    Public Overrides Sub CloseConnection()
        ' Authenticated is read before it is cleared, so only connections that are still anonymous
        ' are removed from AnonymousConnections.
        If Authenticated = False Then
            AnonymousConnections.Remove(AnonymousConnectionId)
        End If
        Authenticated = False
        Try
            ' What is already queued, such as a last reply, gets up to a second to go out first.
            Dim until As Date = Now.AddSeconds(1)
            Do While WriteQueueCount() > 0 AndAlso Now < until AndAlso _connection IsNot Nothing AndAlso _connection.Connected
                Thread.Sleep(10)
            Loop
            If _connection Is Nothing = False Then
                Try
                    ' A peer that has reset the connection makes Shutdown throw; the close goes on.
                    _connection.Shutdown(SocketShutdown.Both)
                Catch
                End Try
                _connection.Close()
                _connection = Nothing
            End If
            ' Disposing the buffer makes a receive still in flight stop at its IsDisposed check.
            If recvBuffer IsNot Nothing Then
                recvBuffer.Dispose()
            End If
        Catch
        End Try
    End Sub

    Public Overrides Function isConnected() As Boolean
        If _connection Is Nothing Then
            Return False
        End If
        Return _connection.Connected
    End Function

    Public Overrides Sub Send(ByVal b() As Byte)
        Send(New OMCommon.Message(b))
    End Sub

    Public Overrides Sub Send(ByVal s As String)
        Send(New OMCommon.Message(s))
    End Sub

    Public Overrides Sub Send(ByVal m As OMCommon.Message)
        Try
            ' A message for a disconnected socket is dropped without error; a socket already set
            ' to Nothing throws into the empty handler.
            If _connection.Connected = True Then
                ' The count is read with the add, under one lock, so only a caller that found
                ' the queue empty starts the send chain. Later messages are sent from SendCallBack.
                Dim queued = WriteQueueAdd(m, 1024)
                If queued = 0 Then
                    'No other messages in the queue, must initiate BeginSend
                    SendFromQueue()
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SendBegin(ByVal m As OMCommon.Message)
        Try
            ' Sends the m.Remaining bytes starting at m.Offset, with the message as the state so
            ' the callback can resume a partial send.
            _connection.BeginSend(m.Buffer, m.Offset, m.Remaining, _
                                  SocketFlags.None, _
                                  AddressOf SendCallBack, m)
        Catch ex As Exception
            CloseConnection()
            RaiseEvent_Disconnected(Nothing)
        End Try
    End Sub

    Private Sub SendCallBack(ByVal asyn As IAsyncResult)
        ' The rest runs as a separate work item, so a send that completes at once does not nest
        ' the next BeginSend inside this call.
        ThreadPool.QueueUserWorkItem(AddressOf SendCallBackProcessing, asyn)
    End Sub

    Private Sub SendCallBackProcessing(ByVal asyn As IAsyncResult)
        Dim count As Integer
        Dim m As OMCommon.Message
        Try
            If _connection Is Nothing Then
                Exit Sub
            End If
            m = CType(asyn.AsyncState, OMCommon.Message)
            count = _connection.EndSend(asyn)
            ' After a partial send, Offset moves past the bytes written and the send is posted
            ' again; for example, if 600 of 1000 remaining bytes go out, Offset advances by 600
            ' and the rest is sent.
            If count < m.Remaining Then
                m.Offset += count
                SendBegin(m)
            Else
                SendFromQueue()
            End If
        Catch ex As Exception
            Try
                CloseConnection()
                RaiseEvent_Disconnected(Nothing)
            Catch ex2 As Exception

            End Try
        End Try
    End Sub

    Private Sub SendFromQueue()
        Try
            ' When nothing is queued the chain stops, and the next Send that finds the queue empty
            ' starts it again.
            Dim m = WriteQueuePull()
            If m Is Nothing = False Then
                SendBegin(m)
            End If
        Catch ex As Exception
            OMCommon.Func.AppendFile("*** Error in SendFromQueue: " & ex.Message)
        End Try
    End Sub
End Class
