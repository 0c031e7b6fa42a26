' Handles the server side of client connections. LSUser rebuilds length-prefixed frames from the
' socket byte stream and hands each decoded message to LSActions.ProcessData in arrival order.
' When gCHATLOG is on, it also queues chat messages to a thread-pool worker that writes chat log
' entries. LSFileUser is a thinner user that re-raises received bytes as an event and can append
' notes to per-user log files. LSUserCollection is a shared registry of local users keyed by
' integer id and remote users keyed by string, and LogData looks up recipients' display names
' there. Init must run before any other LSUserCollection member because it creates both
' dictionaries.
Imports System.Text
Imports OM.OMCommon
Imports OM.OMCommon.Func
Imports OM.OMUser
Imports System.Net.Sockets
Imports OM.OMSockets
Imports System.Threading
Imports System.IO

''' <summary>
''' User whose received bytes go straight to event subscribers without any framing.
''' </summary>
Public Class LSFileUser
    Inherits User
    ''' <summary>
    ''' Shared by every instance, so TransferLog calls from different users and threads never write
    ''' log files at the same time.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()

    Protected Overrides Sub OnReceived(s As OMConnection, b() As Byte)
        Try
            ' Exceptions thrown by event handlers are written to the error file instead of leaving
            ' the receive path.
            RaiseEvent_Received(Me, b)
        Catch ex As Exception
            AppendFile("*** Error in OnReceived: " & ex.Message)
        End Try

    End Sub

    Protected Overrides Sub onDisconnected(s As OMConnection, e As EventArgs)
        RaiseEvent_Disconnected(Me, e)

    End Sub

    Public Overrides Sub Send(bSend() As Byte)
        ' Sending before a connection is attached is silently ignored.
        If _userConnection Is Nothing Then Exit Sub
        _userConnection.Send(bSend)
    End Sub
    ''' <summary>
    ''' Appends one tab-separated line of time and ftMode to a file named by User_Id and the current
    ''' minute, so each minute starts a new file. Directory and other I/O failures are swallowed and
    ''' the line is lost.
    ''' </summary>
    Public Sub TransferLog(ftMode As String)

        Dim objWriter As StreamWriter
        Try

            SyncLock _lock

                objWriter = File.AppendText("E:\logs\omls_" & User_Id & "_" & Now.ToString("yyyyMMddHHmm") & ".txt")

                Using objWriter
                    objWriter.WriteLine(Now.ToString("HH:mm:ss") & vbTab & ftMode)

                    objWriter.Flush()
                    objWriter.Close()
                End Using

            End SyncLock
        Catch DirNotFoundEx As DirectoryNotFoundException

        Catch ex As Exception

        End Try
    End Sub
End Class
''' <summary>
''' User for framed client connections; partial frames stay buffered in _received between receive
''' callbacks.
''' </summary>
Public Class LSUser
    Inherits User
    Private _lId As Long
    Private _userId As Long
    Private _userName As String
    Private _hostName As String
    Private _displayName As String
    Private _groupName As String

    Private _fileKey As String
    Private _bolFile As Boolean
    Private _toConnection As NetworkStream
    Private _files As New Hashtable
    Private _details As String
    ''' <summary>
    ''' Bytes received but not yet consumed as a full frame; Nothing when nothing is pending.
    ''' </summary>
    Private _received() As Byte
    Public Property User_Name() As String
        Get
            Return _userName
        End Get
        Set(value As String)
            _userName = value
        End Set
    End Property
    Public Property Host_Name() As String
        Get
            Return _hostName
        End Get
        Set(value As String)
            _hostName = value
        End Set
    End Property
    Public Property Display_Name() As String
        Get
            Return _displayName
        End Get
        Set(value As String)
            _displayName = value
        End Set
    End Property
    Public Property Group_Name() As String
        Get
            Return _groupName
        End Get
        Set(value As String)
            _groupName = value
        End Set
    End Property
    Public Property FileKey() As String
        Get
            Return _fileKey
        End Get
        Set(value As String)
            _fileKey = value
        End Set
    End Property

    Public Property bolFile() As Boolean
        Get
            Return _bolFile
        End Get
        Set(value As Boolean)
            _bolFile = value
        End Set
    End Property

    Public Property Files() As Hashtable
        Get
            Return _files
        End Get
        Set(value As Hashtable)
            _files = value
        End Set
    End Property

    Public Property ToConnection() As NetworkStream
        Get
            Return _toConnection
        End Get
        Set(value As NetworkStream)
            _toConnection = value
        End Set
    End Property
    Public Property Details() As String
        Get
            Return _details
        End Get
        Set(ByVal value As String)
            _details = value
        End Set
    End Property
    Protected Overrides Sub OnReceived(s As OMConnection, b() As Byte)
        SplitData(b)
    End Sub
    Protected Overrides Sub onDisconnected(s As OMConnection, e As EventArgs)
        ' Offline processing runs only when FileKey is empty, so connections that carry a FileKey
        ' can close without it.
        If FileKey = "" Then
            LSActions.Offline_Process(Me, False)
        End If

    End Sub

    Public Overrides Sub Send(ByVal b() As Byte)
        _userConnection.Send(b)
    End Sub

    Public Overloads Sub Send(ByVal s As String)
        ' String messages get a ';' terminator before encoding.
        _userConnection.Send(StringToBytes(s & ";"))
    End Sub

    ''' <summary>
    ''' One decoded frame: sender, flag byte, destination and payload. It is also the state object
    ''' handed to LogData.
    ''' </summary>
    Private Class LSMessage
        Public lUser As LSUser
        Public flag As UShort
        Public dest As String
        Public data() As Byte
    End Class


    ''' <summary>
    ''' Appends new bytes to the pending buffer, then takes every complete frame off its front. A
    ''' frame is a 2-byte big-endian dest length, the ISO-8859-1 dest, a 2-byte big-endian frameLen,
    ''' one flag byte and frameLen-1 payload bytes, so 4+dLen+frameLen bytes in all. For example, 00
    ''' 02 4C 35 00 03 02 AA BB gives dest "L5", flag 2 and payload AA BB. An incomplete frame stays
    ''' buffered for the next call.
    ''' </summary>
    Private Sub SplitData(ByVal bData() As Byte)
        Dim b As Integer
        Dim frameLen As Integer
        Dim c As UInt16
        Dim dLen As UInt16 = 0
        Dim dt As UInt16 = 0
        Dim dl As UInt16 = 0
        Dim d() As Byte
        Dim m As LSUser.LSMessage = Nothing

        Try
            If _received Is Nothing Then
                _received = bData
            Else
                Dim rLen As Integer = _received.Length
                ReDim Preserve _received(_received.Length + bData.Length - 1)
                ' Offset rLen places the new bytes right after the ones already held.
                Buffer.BlockCopy(bData, LBound(bData), _received, rLen, bData.Length)
            End If
            'Get full X,Y
            'Get data length/location
            'Get Chunk
            'Process Chunk
            'Remove X chars
            Do

                b = LBound(_received)
                ' Each early exit on a short buffer keeps the partial frame until more bytes
                ' arrive.
                If _received.Length - b < 2 Then Exit Sub
                dLen = CUShort(_received(b) * 256 Or _received(b + 1))
                If _received.Length - b < 2 + CInt(dLen) + 2 Then Exit Sub
                frameLen = _received(b + 2 + dLen) * 256 Or _received(b + 3 + dLen)
                ' A zero frame length discards everything buffered, including any bytes that
                ' follow.
                If frameLen = 0 Then
                    _received = Nothing
                    Exit Sub
                End If
                If _received.Length - b < 4 + CInt(dLen) + frameLen Then Exit Sub

                m = New LSUser.LSMessage
                b += 2
                m.dest = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(_received, b, dLen)
                b += dLen
                ' frameLen also counts the flag byte, so the payload is one byte shorter; a
                ' frameLen of 1 yields an empty payload.
                dl = CUShort(frameLen - 1)

                b += 2
                m.flag = _received(b)

                b += 1
                ReDim d(dl - 1)
                Buffer.BlockCopy(_received, b, d, 0, dl)
                b += dl
                m.data = d
                m.lUser = Me
                ' Delivery runs here, so messages keep their order, before any log entry is
                ' queued; the log work item shares the same message object.
                ProcessData(m)
                If gCHATLOG AndAlso d.Length > 0 Then
                    Select Case m.flag
                        Case 2, 3, 12, 13
                            If Left(m.dest, 1) = "L" Then
                                ' "L" payloads start with a 2-byte length and a name. This check
                                ' makes sure the type byte after the name exists before it is read
                                ' at index nameLen+2.
                                If d.Length >= 2 AndAlso d.Length > CInt(d(0) * 256 Or d(1)) + 2 Then
                                    c = 0
                                    dt = CUShort(d(c) * 256 Or d(c + 1))
                                    c = CUShort(dt + 2)
                                    Select Case d(c)
                                        Case 1, 58, 52, 60, 53
                                            ' Only flags 2, 3, 12 and 13 with message types 1, 58,
                                            ' 52, 60 or 53 are logged, and the logging runs off
                                            ' the receive thread.
                                            ThreadPool.QueueUserWorkItem(AddressOf LogData, m)

                                    End Select
                                End If
                            Else
                                Select Case d(0)
                                    Case 1, 58, 52, 60, 53
                                        ThreadPool.QueueUserWorkItem(AddressOf LogData, m)

                                End Select
                            End If
                    End Select
                End If
                ' When all bytes are consumed the buffer is dropped. Otherwise the unread tail is
                ' copied into a fresh array, so the next pass starts at index 0.
                If b = UBound(_received) + 1 Then
                    'Empty array
                    _received = Nothing
                    Exit Sub
                    'Exit function since no more data
                Else
                    Dim rest(UBound(_received) - b) As Byte
                    Buffer.BlockCopy(_received, b, rest, 0, _received.Length - b)
                    _received = rest

                End If
            Loop
        Catch ex As Exception
            ValidData()

        End Try
    End Sub
    ''' <summary>
    ''' Discards the pending buffer and records its size once it reaches 2048 bytes; smaller buffers
    ''' are kept for the next receive.
    ''' </summary>
    Private Sub ValidData()
        Try
            If _received.Length >= 2048 Then
                AppendFile("LSUser.ValidData():" & _received.Length)
                _received = Nothing
            End If
        Catch ex As Exception

        End Try

    End Sub
    Private Sub ProcessData(ByVal m As LSUser.LSMessage)
        LSActions.ProcessData(m.lUser, m.flag, m.dest, m.data)
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. It works out the message type, the text offset dl and a
    ''' remote-user key, then writes chat log entries for the sender and every recipient it can
    ''' find. Any failure, such as an unknown remote key, drops the entry silently.
    ''' </summary>
    Private Sub LogData(ByVal m As LSUser.LSMessage)
        Dim destId As Integer
        Dim text As String, recipient As LSUser, rUser As RUser
        Dim destHash As String = ""
        Dim dl As UShort = 1
        Dim dt As UShort = 0
        Dim ufromLS As String = ""

        Dim msgType As UShort = m.data(0)
        Try
            Dim type As String = Left(m.dest, 1)
            Select Case type
                ' For "L" dests the type byte follows the length-prefixed name. The remote key is
                ' the text after L, an underscore and that name, so dest "L7" with name "bob"
                ' gives "7_bob".
                Case "L"
                    dl = 0
                    dt = CUShort(m.data(dl) * 256 Or m.data(dl + 1))
                    dl += 2
                    ufromLS = System.Text.Encoding.GetEncoding("ISO-8859-1").GetString(m.data, dl, dt)
                    dl += dt
                    msgType = m.data(dl)
                    destId = Mid(m.dest, 2)
                    destHash = destId & "_" & ufromLS
                    dl += 1
                ' For "K" the key is "0_" plus the rest of dest. For any other dest the type is
                ' the first payload byte and the text starts at offset 1.
                Case "K"

                    destHash = "0_" & Mid(m.dest, 2)
            End Select

            Select Case msgType
                Case 1, 60, 53
                    ' Only the part before the first '^' is logged.
                    text = Split(BytesToString(m.data, CInt(dl), m.data.Length - dl), "^")(0)
                    ' Val gives 0 for dests that start with a letter, so a positive value means a
                    ' numeric local user id. In that case both the sender and the recipient get an
                    ' entry, while a remote recipient yields only the sender's entry.
                    If Val(m.dest) > 0 Then
                        recipient = LSUserCollection.GetUser(Val(m.dest))
                        ChatLog(_userName & "@" & _hostName, _displayName, recipient.Display_Name, text)
                        ChatLog(recipient.User_Name & "@" & recipient.Host_Name, _displayName, recipient.Display_Name, text)
                    Else
                        rUser = LSUserCollection.GetRemoteUser(destHash)
                        ChatLog(_userName & "@" & _hostName, _displayName, rUser.Display_Name, text)

                    End If


                ' Multi-recipient types; dest holds ';'-separated ids or names.
                Case 58, 52
                    Dim tos() As String = Split(m.dest, ";")
                    Dim toNames As New System.Text.StringBuilder
                    text = Split(BytesToString(m.data, CInt(dl), m.data.Length - dl), "^")(0)
                    ' Flags 2 and 3 look up remote users and only collect their names. Other flags
                    ' look up local ids, skip unknown ones and also write an entry for each
                    ' recipient.
                    If m.flag = 2 Or m.flag = 3 Then
                        If Left(m.dest, 1) = "L" Then
                            ' For "L" the recipient names come from the payload's name list, each
                            ' keyed under the same destId.
                            tos = Split(ufromLS, ";")
                            For Each t As String In tos
                                rUser = LSUserCollection.GetRemoteUser(destId & "_" & t)
                                toNames.Append(";" & rUser.Display_Name)
                            Next
                        Else
                            If destHash <> "" Then
                                rUser = LSUserCollection.GetRemoteUser(destHash)
                                toNames.Append(";" & rUser.Display_Name)
                            Else
                                For Each t As String In tos
                                    rUser = LSUserCollection.GetRemoteUser("0_" & t)
                                    toNames.Append(";" & rUser.Display_Name)
                                Next

                            End If

                        End If
                    Else
                        For Each t As String In tos
                            recipient = LSUserCollection.GetUser(Val(t))
                            If recipient Is Nothing Then Continue For
                            toNames.Append(";" & recipient.Display_Name)
                            ChatLog(recipient.User_Name & "@" & recipient.Host_Name, _displayName, recipient.Display_Name, text)

                        Next

                    End If

                    ' Substring(1) removes the leading ';'. With no names collected it throws, and
                    ' the Catch drops the entry.
                    ChatLog(_userName & "@" & _hostName, _displayName, toNames.ToString.Substring(1), text)

            End Select
        Catch

        End Try

    End Sub
End Class

Public Class LSUserCollection
    Private Shared _users As SafeDictionary(Of Int32, User)
    Private Shared _rusers As SafeDictionary(Of String, User)
    Private Shared _hasUsers As Boolean
    Private Shared _hasRUsers As Boolean
    Public Shared ReadOnly Property HasUsers() As Boolean
        Get
            Return _hasUsers
        End Get
    End Property
    Public Shared ReadOnly Property HasRemoteUsers() As Boolean
        Get
            Return _hasRUsers
        End Get
    End Property

    Public Shared Sub Init()
        _users = New SafeDictionary(Of Integer, User)
        _rusers = New SafeDictionary(Of String, User)
        _userCollection = New Hashtable
    End Sub

    ''' <summary>
    ''' Adding an existing key replaces the old user.
    ''' </summary>
    Public Shared Sub Add(ByVal key As Integer, ByVal user As User)
        If _users.ContainsKey(key) Then
            _users.Remove(key)

        End If
        _users.Add(key, user)
        _hasUsers = True
    End Sub

    Public Shared Sub Remove(ByVal key As Integer)
        _users.Remove(key)
        ' Recomputed on removal, while Add always sets it true.
        _hasUsers = _users.Count > 0
    End Sub
    Public Shared Function CheckUserExists(ByVal key As Integer) As Boolean
        Return _users.ContainsKey(key)
    End Function
    Public Shared Function GetUser(ByVal key As Integer) As User
        Dim user As User = Nothing
        Try
            ' A failed lookup yields Nothing instead of an exception.
            user = _users(key)
        Catch ex As Exception

        End Try

        Return user
    End Function

    Public Shared Function GetUsers() As User()

        Return _users.Values.ToArray()
    End Function
#Region " Remote Users "
    ''' <summary>
    ''' Remote keys look like "0_name" or "id_name", as LSUser.LogData builds them.
    ''' </summary>
    Public Shared Sub AddRemoteUser(ByVal key As String, ByVal user As User)
        If _rusers.ContainsKey(key) Then
            _rusers.Remove(key)

        End If
        _rusers.Add(key, user)
        _hasRUsers = True
    End Sub

    Public Shared Sub RemoveRemoteUser(ByVal key As String)
        _rusers.Remove(key)
        _hasRUsers = _rusers.Count > 0
    End Sub
    Public Shared Function CheckRemoteUserExists(ByVal key As String) As Boolean
        Return _rusers.ContainsKey(key)
    End Function
    Public Shared Function GetRemoteUser(ByVal key As String) As User
        Return _rusers(key)
    End Function

    Public Shared Function GetRemoteUsers() As User()

        Return _rusers.Values.ToArray()
    End Function

    Public Shared Sub RemoveAllRemoteUsers()
        _rusers.Clear()
    End Sub

#End Region

    ''' <summary>
    ''' Closes each local user's connection and disposes each remote user, ignoring failures one
    ''' user at a time, then empties both registries.
    ''' </summary>
    Public Shared Sub Dispose()
        Try
            For Each user As User In _users.Copy
                Try
                    user.CloseConnection()
                Catch
                End Try
            Next
            For Each user As User In _rusers.Copy
                Try
                    user.Dispose()
                Catch
                End Try
            Next
            _users.Clear()
            _rusers.Clear()
            _userCollection.Clear()
            _userCollection = Nothing
        Catch ex As Exception

        End Try
    End Sub
End Class
