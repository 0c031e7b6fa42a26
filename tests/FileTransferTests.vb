''' <summary>
''' Files between local users and offline files, run from the server's start.
''' </summary>
Public Class FileTransferTests
    Private Shared ReadOnly C As Func(Of Integer, String) = Function(n) ChrW(n).ToString()
    Private Shared ReadOnly Port As Integer = OM.OMLinkServer.Constants.LINK_SERVER_PORT
    ''' <summary>
    ''' Codes run 0 to 255 in turn, so every byte value is sent. Under ISO-8859-1 each one comes
    ''' back as the same char.
    ''' </summary>
    Private Shared ReadOnly Content As String = String.Concat(Enumerable.Range(0, 5000).Select(Function(i) ChrW(i Mod 256)))

    Private Shared Function UserId(ByVal c As ChatClient) As String
        ' Takes the part after the first '_' of the login id, used as the user number in routing
        ' strings.
        Return c.Id.Split("_"c)(1)
    End Function

    ''' <summary>
    ''' Joins the data of the FPack chunks (2-byte length, 3-byte position, data) in b.
    ''' </summary>
    Public Shared Function Unpack(ByVal b() As Byte) As String
        Dim sb As New System.Text.StringBuilder, i As Integer = 0
        ' A chunk header is 5 bytes, so the loop stops once fewer than 5 bytes remain.
        Do While i + 5 <= b.Length
            ' For example, bytes 1 and 44 give 1*256+44 = 300 data bytes. The three position bytes
            ' are skipped, not checked.
            Dim n As Integer = b(i) * 256 + b(i + 1)
            sb.Append(OM.OMCommon.Func.BytesToString(b, i + 5, n))
            i += 5 + n
        Loop
        Return sb.ToString()
    End Function

    <Fact>
    Public Sub ALocalFileReachesEveryRecipientWholeAndLeavesTheSendersQueue()
        Dim logs As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "logs" & Guid.NewGuid().ToString("N"))).FullName
        Using server As New ServerProcess("ChatLog=True", "ChatLogPath=" & logs), a = ChatClient.Login("ann"), b = ChatClient.Login("bob"), c2 = ChatClient.Login("cat")
            Dim offer As String = C(21) & "x^notes.txt^" & Content.Length & "^k1;"
            ' The flag-14 routing string gives the recipient numbers separated by commas, then the
            ' sender's id, then the key.
            a.SendFrame(UserId(b) & "," & UserId(c2) & "|" & a.Id & "|k1", 14, offer)
            b.WaitFor(offer)
            c2.WaitFor(offer)
            ' Each char-113 connection is one recipient's receiver: the sender's number, the
            ' recipient's own id and the key. Once they have joined, the sender gets char 38 with
            ' the key.
            Using rb As New ChatClient(Port, C(113) & UserId(a) & "|" & b.Id & "|k1"), rc As New ChatClient(Port, C(113) & UserId(a) & "|" & c2.Id & "|k1")
                a.WaitFor(C(38) & "k1;")
                ' Char 37 with the sender's number and the key opens the sending side. Char 114
                ' tells it to start sending data.
                Using sender As New ChatClient(Port, C(37) & UserId(a) & "|k1;")
                    sender.WaitFor(C(114) & ";")
                    sender.SendText(Content)
                    Assert.True(Wait.Until(Function() rb.Text.Length >= Content.Length AndAlso rc.Text.Length >= Content.Length))
                    Assert.Equal(Content, rb.Text)
                    Assert.Equal(Content, rc.Text)
                End Using
                ' After delivery the key no longer works, so a second sender for it is refused.
                Using late As New ChatClient(Port, C(37) & UserId(a) & "|k1;")
                    late.WaitFor("Transfer failed!")
                End Using
                ' The line names the file and its size, and is kept in both parties' logs.
                Dim logged As String = """ann"",""bob"",""[File: notes.txt - 5000KB]"""
                For Each user In {"ann@pc1", "bob@pc1"}
                    Dim f As String = Path.Combine(logs, Now.ToString("yyyyMMdd"), user & ".csv")
                    Assert.True(Wait.Until(Function() File.Exists(f) AndAlso File.ReadAllText(f).Contains(logged)))
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ASenderWhoseRecipientDoesNotAcceptIsToldNoWhenTheWaitEnds()
        Using server As New ServerProcess(), a = ChatClient.Login("ann"), b = ChatClient.Login("bob")
            a.SendFrame(UserId(b) & "|" & a.Id & "|k2", 14, C(21) & "x^notes.txt^10^k2;")
            b.WaitFor("notes.txt")
            ' No char 95 after 15 s, then one within 10 s more, puts the end of the wait between
            ' 15 and 25 s. No receiver ever joined, so no char 38 may have come.
            Thread.Sleep(15000)
            Assert.DoesNotContain(C(95) & "k2;", a.Text)
            a.WaitFor(C(95) & "k2;", 10000)
            Assert.DoesNotContain(C(38) & "k2;", a.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AnOfflineFileIsStoredThenOfferedAndDeliveredWholeAtTheNextLogin()
        Using server As New ServerProcess(), a = ChatClient.Login("ann")
            ' The request's fields: 1 the stored name, 2 the length, 3 the key.
            a.SendFrame("cat@pc2|x", 18, "x^F@D@note@D@report.txt^" & Content.Length & "^o1")
            ' Char 38 with the key answers the request, letting a sender join as for a local file.
            a.WaitFor(C(38) & "o1;")
            ' The stored name is the sender's user name, then "@D@", then the requested name, in
            ' the recipient's File folder under OfflineMessages.
            Dim stored As String = Path.Combine(server.Dir, "OfflineMessages", "cat@pc2", "File", "ann@D@F@D@note@D@report.txt")
            Using sender As New ChatClient(Port, C(37) & UserId(a) & "|o1;")
                sender.WaitFor(C(114) & ";")
                sender.SendText(Content)
                Assert.True(Wait.Until(Function() File.Exists(stored) AndAlso New FileInfo(stored).Length = Content.Length))
            End Using
            Using c2 = ChatClient.Login("cat", "pc2")
                ' The offer comes as char 36 with "1_ann". The fourth ^-field from the file name
                ' on is the key the server made, read here to open a receiver.
                Dim offer As String = c2.WaitFor("^report.txt^" & Content.Length & "^")
                Assert.Contains(C(36) & "1_ann^report.txt^", offer)
                Dim key As String = offer.Substring(offer.IndexOf("^report.txt^")).Split("^"c)(3)
                Using r As New ChatClient(Port, C(113) & UserId(c2) & "|" & c2.Id & "|" & key)
                    Assert.True(Wait.Until(Function() Unpack(r.Bytes).Length >= Content.Length))
                    Assert.Equal(Content, Unpack(r.Bytes))
                End Using
            End Using
            ' The stored copy is deleted once it has been delivered.
            Assert.True(Wait.Until(Function() Not File.Exists(stored)))
        End Using
    End Sub

    <Fact>
    Public Sub AUserWhoDropsWhileOfferedAFileKeepsHisStoredMessageForTheNextLogin()
        Using server As New ServerProcess()
            ' The stored file and the saved message m1.txt are put in place before dave logs in at
            ' all.
            Dim folder As String = Path.Combine(server.Dir, "OfflineMessages", "dave@pc4")
            Directory.CreateDirectory(Path.Combine(folder, "File"))
            File.WriteAllText(Path.Combine(folder, "File", "ann@D@F@D@note@D@old.txt"), "old")
            File.WriteAllText(Path.Combine(folder, "m1.txt"), C(1) & "kept^f1^f2^f3^ann;")
            Dim offered As Date
            Using d1 = ChatClient.Login("dave", "pc4")
                d1.WaitFor("^old.txt^3^")
                ' The first login closes while its offer is still waiting.
                offered = Now
            End Using
            Using d2 = ChatClient.Login("dave", "pc4")
                Dim offer As String = d2.WaitFor("^old.txt^3^")
                Dim key As String = offer.Substring(offer.IndexOf("^old.txt^")).Split("^"c)(3)
                Using r As New ChatClient(Port, C(113) & UserId(d2) & "|" & d2.Id & "|" & key)
                    Assert.True(Wait.Until(Function() Unpack(r.Bytes) = "old"))
                End Using
                ' The first login's offer ends its 20 s wait with no one to take it.
                Thread.Sleep(Math.Max(0, CInt((offered.AddSeconds(22) - Now).TotalMilliseconds)))
            End Using
            Using d3 = ChatClient.Login("dave", "pc4")
                ' The saved message still arrives at the third login, so neither the dropped login
                ' nor its expired offer removed it.
                d3.WaitFor("kept^f1^f2^f3^ann;")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CancellingAnOfferedOfflineFileDeletesTheStoredCopy()
        Using server As New ServerProcess()
            Dim folder As String = Path.Combine(server.Dir, "OfflineMessages", "cat@pc2", "File")
            Directory.CreateDirectory(folder)
            Dim stored As String = Path.Combine(folder, "ann@D@F@D@note@D@old.txt")
            File.WriteAllText(stored, "old")
            Using c2 = ChatClient.Login("cat", "pc2")
                Dim offer As String = c2.WaitFor("^old.txt^3^")
                Dim key As String = offer.Substring(offer.IndexOf("^old.txt^")).Split("^"c)(3)
                ' Char 124 with the offer's key cancels the offer, which deletes the stored copy.
                c2.SendFrame("", 5, C(124) & key & ";")
                Assert.True(Wait.Until(Function() Not File.Exists(stored)))
            End Using
        End Using
    End Sub
End Class
