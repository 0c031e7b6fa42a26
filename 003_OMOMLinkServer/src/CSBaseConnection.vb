Imports OM.OMLS.OMClientSockets

''' <summary>
''' A connection of this server to the chat server at LSConfigure.Server (host or host:port),
''' through an HTTP CONNECT proxy when LSConfigure.UseProxy. Connect starts it and may be called
''' again to reconnect; ServerConnected follows once it is up, OnServerErrorConnecttion when it
''' cannot be made. Data that comes before the connection is Authenticated goes to
''' OnReceived_Anonymous.
''' </summary>
Public MustInherit Class CSBaseConnection
    Inherits User

    Protected _received() As Byte
    Private _socket As Socket
    Private _host As String
    Private _port As Integer

    Public Overridable Function Connect() As Boolean
        Try
            _received = Nothing
            _host = LSConfigure.Server
            _port = Constants.CHAT_SERVER_PORT
            If InStr(_host, ":") > 0 Then
                _port = CInt(Mid(_host, InStrRev(_host, ":") + 1))
                _host = Left(_host, InStrRev(_host, ":") - 1)
            End If
            Dim e As New SocketAsyncEventArgs
            If LSConfigure.UseProxy Then
                e.RemoteEndPoint = New IPEndPoint(IPv4Of(LSConfigure.ProxyServer), LSConfigure.ProxyPort)
            Else
                e.RemoteEndPoint = New IPEndPoint(IPv4Of(_host), _port)
            End If
            AddHandler e.Completed, AddressOf ConnectCompleted
            _socket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            If Not _socket.ConnectAsync(e) Then ConnectCompleted(_socket, e)
            Return True
        Catch ex As Exception
            Func.AppendFile("*** Error in Connect: " & ex.Message)
            Return False
        End Try
    End Function

    Private Shared Function IPv4Of(ByVal host As String) As IPAddress
        Return Dns.GetHostAddresses(host).First(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
    End Function

    Private Sub ConnectCompleted(ByVal sender As Object, ByVal e As SocketAsyncEventArgs)
        If e.SocketError <> SocketError.Success Then
            OnServerErrorConnecttion(Me, e)
            Exit Sub
        End If
        Try
            If LSConfigure.UseProxy Then ProxyConnect()
        Catch ex As Exception
            Func.AppendFile("*** Error in ProxyConnect: " & ex.Message)
            _socket.Close()
            e.SocketError = SocketError.ConnectionRefused
            OnServerErrorConnecttion(Me, e)
            Exit Sub
        End Try
        Dim c As New WinClientSocket(_socket, AddressOf OnReceived_Anonymous)
        setConnection(c)
        ServerConnected(c)
    End Sub

    ''' <summary>
    ''' Asks the proxy for a tunnel to the chat server, with Basic authentication when a proxy
    ''' user is set, and reads its answer up to the blank line.
    ''' </summary>
    Private Sub ProxyConnect()
        Dim request As String = "CONNECT " & _host & ":" & _port & " HTTP/1.0" & vbCrLf
        If LSConfigure.ProxyUname <> "" Then
            request &= "Proxy-Authorization: Basic " & Convert.ToBase64String(Func.StringToBytes(LSConfigure.ProxyUname & ":" & LSConfigure.ProxyPwd)) & vbCrLf
        End If
        _socket.Send(Func.StringToBytes(request & vbCrLf))
        Dim reply As String = "", one(0) As Byte
        Do Until reply.EndsWith(vbCrLf & vbCrLf)
            If _socket.Receive(one) = 0 Then Exit Do
            reply &= Chr(one(0))
        Loop
        If Split(reply, " ").Length < 2 OrElse Split(reply, " ")(1) <> "200" Then
            Throw New IOException("Proxy refused: " & Split(reply, vbCrLf)(0))
        End If
    End Sub

    Protected MustOverride Sub ServerConnected(ByVal sender As Object)
    Protected MustOverride Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As EventArgs)
    Protected MustOverride Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal b() As Byte)
End Class
