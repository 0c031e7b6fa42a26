Imports LinkServerManager

''' <summary>
''' The link server run from its start, with clients that speak its protocol.
''' </summary>
Public Class ServerTests
    ''' <summary>
    ''' VB names are case-insensitive, so this C is why tests below call their third client c2. It
    ''' turns a code into a one-character string for the protocol's markers.
    ''' </summary>
    Private Shared ReadOnly C As Func(Of Integer, String) = Function(n) ChrW(n).ToString()

    <Fact>
    Public Sub StartsStandaloneListensAnnouncesAndGoesOnWithoutThePipe()
        Using udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 14110))
            udp.Client.ReceiveTimeout = 15000
            Using server As New ServerProcess()
                Dim from As New IPEndPoint(IPAddress.Any, 0)
                Assert.Equal({CByte(18)}, udp.Receive(from))
                Assert.Contains("kernel32", server.Output)
                Using client As New ChatClient(OM.OMLinkServer.Constants.LINK_SERVER_PORT)
                    ' False means the server kept the plain connection open for at least 300 ms.
                    Assert.False(client.WaitClosed(300))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CtrlCClosesConnectionsAndExitsWithZero()
        ' The server must exit with code 0 and close the logged-in client's connection itself.
        Using server As New ServerProcess(), a = ChatClient.Login("ann")
            Assert.Equal(0, server.CtrlC())
            Assert.True(a.WaitClosed())
        End Using
    End Sub

    <Fact>
    Public Sub LoginRepliesWithIdAndCompanyListsUsersTellsOthersAndSendsTheRegistration()
        ' Both values are stored encrypted with key "OM". The server sends them decrypted: the
        ' company name in b's C(15) login reply after its id and "^1^0^0^", and the registration
        ' after C(163).
        Using server As New ServerProcess("CompanyName=" & modSettingEnc.EncryptStr("Acme Ltd", "OM"), "OMRegID=" & modSettingEnc.EncryptStr("REG-42", "OM")),
              a = ChatClient.Login("ann"), b = ChatClient.Login("bob")
            Assert.Contains(C(15) & b.Id & "^1^0^0^Acme Ltd;", b.Text)
            ' b's list entry for ann starts with the host, address and user. The ".*" spans the
            ' remaining fields up to ann's id, which ends with a newline and ";".
            Assert.Matches(C(12) & "pc1\^127\.0\.0\.1\^ann\^.*\^" & a.Id & "\n;", b.Text)
            Assert.Contains(C(163) & "REG-42;", b.Text)
            ' ann is told of bob's login with all twelve of bob's login fields followed by his id.
            a.WaitFor(C(2) & "pc1^127.0.0.1^bob^bob^staff^Online^t6^f7^f8^f9^f10^f11^" & b.Id & ";")
        End Using
    End Sub

    <Fact>
    Public Sub ASecondLoginOfTheSameUserReplacesTheFirst()
        Using server As New ServerProcess(), first = ChatClient.Login("ann"), other = ChatClient.Login("bob")
            Using second = ChatClient.Login("ann")
                ' The first session receives C(3) & "S;" and is closed. bob is told the first id
                ' is gone.
                first.WaitFor(C(3) & "S;")
                Assert.True(first.WaitClosed())
                other.WaitFor(C(3) & first.Id & ";")
                ' Clearing first means WaitFor(C(5)) matches only the reply to this list request.
                ' Checking first.Id & vbLf avoids a false match when that id is a prefix of
                ' another, as "1_1" is of "1_10".
                other.Clear()
                other.SendFrame("", 5, C(4) & ";")
                Dim list As String = other.WaitFor(C(5))
                Assert.Contains(second.Id, list)
                Assert.DoesNotContain(first.Id & vbLf, list)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub GroupOneAndSeveralUserMessagesReachJustTheirRecipients()
        Using server As New ServerProcess(), a = ChatClient.Login("ann"), b = ChatClient.Login("bob"), c2 = ChatClient.Login("cat")
            a.SendFrame("", 1, C(1) & "to all;")
            b.WaitFor("to all;")
            c2.WaitFor("to all;")
            ' The destination is the part of an id after "_", e.g. "1_7" gives "7". Flag 12
            ' targets one user; flag 13 targets several users separated by ";".
            a.SendFrame(b.Id.Split("_"c)(1), 12, C(1) & "to bob;")
            b.WaitFor("to bob;")
            a.SendFrame(b.Id.Split("_"c)(1) & ";" & c2.Id.Split("_"c)(1), 13, C(1) & "to both;")
            b.WaitFor("to both;")
            c2.WaitFor("to both;")
            ' The pause lets any wrong delivery arrive before the negative checks. Nothing after
            ' ann's own login end marker may contain "to", so her messages are not echoed back to
            ' her.
            Thread.Sleep(300)
            Assert.DoesNotContain("to bob;", c2.Text)
            Assert.DoesNotContain("to", a.Text.Substring(a.Text.LastIndexOf(C(163))))
        End Using
    End Sub

    <Fact>
    Public Sub ChangesReachOthersAndShowInTheRefreshedListAndKeepAliveIsSilent()
        Using server As New ServerProcess(), a = ChatClient.Login("ann"), b = ChatClient.Login("bob")
            ' With flag 6, codes 6, 8, 54 and 10 are each passed on to bob unchanged.
            a.SendFrame("", 6, C(6) & a.Id & "^Busy;")
            b.WaitFor(C(6) & a.Id & "^Busy;")
            a.SendFrame("", 6, C(8) & a.Id & "^Annie;")
            b.WaitFor(C(8) & a.Id & "^Annie;")
            a.SendFrame("", 6, C(54) & a.Id & "^Sales;")
            b.WaitFor(C(54) & a.Id & "^Sales;")
            a.SendFrame("", 6, C(10) & a.Id & "^T99;")
            b.WaitFor(C(10) & a.Id & "^T99;")
            b.Clear()
            ' b's text is compared in full, so the C(121) frame must have produced no reply. The
            ' list shows ann's updated status, display name, group and sixth field.
            b.SendFrame("", 5, C(121) & ";")
            b.SendFrame("", 5, C(4) & ";")
            Assert.Equal(C(5) & "pc1^127.0.0.1^ann^Annie^Sales^Busy^T99^f7^f8^f9^f10^f11^" & a.Id & vbLf & ";", b.WaitFor(vbLf & ";"))
        End Using
    End Sub

    <Fact>
    Public Sub ADroppedUserIsGoneForTheOthers()
        Using server As New ServerProcess(), b = ChatClient.Login("bob")
            ' ann is disposed without logging out; closing her socket alone makes the server send
            ' C(3) & her id to bob.
            Dim a = ChatClient.Login("ann")
            a.Dispose()
            b.WaitFor(C(3) & a.Id & ";")
        End Using
    End Sub

    <Fact>
    Public Sub AnOfflineMessageIsDeliveredAtOnceOrStoredUntilTheNextLogin()
        Using server As New ServerProcess(), a = ChatClient.Login("ann"), b = ChatClient.Login("bob")
            ' With flag 17 to user@host, a logged-in recipient gets the message at once. For
            ' cat@pc2, who is not logged in, one file is stored under the server's OfflineMessages
            ' folder; logging in as cat on pc2 delivers it and removes the folder.
            a.SendFrame("bob@pc1", 17, C(1) & "now^f1^f2^f3^ann;")
            b.WaitFor("now^f1^f2^f3^ann;")
            a.SendFrame("cat@pc2", 17, C(1) & "later^f1^f2^f3^ann;")
            Dim stored As String = Path.Combine(server.Dir, "OfflineMessages", "cat@pc2")
            Assert.True(Wait.Until(Function() Directory.Exists(stored) AndAlso Directory.GetFiles(stored).Length = 1))
            Using c2 = ChatClient.Login("cat", "pc2")
                c2.WaitFor("later^f1^f2^f3^ann;")
            End Using
            Assert.True(Wait.Until(Function() Not Directory.Exists(stored)))
        End Using
    End Sub
End Class
