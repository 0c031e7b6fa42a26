Imports LinkServerManager

''' <summary>
''' The link to the chat server, run from the server's start against the stand-in in stubs/,
''' which always refuses the licence.
''' </summary>
Public Class ChatServerLinkTests
    Implements IDisposable

    ''' <summary>
    ''' Dispose kills any child still running, so a failed test does not leave a process holding its
    ''' port.
    ''' </summary>
    Private ReadOnly _processes As New List(Of Process)

    Private Function Run(ByVal file As String, ByVal args As String, ByVal ready As Integer) As Process
        Dim p As Process = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        _processes.Add(p)
        ' Returns only once the child accepts connections on the ready port.
        Wait.ForPort(ready, 10)
        Return p
    End Function

    Private Function StandIn() As Integer
        Dim port As Integer = ChatClient.FreePort()
        ' The ChatServerStub is started under mono, with its free port as its only argument.
        Run("mono", "'" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ChatServerStub.exe") & "' " & port, port)
        Return port
    End Function

    Private Shared Function LinkSettings(ByVal server As String, ParamArray more() As String) As String()
        ' These settings turn the chat-server link on and point it at server. The access key is
        ' stored encrypted with "OM", as the settings are kept. The stub refuses every login, so
        ' any key gives the same result.
        Return {"CS=Y", "CSServer=" & server, "Access=" & modSettingEnc.EncryptStr("NOT-A-KEY", "OM")}.Concat(more).ToArray()
    End Function

    <Fact>
    Public Sub TheRefusedLicenceLeavesTheServerListeningLocallyAndNotConnected()
        Using server As New ServerProcess(LinkSettings("127.0.0.1:" & StandIn())), a = ChatClient.Login("ann")
            ' The statuses must come in the order Connecting, Validating, then the refusal.
            Dim out As String = server.WaitOutput("Chat Server Status:Err: Authentication Failed")
            Assert.True(out.IndexOf("Status:Connecting") < out.IndexOf("Status:Validating"))
            Assert.True(out.IndexOf("Status:Validating") < out.IndexOf("Status:Err: Authentication Failed"))
            ' The local login still works: the user gets the char-15 message with their id and
            ' "^1^1^0^".
            Assert.Contains(C15() & a.Id & "^1^1^0^;", a.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AnUnreachableChatServerIsRetriedAfterAMinute()
        ' Nothing listens on a freshly found free port, so the connect fails.
        Using server As New ServerProcess(LinkSettings("127.0.0.1:" & ChatClient.FreePort())), a = ChatClient.Login("ann")
            server.WaitOutput("Chat Server Status:Err: Unable to Connect")
            ' After 50 s only one connect has been tried, and a second one follows within 20 s
            ' more. The retry therefore falls between 50 and 70 s after the first attempt.
            Thread.Sleep(50000)
            Assert.Single(Text.RegularExpressions.Regex.Matches(server.Output, "Status:Connecting"))
            Assert.True(Wait.Until(Function() Text.RegularExpressions.Regex.Matches(server.Output, "Status:Err: Unable to Connect").Count = 2, 20000))
            Assert.Equal(2, Text.RegularExpressions.Regex.Matches(server.Output, "Status:Connecting").Count)
        End Using
    End Sub

    <Fact>
    Public Sub TheLinkGoesThroughTheProxyWithItsUserAndPassword()
        Dim proxyPort As Integer = ChatClient.FreePort()
        Dim conf As String = Path.GetTempFileName()
        File.WriteAllText(conf, "Port " & proxyPort & vbLf & "Listen 127.0.0.1" & vbLf & "BasicAuth puser ppass" & vbLf & "Allow 127.0.0.1" & vbLf)
        ' tinyproxy runs in the foreground (-d), demands basic auth, and allows only loopback
        ' clients.
        Run("tinyproxy", "-d -c " & conf, proxyPort)
        Dim target As String = "127.0.0.1:" & StandIn()
        Dim proxy = Function(pw As String) LinkSettings(target, "Proxy=Y", "ProxyServer=127.0.0.1", "ProxyPort=" & proxyPort, "ProxyUser=puser", "ProxyPw=" & modSettingEnc.EncryptStr(pw, "OM"))
        ' With the wrong proxy password the link counts as unreachable. With the right one it
        ' reaches ChatServerStub and fails at the licence, which shows the proxy user and password
        ' are sent.
        Using server As New ServerProcess(proxy("wrong"))
            server.WaitOutput("Chat Server Status:Err: Unable to Connect")
        End Using
        Using server As New ServerProcess(proxy("ppass"))
            server.WaitOutput("Chat Server Status:Err: Authentication Failed")
        End Using
    End Sub

    Private Shared Function C15() As String
        Return ChrW(15).ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each p In _processes
            If Not p.HasExited Then p.Kill()
        Next
    End Sub
End Class
