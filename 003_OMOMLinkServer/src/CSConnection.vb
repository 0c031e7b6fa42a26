Imports OM
Imports OM.OMCommon
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.IO
''' <summary>
''' Keeps the link to the chat server. It reports connection state through ChatServer_StatusChange,
''' cuts the inbound byte stream into frames, and routes each frame by its flag byte to local users,
''' remote users, peer link servers, file routers, the offline store or the chat-log viewer.
''' Outbound traffic goes through SendToCS, which frames data with CSPack. Several members are
''' Shared and reach the connection through gCSCon rather than Me, so they can be called without an
''' instance.
''' </summary>
Public Class CSConnection
    Inherits CSBaseConnection

    ''' <summary>
    ''' Values passed with ChatServer_StatusChange. CONNECTING and CONNECTION_FAILED come from
    ''' Connect or a socket error, and CONNECTED from ServerConnected. SUCCESS and
    ''' AUTHENTICATION_FAILED come from the login reply handled in Others (ids 131 and 16), and
    ''' DISCONNECTED from ChatServer_Offline.
    ''' </summary>
    Public Enum CS_Status As Integer
        CONNECTING = 0
        CONNECTED = 1
        DISCONNECTED = 2
        CONNECTION_FAILED = 3
        AUTHENTICATION_FAILED = 4
        SUCCESS = 5
    End Enum

    ''' <summary>
    ''' details is empty except for a socket error name with CONNECTION_FAILED from
    ''' OnServerErrorConnecttion, or an "Err: ..." text with AUTHENTICATION_FAILED.
    ''' </summary>
    Public Event ChatServer_StatusChange(ByVal s As CS_Status, ByVal details As String)
    ''' <summary>
    ''' Raises CONNECTING before calling the base class, and CONNECTION_FAILED only when the base
    ''' returns False. The Boolean result is the base result unchanged; errors the socket finds
    ''' later arrive through OnServerErrorConnecttion instead.
    ''' </summary>
    Public Overrides Function Connect() As Boolean
        RaiseEvent ChatServer_StatusChange(CS_Status.CONNECTING, "")
        Connect = MyBase.Connect()
        If Not Connect Then
            RaiseEvent ChatServer_StatusChange(CS_Status.CONNECTION_FAILED, "")
        End If
    End Function

    ''' <summary>
    ''' Runs once the socket is up, and the order matters. The decryption packer is built before
    ''' anything can arrive, then the connection is marked authenticated, and only then is the login
    ''' frame sent.
    ''' </summary>
    Protected Overrides Sub ServerConnected(ByVal sender As Object)

        RaiseEvent ChatServer_StatusChange(CS_Status.CONNECTED, "")

        If LSConfigure.NeedEncrypt Then
            ' DecToByte uses gMyPack to unpack frames with flags 1, 2, 3, 8, 15 and 23, so it has
            ' to exist before the first such frame. The login reply (id 131) may replace it with
            ' one built from a key the server sends.
            gMyPack = New OMCommon.Packet(LSConfigure.CustomEncryptKey, "PACKET_KEY_PLACEHOLDER")
        End If

        ' Set before the login goes out, so that the chat server's answer, which may come at once,
        ' is read as an authenticated frame.
        _userConnection.Authenticated = True

        ' The login payload is character 18, the license key, "^" and the server name, wrapped by
        ' gPack.Pack. The server's reply is handled by ProcessAnonymousData or, once framed, by
        ' Others under id 131 or 16.
        Send(gPack.Pack(Func.StringToBytes(Convert.ToChar(18) & LSConfigure.LicenseKey & "^" & LSConfigure.Server)))
    End Sub

    ''' <summary>
    ''' With no _userConnection the bytes are dropped without error, so sends before connecting or
    ''' after teardown are lost silently.
    ''' </summary>
    Public Overrides Sub Send(ByVal b() As Byte)
        If _userConnection Is Nothing = False Then
            _userConnection.Send(b)
        End If
    End Sub

    ''' <summary>
    ''' Frames arriving on a connection not marked authenticated go to the login handler instead of
    ''' the frame splitter.
    ''' </summary>
    Protected Overrides Sub OnReceived_Anonymous(ByVal s As OMSockets.OMConnection, ByVal b() As Byte)
        ProcessAnonymousData(b)
    End Sub
    ''' <summary>
    ''' The cast requires e to be a SocketAsyncEventArgs; its SocketError name becomes the details
    ''' text of CONNECTION_FAILED.
    ''' </summary>
    Protected Overrides Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As EventArgs)
        RaiseEvent ChatServer_StatusChange(CS_Status.CONNECTION_FAILED, CType(e, SocketAsyncEventArgs).SocketError.ToString)
    End Sub

    'Events
    Protected Overrides Sub OnReceived(ByVal s As OMSockets.OMConnection, ByVal b() As Byte)
        ' Any exception escaping SplitData is written to the log file instead of reaching the
        ' socket layer.
        Try
            SplitData(b)
        Catch ex As Exception
            Func.AppendFile("*** Error in OnReadComplete: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' A dropped socket goes through ChatServer_Offline, which tells local users and forgets all
    ''' remote users.
    ''' </summary>
    Protected Overrides Sub onDisconnected(ByVal s As OMSockets.OMConnection, ByVal e As EventArgs)
        ChatServer_Offline()
    End Sub

#Region "Chatserver"

#Region "Chatserver - receive"

    ' Class to hold a received message
    Private Class CSMessage
        ''' <summary>
        ''' The byte from the frame header that selects the handler in ProcessData.
        ''' </summary>
        Public flag As UShort
        ''' <summary>
        ''' Set only for flags 2, 8, 9, 10 and 23, whose payload starts with a length-prefixed
        ''' destination.
        ''' </summary>
        Public dest As String
        ''' <summary>
        ''' The payload after the flag byte. It is decrypted for the flags DecToByte handles, and
        ''' the destination prefix is removed where one was parsed.
        ''' </summary>
        Public data() As Byte
    End Class
    ''' <summary>
    ''' One delivered chat message queued for LogData: recipient user@host, recipient display name,
    ''' and the raw bytes that were sent.
    ''' </summary>
    Private Class LMessage
        Public uhname, dname As String
        Public data() As Byte
    End Class

    ''' <summary>
    ''' Each frame is a 2-byte big-endian length, a flag byte and a payload; the length counts the
    ''' flag plus the payload. For example, 00 04 05 41 42 43 gives frameLen 4, flag 5 and the
    ''' 3-byte payload "ABC"; the pointer ends at 6, equal to the buffer size, so the buffer is
    ''' cleared. Bytes are appended to _received so that frames split across reads are joined. When
    ''' the buffer ends inside a frame the copy throws, and the catch keeps the partial bytes for
    ''' the next read.
    ''' </summary>
    Private Sub SplitData(ByVal bData As Byte())
        Try
            Dim oldLength As Integer
            Dim frameLen, dataPointer, d2Pointer, destLen, dataLen As Short
            Dim csm As CSMessage
            ' The first chunk becomes the buffer itself. Later chunks are appended with ReDim
            ' Preserve and BlockCopy, so a frame started in an earlier read is completed.
            If _received Is Nothing Then _received = bData Else oldLength = _received.Length : ReDim Preserve _received(_received.Length + bData.Length - 1) : Buffer.BlockCopy(bData, LBound(bData), _received, oldLength, bData.Length)

            ' The loop has no exit condition of its own. It stops when the buffer is used up
            ' exactly, when DecToByte yields a single byte, or when an incomplete frame throws.
            While 1
                csm = New CSMessage
                dataPointer = LBound(_received)

                ' High byte times 256, OR the low byte: 01 2C gives 300. The result is stored in a
                ' Short, so lengths above 32767 throw and end in the catch.
                frameLen = _received(dataPointer) * 256 Or _received(dataPointer + 1)
                dataPointer += 2

                csm.flag = _received(dataPointer)
                dataPointer += 1

                ' The length includes the flag byte, so one is subtracted. CSPack writes its
                ' length the same way, as the message length plus one.
                dataLen = frameLen - 1
                ' Allocated before the copy. If the buffer holds fewer than dataLen bytes after
                ' the flag, BlockCopy throws and the frame stays buffered.
                Dim sData(dataLen - 1) As Byte
                Buffer.BlockCopy(_received, dataPointer, sData, 0, dataLen)

                dataPointer += dataLen

                csm.data = sData
                d2Pointer = 0
                Select Case csm.flag
                    ' A result of exactly one byte from DecToByte drops the whole buffer,
                    ' including any frames after this one, and dispatches nothing.
                    Case 1, 3, 15
                        csm.data = DecToByte(sData)
                        If csm.data.Length = 1 Then _received = Nothing : Exit Sub
                    ' The payload is a 2-byte destination length, the destination in ISO-8859-1,
                    ' then the message; only the message is decrypted. Example: 00 03 61 62 63 58
                    ' 59 (dataLen 7) gives dest "abc". destLen becomes 5 with its prefix, leaving
                    ' the 2 message bytes 58 59.
                    Case 8, 23
                        Dim bDest As Byte() = sData
                        destLen = bDest(d2Pointer) * 256 Or bDest(d2Pointer + 1)
                        d2Pointer += 2
                        csm.dest = Encoding.GetEncoding("ISO-8859-1").GetString(bDest, d2Pointer, destLen)
                        d2Pointer += destLen
                        ' Adds the two prefix bytes so that subtracting destLen from dataLen
                        ' leaves only the message size.
                        destLen += 2
                        dataLen -= destLen
                        Dim msgData(dataLen - 1) As Byte
                        Buffer.BlockCopy(bDest, d2Pointer, msgData, 0, dataLen)
                        csm.data = DecToByte(msgData)
                        If csm.data.Length = 1 Then _received = Nothing : Exit Sub
                    ' Flag 2 decodes the whole payload first and reads the destination from the
                    ' decoded bytes; flags 9 and 10 are plain. The message size comes from the
                    ' decoded array's bound, not from dataLen, because that array is DecToByte's
                    ' output.
                    Case 2, 9, 10
                        Dim bDest As Byte()
                        If csm.flag = 2 Then
                            bDest = DecToByte(sData)
                            If bDest.Length = 1 Then _received = Nothing : Exit Sub
                        Else
                            bDest = sData
                        End If
                        destLen = bDest(d2Pointer) * 256 Or bDest(d2Pointer + 1)
                        d2Pointer += 2
                        csm.dest = Encoding.GetEncoding("ISO-8859-1").GetString(bDest, d2Pointer, destLen)
                        d2Pointer += destLen
                        destLen += 2
                        dataLen = UBound(bDest) + 1 - destLen
                        Dim msgData(dataLen - 1) As Byte
                        Buffer.BlockCopy(bDest, d2Pointer, msgData, 0, dataLen)
                        csm.data = msgData
                End Select

                ' Processed here, so messages keep their order
                PData(csm)

                ' If the frame ended exactly at the buffer end, nothing is left over. Otherwise
                ' the remaining bytes become the new buffer and the next frame is parsed from its
                ' start.
                If dataPointer = UBound(_received) + 1 Then
                    _received = Nothing
                    Exit Sub
                End If
                ' rest holds UBound - dataPointer + 1 bytes, the unread tail of the buffer.
                Dim rest(UBound(_received) - dataPointer) As Byte
                Buffer.BlockCopy(_received, dataPointer, rest, 0, _received.Length - dataPointer)
                _received = rest
            End While
        Catch ex As Exception
            ' The buffer is trimmed after each dispatched frame, so what survives here starts at
            ' the frame that failed. ValidData keeps it for the next read unless it has grown past
            ' 2048 bytes.
            ValidData()
        End Try
    End Sub
    ''' <summary>
    ''' The buffer is discarded only when it is larger than 2048 bytes, so a frame that never
    ''' completes cannot grow memory without limit. A Nothing buffer throws inside the Try and is
    ''' ignored.
    ''' </summary>
    Private Function ValidData() As Boolean
        Try
            If _received.Length > 2048 Then
                _received = Nothing
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Hands one parsed frame to ProcessData on the receiving thread, in arrival order.
    ''' </summary>
    Private Sub PData(ByVal m As CSMessage)
        ProcessData(m.flag, m.dest, m.data)
    End Sub
    ''' <summary>
    ''' Frames with CSPack and sends. Any packing or send error is swallowed, so callers get no
    ''' failure signal.
    ''' </summary>
    Public Sub SendToCS(ByVal cmd As Int16, ByVal dest As String, ByVal msg As Byte())
        Try
            Send(CSPack(cmd, dest, msg))
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Text form; CSPack converts the text with Func.StringToBytes before framing.
    ''' </summary>
    Public Sub SendToCS(ByVal cmd As Int16, ByVal dest As String, ByVal msg As String)
        Try
            Send(CSPack(cmd, dest, msg))
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "Chatserver - login"
    ''' <summary>
    ''' Login replies arrive here before the connection is authenticated, and a Nothing frame closes
    ''' the connection. Otherwise the bytes are unpacked with gPack, and the first character's code
    ''' is the message id. For example, Chr(18) &amp; "12_3" sets gCOMPANYID to 12 and gLINKSERVERID
    ''' to 3.
    ''' </summary>
    Private Sub ProcessAnonymousData(ByVal bdata() As Byte)
        If bdata Is Nothing Then
            CloseConnection()
            Exit Sub
        End If
        Dim data As String = Func.BytesToString(gPack.UnPack(bdata))
        Dim msgId As Short = Convert.ToInt32(Convert.ToChar(Left(data, 1)))
        data = data.Substring(1)
        Select Case msgId
            Case 18
                '*** Server Success
                _userConnection.Authenticated = True
                Dim parts() As String = data.Split("_")
                ' Val gives 0 for text that doesn't start with a number. A reply without "_" makes
                ' parts(1) throw out of this method.
                gCOMPANYID = Val(parts(0))
                gLINKSERVERID = Val(parts(1))
            Case Else
                ' Tests the raw bytes, not the unpacked ones. Convert.ToChar on a string needs
                ' exactly one character, so only a one-byte frame with code 130 closes the
                ' connection; longer frames throw out of this method.
                If Convert.ToInt32(Convert.ToChar(Func.BytesToString(bdata))) = 130 Then
                    CloseConnection()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Routes a frame by flag: 1 to every local user, and 2 and 3 to the local users listed in
    ''' dest. 4 and 6 go to RemoteProcess, 5 and 7 to Others, 8 and 23 to file offers, and 9, 10 and
    ''' 11 to file-transfer steps. 15 goes to chat-log requests. Other flags are ignored, and any
    ''' exception is logged with the flag and destination.
    ''' </summary>
    Private Sub ProcessData(ByVal flag As Short, ByVal dest As String, ByVal bdata() As Byte)
        If bdata Is Nothing Then
            CloseConnection()
            Exit Sub
        End If
        Try
            If gTrace Then Console.WriteLine("PD-CS: " & flag & " - " & dest & " - " & Func.BytesToString(bdata))
            '*** Messages from chatserver

            Select Case flag
                'Could be usermsg, joingroup, leavegroup, etc.
                Case Is = 1
                    SendGroupMsg(bdata)
                Case Is = 2, 3
                    SendtoMultiUsers(dest, bdata)
                    'msg from linking
                Case Is = 4, 6    'Remote make login
                    RemoteProcess(Func.BytesToString(bdata))
                Case Is = 5    'Others
                    Others(Func.BytesToString(bdata))
                Case Is = 7
                    ' Flag 7 carries compressed text, which is how SendMessgeByBatch sends user
                    ' lists. It is decompressed and then dispatched by Others like flag 5.
                    Others(Func.BytesToString(Func.Decompress(bdata)))
                Case Is = 9
                    File_AcceptResponse(dest, Func.BytesToString(bdata))
                Case Is = 8, 23
                    ' Flag 23 is recorded on the file router as IsValidFilePacket; flag 8 leaves
                    ' it False.
                    SendFileRequest(dest, bdata, flag = 23)
                Case Is = 10
                    File_Transfer_Done(dest, Func.BytesToString(bdata))  'these are to remote user
                Case Is = 11
                    File_Transfer_Cancel(Func.BytesToString(bdata))
                Case Is = 15
                    ViewLogRequest(Func.BytesToString(bdata))
            End Select
        Catch ex As Exception
            Func.AppendFile("*** Error in Process Data From Chatserver (" & flag & "_" & dest & "): " & ex.Message)
        End Try
    End Sub
#End Region

#Region "Chatserver - others"
    ''' <summary>
    ''' The first character's code picks the handler, and the rest of the string, usually ending in
    ''' ";", goes to it. Unknown ids are ignored, and any exception is swallowed without logging.
    ''' </summary>
    Private Sub Others(ByVal data As String)
        Try
            Dim msgId As Int16 = Convert.ToInt32(Convert.ToChar(Left(data, 1)))
            data = data.Substring(1)
            Select Case msgId
                Case Is = 131
                    Console.WriteLine("Login Success.")
                    'if success
                    Dim parts() As String = Split(data, ";")(0).Split("_")
                    ' The text before the first ";" is the company id, link server id and company
                    ' name joined by "_", optionally followed by an encryption type and key. For
                    ' example, "7_2_X" has no type, so EncryptType becomes empty. If fewer than
                    ' three parts arrive, the code throws into the silent catch and no SUCCESS is
                    ' raised.
                    gCOMPANYID = Val(parts(0))
                    gLINKSERVERID = Val(parts(1))
                    gCSCONNECTED = True
                    gCOMPANYNAME = parts(2)

                    ' Type "C" changes nothing, and "S" stores the type with a fixed key. Any
                    ' other type is used only when a non-empty key follows as part 4. In both
                    ' latter cases gMyPack is rebuilt, so later frames are unpacked with the new
                    ' key.
                    If parts.Length > 3 Then
                        If parts(3) = "C" Then
                            'License fail
                        ElseIf parts(3) = "S" Then
                            LSConfigure.EncryptType = parts(3)
                            LSConfigure.CustomEncryptKey = "ENCRYPTION_KEY_PLACEHOLDER"
                            gMyPack = New OMCommon.Packet(LSConfigure.CustomEncryptKey, "PACKET_KEY_PLACEHOLDER")
                        Else
                            If parts.Length > 4 AndAlso Not parts(4) = "" Then
                                LSConfigure.EncryptType = parts(3)
                                LSConfigure.CustomEncryptKey = parts(4)
                                gMyPack = New OMCommon.Packet(LSConfigure.CustomEncryptKey, "PACKET_KEY_PLACEHOLDER")
                            End If
                        End If
                    Else
                        LSConfigure.EncryptType = String.Empty
                    End If
                    ' Raised in every branch above, including type "C".
                    RaiseEvent ChatServer_StatusChange(CS_Status.SUCCESS, "")
                Case Is = 16
                    ' Only the text before ";" counts. "A" and "L" get readable messages, any
                    ' other code is shown as sent, and the connection is closed after the event.
                    data = Split(data, ";")(0)
                    Dim details = String.Empty
                    Select Case data
                        Case Is = "A"
                            details = "Authentication Failed"
                        Case Is = "L"
                            details = "Account Locked"
                        Case Else
                            details = data
                    End Select
                    Console.WriteLine("Err: " & details)
                    RaiseEvent ChatServer_StatusChange(CS_Status.AUTHENTICATION_FAILED, "Err: " & details)
                    CloseConnection()
                Case Is = 134
                    Login_LinkServer(data)
                Case Is = 133
                    AddLinkServers(data)
                Case Is = 132
                    LinkServer_Users(data)
                Case Is = 4
                    Refresh_Remote_User(data)
                Case Is = 61
                    Remote_User_Login(data)
                Case Is = 82
                    Remote_User_Offline(data)
                Case Is = 19
                    Offline_LinkServer(data)
                Case Is = 124
                    OfflineFileCanceltoRU(data)
            End Select
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Runs MainListener.Start on a new thread so the caller returns at once; the thread object is
    ''' not kept.
    ''' </summary>
    Private Sub Start_ClientServer()
        Dim MainThread As System.Threading.Thread
        MainThread = New System.Threading.Thread(AddressOf MainListener.Start)
        MainThread.Start()
    End Sub
#End Region

#Region "Chatserver - remoteprocess"
    ''' <summary>
    ''' Uses the same id-then-payload layout as Others. Id 7 updates a remote user's status; 9, 55
    ''' and 11 change a detail field and pass the id on as the flag. Other ids are ignored.
    ''' </summary>
    Private Sub RemoteProcess(ByVal data As String)
        Dim msgId As Int16 = Convert.ToInt32(Convert.ToChar(Left(data, 1)))
        data = data.Substring(1)

        Select Case msgId
            Case 7
                Remote_UserStatus(data)
            Case Is = 9, 55, 11
                RemoteUser_Changing_Process(msgId, data)
        End Select
    End Sub
#End Region

#Region "Chatserver - remotelogin"

    ''' <summary>
    ''' The record before ";" is "^"-separated: 0 host, 2 user name, 3 display name, 4 group, 12
    ''' "L_Id_User_Id", and for L_Id 0 also 13 filter type and 14 filter list. Any entry with the
    ''' same user and host is removed, then the user is stored under "L_Id_User_Id" and announced to
    ''' local users with id 61. When L_Id is 0, the local user list is also sent to "K" &amp;
    ''' User_Id. For example, part 12 "0_45" stores key "0_45" and replies to "K45".
    ''' </summary>
    Public Function Remote_User_Login(ByVal data As String) As Boolean

        Dim u As New RUser
        data = Split(data, ";")(0)
        Dim parts() As String = Split(data, "^")
        Dim localUsers As String = ""
        Dim ids() As String = parts(12).Split("_")
        ' Implicit conversion from text; a non-numeric id throws out of this method.
        Dim L_Id As Long = ids(0), User_Id As Long = ids(1)
        With u
            .L_Id = L_Id : .User_Id = User_Id
            .Host_Name = LCase(parts(0))
            .User_Name = LCase(parts(2))
            .Display_Name = parts(3)
            .Group_Name = LCase(parts(4))
            ' With L_Id 0 only fields 0 to 12 are kept, leaving out the filter fields; other
            ' records are kept whole.
            If L_Id = 0 Then .Details = String.Join("^", parts, 0, 13) Else .Details = data
            If .L_Id = 0 Then
                .FilterType = parts(13)
                .FilterUsers = LCase(parts(14))
                ' A type of "AL" or empty means no filter, so FilterUsers is cleared and the
                ' unfiltered branch below is taken.
                If .FilterType = "AL" Or .FilterType = "" Then .FilterUsers = ""
            Else
                .FilterUsers = ""
            End If
            ' Removing first means a repeated login replaces the earlier entry instead of adding a
            ' second one.
            LSActions.Remove_Duplicate_RemoteUsers(.User_Name, .Host_Name)
        End With
        LSUserCollection.AddRemoteUser(L_Id & "_" & User_Id, u)
        ' Unfiltered users are announced to everyone and receive the full local list. Filtered
        ' users are announced through SendFilterGroupMsg and receive only the users
        ' Collect_Filter_Local_Users picks for them.
        If u.FilterUsers = "" Then
            SendGroupMsg(Convert.ToChar(61) & data & ";")
            If L_Id = 0 Then localUsers = LSActions.Collect_Local_Users(0)
        Else
            LSActions.SendFilterGroupMsg("", Convert.ToChar(61) & u.Details & ";", u)
            If L_Id = 0 Then localUsers = Collect_Filter_Local_Users(u)
        End If
        If localUsers <> "" Then SendMessgeByBatch("K" & User_Id, Convert.ToChar(13), localUsers, ";")
        ' Runs on the thread pool so that reading the offline store does not hold up the receive
        ' loop.
        ThreadPool.QueueUserWorkItem(AddressOf CheckOfflineMsgForRU, u)
        Return True
    End Function
    ''' <summary>
    ''' The key has the form "L_Id_User_Id". The list goes out under id 49 to the part after "_"
    ''' alone, so key "0_45" sends to "45". An unknown key returns False.
    ''' </summary>
    Public Function Refresh_Remote_User(ByVal LS_RemoteUserKey As String) As Boolean

        Dim ru As RUser = LSUserCollection.GetRemoteUser(LS_RemoteUserKey)
        If ru Is Nothing Then Exit Function

        Dim localUsers As String
        If ru.FilterUsers = "" Then
            localUsers = LSActions.Collect_Local_Users(0)
        Else
            localUsers = Collect_Filter_Local_Users(ru)
        End If

        If localUsers <> "" Then SendMessgeByBatch(LS_RemoteUserKey.Split("_")(1), Convert.ToChar(49), localUsers, ";")
        Return True
    End Function

    ''' <summary>
    ''' Local users are told first, with id 82 and the whole text. Then the remote user keyed by the
    ''' text before ";" is removed, if present. Errors are logged.
    ''' </summary>
    Public Shared Function Remote_User_Offline(ByVal data As String) As Boolean
        Try

            SendGroupMsg(Convert.ToChar(82) & data)
            Dim userKey As String = Split(data, ";")(0)
            If LSUserCollection.CheckRemoteUserExists(userKey) Then LSUserCollection.RemoveRemoteUser(userKey)
        Catch ex As Exception
            Func.AppendFile("Remote_User_Offline: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' The text before ";" is key^value or key^value^more. Two parts update detail field 5 (flag
    ''' 7); more parts update field 11 (flag 135). For example, "0_45^away;" has two parts, so field
    ''' 5 becomes "away". The original text, not the changed record, is rebroadcast with id 7.
    ''' </summary>
    Public Function Remote_UserStatus(ByVal data As String) As Boolean
        Dim tmpA() As String = Split(Split(data, ";")(0), "^")
        Dim flag As Short
        Dim RUData As String = tmpA(1)
        If tmpA.Length <= 2 Then
            flag = 7
        Else
            flag = 135
        End If
        Dim user As RUser = LSUserCollection.GetRemoteUser(tmpA(0))
        If user Is Nothing Then Return False
        user.Details = Change_Commands(user.Details, flag, RUData)
        SendGroupMsg(Convert.ToChar(7) & data)
        Return True
    End Function
    ''' <summary>
    ''' Updates the stored detail record. For 9 and 55 it also updates the matching property
    ''' (display name, or lower-cased group); 11 changes only the record. Local users then get the
    ''' text unchanged, with the id as its first character. An unknown key returns False and nothing
    ''' is sent.
    ''' </summary>
    Public Function RemoteUser_Changing_Process(ByVal flag As Short, ByVal strData As String) As Boolean
        Dim tmpA() As String = Split(Split(strData, ";")(0), "^")
        Dim RUData As String = tmpA(1)
        Dim ruser As RUser = LSUserCollection.GetRemoteUser(tmpA(0))
        If ruser Is Nothing Then Return False
        With ruser
            .Details = Change_Commands(.Details, flag, RUData)

            Select Case flag
                Case 9
                    .Display_Name = RUData
                Case 55
                    .Group_Name = LCase(RUData)
            End Select

            SendGroupMsg(Convert.ToChar(flag) & strData)
        End With
        Return True
    End Function
    ''' <summary>
    ''' Replaces one "^" field of a 13-field record: flag 7 field 5, 135 field 11, 9 field 3, 55
    ''' field 4, 11 field 6. For flag 9 it joins fields 0-2, the new value and fields 4-12. Fewer
    ''' than 13 fields make String.Join throw, and fields past index 12 are dropped. Any other flag
    ''' returns the record unchanged.
    ''' </summary>
    Private Function Change_Commands(ByVal strDetails As String, ByVal flag As Short, ByVal rdata As String) As String
        Dim Detail() As String = Split(strDetails, "^")
        Select Case flag
            Case Is = 7
                strDetails = String.Join("^", Detail, 0, 5) & "^" & rdata & "^" & String.Join("^", Detail, 6, 7)

            Case Is = 135
                strDetails = String.Join("^", Detail, 0, 11) & "^" & rdata & "^" & String.Join("^", Detail, 12, 1)

            Case Is = 9
                strDetails = String.Join("^", Detail, 0, 3) & "^" & rdata & "^" & String.Join("^", Detail, 4, 9)

            Case Is = 55
                strDetails = String.Join("^", Detail, 0, 4) & "^" & rdata & "^" & String.Join("^", Detail, 5, 8)

            Case Is = 11
                strDetails = String.Join("^", Detail, 0, 6) & "^" & rdata & "^" & String.Join("^", Detail, 7, 6)
        End Select
        Return strDetails
    End Function
    Private Sub SendMessgeByBatch(ByVal dest As String, ByVal cmd As String, ByVal msg As String, ByVal sEOM As String)
        Dim tmpMsg() As String = Split(msg, Chr(10))
        Dim batchSize As Int16 = 20
        ' The number of full batches the loop sends. When the count divides evenly, one is taken
        ' off so that the tail below is never empty.
        Dim tmpMsgCount As Int16 = (UBound(tmpMsg) + 1) \ batchSize
        Dim msgIndex As Int16, tmpMsg2 As String
        If (UBound(tmpMsg) + 1) Mod batchSize = 0 Then tmpMsgCount -= 1

        If tmpMsgCount > 0 Then
            For msgIndex = 0 To tmpMsgCount - 1
                tmpMsg2 = String.Join(Chr(10), tmpMsg, msgIndex * batchSize, batchSize)
                SendToCS(7, dest, Func.Compress(cmd & tmpMsg2 & sEOM))
            Next
            ' After the loop msgIndex equals tmpMsgCount, so this sends all remaining lines,
            ' between 1 and 20 of them.
            tmpMsg2 = String.Join(Chr(10), tmpMsg, msgIndex * batchSize, UBound(tmpMsg) - (msgIndex * batchSize) + 1)
            SendToCS(7, dest, Func.Compress(cmd & tmpMsg2 & sEOM))
        Else
            SendToCS(7, dest, Func.Compress(cmd & msg & sEOM))
        End If

    End Sub

#End Region

#Region "Chatserver - linkserver"
    ''' <summary>
    ''' Registers the peer link server under its id with no user object, then sends it all local
    ''' users under "L" &amp; id. Each batch starts with id 132, this server's id and "^", the
    ''' layout LinkServer_Users parses.
    ''' </summary>
    Public Function Login_LinkServer(ByVal RemoteLinkServerId As String) As Boolean

        RemoteLinkServerId = Split(RemoteLinkServerId, ";")(0)
        LSUserCollection.AddRemoteUser(RemoteLinkServerId, Nothing)
        Dim sRUsers As String = LSActions.Collect_Local_Users(0)
        If sRUsers <> "" Then SendMessgeByBatch("L" & RemoteLinkServerId, Convert.ToChar(132) & gLINKSERVERID & "^", sRUsers, "")
    End Function
    ''' <summary>
    ''' A line-feed separated list of link server ids. Blank lines are skipped, and each id is
    ''' handled as a single login.
    ''' </summary>
    Public Function AddLinkServers(ByVal data As String) As Boolean
        Dim tmpA() As String = Split(data, Chr(10))
        For Each tmpS As String In tmpA
            If tmpS <> "" Then Login_LinkServer(tmpS)
        Next

    End Function
    ''' <summary>
    ''' Local users are told with id 19 and the full text, and the link server's own entry is
    ''' removed. Then every remote user whose L_Id equals the id is removed by its "L_Id_User_Id"
    ''' key. The id before ";" is converted to Long outside the Try, so a non-numeric id throws to
    ''' the caller.
    ''' </summary>
    Public Function Offline_LinkServer(ByVal LinkServerId As String) As Boolean

        Dim key As Long = Split(LinkServerId, ";")(0)
        Try
            Console.WriteLine("Linkserver Disconnected: " & LinkServerId)
            LSActions.SendGroupMsg(0, Func.StringToBytes(Convert.ToChar(19) & LinkServerId))
            LSUserCollection.RemoveRemoteUser(key)

            '***remove all remoteusers for this linkserver
            Dim users() As OM.OMUser.User = LSUserCollection.GetRemoteUsers
            ' Entries that are Nothing, or that fail the assignment to RUser, are skipped one at a
            ' time by the inner Try.
            Dim ncount As Integer = users.Length - 1
            Dim ru As RUser
            For i As Integer = 0 To ncount
                Try
                    ru = users(i)
                    If ru Is Nothing Then Continue For

                    If ru.L_Id = key Then LSUserCollection.RemoveRemoteUser(ru.L_Id & "_" & ru.User_Id)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            Func.AppendFile("*** Error in Offline_LinkServer: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The input is the sender's link server id, "^", then one user record per line in the
    ''' Remote_User_Login layout; for example, "3^host^..." gives L_Id 3. The text must contain "^",
    ''' because without it the Mid call throws before the Try. Records with L_Id 0 are announced
    ''' with their filter and sent a local user list under "K" &amp; User_Id; others are only
    ''' announced. Each user is then added, and its offline store is checked on the thread pool.
    ''' </summary>
    Public Function LinkServer_Users(ByVal RemoteLSUsers As String) As Boolean
        Dim L_Id As Long
        L_Id = Mid(RemoteLSUsers, 1, InStr(1, RemoteLSUsers, "^") - 1)
        Dim sRUsers As String = "", tmpA() As String, tmpU As RUser
        RemoteLSUsers = Mid(RemoteLSUsers, InStr(1, RemoteLSUsers, "^") + 1)
        Dim tmpA2() As String = Split(RemoteLSUsers, Chr(10))
        ' Built once and reused for every unfiltered user in the batch.
        If L_Id = 0 Then sRUsers = LSActions.Collect_Local_Users(0)
        Dim rStr As String, tmpS As String, localUsers As String
        Try
            For Each tmpS In tmpA2
                If tmpS = "" Then Continue For

                tmpA = Split(tmpS, "^")
                tmpU = New RUser
                With tmpU
                    .L_Id = L_Id : .User_Id = CInt(tmpA(12).Split("_")(1))
                    .Host_Name = LCase(tmpA(0))
                    .User_Name = LCase(tmpA(2)) : .Display_Name = tmpA(3) : .Group_Name = LCase(tmpA(4))
                    .Details = String.Join("^", tmpA, 0, 13)
                    If .L_Id = 0 Then
                        rStr = tmpA(13) : .FilterType = rStr
                        .FilterUsers = LCase(tmpA(14))
                        If rStr = "AL" Or rStr = "" Then
                            .FilterUsers = "" : SendGroupMsg(Convert.ToChar(61) & .Details & ";")
                        Else
                            LSActions.SendFilterGroupMsg("", Convert.ToChar(61) & .Details & ";", tmpU)
                        End If
                        If .FilterUsers = "" Then localUsers = sRUsers Else localUsers = Collect_Filter_Local_Users(tmpU)
                        If localUsers <> "" Then SendMessgeByBatch("K" & .User_Id, Convert.ToChar(13), localUsers, ";")

                    Else
                        SendGroupMsg(Convert.ToChar(61) & .Details & ";")
                    End If

                End With
                ' Added after announcing. Unlike Remote_User_Login, this does not remove an
                ' earlier entry for the same user and host.
                LSUserCollection.AddRemoteUser(tmpU.L_Id & "_" & tmpU.User_Id, tmpU)
                ThreadPool.QueueUserWorkItem(AddressOf CheckOfflineMsgForRU, tmpU)
            Next
        Catch ex As Exception
            Func.AppendFile("*** Error in LinkServer_Users: " & ex.Message)
        End Try
        Return True

    End Function
    'loop thru all users and create user list according to their filter preference
    Private Function Collect_Filter_Local_Users(ByVal objRUser As RUser) As String
        ' Builds the list of local users a filtered remote user may see, each user's Details
        ' followed by a line feed. FilterUsers must wrap every name in commas, because the test
        ' looks for ",name,". Types "AU" and "AG" keep users found in the list; any other type
        ' keeps users not found. "FU" and "AU" match "user@host"; other types match the group
        ' name. Example: the list ",u1@h1," keeps only u1@h1 with "AU", and everyone but u1@h1
        ' with "FU".
        Dim lusers() As OM.OMUser.User = LSUserCollection.GetUsers
        Dim sb As New System.Text.StringBuilder
        Dim u As LSUser, i As Integer, filterResult As Boolean
        Dim groupName As String
        Dim filterType As String = objRUser.FilterType
        If filterType = "AU" Or filterType = "AG" Then filterResult = True


        With sb
            Try
                For i = 0 To UBound(lusers)
                    Try
                        u = lusers(i)
                        If IsNothing(u) Then Continue For
                        If (filterType = "FU" Or filterType = "AU") Then
                            groupName = LCase(u.User_Name & "@" & u.Host_Name)
                        Else
                            groupName = LCase(u.Group_Name)
                        End If
                        If (objRUser.FilterUsers.Contains("," & groupName & ",")) = filterResult Then .Append(u.Details) : .Append(Chr(10))
                    Catch ex As Exception
                    End Try
                Next
            Catch ex As Exception
                Func.AppendFile("*** Error in Collect_Filter_Local_Users: " & ex.Message)
            End Try
        End With
        Return sb.ToString
    End Function
#End Region

    ''' <summary>
    ''' Raises DISCONNECTED, clears gCSCONNECTED, tells local users with id 17 and ";", then drops
    ''' all remote users. Errors are logged.
    ''' </summary>
    Public Function ChatServer_Offline() As Boolean
        Try
            RaiseEvent ChatServer_StatusChange(CS_Status.DISCONNECTED, "")
            gCSCONNECTED = False
            SendGroupMsg(Convert.ToChar(17) & ";")
            LSUserCollection.RemoveAllRemoteUsers()

        Catch ex As Exception
            Func.AppendFile("*** Error in ChatServer_Offline: " & ex.Message)
        End Try
    End Function
    ''' <summary>
    ''' Removes the first remote user whose name and host equal the arguments exactly
    ''' (case-sensitive), then stops. Entries that are Nothing or fail the RUser cast are skipped.
    ''' </summary>
    Private Sub CheckRemoteUsersExists(ByVal strUserName As String, ByVal strHostName As String)
        Dim i As Integer
        Dim Users() As OM.OMUser.User = LSUserCollection.GetRemoteUsers()
        Try
            For i = 0 To UBound(Users)
                Try
                    Dim c As RUser = CType(Users(i), RUser)

                    If IsNothing(c) Then Continue For

                    If c.User_Name = strUserName And c.Host_Name = strHostName Then LSUserCollection.RemoveRemoteUser(c.L_Id & "_" & c.User_Id) : Exit Sub
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            Func.AppendFile("*** Error in CheckRemoteUsersExists: " & ex.Message)
        End Try
    End Sub

#Region "Chatserver - Send To Users"
    ''' <summary>
    ''' Sends text to one local user, but only if the key exists; errors are logged.
    ''' </summary>
    Public Function SendtoSingleUser(ByVal destUserKey As String, ByVal data As String) As Boolean
        Try
            If LSUserCollection.CheckUserExists(destUserKey) Then
                Dim destUser As LSUser = LSUserCollection.GetUser(destUserKey)
                destUser.Send(Func.StringToBytes(data))
            End If
        Catch ex As Exception
            Func.AppendFile("*** Error in SendtoSingleUser: " & ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' dest is a ";"-separated list of local user keys, and the first byte of data is the message
    ''' type. With chat logging on and a type of 1, 52, 53, 58 or 60, each delivery queues a LogData
    ''' job. Unknown keys are skipped. Each entry is converted to the Integer loop variable, so an
    ''' empty or non-numeric entry throws at the loop, is logged, and ends delivery to the remaining
    ''' entries.
    ''' </summary>
    Public Function SendtoMultiUsers(ByVal destUsers As String, ByVal data() As Byte) As Boolean
        Dim arrUsers() As String = destUsers.Split(";")
        Dim LScpacket As UShort, strDest As Integer, destU As LSUser = Nothing
        ' Needs at least one byte. Empty data throws here, before the Try, out to the handler in
        ' ProcessData.
        LScpacket = Convert.ToInt32(Convert.ToChar(Func.BytesToString(data, 0, 1)))
        Dim tmpL As LMessage
        Dim needLog As Boolean
        If gCHATLOG Then
            Select Case LScpacket
                Case Is = 1, 60, 53, 58, 52
                    needLog = True
            End Select
        End If
        Try
            For Each strDest In arrUsers
                Try
                    destU = LSUserCollection.GetUser(strDest)
                    If Not destU Is Nothing Then
                        destU.Send(data)
                        If needLog Then
                            tmpL = New LMessage
                            tmpL.uhname = destU.User_Name & "@" & destU.Host_Name
                            tmpL.dname = destU.Display_Name
                            tmpL.data = data
                            ThreadPool.QueueUserWorkItem(AddressOf LogData, tmpL)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            Func.AppendFile("*** Error in SendtoMultiUsers: " & ex.Message)
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Text form of the broadcast to every local user.
    ''' </summary>
    Public Shared Sub SendGroupMsg(ByVal strData As String)

        SendGroupMsg(Func.StringToBytes(strData)) 'sending to localusers
    End Sub
    ''' <summary>
    ''' Per-user failures are swallowed inside the loop, so one broken connection does not stop
    ''' delivery to the rest.
    ''' </summary>
    Private Shared Sub SendGroupMsg(ByVal bData() As Byte)
        Dim x As Integer

        Dim users() As OM.OMUser.User = LSUserCollection.GetUsers
        Try
            For x = LBound(users) To UBound(users)
                Try
                    If IsNothing(users(x)) Then Continue For
                    users(x).Send(bData)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            Func.AppendFile("*** Error in SendGroupMsg: " & ex.Message)
        End Try
    End Sub

#Region "Chatserver - file"
    ''' <summary>
    ''' The text before ";", without its first character, is "^"-separated: part 0 is the sender's
    ''' "L_Id_User_Id" and part 3 is the file key. A router with SendToFileSender as its callback is
    ''' queued before the offer goes out, so a reply can find it. Sender "3_17" is recorded as "L3",
    ''' and "0_17" as "K17". A non-empty dest is a comma list of local users and sets
    ''' RecipientCount. An empty dest offers the file to every local user and doesn't set
    ''' RecipientCount. Errors are swallowed.
    ''' </summary>
    Private Sub SendFileRequest(ByVal dest As String, ByVal edata() As Byte, Optional ByVal isValidFilePacket As Boolean = False)
        Dim data As String = Func.BytesToString(edata)
        Dim p() As String = Split(Split(data, ";")(0).Substring(1), "^")
        Dim fileKey As String = p(3)
        Dim bData() As Byte = Func.StringToBytes(data)

        Try
            Dim newFileRouter As New FileRouterLS(Me, fileKey, AddressOf SendToFileSender)
            newFileRouter.IsValidFilePacket = isValidFilePacket

            Dim arrtmp As String() = Split(p(0), "_")
            ' Compares text with a number, so part 0 must be numeric.
            If arrtmp(0) > 0 Then
                newFileRouter.LSUserFrom = "L" & arrtmp(0)
            Else
                newFileRouter.LSUserFrom = "K" & arrtmp(1)
            End If

            AddFileSendQueue(newFileRouter)
            If dest <> "" Then
                Dim i As Integer
                Dim arrUsers As String() = dest.Split(",")
                newFileRouter.RecipientCount = arrUsers.Length
                For i = LBound(arrUsers) To UBound(arrUsers)
                    ' The null-conditional skips keys with no local user, but RecipientCount still
                    ' counts them.
                    LSUserCollection.GetUser(arrUsers(i))?.Send(bData)
                Next i
            Else
                SendGroupMsg(bData)
            End If
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' A key containing "_" names a remote user; otherwise it names a local one. u is Object, so
    ''' the router calls are late-bound. If the transfer has not started, the pending recipient list
    ''' is taken and cleared, the sender is recorded, the router is attached to the chat server
    ''' connection, and True is returned. A transfer already started returns False. An unknown
    ''' sender leaves fileObject Nothing, so the property read throws and the silent catch returns
    ''' False.
    ''' </summary>
    Public Shared Function File_AcceptResponse(ByVal SenderKey As String, ByVal filekey As String) As Boolean
        Dim fileObject As FileRouterLS = Nothing
        Try
            Dim u As Object
            If InStr(SenderKey, "_") > 0 Then
                u = LSUserCollection.GetRemoteUser(SenderKey)
            Else
                u = LSUserCollection.GetUser(SenderKey)
            End If
            If Not u Is Nothing Then
                fileObject = u.GetFileRouter(filekey)
            End If
            If Not fileObject.TransferStarted Then
                Dim tmpStr As String = fileObject.TempToUserKey
                fileObject.TempToUserKey = String.Empty
                fileObject.LSUserFrom = SenderKey
                fileObject.AddToCSFileConnection()

                If Not String.IsNullOrEmpty(tmpStr) Then
                    ' Pending-list format: the first segment is a comma list of user ids under
                    ' link server 0, followed by pairs of a link server id and its comma list.
                    ' "5,6_2_9" looks up "0_5", "0_6" and "2_9" and collects their display names.
                    Dim arrUsers() As String = tmpStr.Split("_"c)
                    Dim sb As New StringBuilder()
                    If arrUsers.Length > 0 Then
                        Dim countTo = CShort(UBound(arrUsers))
                        Dim n As Short

                        If arrUsers(0).Length > 0 Then
                            Dim arrUserNames() As String = arrUsers(0).Split(","c)
                            For n = CShort(LBound(arrUserNames)) To CShort(UBound(arrUserNames))

                                Dim ru As RUser = LSUserCollection.GetRemoteUser(String.Format("0_{0}", arrUserNames(n)))
                                If Not ru Is Nothing Then
                                    sb.Append(String.Format("{0},", ru.Display_Name))
                                End If
                            Next
                        End If

                        ' Reads segments n and n + 1, so the segments after the first must come in
                        ' pairs.
                        For n = 1 To countTo Step 2
                            Dim arrUserNames() As String = arrUsers(n + 1).Split(","c)
                            Dim y As Short
                            For y = CShort(LBound(arrUserNames)) To CShort(UBound(arrUserNames))

                                Dim ru As RUser = LSUserCollection.GetRemoteUser(String.Format("{0}_{1}", arrUsers(n), arrUserNames(y)))
                                If Not ru Is Nothing Then
                                    sb.Append(String.Format("{0},", ru.Display_Name))
                                End If
                            Next

                        Next
                        ' Drops the trailing comma, then logs the transfer on the thread pool with
                        ' the sender, recipient names, file name and length.
                        If sb.Length > 0 Then
                            sb.Remove(sb.Length - 1, 1)

                            Dim sData = String.Format("[File: {0} - {1}KB]", fileObject.TempFileName, fileObject.FileLength)

                            ThreadPool.QueueUserWorkItem(AddressOf ChatLog, New LogMessage With _
                            {.UserName = String.Format("{0}@{1}", u.User_Name, u.Host_Name), .FromName = u.Display_Name, .ToName = sb.ToString(), .Message = sData})


                        End If
                    End If

                End If
            Else
                Return False
            End If
            Return True

        Catch ex As Exception

        End Try
    End Function


    Public Shared Function File_Transfer_Done(ByVal SenderKey As String, ByVal filekey As String) As Boolean
        Dim fileObject As FileRouterLS = Nothing
        Try
            Dim u As Object
            If InStr(SenderKey, "_") > 0 Then
                u = LSUserCollection.GetRemoteUser(SenderKey)
            Else
                u = LSUserCollection.GetUser(SenderKey)
            End If
            If Not u Is Nothing Then
                fileObject = u.GetFileRouter(filekey)
                If Not fileObject Is Nothing Then
                    If fileObject.FileName <> "" And InStr(fileObject.FileName, "@D@") > 0 Then
                        If File.Exists(fileObject.FileName) Then File.Delete(fileObject.FileName)
                        CheckOfflineMsgForRU(u)
                    End If
                    fileObject.CloseTransfer(True)
                End If
                u.RemoveFileSendQueue(filekey)

            End If
            Return True

        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Removes the router keyed by the text before ";" from this connection's queue.
    ''' </summary>
    Public Function File_Transfer_Cancel(ByVal filekey As String) As Boolean
        Try
            RemoveFileSendQueue(Split(filekey, ";")(0))

            Return True
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Callback for routers made in SendFileRequest. On File_Send_Init, id 38 with the company id,
    ''' dest, this link server id and the file key, packed with gPack, goes to the sending side. It
    ''' goes through Send_toFromCS when that side is a CSAXConnection. On File_Transfer_Cancel the
    ''' router is dropped and the chat server is told with id 95 under flag 5. Other events do
    ''' nothing.
    ''' </summary>
    Private Function SendToFileSender(ByVal s As OMUser.User, ByVal the_from As OMUser.User, ByVal dest As String, ByVal fileKey As String, ByVal trans_event As OMUser.FileRouter.Transfer_Event) As Boolean
        If trans_event = OMUser.FileRouter.Transfer_Event.File_Send_Init Then
            Dim bytes() As Byte = gPack.Pack(Func.StringToBytes(Convert.ToChar(38) & gCOMPANYID & "|" & dest & "|L" & gLINKSERVERID & "|" & fileKey))

            Try
                If TypeOf the_from Is CSAXConnection Then
                    CType(the_from, CSAXConnection).Send_toFromCS(bytes)
                Else
                    the_from.Send(bytes)
                End If
            Catch ex As Exception

            End Try
        ElseIf trans_event = OMUser.FileRouter.Transfer_Event.File_Transfer_Cancel Then
            Try
                RemoveFileSendQueue(fileKey)
                SendToCS(5, "", Convert.ToChar(95) & fileKey & "|" & dest)   'it was from server
            Catch ex As Exception

            End Try
        End If
    End Function
#End Region

#Region "Chatserver - Utilities"
    ''' <summary>
    ''' Unpacks with gMyPack only when encryption is configured. Otherwise it returns the same
    ''' array, so SplitData's single-byte check then looks at the raw payload.
    ''' </summary>
    Private Function DecToByte(ByVal bdata() As Byte) As Byte()   'remove 11 encrytion
        If LSConfigure.NeedEncrypt Then Return gMyPack.UnPack(bdata)
        Return bdata
    End Function
    Public Function CSPack(ByVal cmd As UShort, ByVal dest As String, ByVal s As String) As Byte()
        Return CSPack(cmd, dest, Func.StringToBytes(s))
    End Function
    ''' <summary>
    ''' Layout: a 2-byte big-endian destination length, the destination, a 2-byte big-endian
    ''' (message length + 1), the command byte, then the message. dest "K45", msg "hi" and cmd 2
    ''' give 00 03, the three destination bytes, 00 03, 02 and the two message bytes. That is ten
    ''' bytes, destLen + msglen + 5, matching the array bound of destLen + msglen + 4. Lengths must
    ''' fit a UShort and cmd must fit a Byte, or the conversions throw.
    ''' </summary>
    Public Function CSPack(ByVal cmd As UShort, ByVal dest As String, ByVal bmsg() As Byte) As Byte()
        Dim bdest() As Byte = Func.StringToBytes(dest)
        Dim destLen As UShort = bdest.Length
        Dim msglen As UShort = bmsg.Length
        Dim ret((destLen + msglen) + 4) As Byte
        Dim dataPointer As UShort = 0

        ' Masking with 65280 keeps the high byte, which the shift moves down; the next line keeps
        ' the low byte.
        ret(dataPointer) = Convert.ToByte((destLen And 65280) >> 8)
        dataPointer += 1
        ret(dataPointer) = Convert.ToByte(destLen And 255)
        dataPointer += 1
        Buffer.BlockCopy(bdest, 0, ret, dataPointer, bdest.Length)
        dataPointer += bdest.Length

        ' The extra one counts the command byte, as SplitData expects when it subtracts one.
        ret(dataPointer) = Convert.ToByte((CInt(msglen + 1) And 65280) >> 8)
        dataPointer += 1
        ret(dataPointer) = Convert.ToByte(CInt(msglen + 1) And 255)
        dataPointer += 1
        ret(dataPointer) = cmd    'send raw chat flag which the flag is <26
        dataPointer += 1
        Buffer.BlockCopy(bmsg, 0, ret, dataPointer, bmsg.Length)

        dataPointer += bmsg.Length
        Return ret
    End Function

    Private Shared Sub CheckOfflineMsgForRU(ByVal u As RUser)
        Dim uhname As String = u.User_Name & "@" & u.Host_Name
        Dim uPath As String = ""
        Dim tmpA() As String
        Dim msgfileCount As Int16
        Try
            If Not LSActions.GetOfflineUserDirectory(uhname, u.Display_Name, uPath) Then Exit Sub
            For Each uPath In Split(uPath, Chr(10))
                If Not System.IO.Directory.Exists(uPath) Then Exit Sub
                'find offline message files, if any send and delete it
                Dim tmpSent As Boolean = False
                If System.IO.Directory.Exists(uPath & "\File") Then
                    Dim di As New IO.DirectoryInfo(uPath & "\File")
                    Dim fiArray As IO.FileInfo() = di.GetFiles("*.*")
                    If fiArray.Length > 0 Then
                        For Each fi In fiArray
                            Try
                                Using fstream As FileStream = fi.OpenRead()
                                    tmpA = Split(fi.Name, "@D@")
                                    If tmpA.Length > 1 Then
                                        tmpSent = True : msgfileCount += 1
                                        ' Router key; for example, two files with L_Id 3 and
                                        ' User_Id 17 give "O2~3~170", since a "0" is appended
                                        ' after the user id.
                                        Dim dest As String = "O" & fiArray.Length & "~" & u.L_Id & "~" & u.User_Id & "0"
                                        Dim fr As New FileRouterLS(u, dest, AddressOf OfflineFile_SendStart)
                                        u.AddFileSendQueue(fr)

                                        fr.FileName = uPath & "\File\" & fi.Name
                                        fr.LSUserFrom = u.L_Id & "_" & u.User_Id
                                        fr.RecipientCount = 1
                                        Dim tmpSendF As String
                                        ' The name is split on "@D@". Part 0 follows this link
                                        ' server id, and parts 3 and 2 are copied into the offer.
                                        ' Part 1 chooses id 36 when it is "F"; otherwise id 39 is
                                        ' used and part 1 is included.
                                        If tmpA(1) = "F" Then
                                            tmpSendF = Convert.ToChar(36) & gLINKSERVERID & "_" & tmpA(0) & "^" & tmpA(3) & "^" & fstream.Length & "^" & dest & "^" & tmpA(2)
                                        Else
                                            tmpSendF = Convert.ToChar(39) & gLINKSERVERID & "_" & tmpA(0) & "^" & tmpA(3) & "^" & fstream.Length & "^" & dest & "^^" & tmpA(1) & "^" & tmpA(2)
                                        End If
                                        ' Addressing differs by L_Id: "User_Id|key|dest" for 0,
                                        ' and a leading "_" before the key otherwise. The payload
                                        ' ends with ";" and goes through EncToByte.
                                        If u.L_Id = 0 Then
                                            gCSCon.SendToCS(8, u.User_Id & "|" & u.L_Id & "_" & u.User_Id & "|" & dest, LSActions.EncToByte(Func.StringToBytes(tmpSendF & ";")))
                                        Else
                                            gCSCon.SendToCS(8, "_" & u.L_Id & "_" & u.User_Id & "|" & u.L_Id & "_" & u.User_Id & "|" & dest, LSActions.EncToByte(Func.StringToBytes(tmpSendF & ";")))
                                        End If
                                    End If
                                End Using
                                ' Stops after the first offer. Files whose names lack "@D@" are
                                ' skipped without being removed.
                                If tmpSent Then Exit Sub
                            Catch ex As Exception
                                Func.AppendFile("CheckOfflineMsgForRU-File: " & ex.Message)
                            End Try
                        Next

                        ' Text messages go out only when no file was offered, because
                        ' SendOfflineMessage deletes the directory, File subfolder included.
                        If Not tmpSent Then
                            SendOfflineMessage(uPath, u)
                        End If
                    Else
                        SendOfflineMessage(uPath, u)

                    End If
                Else
                    SendOfflineMessage(uPath, u)
                End If
            Next
        Catch ex As Exception
            Func.AppendFile("CheckOfflineMsgForRU: " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Sends each .txt file in path whole under flag 2. It goes to "K" &amp; User_Id for L_Id 0;
    ''' otherwise it goes to "L" &amp; L_Id, wrapped with the user id by LSPack. Each file is
    ''' deleted after it is read, empty ones too, and the directory is then removed with all its
    ''' contents.
    ''' </summary>
    Private Shared Sub SendOfflineMessage(ByVal path As String, ByVal u As RUser)
        Dim di As New IO.DirectoryInfo(path)
        Dim aryFi As IO.FileInfo() = di.GetFiles("*.txt")

        Dim fi As IO.FileInfo
        Dim fs As FileStream
        For Each fi In aryFi
            Dim length As Long
            fs = fi.OpenRead()
            Using fs
                length = fs.Length

                If length > 0 Then
                    Dim fileBytes() As Byte = New Byte(length - 1) {}
                    fs.Read(fileBytes, 0, length)
                    If u.L_Id = 0 Then
                        gCSCon.SendToCS(2, "K" & u.User_Id, LSActions.EncToByte(fileBytes))

                    Else
                        gCSCon.SendToCS(2, "L" & u.L_Id, LSActions.EncToByte(LSActions.LSPack(u.User_Id, fileBytes)))
                    End If
                End If
            End Using
            fi.Delete()
        Next

        ' The recursive delete also removes the File subfolder, which is why callers run this only
        ' when no stored file is pending.
        Directory.Delete(path, True)
    End Sub

    ''' <summary>
    ''' Callback for routers from CheckOfflineMsgForRU and ViewLogRequest. The dest argument is
    ''' looked up as a remote user key. The router found by fileKey gets id 36 with the company id,
    ''' this link server id and the key, packed with gPack. trans_event is not checked, so every
    ''' event sends this.
    ''' </summary>
    Private Shared Function OfflineFile_SendStart(ByVal s As OMUser.User, ByVal from As OMUser.User, ByVal dest As String, ByVal fileKey As String, ByVal trans_event As OMUser.FileRouter.Transfer_Event) As Boolean
        Dim fileR As FileRouterLS = Nothing
        Dim ru As RUser = LSUserCollection.GetRemoteUser(dest)
        If ru Is Nothing Then Exit Function

        fileR = CType(ru.GetFileRouter(fileKey), FileRouterLS)
        If Not fileR Is Nothing Then fileR.File_SendStart_toCS(gPack.Pack(Func.StringToBytes(Convert.ToChar(36) & gCOMPANYID & "|L" & gLINKSERVERID & "|" & fileKey)))
    End Function
    ''' <summary>
    ''' Sends a stored file to the router's user in 1019-byte blocks, numbered from 1 by FPack, then
    ''' deletes it. A 2500-byte file goes as blocks 1 and 2 of 1019 bytes and block 3 of 462. An
    ''' unknown user or file key does nothing.
    ''' </summary>
    Public Shared Sub SendOfflineFileToRemote(ByVal uKey As String, ByVal fileKey As String)
        Dim fr As FileRouterLS = Nothing
        Try
            Dim u As RUser = LSUserCollection.GetRemoteUser(uKey)
            If u Is Nothing Then Exit Sub
            fr = u.GetFileRouter(fileKey)
            If Not fr Is Nothing Then
                Dim fPath As String = fr.FileName
                Dim BlockSize As Integer = 1019
                Dim bytes() As Byte
                Dim fileLength As Long
                Dim blockCount As Long = 1
                Try

                    Using fsStream As FileStream = New FileStream(fPath, FileMode.Open)
                        fsStream.Position = 0

                        Using br As BinaryReader = New BinaryReader(fsStream)
                            Dim i As Long
                            fileLength = br.BaseStream.Length

                            For i = 1 To fileLength \ BlockSize
                                bytes = br.ReadBytes(BlockSize)
                                fr.sendtoSingleUser(LSActions.FPack(bytes, blockCount))
                                blockCount += 1

                            Next i
                            If fileLength Mod BlockSize <> 0 Then
                                Dim restBytesLen As Integer = fileLength Mod BlockSize
                                bytes = br.ReadBytes(restBytesLen)

                                fr.sendtoSingleUser(LSActions.FPack(bytes, blockCount))
                            End If
                        End Using
                    End Using
                Catch ex As Exception
                    ' The file stays for the next offer.
                    Exit Sub
                End Try
                ' Reached only after the whole file has been read and sent.
                If System.IO.File.Exists(fPath) Then System.IO.File.Delete(fPath)
            End If
        Catch ex As Exception
            Func.AppendFile("*** Error in SendOfflineFileToRemote: " & ex.Message)
        End Try

    End Sub
    Private Shared Sub SendOfflineMsgAfterFileSent(ByVal rUser As RUser, ByVal fPath As String)
        Dim lastSlash As Int16
        lastSlash = InStrRev(fPath, "\")
        If lastSlash > 0 Then
            fPath = Mid(fPath, 1, lastSlash - 1)
            If IO.Directory.Exists(fPath) Then
                Dim di As New IO.DirectoryInfo(fPath)
                Dim aryFi As IO.FileInfo() = di.GetFiles("*.*")
                If aryFi.Length <= 1 Then
                    lastSlash = InStrRev(fPath, "\")
                    If lastSlash > 0 Then
                        fPath = Mid(fPath, 1, lastSlash - 1)
                        SendOfflineMessage(fPath, rUser)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The text before ";" is "fileKey|remoteUserKey". The stored file is deleted and its router
    ''' dropped, then the offline store is checked again so the next file or the text messages go
    ''' out.
    ''' </summary>
    Private Shared Sub OfflineFileCanceltoRU(ByVal data As String)
        Dim fr As FileRouterLS = Nothing
        Dim tmpA() As String
        tmpA = Split(Split(data, ";")(0), "|")
        Dim fileKey As String = tmpA(0)

        Try
            Dim u As RUser = LSUserCollection.GetRemoteUser(tmpA(1))

            If u Is Nothing Then Exit Sub

            fr = u.GetFileRouter(fileKey)
            If fr Is Nothing Then Exit Sub
            File.Delete(fr.FileName)
            u.RemoveFileSendQueue(fileKey)
            CheckOfflineMsgForRU(u)
        Catch ex As Exception
            Func.AppendFile("OfflineFileCanceltoRU: " & ex.Message)
        End Try

    End Sub
    Public Shared Function ViewLogRequest(ByVal data As String) As Boolean
        Dim tmpA() As String = Split(data, ";")(0).Split("^")
        Dim totalCount As Long
        Dim fileName As String = String.Empty
        Dim fpath As String
        ' 25 bytes, the same length as the date header line SendCentralLog writes before each
        ' file. That line is a quoted date with a three-letter month, three quoted blanks and a CR
        ' LF, so the announced total matches what is streamed.
        Dim headerLength As Integer = "'MMM dd,yy','','','',''".Length + 2
        Dim uname As String, duid As String, con As String, uhname As String
        Try
            uname = Split(tmpA(0), "_")(1) : duid = tmpA(3)
            con = tmpA(1)
            If InStr(uname, "@") > 0 Then
                If LSActions.IsLogFileName(uname & ".csv") Then fileName = uname & ".csv"
                uhname = uname
            Else
                Dim u As LSUser = LSUserCollection.GetUser(uname)
                If Not u Is Nothing Then fileName = u.User_Name & "@" & u.Host_Name & ".csv"
                If Not u Is Nothing Then uhname = u.User_Name & "@" & u.Host_Name
            End If

            If fileName <> "" Then
                ' Both bounds go through ToString("d") and back, which drops the time so they
                ' compare with folder dates at midnight. T means today only and Y yesterday only;
                ' 7, 15, 20 and 25 go back that many days, and 1 and 3 that many months. "All"
                ' skips the range.
                Dim stDate As DateTime = Now.ToString("d"), edate As DateTime
                Select Case con
                    Case "T"
                        edate = DateAdd("d", 0, Now)
                    Case "Y"
                        edate = DateAdd("d", -1, Now)
                        stDate = edate.ToString("d")
                    Case "7"
                        edate = DateAdd("d", -7, Now)
                    Case "15"
                        edate = DateAdd("d", -15, Now)
                    Case "20"
                        edate = DateAdd("d", -20, Now)
                    Case "25"
                        edate = DateAdd("d", -25, Now)
                    Case "1"
                        edate = DateAdd("m", -1, Now)
                    Case "3"
                        edate = DateAdd("m", -3, Now)
                End Select
                edate = edate.ToString("d")

                Dim di As New IO.DirectoryInfo(gCHATLOGPATH)
                ' Every subfolder of gCHATLOGPATH is a candidate. With "All", each one holding the
                ' file adds the header length plus the file size.
                Dim fldArray As IO.DirectoryInfo() = di.GetDirectories()
                If con = "All" Then
                    For Each fi In fldArray
                        fpath = gCHATLOGPATH & "\" & fi.Name & "\" & fileName
                        If IO.File.Exists(fpath) Then
                            totalCount += headerLength
                            totalCount += FileLen(fpath)
                        End If

                    Next
                Else
                    For Each fi In fldArray
                        Dim tmpc As String = fi.Name
                        If tmpc.Length > 7 Then
                            ' Folder names are read as yyyyMMdd. Names of eight or more characters
                            ' that don't form a date are skipped.
                            If IsDate(Left(tmpc, 4) & "/" & Mid(tmpc, 5, 2) & "/" & Right(tmpc, 2)) Then
                                Dim dtfolder As Date = CDate(Left(tmpc, 4) & "/" & Mid(tmpc, 5, 2) & "/" & Right(tmpc, 2))
                                If dtfolder >= edate And dtfolder <= stDate Then
                                    fpath = gCHATLOGPATH & "\" & tmpc & "\" & fileName
                                    If IO.File.Exists(fpath) Then
                                        totalCount += headerLength
                                        totalCount += FileLen(fpath)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
            Dim parts() As String = Split(duid, "_")
            Dim ru As RUser
            If totalCount > 0 Then
                ru = LSUserCollection.GetRemoteUser(duid)
                Dim fr As New FileRouterLS(ru, tmpA(2), AddressOf OfflineFile_SendStart)
                ru.AddFileSendQueue(fr)
                ' SendCentralLog splits this on "<D<" to recover the log owner and period.
                fr.FileName = uhname & "<D<" & con
                fr.LSUserFrom = duid
                fr.RecipientCount = 1

                ' Offer fields: the requester ids, the name admin.csv, the total size, the file
                ' key and the period code. Addressing below follows the same L_Id-0-or-link-server
                ' rule as CheckOfflineMsgForRU.
                data = Convert.ToChar(39) & tmpA(0) & "^admin.csv^" & totalCount & "^" & tmpA(2) & "^File^C^^" & con

                If parts(0) = 0 Then
                    gCSCon.SendToCS(8, parts(1) & "|" & duid & "|" & tmpA(2), LSActions.EncToByte(Func.StringToBytes(data & ";")))
                Else

                    gCSCon.SendToCS(8, "_" & duid & "|" & duid & "|" & tmpA(2), LSActions.EncToByte(Func.StringToBytes(data & ";")))
                End If

            Else
                If parts(0) = 0 Then
                    ' The empty answer is id 25 and ";" on flag 2, addressed to "K" & user id, or
                    ' through the link server with LSPack, as in SendOfflineMessage.
                    gCSCon.SendToCS(2, "K" & parts(1), LSActions.EncToByte(Func.StringToBytes(Convert.ToChar(25) & ";")))
                Else
                    gCSCon.SendToCS(2, "L" & parts(0), LSActions.EncToByte(LSActions.LSPack(parts(1), Func.StringToBytes(Convert.ToChar(25) & ";"))))
                End If
            End If
            Return True
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Streams a log offered by ViewLogRequest once the router is found. Each date folder that
    ''' holds the csv and falls inside the period (any folder for "All") gets a quoted date header
    ''' line, then the file in 1019-byte blocks. pCount keeps counting across files: a 1500-byte
    ''' file and a 500-byte file go as header 1, blocks 2 (1019) and 3 (481), header 4, then block 5
    ''' (500).
    ''' </summary>
    Public Shared Function SendCentralLog(ByVal uKey As String, ByVal fileKey As String) As Boolean
        Dim fileObj As FileRouterLS = Nothing
        Try

            Dim ru As RUser = LSUserCollection.GetRemoteUser(uKey)
            If ru Is Nothing Then Exit Function

            fileObj = ru.GetFileRouter(fileKey)

            If fileObj Is Nothing Then Exit Function
            'file name and period
            Dim rparts() As String = Split(fileObj.FileName, "<D<")
            ' duid holds the csv file name here, and the period bounds are built as in
            ' ViewLogRequest.
            Dim pType As String = rparts(1), duid As String = rparts(0) & ".csv", edate As DateTime, stDate As DateTime = Now.ToString("d")
            Select Case pType
                Case "T"
                    edate = DateAdd("d", 0, Now)
                Case "Y"
                    edate = DateAdd("d", -1, Now)
                    stDate = edate.ToString("d")
                Case "7"
                    edate = DateAdd("d", -7, Now)
                Case "15"
                    edate = DateAdd("d", -15, Now)
                Case "20"
                    edate = DateAdd("d", -20, Now)
                Case "25"
                    edate = DateAdd("d", -25, Now)
                Case "1"
                    edate = DateAdd("m", -1, Now)
                Case "3"
                    edate = DateAdd("m", -3, Now)
            End Select
            edate = edate.ToString("d")
            Dim di As New IO.DirectoryInfo(gCHATLOGPATH)
            Dim fldArray As IO.DirectoryInfo() = di.GetDirectories()
            Dim blockSize As Int32 = 1019
            Dim pCount As Long = 1
            Dim i As Int32
            Dim fileLength As Long
            Dim bytes() As Byte
            Dim tmpDate As Date
            Dim quote As String = Chr(34)
            For Each fi In fldArray
                Dim selFolder As String = fi.Name
                Dim fpath As String = gCHATLOGPATH & "\" & selFolder & "\" & duid

                If System.IO.File.Exists(fpath) Then
                    ' The folder name is read as yyyyMMdd. A folder that holds the file but whose
                    ' name isn't a date throws into the silent catch and ends the stream.
                    tmpDate = CDate(Left(selFolder, 4) & "/" & Mid(selFolder, 5, 2) & "/" & Right(selFolder, 2))
                    If (tmpDate >= edate And tmpDate <= stDate) Or pType = "All" Then
                        Using fsStream As FileStream = New FileStream(fpath, FileMode.Open)
                            fsStream.Position = 0
                            fileObj.sendtoSingleUser(LSActions.FPack(Func.StringToBytes(quote & tmpDate.ToString("MMM dd,yy") & quote & "," & quote & " " & quote & "," & quote & " " & quote & "," & quote & " " & quote & vbNewLine), pCount))
                            pCount += 1
                            Using br As BinaryReader = New BinaryReader(fsStream)
                                fileLength = br.BaseStream.Length
                                For i = 1 To CInt(fileLength \ blockSize)
                                    bytes = br.ReadBytes(blockSize)
                                    fileObj.sendtoSingleUser(LSActions.FPack(bytes, pCount))
                                    pCount += 1
                                Next i
                                If fileLength Mod blockSize <> 0 Then
                                    Dim restBytesLen As Int32 = fileLength Mod blockSize
                                    bytes = br.ReadBytes(restBytesLen)
                                    fileObj.sendtoSingleUser(LSActions.FPack(bytes, pCount))
                                    pCount += 1
                                End If
                            End Using
                        End Using
                    End If
                End If
            Next

            Return True
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Thread-pool job queued by SendtoMultiUsers. After the type character, the text before ";" is
    ''' split on "^", and field 0 is the message. The sender's name comes from the remote user keyed
    ''' by field 2 for type 52, or field 1 for types 1 and 58. For 53 it is field 7 and for 60 field
    ''' 4, taken directly. An unknown remote user throws into the silent catch, and nothing is
    ''' logged.
    ''' </summary>
    Private Sub LogData(ByVal lm As LMessage)
        Dim aType As UShort, data As String
        data = Split(Func.BytesToString(lm.data), ";")(0)
        aType = Convert.ToInt32(Convert.ToChar(Left(data, 1)))
        Try
            Select Case aType
                Case Is = 1, 60, 53, 58, 52
                    data = Mid(data, 2)
                    Dim tmp() As String = Split(data, "^"), fromName As String, ru As RUser
                    Select Case aType
                        Case Is = 52
                            ru = LSUserCollection.GetRemoteUser(tmp(2))
                            fromName = ru.Display_Name
                        Case Is = 53
                            fromName = tmp(7)
                        Case Is = 60
                            fromName = tmp(4)
                        Case Else
                            ru = LSUserCollection.GetRemoteUser(tmp(1))
                            fromName = ru.Display_Name
                    End Select
                    ' Logged with the recipient's user@host, the sender name, the recipient's
                    ' display name and the message text.
                    ChatLog(lm.uhname, fromName, lm.dname, tmp(0))
            End Select
        Catch ex As Exception
        End Try
    End Sub
#End Region
#End Region
End Class
