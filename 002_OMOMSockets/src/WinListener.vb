' Accepts TCP connections on one endpoint and wraps each accepted socket in a WinSocket, and all
' of these share one buffer pool. StartListen stores its arguments, closes any earlier socket,
' binds, and posts the first asynchronous accept. From then on, every accept callback posts the
' next accept. In normal mode an optional validate callback can reject a peer, and accepted
' connections join AnonymousConnections; web mode does neither. EndListen sets a stop flag so that
' the accept which then fails exits quietly.
Imports System.Net.Sockets
Imports System.Net

Public Class WinListener
    Inherits Listener

    Private _socket As Socket
    Private _processAnonymousData As OMConnection.ProcessAnonymousDataDeligate
    Private _forWeb As Boolean = False
    Private _validate As ValidateDeligate
    Private _ipEndPt As IPEndPoint
    ''' <summary>
    ''' Counts accept failures in a row; each accept that completes resets it to 0, and retrying
    ''' stops once it reaches 5.
    ''' </summary>
    Private _beginAcceptCnt As Int16
    ''' <summary>
    ''' Created anew by each StartListen and handed to every WinSocket this listener creates, for
    ''' its receive buffers.
    ''' </summary>
    Private _pool As OM.BufferManagement.BufferPool
    Private _selfStop As Boolean

    Public Overrides Sub StartListen(ByVal ipEndPt As System.Net.IPEndPoint, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate, Optional ByVal v As ValidateDeligate = Nothing, Optional ByVal ForWeb As Boolean = False)
        Dim sm As String = String.Empty

        Try
            _ipEndPt = ipEndPt
            _processAnonymousData = processAnonymousData
            _validate = v
            _forWeb = ForWeb

            If _socket IsNot Nothing Then
                EndListen()
            End If
            _pool = New BufferManagement.BufferPool(1024 * 1024, 1, 1)
            _socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            _socket.Bind(ipEndPt)
            _socket.Listen(50)
            ' The mode picks the callback for this accept and for every later one, since each
            ' callback reposts itself.
            If _forWeb = False Then
                _socket.BeginAccept(AddressOf WinSocketClientConnect, _socket)
            Else
                _socket.BeginAccept(AddressOf WinSocketWebClientConnect, _socket)
            End If
        Catch ex As Exception
            sm = ex.Message
            If ex.InnerException IsNot Nothing Then
                sm &= vbCrLf & ex.InnerException.ToString()
            End If
            If ex.StackTrace IsNot Nothing Then
                sm &= vbCrLf & ex.StackTrace.ToString()
            End If
            OMCommon.Func.AppendFile("*** Error on StartListen: " & sm)
            ' The caller learns that nothing listens.
            Throw
        End Try
    End Sub

    Private Sub WinSocketClientConnect(ByVal ar As IAsyncResult)
        Dim sm As String = String.Empty

        Try
            Dim s As New WinSocket(_socket.EndAccept(ar), _processAnonymousData, _pool)
            ' The next accept is posted before this peer is validated, so a slow validate call
            ' does not hold up other clients.
            _socket.BeginAccept(AddressOf WinSocketClientConnect, _socket)
            If _validate IsNot Nothing Then
                If _validate.Invoke(s.RemoteEndPoint) = False Then
                    Try
                        OMCommon.Func.AppendFile("*** Err:101 - Connection Blocked")
                        ' The notice and the close sit in separate Try blocks, so a failed send
                        ' still lets the connection close; CloseConnection waits up to a second
                        ' for the queued notice to go out.
                        s.Send(OMCommon.Func.SUPack(CUShort(5), Convert.ToChar(16) & "Err:101 - Connection Blocked;"))
                    Catch ex As Exception
                        OMCommon.Func.AppendFile("*** Error in validate connection: " & ex.Message)
                    End Try
                    Try
                        s.CloseConnection()
                    Catch ex As Exception
                        OMCommon.Func.AppendFile("*** Error in validate connection: " & ex.Message)
                    End Try
                    _beginAcceptCnt = 0
                    Exit Sub
                End If
            End If

            Try
                AnonymousConnections.Add(s)
            Catch ex As Exception
                OMCommon.Func.AppendFile("*** Error on AnonymousConnections Add: " & ex.Message)
            End Try

            _beginAcceptCnt = 0
        Catch ex As Exception
            ' After EndListen the pending accept fails on the closed or missing socket; this path
            ' consumes the flag and ends the accept loop without logging.
            If _selfStop Then
                _selfStop = False
                Exit Sub
            Else
                _beginAcceptCnt += 1
            End If

            sm = ex.Message
            If ex.InnerException IsNot Nothing Then
                sm &= vbCrLf & ex.InnerException.ToString()
            End If
            If ex.StackTrace IsNot Nothing Then
                sm &= vbCrLf & ex.StackTrace.ToString()
            End If
            OMCommon.Func.AppendFile("*** Error on WinSocketClientConnect: " & sm)
            ' Retries run while the count is 1 to 4; on the fifth failure in a row the error is
            ' logged and no further accept is posted, so the listener stops accepting.
            If _beginAcceptCnt < 5 Then
                Try
                    ' If the socket is gone, StartListen rebuilds it from the stored arguments,
                    ' which also creates a new buffer pool.
                    If _socket Is Nothing Then
                        StartListen(_ipEndPt, _processAnonymousData, _validate, _forWeb)
                    Else
                        _socket.BeginAccept(AddressOf WinSocketClientConnect, _socket)
                    End If
                Catch ex2 As Exception
                    OMCommon.Func.AppendFile("*** Error on WinSocketClientConnect2: " & ex2.Message)
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Here the WinSocket is created only to start its receive loop; it is neither validated nor
    ''' registered, and accepts keep being reposted while the socket exists.
    ''' </summary>
    Private Sub WinSocketWebClientConnect(ByVal ar As IAsyncResult)
        Try
            Dim s As New WinSocket(_socket.EndAccept(ar), _processAnonymousData, _pool)
        Catch ex As Exception
            OMCommon.Func.AppendFile("*** Error on WinSocketWebClientConnect: " & ex.Message)
        End Try
        If _socket IsNot Nothing Then
            _socket.BeginAccept(AddressOf WinSocketWebClientConnect, _socket)
        End If
    End Sub

    Public Overrides Sub EndListen()
        Try
            If _socket Is Nothing Then
                Exit Sub
            End If
            ' The flag is set before Close because closing makes the pending accept complete with
            ' an error.
            _selfStop = True
            _socket.Close()
            _socket = Nothing
        Catch ex As Exception
            OMCommon.Func.AppendFile("*** Error on EndListen: " & ex.Message)
        End Try
    End Sub
End Class
