' Starts and stops the link server process. Start reads ls.cfg, prepares the offline-message
' folder, opens a named pipe served on its own thread and picks the listen address. It then either
' starts the client listener at once or connects to the chat server first. When the chat server is
' used, ChatServer_StatusChange drives what follows: it records a status text, starts the listener
' through LSListen, and runs a one-shot reconnect timer and a repeating keep-alive timer.
' PipeServer hands the shared status texts to pipe clients, and EndListen tears everything down
' and ends the process.
Imports System.Configuration
Imports System.Threading
Imports System
Imports System.Net.Sockets
Imports System.Net
Imports OM
Imports OM.OMCommon
Imports OM.OMSockets
Imports OM.OMCommon.Func

''' <summary>
''' All state is Shared: Start fills it, and the status handler, the timers and the pipe thread read
''' and change it afterwards.
''' </summary>
Friend Class MainListener

    Private Shared _anonyConnections As AnonymousConnections
    Private Shared _listener As Listener
    Private Shared _pipeThread As Thread
    Private Shared _hPipe As Integer
    Private Shared _sw As System.IO.StreamWriter
    Private Shared _csTimer As System.Timers.Timer
    Private Shared _csNoOperationTimer As System.Timers.Timer
    Private Shared _csReConnect As Boolean
    ''' <summary>
    ''' LSListen and ChatServer_StatusChange write these status texts and PipeServer reads them
    ''' without any locking. Both start empty.
    ''' </summary>
    Private Shared _LSStatus As String = ""
    Private Shared _CSStatus As String = ""
    ''' <summary>
    ''' Stays True until the first SUCCESS status. Together with _csReConnect it separates a retry
    ''' that follows a failed first attempt from a retry after a link that had already worked.
    ''' </summary>
    Private Shared _csReConnFirstTime As Boolean = True

    Public Shared Sub Start()
        Try
            _anonyConnections = New AnonymousConnections
            ' The user map is created here, before the listener can accept connections that would
            ' add to it.
            LSUserCollection.Init()
            ' /* initialise the configuration file */
            ConfigOpt.Initialize(Environment.CurrentDirectory + "\ls.cfg")

            ' The subfolder is created under the configured base first, and only then is
            ' gOFFLINEPATH pointed at it. Calling Start a second time would therefore nest the
            ' folder name again.
            If System.IO.Directory.Exists(modCommon.gOFFLINEPATH + "\OfflineMessages") = False Then
                System.IO.Directory.CreateDirectory(modCommon.gOFFLINEPATH + "\OfflineMessages")
            End If
            modCommon.gOFFLINEPATH = modCommon.gOFFLINEPATH + "\OfflineMessages"
            gPack = New Packet("<PACKET_ID>", "<PACKET_KEY>")

            ' A missing Mode option defaults to "C", so the server counts as standalone unless
            ' ls.cfg sets another mode.
            gSTANDALONESERVER = (ConfigOpt.GetOption("Mode", "C") = "C")

            ' A failure creating the pipe or its thread is only printed, and the server then runs
            ' without the status pipe.
            Try
                Dim openMode As Integer = &H80000003
                Dim pipeMode As Integer = 6
                Dim pipeName As String
                pipeName = "\\.\pipe\OutlookMessengerLS"
                _hPipe = modNamedPipe.CreateNamedPipe(pipeName, openMode, pipeMode, 10, 10000, 2000, 10000, IntPtr.Zero)
                _pipeThread = New Thread(AddressOf PipeServer)
                _pipeThread.Start()
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try

            ' gNETWORKADDR is cleared so that the address search below starts from an empty value.
            modCommon.gLINKSERVERID = 1
            modCommon.gNETWORKADDR = String.Empty

            Dim strConfigIP As String
            strConfigIP = ConfigOpt.GetOption("IP", "")

            gCOMPANYNAME = modSettingEnc.DecryptStr(ConfigOpt.GetOption("CompanyName", ""), "OM")
            gOMREGID = modSettingEnc.DecryptStr(ConfigOpt.GetOption("OMRegID", ""), "OM")
            gCHATLOG = CBool(ConfigOpt.GetOption("ChatLog", "False"))
            gCHATLOGPATH = ConfigOpt.GetOption("ChatLogPath", "")

            ' Chat logging is switched off when no path is given or the folder does not exist,
            ' whatever ChatLog says.
            If gCHATLOGPATH = "" Or System.IO.Directory.Exists(gCHATLOGPATH) = False Then
                gCHATLOG = False
            End If
            Dim addressList() As IPAddress = Dns.GetHostAddresses(Dns.GetHostName())

            ' NOTE: In same cases, the order of host addresses in array is random.

            For Each address As IPAddress In addressList
                If (address.ToString <> "0.0.0.0" And address.ToString <> "127.0.0.1") AndAlso (strConfigIP.Length = 0 Or strConfigIP = address.ToString) Then
                    gNETWORKADDR = address.ToString()  'Get the IP address
                    Exit For
                End If
            Next

            ' With no match, for example IP=ALL or an address the host does not have, the first
            ' host address is used. For IP=ALL that address is only printed and is then replaced
            ' by "ALL", which LSListen turns into IPAddress.Any.
            If gNETWORKADDR.Length = 0 Then
                gNETWORKADDR = addressList(0).ToString()
            End If

            Console.WriteLine("Listen IP: " + gNETWORKADDR)

            ' The comparison ignores case, so "all" also makes the listener bind to every
            ' interface.
            If UCase(strConfigIP) = "ALL" Then
                gNETWORKADDR = "ALL"
            End If

            ThreadPool.SetMinThreads(4, 4)
            ThreadPool.SetMaxThreads(32, 32)

            ' /* If we are running default configuration, set basic values
            ' * and start listening for clients */

            If ConfigOpt.GetOption("CS", "") = "Y" Then
                ' With CS=Y the listener is not started here. It starts from
                ' ChatServer_StatusChange once the first connect attempt reports success, rejected
                ' authentication or failure.
                gCSLINK = True
                LSConfigure.Server = ConfigOpt.GetOption("CSServer", "")
                LSConfigure.LicenseKey = modSettingEnc.DecryptStr(ConfigOpt.GetOption("Access", ""), "OM")
                LSConfigure.EncryptType = ConfigOpt.GetOption("EncType", "")

                ' Only "C" and "S" set a key; any other EncType leaves CustomEncryptKey as it was.
                If LSConfigure.EncryptType.Trim() = "C" Then
                    LSConfigure.CustomEncryptKey = modSettingEnc.DecryptStr(ConfigOpt.GetOption("EncText", ""), "OM")
                ElseIf LSConfigure.EncryptType.Trim() = "S" Then
                    LSConfigure.CustomEncryptKey = "<SHARED_ENCRYPT_KEY>"
                End If

                LSConfigure.UseProxy = ConfigOpt.GetOption("Proxy", "") = "Y"
                If LSConfigure.UseProxy Then
                    LSConfigure.ProxyServer = ConfigOpt.GetOption("ProxyServer", "")
                    ' Val yields 0 for text that is not a number, so ProxyPort=abc becomes 0 and
                    ' falls back to 1180 below.
                    LSConfigure.ProxyPort = CInt(Val(ConfigOpt.GetOption("ProxyPort", "1180")))
                    If LSConfigure.ProxyPort = 0 Then
                        LSConfigure.ProxyPort = 1180
                    End If
                    LSConfigure.ProxyUname = ConfigOpt.GetOption("ProxyUser", "")
                    LSConfigure.ProxyPwd = modSettingEnc.DecryptStr(ConfigOpt.GetOption("ProxyPw", ""), "OM")
                End If

                gCSCon = New CSConnection
                ' The handler is attached before Connect so that no status change from the first
                ' attempt is missed.
                AddHandler gCSCon.ChatServer_StatusChange, AddressOf ChatServer_StatusChange
                gCSCon.Connect()
            Else
                LSListen()
            End If

        Catch ex As Exception
            ' The error is written to the log file and then passed on to the caller.
            AppendFile("*** Error in StartServer: " + ex.Message)
            Throw ex
        End Try
    End Sub
    Private Shared Sub LSListen()
        Try
            ' Several status events call this method, so it returns at once when a listener
            ' already exists and only the first call binds the port.
            If _listener IsNot Nothing Then
                Exit Sub
            End If
            ' _listener is set before parsing and StartListen. If either fails, EndListen still
            ' finds a listener and shuts the process down.
            _listener = New WinListener
            Dim ip As IPAddress
            If gNETWORKADDR <> "ALL" Then
                ip = IPAddress.Parse(gNETWORKADDR)
            Else
                ip = IPAddress.Any
            End If
            _listener.StartListen(New IPEndPoint(ip, Constants.LINK_SERVER_PORT), New OMConnection.ProcessAnonymousDataDeligate(AddressOf LSActions.ProcessAnonymousData), Nothing, False)
            _LSStatus = "Running"
            ' Clients are told by UDP broadcast only after the listener is running.
            BroadCastToUsers()
        Catch ex As Exception
            _LSStatus = "Error:" + ex.Message
            Console.WriteLine("Error:" + ex.Message)
            EndListen()
        End Try
    End Sub
    ''' <summary>
    ''' Serves one pipe client at a time. It waits for a connection, reads a 4-byte integer giving
    ''' how many reply bytes the client wants, writes at most that many bytes of the status text,
    ''' then disconnects and waits again. The loop ends after a client asks for 0 bytes.
    ''' </summary>
    Private Shared Sub PipeServer()
        Dim replyLen As Integer
        Dim bin(10) As Byte
        Dim cbReplyBytes As Integer
        Dim hr As Integer

        Try
            Do
                ' /* wait for connection... */
                hr = modNamedPipe.ConnectNamedPipe(_hPipe, 0)
                ' /* assign the data for the reply that will be sent at disconnect */
                cbReplyBytes = 0
                ' The reply is the LS status, then "<D>", then the CS status, cut to 1023
                ' characters; for example "Running<D>Connected" is 19 bytes. Because "<D>" is
                ' always present the buffer is never empty, so bin(0) below exists.
                bin = System.Text.Encoding.ASCII.GetBytes(Left(_LSStatus + "<D>" + _CSStatus, 1023))
                ' /* read the data from the pipe */
                hr = modNamedPipe.ReadFile(_hPipe, replyLen, Len(replyLen), cbReplyBytes, 0)
                ' A request larger than the reply is cut down: asking for 1024 bytes with the
                ' 19-byte example writes 19 bytes.
                If replyLen > bin.Length Then replyLen = bin.Length
                ' /* write the reply in bin to the pipe. cbReplyBytes contains the number of bytes written to the pipe */
                hr = modNamedPipe.WriteFile(_hPipe, bin(0), replyLen, cbReplyBytes, 0)
                ' /* flush the pipe and make sure all data was written */
                hr = modNamedPipe.FlushFileBuffers(_hPipe)
                ' /* disconnect from the client */
                hr = modNamedPipe.DisconnectNamedPipe(_hPipe)
            Loop Until replyLen = 0
        Catch ex As Exception
            AppendFile("*** Error in PipeServer: " + ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Maps each chat-server status to the text PipeServer reports and reacts to it. Failure and
    ''' authentication rejection still start the local listener, so clients can connect without the
    ''' chat server.
    ''' </summary>
    Private Shared Sub ChatServer_StatusChange(ByVal s As CSConnection.CS_Status, ByVal details As String)
        Select Case s
            Case CSConnection.CS_Status.CONNECTING
                _CSStatus = "Connecting"
            Case CSConnection.CS_Status.CONNECTED
                _CSStatus = "Validating"
            Case CSConnection.CS_Status.SUCCESS
                _CSStatus = "Connected"

                ' Each success starts a new keep-alive timer and stops any pending reconnect
                ' timer.
                CSNoOperationTimerStart()
                If _csTimer IsNot Nothing Then
                    _csTimer.Stop()
                    _csTimer.Enabled = False

                End If
                LSListen()
                ' Only CSTimerElapsed sets _csReConnect. If the first success comes from a retry,
                ' all users are re-sent on a pool thread and the flag is cleared. On later
                ' retries, a group message made of character 125 and ";" goes to group 0 instead.
                If _csReConnect And _csReConnFirstTime Then
                    _csReConnect = False
                    ThreadPool.QueueUserWorkItem(Sub(o) LSActions.ReSendUserstoAll())

                ElseIf _csReConnect And _csReConnFirstTime = False Then
                    LSActions.SendGroupMsg(0, StringToBytes(Convert.ToChar(125) + ";"))
                End If
                _csReConnFirstTime = False
            Case CSConnection.CS_Status.AUTHENTICATION_FAILED ' /* if authentication failed */
                _CSStatus = details
                LSListen()
            Case CSConnection.CS_Status.CONNECTION_FAILED
                _CSStatus = "Err: Unable to Connect"
                CSStopNoOperationTimer()
                LSListen()
                CSTimerStart()
            Case CSConnection.CS_Status.DISCONNECTED
                ' InStr returns 0 when "Err" is absent. After CONNECTION_FAILED the status already
                ' holds "Err" and a reconnect timer is already set, so a following disconnect does
                ' not start a second one.
                If InStr(_CSStatus, "Err") = 0 Then
                    _CSStatus = "Disconnected"
                    CSStopNoOperationTimer()
                    CSTimerStart()
                End If
        End Select
        Console.WriteLine("Chat Server Status:" + _CSStatus)
    End Sub
    Private Shared Sub CSTimerStart()
        ' One-shot timer: AutoReset is False, so CSTimerElapsed runs once, 60000 ms (one minute)
        ' after a failure or disconnect.
        _csTimer = New Timers.Timer()
        _csTimer.Enabled = True
        _csTimer.AutoReset = False
        _csTimer.Interval = 60000
        AddHandler _csTimer.Elapsed, AddressOf CSTimerElapsed
    End Sub
    ''' <summary>
    ''' Sets _csReConnect before Connect so the SUCCESS branch knows the link came back through a
    ''' retry. Any exception from Connect is ignored, so a further retry depends on Connect raising
    ''' another status event.
    ''' </summary>
    Private Shared Sub CSTimerElapsed()
        Try
            _csReConnect = True
            _csTimer.Stop()
            _csTimer.Enabled = False
            gCSCon.Connect()
        Catch ex As Exception

        End Try
    End Sub
    Private Shared Sub CSStopNoOperationTimer()
        If _csNoOperationTimer IsNot Nothing Then
            _csNoOperationTimer.Stop()
            _csNoOperationTimer.Enabled = False
            Console.WriteLine("No Operation Stopped: " & Now())
        End If


    End Sub
    Private Shared Sub CSNoOperationTimerStart()
        ' Repeats every 300000 ms (five minutes) while connected. Each tick sends code 5 with
        ' character 121 to the chat server, and any error from the send is ignored.
        _csNoOperationTimer = New Timers.Timer()
        _csNoOperationTimer.Enabled = True
        _csNoOperationTimer.AutoReset = True
        _csNoOperationTimer.Interval = 300000
        Console.WriteLine("No Operation Start: " & Now())
        AddHandler _csNoOperationTimer.Elapsed, AddressOf CSNoOperationTimerElapsed
    End Sub
    Private Shared Sub CSNoOperationTimerElapsed()
        Try
            Console.WriteLine("No Operation: " & Now())
            gCSCon.SendToCS(5, "", Convert.ToChar(121))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' On Error Resume Next lets every later step run even if an earlier one fails. The method does
    ''' nothing if no listener was ever created; otherwise it ends the process with exit code 0.
    ''' </summary>
    Public Shared Sub EndListen()
        On Error Resume Next

        If _listener Is Nothing Then
            Exit Sub
        End If

        _listener.EndListen()

        If gCSCon IsNot Nothing Then gCSCon.CloseConnection()
        AnonymousConnections.Dispose()
        _listener = Nothing
        _anonyConnections = Nothing
        LSUserCollection.Dispose()
        _pipeThread.Abort()
        System.Environment.Exit(0)
    End Sub

    Private Shared Sub BroadCastToUsers()
        Try
            ' /* Broadcast if LS is running */
            Dim bin() As Byte = StringToBytes(Convert.ToChar(18))
            ' Sends one byte, char 18, to BroadcastIP (the limited broadcast address unless ls.cfg
            ' names another) on port 14110. A failure is only printed.
            Using conn As New UdpClient
                conn.Send(bin, bin.Length, ConfigOpt.GetOption("BroadcastIP", "255.255.255.255"), 14110)
                conn.Close()
            End Using

        Catch ex As Exception
            Console.WriteLine("***Error in BroadCastLSConnect:" + ex.Message)
        End Try
    End Sub


End Class
