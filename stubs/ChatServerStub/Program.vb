''' <summary>
''' A stand-in for the central chat server, which cannot be had here. It listens on 127.0.0.1 at
''' the port given as its argument (14101 unless given), reads each link server's login, and
''' refuses it as the chat server refuses a wrong licence: one flag-5 frame (2-byte length of
''' flag and data, the flag, the data) holding char 16 and "A;". It accepts no licence key.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim listener As New TcpListener(IPAddress.Loopback, If(args.Length > 0, CInt(args(0)), 14101))
        listener.Start()
        Console.WriteLine("Chat server stand-in listening on " & listener.LocalEndpoint.ToString())
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Threading.ThreadPool.QueueUserWorkItem(Sub() Refuse(client))
        Loop
    End Sub

    Private Sub Refuse(ByVal client As TcpClient)
        Using client
            Dim login(4095) As Byte
            Dim n As Integer = client.GetStream().Read(login, 0, login.Length)
            Console.WriteLine("Login of " & n & " bytes refused")
            Dim data() As Byte = Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(ChrW(16) & "A;")
            Dim frame() As Byte = New Byte() {0, CByte(data.Length + 1), 5}.Concat(data).ToArray()
            client.GetStream().Write(frame, 0, frame.Length)
            client.Client.Shutdown(SocketShutdown.Send)
            client.GetStream().Read(login, 0, login.Length)
        End Using
    End Sub
End Module
