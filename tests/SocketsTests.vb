Imports OM.OMSockets

Public Class SocketsTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets a new listener and a port the OS just reported free.
    ''' </summary>
    Private ReadOnly _listener As New WinListener
    Private ReadOnly _port As Integer = ChatClient.FreePort()
    Private ReadOnly _anonymous As New List(Of String)
    Private _connection As OMConnection

    ''' <summary>
    ''' Called for data from connections not yet authenticated. The lock matters because it runs on
    ''' the listener's threads while tests read these fields.
    ''' </summary>
    Private Sub Anonymous(ByVal s As OMConnection, ByVal b() As Byte)
        SyncLock _anonymous
            _connection = s
            _anonymous.Add(OM.OMCommon.Func.BytesToString(b))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Passing Nothing starts the listener with no validation delegate.
    ''' </summary>
    Private Sub Listen(Optional ByVal v As ValidateDeligate = Nothing)
        _listener.StartListen(New IPEndPoint(IPAddress.Loopback, _port), AddressOf Anonymous, v)
    End Sub

    ''' <summary>
    ''' Waits up to 5 s; on timeout this returns Nothing, which the callers' checks catch.
    ''' </summary>
    Private Function FirstData(ByVal c As ChatClient, ByVal s As String) As OMConnection
        c.SendText(s)
        Wait.Until(Function() _connection IsNot Nothing)
        Return _connection
    End Function

    <Fact>
    Public Sub AnonymousDataReachesTheDelegateAndTheConnectionIsHeldUntilItCloses()
        Listen()
        Using c As New ChatClient(_port)
            Assert.NotNull(FirstData(c, "hello"))
            Assert.Equal({"hello"}, _anonymous)
            ' Closing the held anonymous connections ends the client's stream, so its reader sees
            ' 0 bytes and marks it closed.
            AnonymousConnections.Dispose()
            Assert.True(c.WaitClosed())
        End Using
    End Sub

    <Fact>
    Public Sub AuthenticatedBytesArriveThroughReceivedInOrder()
        Listen()
        Dim got As New List(Of Byte)
        Using c As New ChatClient(_port)
            Dim conn = FirstData(c, "login")
            AddHandler conn.Received, Sub(s, b) got.AddRange(b)
            ' Once Authenticated is set, later bytes go to Received instead of the anonymous
            ' delegate.
            conn.Authenticated = True
            Dim sent As New List(Of Byte)
            For i As Integer = 1 To 200
                ' Chunk i holds 300 bytes starting at i mod 256; chunk 1, for example, runs 1 to
                ' 255 and then wraps to 0 through 44. Shifted starts make lost or reordered bytes
                ' show in the comparison.
                Dim chunk() As Byte = Enumerable.Range(i, 300).Select(Function(x) CByte(x Mod 256)).ToArray()
                sent.AddRange(chunk)
                c.SendBytes(chunk)
            Next
            Wait.Until(Function() got.Count >= sent.Count)
            Assert.Equal(sent, got)
        End Using
    End Sub

    <Fact>
    Public Sub AConnectionWhoseHandlerFailsIsClosed()
        Listen()
        Using c As New ChatClient(_port)
            Dim conn = FirstData(c, "login")
            ' The handler throws on the first authenticated data, and the server must respond by
            ' closing the connection.
            AddHandler conn.Received, Sub(s, b) Throw New InvalidOperationException()
            conn.Authenticated = True
            c.SendText("data")
            Assert.True(c.WaitClosed())
        End Using
    End Sub

    <Fact>
    Public Sub SendKeepsOrderAndSendsALongMessageWhole()
        Listen()
        Using c As New ChatClient(_port)
            Dim conn = FirstData(c, "x")
            ' 300000 bytes far exceeds the client's 65536-byte read buffer, so the message must
            ' arrive whole and in place between the two short ones.
            Dim longOne As New String("L"c, 300000)
            conn.Send("first;")
            conn.Send(OM.OMCommon.Func.StringToBytes(longOne))
            conn.Send("last;")
            c.WaitFor("last;")
            Assert.Equal("first;" & longOne & "last;", c.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ARefusedClientGetsTheBlockedFrameAndIsClosed()
        ' A delegate that refuses every endpoint. The client must receive exactly the flag-5
        ' blocked frame and then be closed.
        Listen(Function(ep) False)
        Using c As New ChatClient(_port)
            Assert.True(c.WaitClosed())
            Assert.Equal(OM.OMCommon.Func.SUPack(5, ChrW(16) & "Err:101 - Connection Blocked;"), c.Bytes)
        End Using
    End Sub

    <Fact>
    Public Sub EndListenStopsAcceptingAndStartListenListensAgain()
        Listen()
        _listener.EndListen()
        ' After EndListen, the constructor's Connect throws a SocketException; StartListen then
        ' reuses the same port.
        Assert.ThrowsAny(Of SocketException)(Function() New ChatClient(_port))
        Listen()
        Using c As New ChatClient(_port)
            Assert.NotNull(FirstData(c, "again"))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Stops the listener whether or not the test already did.
        _listener.EndListen()
    End Sub
End Class
