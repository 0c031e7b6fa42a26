Imports OM.OMLinkServer
Imports OM.OMSockets

''' <summary>
''' What lies behind the chat server's licence check, tried through CSConnection's and
''' LSActions' own methods; the login itself is never made to pass.
''' </summary>
Public Class BehindLicenceTests
    ''' <summary>
    ''' Builds the one-char string for a character code, which the tests put in front of each
    ''' message.
    ''' </summary>
    Private Shared ReadOnly C As Func(Of Integer, String) = Function(n) ChrW(n).ToString()

    ''' <summary>
    ''' A connection that keeps what is sent on it.
    ''' </summary>
    Private Class KeptConnection
        Inherits OMConnection
        ''' <summary>
        ''' Every Send overload ends by adding a byte array here, so tests can check single frames
        ''' in the order they were sent, or read them all as text.
        ''' </summary>
        Public ReadOnly Sent As New List(Of Byte())
        Public Overrides Function RemoteEndPoint() As IPEndPoint
            Return Nothing
        End Function
        Public Overrides Sub CloseConnection()
        End Sub
        Public Overrides Function isConnected() As Boolean
            Return True
        End Function
        Public Overrides Sub Send(ByVal b() As Byte)
            SyncLock Sent
                Sent.Add(b)
            End SyncLock
        End Sub
        Public Overrides Sub Send(ByVal s As String)
            Send(OM.OMCommon.Func.StringToBytes(s))
        End Sub
        Public Overrides Sub Send(ByVal m As OM.OMCommon.Message)
            Send(m.Buffer)
        End Sub
        ''' <summary>
        ''' Joins the frames as ISO-8859-1 text, one char per byte, so Contains can find a message
        ''' wherever the frame borders fall.
        ''' </summary>
        Public ReadOnly Property Text As String
            Get
                SyncLock Sent
                    Return String.Concat(Sent.Select(Function(b) OM.OMCommon.Func.BytesToString(b)))
                End SyncLock
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The local user's Details end in "1_1". The file test uses that id as the sender in its
    ''' routing string.
    ''' </summary>
    Private ReadOnly _local As New LSUser With {.User_Name = "ann", .Host_Name = "pc1", .Display_Name = "Ann", .L_Id = 1, .User_Id = 1, .Details = "pc1^127.0.0.1^ann^Ann^staff^Online^t6^f7^f8^f9^f10^f11^1_1"}
    Private ReadOnly _localConnection As New KeptConnection
    Private ReadOnly _cs As New CSConnection
    Private ReadOnly _csConnection As New KeptConnection

    ''' <summary>
    ''' xUnit builds a new instance for each test. Each test therefore re-inits the shared user
    ''' collection, and installs a fresh chat-server connection as the global one, marked connected.
    ''' </summary>
    Public Sub New()
        LSUserCollection.Init()
        _local.setConnection(_localConnection)
        LSUserCollection.Add(1, _local)
        _cs.setConnection(_csConnection)
        modCommon.gCSCon = _cs
        modCommon.gCSCONNECTED = True
    End Sub

    Private Shared ReadOnly RemoteRob As String = "pc9^127.0.0.1^rob^Rob^sales^Online^t6^f7^f8^f9^f10^f11^2_5"

    <Fact>
    Public Sub ARemoteUserJoinsAndLeavesAndLocalUsersAreTold()
        ' The remote user's id is the last ^-field of the details, here "2_5". Local users get the
        ' details behind char 61.
        _cs.Remote_User_Login(RemoteRob & ";")
        Assert.Equal("Rob", CType(LSUserCollection.GetRemoteUser("2_5"), RUser).Display_Name)
        Assert.Contains(C(61) & RemoteRob & ";", _localConnection.Text)
        CSConnection.Remote_User_Offline("2_5;")
        Assert.False(LSUserCollection.CheckRemoteUserExists("2_5"))
        Assert.Contains(C(82) & "2_5;", _localConnection.Text)
    End Sub

    <Fact>
    Public Sub MessagesPassBothWaysInChatServerFrames()
        _cs.SendtoMultiUsers("1", OM.OMCommon.Func.StringToBytes(C(1) & "from rob;"))
        Assert.Contains(C(1) & "from rob;", _localConnection.Text)
        _cs.Remote_User_Login(RemoteRob & ";")
        Dim data() As Byte = OM.OMCommon.Func.StringToBytes(C(1) & "to rob;")
        LSActions.ProcessData(_local, 2, "K5", data)
        LSActions.ProcessData(_local, 1, "", data)
        ' With target "K5" and flag 2, what is sent is a 2-byte length with the target, then a
        ' frame of length, flag 2 and the data. With an empty target, the bytes sent are exactly
        ' what CSPack builds for flag 1.
        Assert.Equal(New Byte() {0, 2, AscW("K"c), AscW("5"c), 0, CByte(data.Length + 1), 2}.Concat(data), _csConnection.Sent(0))
        Assert.Equal(_cs.CSPack(1, "", data), _csConnection.Sent(1))
    End Sub

    <Fact>
    Public Sub ARemoteRefreshGetsTheLocalUsersInACompressedBatch()
        _cs.Remote_User_Login(RemoteRob & ";")
        _csConnection.Sent.Clear()
        _cs.Refresh_Remote_User("2_5")
        Dim frame() As Byte = _csConnection.Sent.Single()
        ' The flag, 7, sits at byte 5, and the compressed batch runs from byte 6 to the end. The
        ' batch unpacks to char 49, each local user's Details followed by a line feed, and then
        ' ';'.
        Assert.Equal(7, CInt(frame(5)))
        Assert.Equal(C(49) & _local.Details & vbLf & ";", OM.OMCommon.Func.BytesToString(OM.OMCommon.Func.Decompress(frame.Skip(6).ToArray())))
    End Sub

    <Fact>
    Public Sub AFileForARemoteUserIsOfferedThroughTheChatServerAndDroppedWhenItsConnectionFails()
        ' Nothing listens on port 1 of the loopback, so the connection made for the accepted file
        ' fails.
        LSConfigure.Server = "127.0.0.1:1"
        Dim offer() As Byte = OM.OMCommon.Func.StringToBytes(C(21) & "x^notes.txt^10^fk;")
        ' A routing string ending in "|fk" with flag 8 is forwarded unchanged through CSPack. It
        ' also registers a file router on the local user under that key.
        LSActions.ProcessData(_local, 8, "K5|1_1|fk", offer)
        Assert.Equal(_cs.CSPack(8, "K5|1_1|fk", offer), _csConnection.Sent.Last())
        Assert.NotNull(_local.GetFileRouter("fk"))
        CSConnection.File_AcceptResponse("1", "fk")
        ' The test polls here because the router goes away only after the connection attempt
        ' fails.
        Assert.True(Wait.Until(Function() _local.GetFileRouter("fk") Is Nothing))
    End Sub
End Class
