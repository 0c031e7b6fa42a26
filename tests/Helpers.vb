<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Polling for what another thread or process does.
''' </summary>
Public Module Wait
    ''' <summary>
    ''' Polls condition until it holds or ms have passed, and returns it.
    ''' </summary>
    Public Function Until(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 5000) As Boolean
        Dim deadline As Date = Now.AddMilliseconds(ms)
        Do Until condition() OrElse Now > deadline
            Thread.Sleep(20)
        Loop
        Return condition()
    End Function

    ''' <summary>
    ''' Waits until text() contains s, asserts that it does, and returns all of it.
    ''' </summary>
    Public Function ForText(ByVal text As Func(Of String), ByVal s As String, ByVal ms As Integer) As String
        Until(Function() text().Contains(s), ms)
        Assert.Contains(s, text())
        Return text()
    End Function

    ''' <summary>
    ''' Waits until something listens on 127.0.0.1 at port.
    ''' </summary>
    Public Sub ForPort(ByVal port As Integer, ByVal seconds As Integer)
        Dim deadline As Date = Now.AddSeconds(seconds)
        Do
            Try
                Using probe As New TcpClient("127.0.0.1", port)
                End Using
                Exit Do
            Catch ex As SocketException When Now < deadline
                Thread.Sleep(50)
            End Try
        Loop
    End Sub
End Module

''' <summary>
''' A test's client: connects to 127.0.0.1, sends text or frames, and keeps all it receives.
''' </summary>
Public Class ChatClient
    Implements IDisposable

    Private ReadOnly _tcp As New TcpClient
    Private ReadOnly _got As New List(Of Byte)
    Public Id As String

    Public Sub New(ByVal port As Integer, Optional ByVal first As String = Nothing)
        _tcp.Connect(IPAddress.Loopback, port)
        Dim reader As New Thread(AddressOf Read) With {.IsBackground = True}
        reader.Start()
        If first IsNot Nothing Then SendText(first)
    End Sub

    Public Property Closed As Boolean

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Private Sub Read()
        Dim b(65535) As Byte
        Try
            Do
                Dim n As Integer = _tcp.GetStream().Read(b, 0, b.Length)
                If n = 0 Then Exit Do
                SyncLock _got
                    _got.AddRange(b.Take(n))
                End SyncLock
            Loop
        Catch
        End Try
        Closed = True
    End Sub

    Public ReadOnly Property Bytes As Byte()
        Get
            SyncLock _got
                Return _got.ToArray()
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            Return OM.OMCommon.Func.BytesToString(Bytes)
        End Get
    End Property

    Public Sub Clear()
        SyncLock _got
            _got.Clear()
        End SyncLock
    End Sub

    Public Sub SendBytes(ByVal b() As Byte)
        _tcp.GetStream().Write(b, 0, b.Length)
    End Sub

    Public Sub SendText(ByVal s As String)
        SendBytes(OM.OMCommon.Func.StringToBytes(s))
    End Sub

    ''' <summary>
    ''' A frame after login: destination length, destination, frame length, flag, data.
    ''' </summary>
    Public Sub SendFrame(ByVal dest As String, ByVal flag As Integer, ByVal data As String)
        Dim d() As Byte = OM.OMCommon.Func.StringToBytes(dest)
        Dim f As New List(Of Byte) From {CByte(d.Length >> 8), CByte(d.Length And 255)}
        f.AddRange(d)
        f.AddRange(OM.OMCommon.Func.SUPack(flag, data))
        SendBytes(f.ToArray())
    End Sub

    ''' <summary>
    ''' Waits until what was received contains s, and returns all of it.
    ''' </summary>
    Public Function WaitFor(ByVal s As String, Optional ByVal ms As Integer = 5000) As String
        Return Wait.ForText(Function() Text, s, ms)
    End Function

    Public Function WaitClosed(Optional ByVal ms As Integer = 5000) As Boolean
        Return Wait.Until(Function() Closed, ms)
    End Function

    ''' <summary>
    ''' Logs in as user@host and keeps the id the server gives ("1_N").
    ''' </summary>
    Public Shared Function Login(ByVal user As String, Optional ByVal host As String = "pc1", Optional ByVal display As String = Nothing, Optional ByVal group As String = "staff") As ChatClient
        Dim c As New ChatClient(OM.OMLinkServer.Constants.LINK_SERVER_PORT, ChrW(2) & String.Join("^", {host, "127.0.0.1", user, If(display, user), group, "Online", "t6", "f7", "f8", "f9", "f10", "f11"}))
        Dim reply As String = c.WaitFor(ChrW(15))
        c.Id = reply.Substring(reply.IndexOf(ChrW(15)) + 1).Split("^"c)(0)
        c.WaitFor(ChrW(163))
        Return c
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _tcp.Close()
    End Sub
End Class

''' <summary>
''' The link server run from its start in a folder of its own, under a pseudo-terminal so that
''' Ctrl+C reaches it as it does from a console.
''' </summary>
Public Class ServerProcess
    Implements IDisposable

    Public Shared ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OMOMLinkServer.exe")
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "ls" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _p As Process
    Private ReadOnly _out As New Text.StringBuilder

    ''' <summary>
    ''' settings are "Name=Value"; Mode C, IP ALL and BroadcastIP 127.0.0.1 come first.
    ''' </summary>
    Public Sub New(ParamArray settings() As String)
        Directory.CreateDirectory(Dir)
        LinkServerManager.ConfigOpt.Initialize(Path.Combine(Dir, "ls.cfg"))
        For Each s In {"Mode=C", "IP=ALL", "BroadcastIP=127.0.0.1"}.Concat(settings)
            LinkServerManager.ConfigOpt.SetOption(s.Split("="c)(0), s.Substring(s.IndexOf("="c) + 1))
        Next
        LinkServerManager.ConfigOpt.Store()
        Dim psi As New ProcessStartInfo("script", "-qfec ""exec mono '" & Exe & "'"" /dev/null") With {
            .WorkingDirectory = Dir, .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("TERM") = "xterm" ' Mono gives Ctrl+C to CancelKeyPress only on a terminal it knows
        _p = Process.Start(psi)
        AddHandler _p.OutputDataReceived, Sub(s, e)
                                              SyncLock _out
                                                  _out.AppendLine(e.Data)
                                              End SyncLock
                                          End Sub
        _p.BeginOutputReadLine()
        Try
            WaitOutput("Listen IP", 15000)
            Wait.ForPort(OM.OMLinkServer.Constants.LINK_SERVER_PORT, 15)
        Catch
            ' A server that did not come up is not left running into the next test.
            Dispose()
            Throw
        End Try
    End Sub

    Public ReadOnly Property Output As String
        Get
            SyncLock _out
                Return _out.ToString()
            End SyncLock
        End Get
    End Property

    Public Function WaitOutput(ByVal s As String, Optional ByVal ms As Integer = 5000) As String
        Return Wait.ForText(Function() Output, s, ms)
    End Function

    ''' <summary>
    ''' Presses Ctrl+C and returns the exit code.
    ''' </summary>
    Public Function CtrlC() As Integer
        _p.StandardInput.Write(ChrW(3))
        _p.StandardInput.Flush()
        Assert.True(_p.WaitForExit(15000), "the server did not stop")
        Return _p.ExitCode
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _p.HasExited Then
            Try
                CtrlC()
            Catch
                _p.Kill()
            End Try
        End If
    End Sub
End Class
