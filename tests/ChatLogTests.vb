''' <summary>
''' Chat logs written, viewed and cleared, run from the server's start.
''' </summary>
Public Class ChatLogTests
    Implements IDisposable

    Private Shared ReadOnly C As Func(Of Integer, String) = Function(n) ChrW(n).ToString()
    ''' <summary>
    ''' Each test instance gets a fresh directory, removed in Dispose, so runs do not share logs.
    ''' </summary>
    Private ReadOnly _logs As String = Path.Combine(Path.GetTempPath(), "logs" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _today As String

    Public Sub New()
        Directory.CreateDirectory(_logs)
        ' The logs go under a folder named by today's date, with one CSV per user@host.
        _today = Path.Combine(_logs, Now.ToString("yyyyMMdd"))
    End Sub

    Private Function Log(ByVal user As String) As String
        Dim f As String = Path.Combine(_today, user & ".csv")
        ' The test waits until the file exists and is non-empty, because the log may be written
        ' after the recipient already has the message.
        Assert.True(Wait.Until(Function() File.Exists(f) AndAlso New FileInfo(f).Length > 0))
        Return File.ReadAllText(f)
    End Function

    <Fact>
    Public Sub APrivateMessageIsLoggedForEachPartyAndTheLogCanBeViewedAndCleared()
        Using server As New ServerProcess("ChatLog=True", "ChatLogPath=" & _logs), a = ChatClient.Login("ann"), b = ChatClient.Login("bob")
            a.SendFrame(b.Id.Split("_"c)(1), 12, C(1) & "hello ""bob""^x;")
            b.WaitFor("hello")
            ' Each field is quoted and inner quotes are doubled, so hello "bob" becomes "hello
            ' ""bob""". The text after '^' in the message is not logged.
            Dim line As String = """ann"",""bob"",""hello """"bob"""""""
            ' The sender's log holds exactly one line, starting with the quoted time of day.
            Assert.Matches("^""\d\d:\d\d:\d\d""," & line & vbCrLf & "$", Log("ann@pc1"))
            Assert.Contains(line, Log("bob@pc1"))

            ' Char 119 for a log that was never requested through flag 15 fails.
            Using unasked As New ChatClient(OM.OMLinkServer.Constants.LINK_SERVER_PORT, C(119) & "ann@pc1|T")
                unasked.WaitFor("Transfer failed!")
            End Using
            a.SendFrame("", 15, "ann@pc1^T^v1;")
            ' 25 is the size of the header line the viewer gets before the log. A quoted date such
            ' as "Jan 05,24" is 11 chars, the three `," "` fields add 4 each (12), and CRLF adds
            ' 2: 11+12+2 = 25.
            Dim size As Long = 25 + New FileInfo(Path.Combine(_today, "ann@pc1.csv")).Length
            a.WaitFor(C(118) & "ann@pc1^admin.csv^" & size & "^v1^T;")
            Using viewer As New ChatClient(OM.OMLinkServer.Constants.LINK_SERVER_PORT, C(119) & "ann@pc1|T")
                Dim expected As String = """" & Now.ToString("MMM dd,yy") & ""","" "","" "","" """ & vbCrLf & Log("ann@pc1")
                Assert.True(Wait.Until(Function() FileTransferTests.Unpack(viewer.Bytes).Length >= expected.Length))
                Assert.Equal(expected, FileTransferTests.Unpack(viewer.Bytes))
            End Using

            ' Char 120 with the user's number and "|A" deletes ann's log, while bob's log stays.
            a.SendFrame("", 5, C(120) & a.Id.Split("_"c)(1) & "|A;")
            Assert.True(Wait.Until(Function() Not File.Exists(Path.Combine(_today, "ann@pc1.csv"))))
            Assert.True(File.Exists(Path.Combine(_today, "bob@pc1.csv")))
            ' Once the log is cleared, a new flag-15 request gets char 25 back instead of an
            ' offer.
            a.SendFrame("", 15, "ann@pc1^T^v2;")
            a.WaitFor(C(25) & ";")
        End Using
    End Sub

    <Fact>
    Public Sub AMissingChatLogPathTurnsLoggingOff()
        ' This folder is never created, so logging has to stay off rather than make the folder.
        ' The half-second sleep leaves time for any write to happen.
        Dim missing As String = Path.Combine(_logs, "missing")
        Using server As New ServerProcess("ChatLog=True", "ChatLogPath=" & missing), a = ChatClient.Login("ann"), b = ChatClient.Login("bob")
            a.SendFrame(b.Id.Split("_"c)(1), 12, C(1) & "hello^x;")
            b.WaitFor("hello")
            Thread.Sleep(500)
            Assert.False(Directory.Exists(missing))
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_logs, True)
    End Sub
End Class
