Imports System.Runtime.CompilerServices
Imports System.IO
Imports OM
Imports OM.OMCommon
Imports OM.OMCommon.Func
Imports System.Threading
Imports OM.OMUser
Imports OM.OMSockets
Imports OM.OMLS
Imports System.Text

''' <summary>
''' Shared routines of the link server. They dispatch packets from anonymous connections and from
''' logged-in users, and keep the local user list and its "^"-separated Details strings in step.
''' They also route file offers and transfers, serve chat-log sizes and contents, and store and
''' deliver offline messages and files under gOFFLINEPATH.
''' </summary>
Public Class LSActions

    ''' <summary>
    ''' Makes id assignment plus insertion in Login_Process one step, and check-plus-removal in
    ''' Offline_Process another. Also serialises folder and file creation in SaveOfflineMsg.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    ' The log views ("user|period") that logged-in users have asked for; each is served once.
    Private Shared ReadOnly _viewLogRequests As New SafeList(Of String)

#Region "Private Functions Incoming"


    ''' <summary>
    ''' Handles packets from connections not yet bound to a user. The character code of the first
    ''' character picks the handler, and the rest of the string goes to it. Codes not listed are
    ''' ignored without a reply.
    ''' </summary>
    Public Shared Sub ProcessAnonymousData(ByVal uConnection As OMConnection, ByVal b() As Byte)

        Dim strData As String = BytesToString(b)

        Try

            If gTrace Then
                Console.WriteLine(uConnection.AnonymousConnectionId & ".... PAD: " & strData)
            End If

            ' For example, a packet whose first character is ChrW(2) goes to Login_Process with
            ' everything after that character. An empty packet makes Convert.ToChar fail, and the
            ' catch below logs it.
            Select Case Convert.ToInt32(Convert.ToChar(Left(strData, 1)))

                Case 2  'Original Accept
                    Login_Process(uConnection, strData.Substring(1))

                Case 38 'Accept Response 
                    File_AcceptResponse(uConnection, strData.Substring(1))

                Case 36  'Start Transfer
                    File_SendStart(uConnection, strData.Substring(1))

                Case 119  'View Log
                    ViewCentralLog(uConnection, strData.Substring(1))

                Case 113 'Accept Response For LocalUser FileTransfer
                    LocalFile_AcceptResponse(uConnection, strData.Substring(1))

                Case 37 'Start Transfer with LocalUser
                    LocalFile_SendStart(uConnection, strData.Substring(1))

            End Select

        Catch ex As Exception
            ' The connection is neither closed nor answered here; the failure only goes to the log
            ' file.
            AppendFile("*** Error in ProcessAnonymousData (" & strData & "): " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Routes a packet from a logged-in user by its numeric flag. The result is True whenever the
    ''' Select finishes without an exception, including for flags that match no case. It is False
    ''' only when a handler below throws into this catch.
    ''' </summary>
    Public Shared Function ProcessData(ByVal CUser As LSUser, ByVal flag As UInt16, ByVal dest As String, ByVal bdata() As Byte) As Boolean

        Dim msg As String = "", sAry() As String

        ProcessData = False

        Try
            If (gTrace) Then
                Console.WriteLine("PD: " & CStr(flag) & " - " & dest & " - " & BytesToString(bdata))
            End If


            Select Case flag

                Case 1
                    LU_SendGroupMsgToAll(CUser.User_Id, bdata)

                Case 2, 3
                    ' Flags 2 and 3 go to the central server unchanged except for EncToByte, which
                    ' packs the bytes only when LSConfigure.NeedEncrypt is set.
                    gCSCon.SendToCS(flag, dest, EncToByte(bdata))

                Case 6
                    LocalUserProcess(CUser, BytesToString(bdata))

                Case 5
                    OtherProcess(CUser, BytesToString(bdata), dest)

                Case 8
                    ' dest must hold "recipientKeys|senderId|fileKey". With fewer than three
                    ' parts, sAry(1) or sAry(2) throws, the catch logs it and the result is False.
                    sAry = dest.Split("|"c)
                    SendFileRequest(CUser, flag, sAry(0), EncToByte(bdata), sAry(1), sAry(2), AddressOf SendToFileSender)

                Case 23
                    sAry = dest.Split("|"c)
                    ' Same route as flag 8, but the router is created with IsValidFilePacket True.
                    SendFileRequest(CUser, flag, sAry(0), EncToByte(bdata), sAry(1), sAry(2), AddressOf SendToFileSender, True)

                Case 12
                    ' dest is a single numeric user id here; a non-numeric value makes CInt throw
                    ' into the catch.
                    SendtoUser(CInt(dest), bdata)

                Case 13
                    SendtoMultiUsers(dest, bdata)

                Case 14
                    sAry = dest.Split("|"c)
                    ' Unlike flags 8 and 23, the local request gets bdata as received, without
                    ' EncToByte.
                    SendLocalFileRequest(CUser, sAry(0), bdata, sAry(1), sAry(2), AddressOf SendToFileSender)

                Case 22
                    sAry = dest.Split("|"c)
                    SendLocalFileRequest(CUser, sAry(0), bdata, sAry(1), sAry(2), AddressOf SendToFileSender, True)

                Case 15

                    ViewLogRequest(CUser, BytesToString(bdata))

                Case 17
                    ' Offline delivery scans both user lists and may write to disk, so it runs on
                    ' a pool thread. The sender is recorded as "user@host" plus the display name
                    ' for the chat log.
                    ThreadPool.QueueUserWorkItem(AddressOf Process_OfflineMessage,
                                                 New OfflineMessage(dest, bdata, CUser.User_Name & "@" & CUser.Host_Name,
                                                                    CUser.Display_Name))

                Case 18
                    sAry = dest.Split("|"c)
                    ' Only the first "|" field of dest is used as the target folder name.
                    OfflineFileRequest(CUser, sAry(0), bdata, AddressOf SendToFileSender)
            End Select

            ProcessData = True

        Catch exp As Exception
            AppendFile("*** Error in Process Data From Linkserver (" & msg & "_" & BytesToString(bdata) & "): " & exp.Message)
        End Try

    End Function

    ''' <summary>
    ''' Handles flag 6 packets. The first character's code selects the action, and only the text
    ''' after it is passed on. For the three name changes, the second argument is the code later
    ''' used toward the central server: 8 pairs with 9, 54 with 55 and 10 with 11.
    ''' </summary>
    Private Shared Sub LocalUserProcess(ByVal CUser As LSUser, ByVal data As String)

        ' This runs before the Try. An empty string therefore throws out of this method, and
        ' ProcessData's catch logs it instead of the catch below.
        Dim flag As Short = Convert.ToInt32(Convert.ToChar(Left(data, 1)))

        Try

            data = data.Substring(1)

            Select Case flag
                Case 6
                    UserStatus_Process(CUser, data)

                Case 8 'display name
                    NameChanging_Process(CUser, flag, 9, data)

                Case 54 'group name
                    NameChanging_Process(CUser, flag, 55, data)

                Case 10 'create time
                    NameChanging_Process(CUser, flag, 11, data)

            End Select

        Catch exp As Exception
            AppendFile("*** Error in LocalUserProcess (" & flag & "_" & data & "): " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Handles flag 5 packets. Unlike LocalUserProcess, data keeps its leading flag character. Each
    ''' case cuts its key from the text between that character and the first ";".
    ''' </summary>
    Private Shared Sub OtherProcess(ByVal CUser As LSUser, ByVal data As String, ByVal dest As String)

        Dim flag As Short = Convert.ToInt32(Convert.ToChar(Left(data, 1)))

        Try

            Select Case flag

                Case 121 'blank packet

                Case 4
                    Refresh_User(CUser)

                Case 110
                    ' For example, a flag character followed by "abc;rest" removes the queued
                    ' transfer "abc". The whole packet, flag character included, is then forwarded
                    ' to the central server.
                    CUser.RemoveFileSendQueue(Split(data.Substring(1), ";")(0))
                    gCSCon.SendToCS(5, "",
                                 data)

                Case 111
                    CUser.RemoveFileSendQueue(Split(data.Substring(1), ";")(0))

                Case 124
                    ' dest is passed through so OfflineFileCancel can address a cancel for a
                    ' transfer held on another link server.
                    OfflineFileCancel(CUser, Split(data.Substring(1), ";")(0), dest)

                Case 120
                    ClearViewLog(CUser, Split(data.Substring(1), ";")(0))
            End Select

        Catch exp As Exception
            AppendFile("*** Error in OtherProcess (" & flag & "_" & data & "): " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Logs in an anonymous connection. data is "^"-separated: index 0 is the host, 2 the user
    ''' name, 3 the display name and 4 the group. In order it binds the connection, drops older
    ''' sessions with the same name, assigns an id, replies with the id and server flags, then tells
    ''' the central server and local users. Finally it sends the joiner the current lists and starts
    ''' offline delivery on a pool thread.
    ''' </summary>
    Private Shared Function Login_Process(ByVal uConnection As OMConnection, ByVal data As String) As Boolean
        Dim dataAry() As String = Split(data, "^")
        Dim userDetails As String = String.Empty, details As String, CUser As LSUser

        Login_Process = False

        Try

            uConnection.Authenticated = True

            CUser = New LSUser()

            CUser.L_Id = gLINKSERVERID
            ' Host, user and group are stored lowercased. That is the form the duplicate checks
            ' and the name comparisons in Process_OfflineMessage match against.
            CUser.Host_Name = LCase(dataAry(0))
            CUser.User_Name = LCase(dataAry(2))
            CUser.Display_Name = dataAry(3)
            CUser.Group_Name = LCase(dataAry(4))

            ' One "^1" or "^0" per server flag, in the order standalone, central link, central
            ' connected. For example, standalone, no link and connected give "^1^0^1".
            If (gSTANDALONESERVER) Then
                userDetails &= "^1"
            Else
                userDetails &= "^0"
            End If

            If (gCSLINK) Then
                userDetails &= "^1"
            Else
                userDetails &= "^0"
            End If

            If (gCSCONNECTED) Then
                userDetails &= "^1"
            Else
                userDetails &= "^0"
            End If

            userDetails = userDetails & "^" & gCOMPANYNAME

            ' The encryption type and custom key are appended only when encryption is on, so the
            ' reply has two extra fields in that case.
            If LSConfigure.NeedEncrypt Then
                userDetails = userDetails & "^" & LSConfigure.EncryptType & "^" & LSConfigure.CustomEncryptKey
            End If

            ' From here the connection belongs to CUser and no longer sits in the anonymous table
            ' handled by ProcessAnonymousData.
            AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
            CUser.setConnection(uConnection)

            'check for another user with the same user name/host name and disconnect them
            Remove_Duplicate_LocalUsers(CUser.User_Name, CUser.Host_Name)

            ' Choosing the id and adding the user happen under one lock. Two concurrent logins
            ' therefore cannot take the same id, and Offline_Process cannot remove between the two
            ' steps. An empty collection resets the counter to 1; otherwise it goes up by one, for
            ' example from 7 to 8. Remove before Add clears any entry still stored under that id.
            SyncLock (_lock)

                If Not (LSUserCollection.HasUsers) Then

                    Interlocked.Exchange(gUSERID, 1L)
                Else
                    Interlocked.Increment(gUSERID)
                End If

                CUser.User_Id = gUSERID
                LSUserCollection.Remove(CUser.User_Id)
                LSUserCollection.Add(CUser.User_Id, CUser)
            End SyncLock

            ' The reply starts with ChrW(15), then the key "L_Id_User_Id" (for example "3_8" for
            ' link server 3 and user 8), then the flag fields.
            userDetails = Convert.ToChar(15) & CUser.L_Id & "_" & CUser.User_Id & userDetails

            Console.WriteLine(CUser.L_Id & "_" & CUser.User_Id & vbCrLf)
            CUser.Send(userDetails)

            ' Details is the login string plus "^L_Id_User_Id". Change_Commands rewrites fields of
            ' it by index and ReSendUserstoAll replaces field 12, so both expect the login string
            ' to carry 12 fields, indices 0 to 11.
            data = data & "^" & CUser.L_Id & "_" & CUser.User_Id

            CUser.Details = data

            Remove_Duplicate_RemoteUsers(CUser.User_Name, CUser.Host_Name)
            ' The central server hears of the new user only while connected and while remote users
            ' exist. The same condition guards every central notification in this class.
            If (gCSCONNECTED And LSUserCollection.HasRemoteUsers) Then

                gCSCon.SendToCS(5, "", Convert.ToChar(61) & data)

            End If

            ' The joiner receives the other local users' Details under ChrW(12) and the visible
            ' remote users under ChrW(13). Refresh_User sends the same lists under ChrW(5) and
            ' ChrW(49).
            details = Collect_Local_Users(CUser.User_Id)

            If (details <> "") Then
                CUser.Send(Convert.ToChar(12) & details)

            End If


            If (gCSCONNECTED And LSUserCollection.HasRemoteUsers) Then

                details = Collect_Remote_Users(CUser)
                If (details <> "") Then
                    CUser.Send(Convert.ToChar(13) & details)
                End If
            End If

            'send welcome msg to all
            SendGroupMsg(CUser.User_Id, StringToBytes(Convert.ToChar(2) & data & ";"))

            ' request op_reg id
            RequestOMRegID(CUser)

            ' check offline files for user
            ThreadPool.QueueUserWorkItem(AddressOf CheckOfflineMsgForLU, CUser)

            Login_Process = True

        Catch exp As Exception
            AppendFile("*** Error in Login_Process: " & exp.Message)
        End Try

    End Function

    ''' <summary>
    ''' Takes offline every listed local user with the same lowercased user and host names. SameUser
    ''' True makes Offline_Process notify and dispose the old session instead of just closing it.
    ''' Login_Process calls this before adding the new user, so the new user is not in the scanned
    ''' snapshot.
    ''' </summary>
    Private Shared Sub Remove_Duplicate_LocalUsers(uname As String, hname As String)

        Dim duser As LSUser
        Dim userAr() As OM.OMUser.User
        Dim i As Integer

        Try

            userAr = LSUserCollection.GetUsers()

            ' An empty array has UBound -1, so the loop body does not run.
            For i = 0 To UBound(userAr)

                duser = userAr(i)

                'We need to disconnect the 2 gusers with same usernames
                If (duser.User_Name = uname And duser.Host_Name = hname) Then

                    Offline_Process(duser, True)

                End If
            Next

        Catch exp As Exception
            AppendFile("*** Error in Remove_Duplicate_LocalUsers: " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' For remote entries with the same user and host, CSConnection.Remote_User_Offline is called
    ''' with the key "L_Id_User_Id;". Empty slots and entries with a blank name or host are skipped.
    ''' </summary>
    Public Shared Sub Remove_Duplicate_RemoteUsers(uname As String, hname As String)

        Dim duser As RUser
        Dim userAr() As OM.OMUser.User
        Dim i As Integer

        Try

            userAr = LSUserCollection.GetRemoteUsers()
            For i = 0 To UBound(userAr)

                duser = userAr(i)

                If IsNothing(duser) Then
                    Continue For
                End If

                If (duser.User_Name <> "") And (duser.Host_Name <> "") Then

                    'We need to disconnect the  gusers with same usernames

                    If (duser.User_Name = uname And duser.Host_Name = hname) Then
                        CSConnection.Remote_User_Offline(duser.L_Id & "_" & duser.User_Id & ";")
                    End If

                End If
            Next

        Catch exp As Exception
            AppendFile("*** Error in Remove_Duplicate_Users: " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Resends the user lists to a client that asked for a refresh. A user no longer in the
    ''' collection has its connection closed and gets nothing. The Boolean result is ignored by the
    ''' caller in this class.
    ''' </summary>
    Private Shared Function Refresh_User(ByVal CUser As LSUser) As Boolean
        Dim details As String

        Refresh_User = False

        Try

            ' Membership is checked by id only, through GetUser.
            If (LSUserCollection.GetUser(CUser.User_Id) Is Nothing) Then

                CUser.CloseConnection()
                Exit Function

            End If

            details = Collect_Local_Users(CUser.User_Id)
            If (details <> "") Then
                CUser.Send(Convert.ToChar(5) & details)
            End If

            If (gCSCONNECTED And LSUserCollection.HasRemoteUsers) Then

                details = Collect_Remote_Users(CUser)
                If (details <> "") Then

                    CUser.Send(Convert.ToChar(49) & details)

                End If
            End If
        Catch exp As Exception
            AppendFile("*** Error in Refresh_User: " & exp.Message)
        End Try

    End Function

    ''' <summary>
    ''' Takes a user offline. The central server gets ChrW(82) with "L_Id_User_Id;", and the other
    ''' local users get ChrW(3) with the same key. The session then ends in one of two ways. With
    ''' SameUser the old client first receives ChrW(3) "S;" and is disposed. Otherwise its
    ''' connection is closed. The result is True only when all of this ran.
    ''' </summary>
    Public Shared Function Offline_Process(ByVal CUser As LSUser, Optional ByVal SameUser As Boolean = False) As Boolean

        Offline_Process = False

        Try

            Dim s As String
            s = CUser.L_Id & "_" & CUser.User_Id

            ' A user already taken offline changes nothing, since a later login may hold his id
            ' now (ids start again at 1 when no one is logged in).
            SyncLock (_lock)
                If LSUserCollection.GetUser(CUser.User_Id) IsNot CUser Then Exit Function
                LSUserCollection.Remove(CUser.User_Id)
            End SyncLock

            ' Removal happens before the broadcasts, so the departing user is absent from the list
            ' snapshots that other code takes from now on.
            If (gCSCONNECTED And LSUserCollection.HasRemoteUsers) Then
                gCSCon.SendToCS(5, "",
                                StringToBytes(Convert.ToChar(82) & s & ";"))
            End If

            SendGroupMsg(CUser.User_Id,
                         StringToBytes(Convert.ToChar(3) & s & ";"))

            'Different user ?
            If (SameUser) Then

                ' In this branch the connection is not closed directly: the client gets the "S;"
                ' notice, ExtendTimeOut(False) is applied and the user object is disposed.
                CUser.Send(Convert.ToChar(3) & "S;")
                CUser.ExtendTimeOut(False)

                CUser.Dispose()

            Else

                CUser.CloseConnection()

            End If

            Offline_Process = True

        Catch exp As Exception
            AppendFile("*** Error in Offline_Process: " & exp.Message)
        End Try

    End Function

    ''' <summary>
    ''' Sends ChrW(163) followed by gOMREGID to the freshly logged-in client.
    ''' </summary>
    Private Shared Sub RequestOMRegID(ByVal CUser As LSUser)

        CUser.Send(Convert.ToChar(163) & gOMREGID)

    End Sub

    ''' <summary>
    ''' Relays a group message from user uid. The central server receives it packed by EncToByte
    ''' under flag 1, and every other local user receives the bytes unchanged. An unknown sender
    ''' stops everything and the result stays False.
    ''' </summary>
    Private Shared Function LU_SendGroupMsgToAll(ByVal uid As Long, ByVal bData() As Byte) As Boolean

        LU_SendGroupMsgToAll = False

        Dim CUser As LSUser = LSUserCollection.GetUser(uid)

        If (CUser Is Nothing) Then
            Exit Function
        End If

        If (gCSCONNECTED And LSUserCollection.HasRemoteUsers) Then

            gCSCon.SendToCS(1, "", EncToByte(bData))

        End If

        SendGroupMsg(uid, bData)

        LU_SendGroupMsgToAll = True

    End Function

    ''' <summary>
    ''' Applies a status change. Only the text before the first ";" is split on "^". A first field
    ''' containing "." is ignored. Otherwise field 1 is the new value. With exactly two fields it
    ''' goes to Details field 5 (code 6); with more it goes to field 11 (code 135). Example:
    ''' "x^busy;" becomes ["x","busy"], so field 5 becomes "busy".
    ''' </summary>
    Private Shared Function UserStatus_Process(ByVal CUser As LSUser, ByVal data As String) As Boolean
        UserStatus_Process = False
        Try

            If (LSUserCollection.GetUser(CUser.User_Id) Is Nothing) Then

                ' A user missing from the collection is disconnected rather than allowed to
                ' broadcast.
                CUser.CloseConnection()
                Exit Function

            End If

            ' With no "^" there is no field 1, so strData(1) throws and the catch logs it.
            Dim strData() As String = Split(Split(data, ";")(0), "^"), details As String

            ' if it is a time column, then ignore it

            If (strData(0).IndexOf(".") >= 0) Then
                UserStatus_Process = False
                Exit Function
            End If

            Dim status As Short

            details = strData(1)

            If (strData.Length <= 2) Then
                status = 6
            Else
                status = 135
            End If

            Change_Commands(CUser, status, details)

            ' The central server gets ChrW(7) plus the full data, while local users get ChrW(6)
            ' plus the same data.
            If (gCSCONNECTED And LSUserCollection.HasRemoteUsers) Then
                gCSCon.SendToCS(6, "", Convert.ToChar(7) & data)
            End If

            'send msg to all other local users
            SendGroupMsg(CUser.User_Id,
                         Convert.ToChar(6) & data)

            UserStatus_Process = True

        Catch exp As Exception
            AppendFile("*** Error in UserStatus_Process: " & exp.Message)

        End Try

    End Function

    ''' <summary>
    ''' Applies a display-name, group or create-time change. flag picks the Details field in
    ''' Change_Commands and prefixes the local broadcast. rflag prefixes the copy sent to the
    ''' central server. Unlike UserStatus_Process, an unknown user is skipped without closing its
    ''' connection.
    ''' </summary>
    Private Shared Function NameChanging_Process(ByVal CUser As LSUser, ByVal flag As Short, ByVal rflag As Short, ByVal data As String) As Boolean
        NameChanging_Process = False

        Try

            If (LSUserCollection.GetUser(CUser.User_Id) Is Nothing) Then
                Exit Function
            End If

            Dim strData() As String = Split(Split(data, ";")(0), "^"), details As String

            ' Field 1 of the first ";" segment is the new value; with no "^" this throws into the
            ' catch.
            details = strData(1)

            Change_Commands(CUser, flag, details)

            If (gCSCONNECTED And LSUserCollection.HasRemoteUsers) Then
                gCSCon.SendToCS(6, "", Convert.ToChar(rflag) & data)
            End If

            'send msg to all other local users
            SendGroupMsg(CUser.User_Id,
                         Convert.ToChar(flag) & data)

            NameChanging_Process = True

        Catch exp As Exception
            AppendFile("*** Error in NameChanging_Process: " & exp.Message)
        End Try

    End Function

#End Region

#Region "Private Functions SendData"

    ''' <summary>
    ''' Sends raw bytes to one local user by id. The user may be removed between the existence check
    ''' and GetUser; the resulting exception, like any other, is swallowed without logging.
    ''' </summary>
    Private Shared Sub SendtoUser(ByVal key As Integer, ByVal data() As Byte)

        Dim user As OMUser.User

        Try

            If Not LSUserCollection.CheckUserExists(key) Then
                Exit Sub
            End If

            user = LSUserCollection.GetUser(key)

            user.Send(data)

        Catch exp As Exception

        End Try

    End Sub

    ''' <summary>
    ''' strUsers is a ";"-separated id list. The inner Try limits a failure to one item. For
    ''' example, "4;9;" sends to users 4 and 9, and the trailing empty item fails in CInt and is
    ''' skipped.
    ''' </summary>
    Private Shared Sub SendtoMultiUsers(ByVal strUsers As String, ByVal data() As Byte)

        Dim sAry() As String = strUsers.Split(";"c)
        Dim user As OMUser.User
        Dim sU As String

        Try

            For Each sU In sAry

                Try
                    user = LSUserCollection.GetUser(CInt(sU))
                    If user IsNot Nothing Then
                        user.Send(data)
                    End If
                Catch exp As Exception
                End Try

            Next

        Catch ex As Exception

        End Try

    End Sub


#End Region

#Region "Public Functions Common"

    ''' <summary>
    ''' Joins the Details of every local user except uid, each followed by LF. For example, users 1,
    ''' 2 and 3 with uid 2 give "d1" LF "d3" LF. The result is an empty string when uid is alone,
    ''' and callers then send nothing.
    ''' </summary>
    Public Shared Function Collect_Local_Users(ByVal uid As Int64) As String
        Dim duser As LSUser
        Dim userAr() As OM.OMUser.User
        Dim i As Integer

        ' This call is outside the Try, so an exception from GetUsers reaches the caller.
        userAr = LSUserCollection.GetUsers()

        Dim sb As New StringBuilder

        Try

            With sb

                ' One bad entry is skipped by the inner catch without ending the scan.
                For i = LBound(userAr) To UBound(userAr)

                    Try
                        'if online user
                        duser = userAr(i)
                        If IsNothing(duser) Then
                            Continue For
                        End If
                        If uid <> duser.User_Id Then
                            .Append(duser.Details)
                            .Append(vbLf)
                        End If
                    Catch ex2 As Exception
                    End Try
                Next

            End With

        Catch ex As Exception
            AppendFile("*** Error in Collect_Local_Users: " & ex.Message)
        End Try

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Sends the same bytes to every local user except uid, unpacked. A failing send to one user is
    ''' swallowed so the rest still receive it. Users with the same id as the excluded one are
    ''' skipped too.
    ''' </summary>
    Public Shared Sub SendGroupMsg(ByVal uid As Long, ByVal bData() As Byte)

        Dim i As Integer
        Dim duser As LSUser
        Dim userAr() As OM.OMUser.User = LSUserCollection.GetUsers()

        Try

            For i = 0 To UBound(userAr)

                Try

                    duser = userAr(i)
                    If duser Is Nothing Then Continue For

                    If duser.User_Id <> uid Then
                        duser.Send(bData)
                    End If

                Catch ex2 As Exception
                End Try
            Next

        Catch ex As Exception
            Write_Msg("*** Error in SendGroupMsg: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' String convenience overload; converts with StringToBytes and delegates to the byte overload.
    ''' </summary>
    Private Shared Sub SendGroupMsg(ByVal uid As Long, ByVal data As String)

        SendGroupMsg(uid, StringToBytes(data))

    End Sub

    ''' <summary>
    ''' Relays data from remote user objRUser to local users, applying that user's filter. For "AU"
    ''' and "AG" only listed local users receive it; for every other type only unlisted ones do.
    ''' "FU" and "AU" match the key "user@host", and other types match the group name. key, an
    ''' "L_Id_User_Id" string, excludes the local user it names.
    ''' </summary>
    Public Shared Sub SendFilterGroupMsg(ByVal key As String, ByVal data As String, ByVal objRUser As RUser)

        Dim isActionAllowed As Boolean = False
        Dim action As String = objRUser.FilterType

        If (action = "AU") Or (action = "AG") Then
            isActionAllowed = True
        End If

        Dim userAr() As OM.OMUser.User = LSUserCollection.GetUsers()

        Try

            Dim bData() As Byte = StringToBytes(data)
            Dim i As Integer
            Dim user As LSUser
            Dim userId As String

            For i = 0 To UBound(userAr)

                Try

                    user = userAr(i)
                    If IsNothing(user) Then Continue For

                    If (action = "FU") Or (action = "AU") Then

                        userId = LCase(user.User_Name & "@" & user.Host_Name)

                    Else
                        userId = LCase(user.Group_Name)
                    End If

                    ' FilterUsers is compared with commas on both sides of the key, so whole
                    ' entries match. With "AU" and ",bob@pc1,", bob@pc1 gets the data (True equals
                    ' True) and alice@pc2 does not. With "FU" the outcome reverses. An empty list
                    ' with "FU" reaches everyone; with "AU" it reaches no one.
                    If (objRUser.FilterUsers.Contains("," & userId & ",") = isActionAllowed) Then

                        If user.L_Id & "_" & user.User_Id <> key Then
                            user.Send(bData)

                        End If

                    End If

                Catch ex As Exception
                End Try
            Next

        Catch exp As Exception
            AppendFile("*** Error in SendFilterGroupMsg: " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites one "^" field of CUser.Details and keeps the rest. String.Join with a start and
    ''' count assumes 13 fields, indices 0 to 12. Code 6 replaces field 5, 135 field 11, 8 field 3,
    ''' 54 field 4 and 10 field 6. For example, code 6 joins fields 0 to 4, the new value, then
    ''' fields 6 to 12.
    ''' </summary>
    Private Shared Sub Change_Commands(ByVal CUser As LSUser, ByVal flag As Short, ByVal rdata As String)
        Dim details As String()

        Try

            details = Split(CUser.Details, "^")

            Select Case flag
                Case 6
                    ' With fewer than 13 fields Join throws ArgumentOutOfRangeException, the catch
                    ' logs it and Details keeps its old value.
                    CUser.Details = String.Join("^", details, 0, 5) & "^" & rdata & "^" & String.Join("^", details, 6, 7)

                Case 135
                    CUser.Details = String.Join("^", details, 0, 11) & "^" & rdata & "^" & String.Join("^", details, 12, 1)

                Case 8
                    ' The display name property is changed together with field 3, so lookups by
                    ' property and the Details sent to clients agree.
                    CUser.Display_Name = rdata

                    CUser.Details = String.Join("^", details, 0, 3) & "^" & rdata & "^" & String.Join("^", details, 4, 9)

                Case 54
                    ' The property is lowercased for comparisons, while Details field 4 keeps the
                    ' value as sent.
                    CUser.Group_Name = LCase(rdata)

                    CUser.Details = String.Join("^", details, 0, 4) & "^" & rdata & "^" & String.Join("^", details, 5, 8)

                Case 10 'change of Create Time
                    CUser.Details = String.Join("^", details, 0, 6) & "^" & rdata & "^" & String.Join("^", details, 7, 6)

            End Select


        Catch exp As Exception
            AppendFile("*** Error in Change_Commands: " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the remote users list shown to CUser, one Details string per line ending in LF. A
    ''' remote user with an empty FilterUsers is always included. Otherwise "FG" and "AG" test
    ''' CUser's group and the other types test "user@host". "AU" and "AG" include CUser only when
    ''' listed; the other types include CUser only when not listed.
    ''' </summary>
    Private Shared Function Collect_Remote_Users(ByVal CUser As LSUser) As String

        Dim ruser As RUser, rUserAry() As OM.OMUser.User, i As Integer

        Dim strBuild As New StringBuilder

        Dim selfAsFilterUser As Boolean, userId As String, action As String

        With strBuild

            Try

                rUserAry = LSUserCollection.GetRemoteUsers()
                For i = 0 To UBound(rUserAry)
                    Try

                        ruser = rUserAry(i)
                        If IsNothing(ruser) Then Continue For

                        If ruser.FilterUsers <> "" Then

                            selfAsFilterUser = False
                            action = ruser.FilterType

                            If (action = "AU") Or (action = "AG") Then selfAsFilterUser = True

                            If (action = "FG") Or (action = "AG") Then
                                userId = LCase(CUser.Group_Name)
                            Else
                                userId = LCase(CUser.User_Name & "@" & CUser.Host_Name)
                            End If

                            ' The entry is skipped when the membership result differs from what
                            ' the filter type requires. This mirrors the decision
                            ' SendFilterGroupMsg makes for messages.
                            If ruser.FilterUsers.Contains("," & userId & ",") <> selfAsFilterUser Then
                                Continue For
                            End If

                        End If

                        .Append(ruser.Details)
                        .Append(vbLf)
                    Catch ex2 As Exception
                    End Try
                Next

            Catch ex As Exception
                AppendFile("*** Error in Collect_Remote_Users: " & ex.Message)
            End Try

        End With

        Return strBuild.ToString

    End Function

    ''' <summary>
    ''' String form of EncToByte: converts with StringToBytes and packs with gMyPack only when
    ''' encryption is enabled.
    ''' </summary>
    Private Shared Function EncToByte(ByVal sData As String) As Byte()
        If Not LSConfigure.NeedEncrypt Then

            Return StringToBytes(sData)

        Else
            ' pack the data before sending
            Return gMyPack.Pack(StringToBytes(sData))
        End If
    End Function

    ''' <summary>
    ''' Returns the same array unchanged when encryption is off; otherwise returns gMyPack's packed
    ''' bytes.
    ''' </summary>
    Public Shared Function EncToByte(ByVal bData() As Byte) As Byte()
        If Not LSConfigure.NeedEncrypt Then

            Return bData

        Else
            ' pack the data before sending

            Return gMyPack.Pack(bData)
        End If
    End Function


    ''' <summary>
    ''' Closes first and then drops the entry, so the table never keeps the id of a closed
    ''' connection after this returns.
    ''' </summary>
    Public Shared Sub CloseAnonymousConnection(ByVal uConnection As OMConnection)

        uConnection.CloseConnection()
        AnonymousConnections.Remove(uConnection.AnonymousConnectionId)

    End Sub

    ''' <summary>
    ''' Frames one data chunk. Bytes 0-1 hold the data length big-endian, byte 2 bits 16-23 of pos,
    ''' and bytes 3-4 its low 16 bits, followed by the data. For example, 1019 bytes at pos 70000
    ''' give 03 FB, then 01 (70000 \ 65536), then 11 70 (4464 = 17×256 + 112). CByte throws
    ''' OverflowException once dataLen reaches 65536 or pos reaches 2^24.
    ''' </summary>
    Public Shared Function FPack(ByVal bMsg() As Byte, ByVal pos As Int64) As Byte()

        Dim dataLen As Integer = UBound(bMsg) - LBound(bMsg) + 1

        ' The upper bound 4 + dataLen gives 5 + dataLen elements: five header bytes plus the data.
        ' A 1019-byte chunk therefore becomes a 1024-byte frame.
        Dim bData(4 + dataLen) As Byte ' num of bytes, 2 bits for new line characters

        Dim bPos As Integer = 0, temp As Int64

        bData(bPos) = CByte(dataLen \ 256)
        bPos += 1
        bData(bPos) = CByte(dataLen Mod 256)
        bPos += 1

        ' temp is 65536, so pos \ temp isolates the third byte and pos Mod temp keeps the lower
        ' two.
        temp = CInt(2 ^ 16)

        bData(bPos) = CByte(pos \ temp)
        bPos += 1
        pos = pos Mod temp

        bData(bPos) = CByte(pos \ 256L)
        bPos += 1
        bData(bPos) = CByte(pos Mod 256L)
        bPos += 1

        ' An empty message yields a header-only frame with length 00 00.
        If dataLen > 0 Then
            Buffer.BlockCopy(bMsg, LBound(bMsg), bData, bPos, dataLen)
        End If

        bPos += dataLen

        FPack = bData

    End Function

#End Region

#Region "Functions sending file to other user"

    ''' <summary>
    ''' Offers a file to users on other link servers through the central server. bData is
    ''' "^"-separated, with field 1 the file name and field 2 the length. A FileRouterLS under
    ''' fileKey is queued on the sender so later accept and start connections can find it.
    ''' RecipientCount is 1 because the central server receives one combined recipient string. Any
    ''' exception is swallowed.
    ''' </summary>
    Private Shared Sub SendFileRequest(ByVal user As LSUser, ByVal flag As Short, ByVal toUserKeys As String,
                                       ByVal bData() As Byte, ByVal FileSenderLSUserId As String, ByVal fileKey As String,
                                       ByVal RequestSenderDelegate As FileRouter.MessageToSender, Optional isValidFilePacket As Boolean = False)

        Try

            ' An empty recipient list queues nothing and sends nothing.
            If (toUserKeys.Length = 0) Then Exit Sub

            Dim str() As String = Split(BytesToString(bData), "^")

            Dim fri As New FileRouterLS(user, fileKey, RequestSenderDelegate)
            fri.IsValidFilePacket = isValidFilePacket
            fri.TempFileName = str(1)
            fri.FileLength = CLng(str(2))

            fri.TempToUserKey = toUserKeys ' Name = to name


            ' add file transfer object
            user.AddFileSendQueue(fri)

            ' send data to CS
            fri.RecipientCount = 1

            ' The central server gets "recipientKeys|senderId|fileKey" as the destination, with
            ' the original flag.
            gCSCon.SendToCS(flag, toUserKeys & "|" & FileSenderLSUserId & "|" & fileKey, bData)

        Catch exp As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Handles the recipient's data connection for a transfer across link servers. strData is
    ''' "x|sendingKey|fileKey", with field 0 unused. The router comes from gCSCon. A missing router
    ''' or a transfer already started gets "File Transfer Timeout!" and the connection closes.
    ''' Otherwise the connection is wrapped as an LSFileUser with the sending key.
    ''' </summary>
    Public Shared Function File_AcceptResponse(ByVal uConnection As OMConnection, ByVal strData As String) As Boolean

        Dim stringArray = strData.Split("|"c)

        Dim fri As FileRouterLS = Nothing
        Try

            Dim sendingLSUserKey As String = stringArray(1)
            Dim fileKey As String = stringArray(2)

            fri = gCSCon.GetFileRouter(fileKey)

            If fri Is Nothing Then
                uConnection.Send("File Transfer Timeout!")
                CloseAnonymousConnection(uConnection)
                Return False
            End If

            If Not fri.TransferStarted Then

                Dim user As New LSFileUser() With {
                    .Key = sendingLSUserKey
                }

                uConnection.Authenticated = True
                user.setConnection(uConnection)

                ' A key ending in "0" always takes the AddToConnection_AfterFromConnection path.
                ' Other keys take AddToUser only while the router reports ConnectionInProgress.
                If Right(fileKey, 1) = "0" Then
                    fri.AddToConnection_AfterFromConnection(user)
                Else
                    If fri.ConnectionInProgress Then
                        fri.AddToUser(user)
                    Else
                        fri.AddToConnection_AfterFromConnection(user)
                    End If
                End If
            Else

                uConnection.Send("File Transfer Timeout!")
                CloseAnonymousConnection(uConnection)
                Return False

            End If


            ' An exception falls through to the function's default result, False, without a reply
            ' or log.
            Return True

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Handles the sender's data connection. strData is "userId|fileKey", and the router is looked
    ''' up in that user's own queue. FromUser is set before the start message goes to the central
    ''' server, and TransferStarted is set afterwards. From then on File_AcceptResponse refuses
    ''' further accept connections for this router.
    ''' </summary>
    Public Shared Function File_SendStart(ByVal uConnection As OMConnection, ByVal strData As String) As Boolean

        Dim stringArray = strData.Split("|"c)

        Dim fri As FileRouterLS = Nothing
        Try

            Dim fileKey As String = stringArray(1)

            ' strData is reused as the outgoing start message. For example, company 5, link server
            ' 3 and key "k1" give ChrW(36) "5|L3|k1". It is packed with gPack, not gMyPack.
            strData = Convert.ToChar(36) & gCOMPANYID & "|L" & gLINKSERVERID & "|" & fileKey

            Dim CUser As LSUser = LSUserCollection.GetUser(stringArray(0))
            If (CUser IsNot Nothing) Then

                fri = CUser.GetFileRouter(fileKey)

            End If

            If fri IsNot Nothing Then

                uConnection.Authenticated = True

                Dim user As New LSFileUser()
                user.setConnection(uConnection)
                fri.FromUser = user

                fri.File_SendStart_toCS(gPack.Pack(StringToBytes(strData)))

                fri.TransferStarted = True

            Else
                ' An unknown user or key gets "Transfer failed!"; the connection is closed and
                ' dropped from the anonymous table.
                uConnection.Send("Transfer failed!")
                uConnection.CloseConnection()
                AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                Return False
            End If

            Return True

        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Callback given to routers as MessageToSender. It tells the offering user s the outcome under
    ''' fileKey: ChrW(38) key ";" for accept and ChrW(95) key ";" for reject. Other events send
    ''' nothing.
    ''' </summary>
    Private Shared Function SendToFileSender(ByVal s As OMUser.User, ByVal from As OMUser.User, ByVal dest As String, ByVal fileKey As String, ByVal trans_event As FileRouter.Transfer_Event) As Boolean

        If trans_event = FileRouter.Transfer_Event.SEND_ACCEPT Then

            s.Send(StringToBytes(Convert.ToChar(38) & fileKey & ";"))

        ElseIf trans_event = FileRouter.Transfer_Event.SEND_REJECT Then

            s.Send(StringToBytes(Convert.ToChar(95) & fileKey & ";"))

        End If

    End Function

#End Region

#Region "View Log Functions"

    Public Shared Function ViewLogRequest(ByVal user As LSUser, ByVal data As String) As Boolean

        data = Split(data, ";")(0)
        Dim strAry() As String = Split(data, ";")(0).Split("^"c)
        Dim uhname As String = String.Empty
        Dim msg As String
        Dim logLen As Long = 0
        ' The quoted pattern has 23 characters plus 2 for CRLF, 25 in all. This matches each
        ' header line ViewCentralLog sends before a file, such as a quoted three-letter month date
        ' and three quoted blanks.
        Dim headerLen As Integer = "'MMM dd,yy',' ',' ',' '".Length + 2

        ViewLogRequest = False

        Try
            'add validation for user exists or not
            Dim strUser As String = strAry(0)

            Dim period As String = strAry(1)

            ' A user text holding both "_" and "@" belongs to another link server named before the
            ' "_". It is forwarded only if that remote user is known; otherwise the client gets
            ' ChrW(25).
            If (InStr(strUser, "_") > 0 And InStr(strUser, "@") > 0) Then

                Dim remoteUser As String
                remoteUser = Split(strUser, "_")(0)

                If (LSUserCollection.CheckRemoteUserExists(remoteUser)) Then
                    gCSCon.SendToCS(15, "L" & remoteUser, data & "^" & user.L_Id & "_" & user.User_Id & ";")
                Else
                    user.Send(Convert.ToChar(25)) ' user offline
                End If
                Exit Function
            ElseIf (InStr(strUser, "@") > 0) Then

                ' A plain "user@host" is used as the file name directly, with no lookup.
                uhname = strUser & ".csv"

            Else
                ' For an "L_U" key from another link server, the request is forwarded to that
                ' server. A non-numeric part before "_" makes CDbl throw, and the empty catch ends
                ' the request without any reply.
                If (InStr(strUser, "_") > 0 And (CDbl(Split(strUser, "_")(0)) <> gLINKSERVERID)) Then

                    gCSCon.SendToCS(15, "L" & Split(strUser, "_")(0), data & "^" & user.L_Id & "_" & user.User_Id & ";")
                    Exit Function

                Else
                    Dim toUser As LSUser = LSUserCollection.GetUser(strUser)
                    If (toUser IsNot Nothing) Then

                        uhname = toUser.User_Name & "@" & toUser.Host_Name & ".csv"

                    End If
                End If
            End If

            ' The name must be a single valid file name before it is joined into paths. An empty
            ' name skips the scan, so logLen stays 0 and the client gets ChrW(25).
            If (uhname <> "") AndAlso IsLogFileName(uhname) Then

                Dim fromPath As String
                Dim toDate, fromDate, fdate As Date
                Dim dirNames() As DirectoryInfo
                Dim dirName As String


                ' Dates are cut to midnight by formatting and parsing the short date. "Y" covers
                ' yesterday only. "T" covers today. "7" to "25" go back that many days, and "1"
                ' and "3" go back whole months. Any other period leaves fromDate at Date's
                ' default, so only toDate limits the dated scan.
                toDate = CDate(Now().ToString("d"))

                Select Case period
                    Case "T"
                        fromDate = DateAdd("d", 0, Now())
                    Case "Y"
                        fromDate = DateAdd("d", -1, Now())
                        toDate = CDate(fromDate.ToString("d"))
                    Case "7"
                        fromDate = DateAdd("d", -7, Now())
                    Case "15"
                        fromDate = DateAdd("d", -15, Now())
                    Case "20"
                        fromDate = DateAdd("d", -20, Now())
                    Case "25"
                        fromDate = DateAdd("d", -25, Now())
                    Case "1"
                        fromDate = DateAdd("m", -1, Now())
                    Case "3"
                        fromDate = DateAdd("m", -3, Now())
                End Select
                ' Cutting fromDate to midnight includes the whole first day. For example, "7" run
                ' on the 10th of a month accepts folders dated the 3rd to the 10th.
                fromDate = CDate(fromDate.ToString("d"))

                Dim dirInfo As New DirectoryInfo(gCHATLOGPATH)

                dirNames = dirInfo.GetDirectories()

                ' for all logs
                If (period = "All") Then

                    ' "All" counts the file in every subfolder without reading the folder name as
                    ' a date.
                    For Each subdir As DirectoryInfo In dirNames
                        fromPath = gCHATLOGPATH & "\" & subdir.Name & "\" & uhname

                        If File.Exists(fromPath) Then
                            logLen += headerLen
                            logLen += FileLen(fromPath)

                        End If
                    Next
                Else

                    For Each subdir As DirectoryInfo In dirNames

                        dirName = subdir.Name

                        ' Folder names are read as year in characters 1-4, month in 5-6 and day in
                        ' the last two. Shorter names and names that are not dates are skipped.
                        If (dirName.Length > 7) Then

                            If IsDate(Left(dirName, 4) & "/" & Mid(dirName, 5, 2) & "/" & Right(dirName, 2)) Then
                                fdate = CDate(Left(dirName, 4) & "/" & Mid(dirName, 5, 2) & "/" & Right(dirName, 2)) ' eg YYYY/MM/DD

                                If (fdate >= fromDate) And (fdate <= toDate) Then
                                    fromPath = gCHATLOGPATH & "\" & dirName & "\" & uhname
                                    If File.Exists(fromPath) Then

                                        logLen += headerLen
                                        logLen += FileLen(fromPath)

                                    End If

                                End If
                            End If
                        End If
                    Next
                End If

            End If

            ' The registered key is what ViewCentralLog must present; the reply carries the user
            ' text, "admin.csv", the byte total, field 2 of the request and the period. Even an
            ' empty file counts 25 header bytes, so finding any file gives a nonzero size.
            If logLen > 0 Then
                _viewLogRequests.Add(strAry(0) & "|" & period)
                msg = Convert.ToChar(118) & strAry(0) & "^admin.csv^" & logLen & "^" & strAry(2) & "^" & period
                user.Send(msg)
            Else
                user.Send(Convert.ToChar(25)) ' user offline
            End If

            ViewLogRequest = True

        Catch exp As Exception
        End Try

    End Function

    Friend Shared Function IsLogFileName(ByVal name As String) As Boolean
        ' A backslash is no invalid character under Mono, but MONO_IOMAP takes it as a separator.
        Return Not String.IsNullOrEmpty(name) AndAlso
            name.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) < 0 AndAlso name.IndexOf("\"c) < 0 AndAlso
            name <> "." AndAlso name <> ".."
    End Function

    ''' <summary>
    ''' Deletes a local user's chat log files. data is "userKey|period" before the first ";". "A"
    ''' deletes the file from every subfolder. Otherwise period is a month count, and files in dated
    ''' folders on or before now minus that many months are removed. An unknown user deletes
    ''' nothing, yet the result is still True.
    ''' </summary>
    Public Shared Function ClearViewLog(ByVal user As LSUser, ByVal data As String) As Boolean

        Dim strAry() As String = Split(data, ";")(0).Split("|"c)
        Dim uhname As String

        ClearViewLog = False

        Try

            'add validation for user exists or not
            Dim strUser As String = strAry(0)

            'Get the log period
            Dim period As String = strAry(1)

            'Getting LSUser from LSCollection
            Dim toUser As LSUser = LSUserCollection.GetUser(strUser)

            If (toUser IsNot Nothing) Then

                'Getting the file name
                uhname = toUser.User_Name & "@" & toUser.Host_Name & ".csv"

                If Not IsLogFileName(uhname) Then Exit Function

                Dim toPath As String
                Dim logDate, toDate As Date
                Dim dirNames() As DirectoryInfo
                Dim dirName As String

                Dim dirInfo As New DirectoryInfo(gCHATLOGPATH)

                dirNames = dirInfo.GetDirectories()

                ' To delete all logs 
                If (period = "A") Then

                    For Each subdir As DirectoryInfo In dirNames
                        toPath = gCHATLOGPATH & "\" & subdir.Name & "\" & uhname
                        If File.Exists(toPath) Then
                            File.Delete(toPath)
                        End If
                    Next
                Else

                    ' Val of a non-numeric period is 0, so the cutoff is now and every dated
                    ' folder up to today qualifies. For "3" only folders at least three months old
                    ' qualify.
                    toDate = DateAdd("m", -Val(period), Now())
                    For Each subdir As DirectoryInfo In dirNames

                        dirName = subdir.Name
                        If Not IsDate(Left(dirName, 4) & "/" & Mid(dirName, 5, 2) & "/" & Right(dirName, 2)) Then Continue For
                        logDate = CDate(Left(dirName, 4) & "/" & Mid(dirName, 5, 2) & "/" & Right(dirName, 2))
                        ' DateDiff in days at most 0 means the folder's day is not after the
                        ' cutoff day.
                        If (DateDiff("d", toDate, logDate) <= 0) Then
                            toPath = gCHATLOGPATH & "\" & dirName & "\" & uhname
                            If File.Exists(toPath) Then
                                File.Delete(toPath)
                            End If
                        End If

                    Next

                End If

            End If

            ClearViewLog = True

        Catch exp As Exception

        End Try

    End Function

    ''' <summary>
    ''' Streams a chat log over the anonymous connection opened after ViewLogRequest. data is
    ''' "user|period" before the first ";". The request proceeds only if that exact key was
    ''' registered. Each matching daily file is sent as one header frame followed by data frames of
    ''' up to 1019 bytes, all through FPack with one running sequence number starting at 1.
    ''' </summary>
    Public Shared Function ViewCentralLog(ByVal uConnection As OMConnection, ByVal data As String) As Boolean

        Dim str() As String = Split(data, ";")(0).Split("|"c)
        Dim sData() As Byte
        Dim totLen As Int64
        Dim uhname As String
        Dim quote As String = ControlChars.Quote
        Dim i As Integer
        Dim CUser As LSUser
        Dim len As Int64
        ' 1019 bytes of data plus FPack's five header bytes make 1024-byte frames.
        Dim mb_len As Integer = 1019
        Dim pos As Integer

        ViewCentralLog = False

        Try

            'add validation for user exists or not
            Dim strUser As String = str(0)

            Dim period As String = str(1)

            ' A "user@host" text names the file directly; otherwise the user is looked up, and an
            ' unknown one gets "Transfer failed!" and is closed.
            If (InStr(strUser, "@") > 0) Then

                uhname = strUser & ".csv"

            Else
                CUser = LSUserCollection.GetUser(strUser)
                If (CUser Is Nothing) Then
                    uConnection.Send("Transfer failed!")
                    uConnection.CloseConnection()
                    AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                    Return False
                End If

                uhname = CUser.User_Name & "@" & CUser.Host_Name & ".csv"

            End If

            ' Remove both checks and consumes the key, so a second connection with the same
            ' "user|period" fails. With OrElse, an absent key ends the check before the name is
            ' validated.
            If Not _viewLogRequests.Remove(strUser & "|" & period) OrElse Not IsLogFileName(uhname) Then
                uConnection.Send("Transfer failed!")
                uConnection.CloseConnection()
                AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                Return False
            End If

            ' Authentication is granted only after the key and name checks pass.
            uConnection.Authenticated = True

            Dim fromPath As String
            Dim toDate, fromDate, fdate As Date
            Dim dirNames() As DirectoryInfo
            Dim dirName As String

            toDate = CDate(Now().ToString("d"))

            Select Case period
                Case "T"
                    fromDate = DateAdd("d", 0, Now)
                Case "Y"
                    fromDate = DateAdd("d", -1, Now)
                    toDate = CDate(fromDate.ToString("d"))
                Case "7"
                    fromDate = DateAdd("d", -7, Now)
                Case "15"
                    fromDate = DateAdd("d", -15, Now)
                Case "20"
                    fromDate = DateAdd("d", -20, Now)
                Case "25"
                    fromDate = DateAdd("d", -25, Now)
                Case "1"
                    fromDate = DateAdd("m", -1, Now)
                Case "3"
                    fromDate = DateAdd("m", -3, Now)
            End Select
            fromDate = CDate(fromDate.ToString("d"))

            Dim dirInfo As New DirectoryInfo(gCHATLOGPATH)

            dirNames = dirInfo.GetDirectories()

            len = 1
            ' Here every folder holding the file has its name parsed by CDate, even for "All". A
            ' folder name that is not a date throws, and the empty catch ends the stream with a
            ' False result.
            For Each subdir As DirectoryInfo In dirNames
                dirName = subdir.Name
                fromPath = gCHATLOGPATH & "\" & dirName & "\" & uhname

                If Not File.Exists(fromPath) Then Continue For

                fdate = CDate(Left(dirName, 4) & "/" & Mid(dirName, 5, 2) & "/" & Right(dirName, 2))

                If ((fdate >= fromDate) And (fdate <= toDate)) Or (period = "All") Then

                    fromPath = gCHATLOGPATH & "\" & dirName & "\" & uhname
                    Using fileStream As New FileStream(fromPath, FileMode.Open)
                        fileStream.Position = 0

                        ' The header frame is the quoted date "MMM dd,yy" and three quoted blanks
                        ' with CRLF. This is the 25 bytes per file that ViewLogRequest added to
                        ' the announced size.
                        uConnection.Send(FPack(StringToBytes(quote & fdate.ToString("MMM dd,yy") & quote & "," & quote & " " & quote & "," & quote & " " & quote & "," & quote & " " & quote & vbCrLf), len))
                        len += 1

                        Using reader As New BinaryReader(fileStream)

                            ' Get number of bytes in the file
                            totLen = reader.BaseStream.Length

                            ' For example, a 2500-byte file after header frame 1 sends full frames
                            ' 2 and 3 (2500 \ 1019 = 2), then 462 remaining bytes as frame 4. The
                            ' next file starts at 5.
                            For i = 1 To CInt(totLen \ mb_len)

                                sData = reader.ReadBytes(mb_len)

                                uConnection.Send(FPack(sData, len))
                                len += 1

                            Next

                            If ((totLen Mod mb_len) <> 0) Then

                                pos = CInt(totLen Mod mb_len)

                                sData = reader.ReadBytes(pos)

                                uConnection.Send(FPack(sData, len))
                                len += 1

                            End If

                        End Using
                    End Using

                End If

            Next

            ViewCentralLog = True

        Catch exp As Exception

        End Try


    End Function

#End Region

#Region "Functions sending file to Local User"

    ''' <summary>
    ''' Offers a file to users on this link server. data is "^"-separated, with field 1 the name and
    ''' field 2 the length. A FileRouter under fileKey is queued on the sender. Then the raw offer
    ''' goes either to the comma-separated ids in toUserKeys or, for "0", to every listed local
    ''' user. RecipientCount is set to the number of targets.
    ''' </summary>
    Private Shared Sub SendLocalFileRequest(ByVal user As LSUser, ByVal toUserKeys As String, ByVal data() As Byte, ByVal FileSenderLSUserId As String, ByVal fileKey As String, ByVal RequestSenderDelegate As FileRouter.MessageToSender, Optional isValidFilePacket As Boolean = False)

        Dim str() As String
        Dim toUserAry() As String
        Dim userAry() As OM.OMUser.User
        Dim fri As FileRouter
        Dim i As Integer

        Try

            str = Split(BytesToString(data), "^")

            fri = New FileRouter(user, fileKey, RequestSenderDelegate)
            fri.IsValidFilePacket = isValidFilePacket
            fri.LSUserFrom = FileSenderLSUserId
            fri.TempFileName = str(1)
            fri.FileLength = CLng(str(2))
            user.AddFileSendQueue(fri)
            If toUserKeys <> "0" Then

                toUserAry = toUserKeys.Split(","c)
                fri.RecipientCount = toUserAry.Length
                For i = LBound(toUserAry) To UBound(toUserAry)

                    ' An id not in the collection makes GetUser return Nothing. Send then throws,
                    ' the catch logs it, and the remaining ids get nothing.
                    LSUserCollection.GetUser(CInt(toUserAry(i))).Send(data)

                Next
            Else

                userAry = LSUserCollection.GetUsers()
                ' For "0" the count covers every entry of the list, the sender's own included.
                fri.RecipientCount = userAry.Length

                For i = LBound(userAry) To UBound(userAry)

                    userAry(i).Send(data)

                Next

            End If

        Catch exp As Exception
            AppendFile("*** Error in SendLocalFileRequest: " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Handles a local recipient's accept connection. strData is
    ''' "senderUserId|recipientKey|fileKey", and the router is found in the sender's queue. A
    ''' missing router or a started transfer gets "File Transfer Timeout!" and a close. Otherwise
    ''' the connection becomes a recipient of the router and leaves the anonymous table.
    ''' </summary>
    Public Shared Function LocalFile_AcceptResponse(ByVal uConnection As OMConnection, ByVal strData As String) As Boolean

        Dim stringArray = strData.Split("|"c)

        Dim fri As FileRouter = Nothing

        Try

            Dim sRUid As String = stringArray(1)
            Dim fileKey As String = stringArray(2)

            Dim CUser As LSUser = LSUserCollection.GetUser(stringArray(0))

            If (CUser IsNot Nothing) Then
                fri = CUser.GetFileRouter(fileKey)
            End If

            If (fri Is Nothing) Then

                uConnection.Authenticated = False
                uConnection.Send("File Transfer Timeout!")
                CloseAnonymousConnection(uConnection)
                Return False

            End If

            uConnection.Authenticated = True

            If (Not fri.TransferStarted) Then

                Dim user As New LSFileUser() With {
                    .Key = sRUid
                }
                user.setConnection(uConnection)

                fri.AddToUser(user)

                AnonymousConnections.Remove(uConnection.AnonymousConnectionId)

                ' A router without FileName is one created by SendLocalFileRequest, as opposed to
                ' the stored offline files CheckOfflineMsgForLU queues. Only those transfers are
                ' chat-logged here.
                If (String.IsNullOrEmpty(fri.FileName)) Then


                    'only add this log in "From" and "To" person
                    Dim toCUser As LSUser = LSUserCollection.GetUser(CInt(Split(sRUid, "_")(1)))

                    ' The recipient id is the part after "_" of the recipient key, for example 8
                    ' from "3_8". A key without "_" makes the index throw into the catch.
                    If (toCUser IsNot Nothing) Then

                        ' The entry shows TempFileName and the router's FileLength value and is
                        ' written twice: once in the sender's log and once in the recipient's.
                        Dim data1 As String = String.Format("[File: {0} - {1}KB]", fri.TempFileName, fri.FileLength)

                        ThreadPool.QueueUserWorkItem(AddressOf ChatLog, New LogMessage With {
                                                         .UserName = String.Format("{0}@{1}", CUser.User_Name, CUser.Host_Name),
                                                         .FromName = CUser.Display_Name,
                                                         .ToName = toCUser.Display_Name,
                                                         .Message = data1})
                        ThreadPool.QueueUserWorkItem(AddressOf ChatLog, New LogMessage With {
                                                         .UserName = String.Format("{0}@{1}", toCUser.User_Name, toCUser.Host_Name),
                                                         .FromName = CUser.Display_Name,
                                                         .ToName = toCUser.Display_Name,
                                                         .Message = data1})

                    End If

                End If

            Else
                uConnection.Send("File Transfer Timeout!")
                CloseAnonymousConnection(uConnection)
                Return False
            End If

            Return True

        Catch ex As Exception
            AppendFile("*** Error in LocalFile_AcceptResponse: " & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Handles the local sender's data connection. strData is "userId|fileKey" before the first
    ''' ";". FromUser is set and the transfer is marked started, so later accepts for this key get
    ''' "File Transfer Timeout!". The sender is told to begin with ChrW(114) ";".
    ''' </summary>
    Public Shared Function LocalFile_SendStart(ByVal uConnection As OMConnection, ByVal strData As String) As Boolean

        Dim stringArray = Split(strData, ";")(0).Split("|"c)


        Dim fri As FileRouter = Nothing

        Try

            Dim fileKey As String = stringArray(1)

            Dim CUser As LSUser = LSUserCollection.GetUser(stringArray(0))

            If (CUser IsNot Nothing) Then
                fri = CUser.GetFileRouter(fileKey)

            End If

            If (Not fri Is Nothing) Then

                uConnection.Authenticated = True

                Dim user As New LSFileUser()
                user.setConnection(uConnection)
                fri.FromUser = user
                AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                fri.TransferStarted = True


                uConnection.Send(Convert.ToChar(114) & ";")

            Else

                ' An unknown user or key is refused and the connection closed and dropped from the
                ' anonymous table.
                uConnection.Send("Transfer failed!")
                uConnection.CloseConnection()
                AnonymousConnections.Remove(uConnection.AnonymousConnectionId)
                Return False

            End If

            Return True


        Catch ex As Exception
            AppendFile("*** Error in LocalFile_SendStart: " & ex.Message)
        End Try


    End Function

#End Region

#Region "Functions Sending Offline Msg"

    Private Shared Sub Process_OfflineMessage(ByVal offMsg As OfflineMessage)

        Dim sAry() As String
        Dim msg() As Byte
        Dim dest As String
        Dim toCUser As LSUser
        Dim toRUser As RUser
        Dim allRemoteUsers() As OM.OMUser.User
        Dim displayName As String
        Dim isSaved As Boolean
        Dim allUsers() As OM.OMUser.User

        Try

            allUsers = LSUserCollection.GetUsers()
            allRemoteUsers = LSUserCollection.GetRemoteUsers()
            sAry = Split(offMsg.dest, "@")
            ' A dest without "@" has no sAry(1), so the catch logs it and nothing is delivered or
            ' saved.
            dest = sAry(0) & "@" & sAry(1)
            msg = offMsg.msg

            displayName = ""
            If sAry.Length > 2 Then
                displayName = LCase(sAry(2))
            End If

            ' Chat Log
            ChatLog(offMsg.suhname, offMsg.sdname, dest, Split(BytesToString(msg, 1, msg.Length - 1), "^")(0))

            'search local users
            For i As Integer = LBound(allUsers) To UBound(allUsers)

                toCUser = allUsers(i)

                If IsNothing(toCUser) Then
                    Continue For
                End If

                ' The comparison is case-sensitive against the lowercased names Login_Process
                ' stores, so a mixed-case dest does not match a local user.
                If (toCUser.User_Name & "@" & toCUser.Host_Name = dest) Then
                    SendtoUser(toCUser.User_Id, msg)
                    Exit Sub
                End If

            Next

            'search remote users' from csc
            For k As Integer = LBound(allRemoteUsers) To UBound(allRemoteUsers)

                toRUser = allRemoteUsers(k)

                If IsNothing(toRUser) Then Continue For

                If (toRUser.User_Name & "@" & toRUser.Host_Name = dest) Or ((toRUser.L_Id = 0) And (LCase(toRUser.Display_Name) = displayName)) Then
                    ' Entries with L_Id 0 are addressed as "K" plus the user id with the packed
                    ' message. Others are addressed as "L" plus their link server, with the target
                    ' user id framed in by LSPack.
                    If (toRUser.L_Id = 0) Then
                        gCSCon.SendToCS(2, "K" & toRUser.User_Id, EncToByte(msg))
                    Else
                        gCSCon.SendToCS(2, "L" & toRUser.L_Id,
                        EncToByte(LSPack(CStr(toRUser.User_Id), msg)))
                    End If
                    Exit Sub
                End If
            Next

            ' This is reached only when no local or remote user matched. The message is stored
            ' under the full dest, display part included, which GetOfflineUserDirectory later
            ' matches against.
            If Not isSaved Then SaveOfflineMsg(offMsg.dest, msg)

        Catch exp As Exception
            AppendFile("*** Error in Process_OfflineMessage: " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Frames a destination ahead of a message: two bytes of destination length big-endian, the
    ''' destination bytes, then the message. For example, dest "8" and a 10-byte message give 00 01,
    ''' the byte for "8" and the 10 bytes, 13 in all. Lengths or their sum above 65535 throw
    ''' OverflowException in the UInt16 conversions.
    ''' </summary>
    Public Shared Function LSPack(ByVal dest As String, ByVal bmsg() As Byte) As Byte()

        Dim bdest() As Byte = StringToBytes(dest)
        Dim destLen As UInt16 = bdest.Length
        Dim msgLen As UInt16 = bmsg.Length

        ' The upper bound destLen + msgLen + 1 gives destLen + msgLen + 2 elements, room for the
        ' two length bytes.
        Dim bdata(CUShort(destLen + msgLen) + 1) As Byte
        Dim pos As UInt16 = 0

        bdata(pos) = Convert.ToByte((destLen And &HFF00) >> 8)
        pos += 1
        bdata(pos) = Convert.ToByte(destLen And &HFF)
        pos += 1

        Buffer.BlockCopy(bdest, 0, bdata, pos, bdest.Length)
        pos += bdest.Length

        Buffer.BlockCopy(bmsg, 0, bdata, pos, bmsg.Length)
        pos += bmsg.Length

        Return bdata

    End Function

    ''' <summary>
    ''' Stores one offline message as a file named "om" plus a timestamp to the second, inside the
    ''' destination's folder under gOFFLINEPATH. The folder name must pass IsLogFileName. Creation
    ''' and writing happen under _lock.
    ''' </summary>
    Private Shared Sub SaveOfflineMsg(ByVal userNamehostName As String, ByVal msg() As Byte)

        Try
            ' The destination is one folder name, checked as a log file's name is.
            If Not IsLogFileName(userNamehostName) Then Exit Sub

            SyncLock (_lock)

                Dim path As String = gOFFLINEPATH & "\" & userNamehostName

                If Not Directory.Exists(path) Then
                    Directory.CreateDirectory(path)
                End If

                ' Two messages for one destination within the same second get the same name.
                ' OpenWrite reuses the file, and moving Position to its end appends the second
                ' message after the first.
                Using fileStream As FileStream = File.OpenWrite(path & "\om" & Format(Now, "ddMMyyyyhhmmss") & ".txt")

                    fileStream.Position = fileStream.Length
                    fileStream.Write(msg, 0, msg.Length)
                End Using

            End SyncLock

        Catch ex As Exception
            AppendFile("*** Error in SaveOfflineMsg: " & ex.Message)
        End Try

    End Sub

    Public Shared Function GetOfflineUserDirectory(ByVal uhname As String, ByVal dname As String, ByRef path As String) As Boolean

        Dim str() As String
        Dim userDirs() As DirectoryInfo
        Dim dirInfo As DirectoryInfo
        Dim sep As String = "@"
        Dim display_name As String
        Dim userdir As DirectoryInfo

        Try

            uhname = LCase(uhname)
            dname = LCase(dname)

            dirInfo = New DirectoryInfo(gOFFLINEPATH)
            userDirs = dirInfo.GetDirectories()

            For Each userdir In userDirs

                If (InStr(userdir.Name, sep) <= 0) Then
                    Continue For
                End If

                str = Split(userdir.Name, sep)

                display_name = ""
                If (str.Length > 2) Then
                    display_name = LCase(str(2))
                End If

                ' For example, for uhname "bob@pc1", both "bob@pc1" and "bob@pc1@Bob" match on
                ' their first two parts.
                If (LCase(str(0) & sep & str(1)) = uhname) Or
                   ((display_name <> "") And (dname <> "") And (display_name = dname) And
                    ((LCase(str(1)) = "chatserver") Or InStr(uhname, "@chatserver") > 0)) Then

                    path = path & gOFFLINEPATH & "\" & userdir.Name & vbLf
                End If

            Next

            If path = "" Then
                Return False
            End If

            Return True

        Catch ex As Exception
            ' On an exception, such as a missing gOFFLINEPATH, the error is logged and the result
            ' is the default False.
            AppendFile("GetOfflineUserDirectory: " & ex.Message)

        End Try

    End Function

    Private Shared Sub CheckOfflineMsgForLU(ByVal u As LSUser)

        Dim offlinePaths() As String
        Dim fileInfos() As FileInfo
        Dim isMsgPresent As Boolean = False
        Dim dirInfo As DirectoryInfo
        Dim sep As String
        Dim key As String
        Dim fileInfo As FileInfo
        Dim offPath As String
        Dim name As String
        Dim data As String
        Dim fileNameArray() As String
        Dim fri As FileRouter

        Try

            sep = "@"
            name = u.User_Name & sep & u.Host_Name
            offPath = ""

            If Not GetOfflineUserDirectory(name, u.Display_Name, offPath) Then Exit Sub

            ' path ends with LF, so the split leaves a trailing empty entry, which the
            ' Directory.Exists check skips.
            offlinePaths = Split(offPath, vbLf)

            For Each offPath In offlinePaths

                If Not Directory.Exists(offPath) Then Continue For

                If Directory.Exists(offPath & "\File") Then

                    dirInfo = New DirectoryInfo(offPath & "\File")
                    fileInfos = dirInfo.GetFiles("*.*")

                    If fileInfos.Length > 0 Then

                        For Each fileInfo In fileInfos

                            Try

                                Using fileStream As FileStream = fileInfo.OpenRead

                                    ' File name split here , 0 -> File ID - Sender id, 1 -> file type 
                                    fileNameArray = Split(fileInfo.Name, "@D@")

                                    If fileNameArray.Length > 1 Then
                                        isMsgPresent = True

                                        ' The key is "O", the number of files in the folder, "~",
                                        ' L_Id, "~", User_Id and a trailing "0". For example, 2
                                        ' files, link server 3 and user 8 give "O2~3~80". The same
                                        ' key names the router and the offer.
                                        key = "O" & fileInfos.Length & "~" & u.L_Id & "~" & u.User_Id & "0" ' key = O2~2~1010110
                                        fri = New FileRouter(u, key, AddressOf SendOfflineFileToLU)
                                        fri.FileName = offPath & "\File\" & fileInfo.Name
                                        ' The offered file's path is stored in FileName.
                                        ' SendOfflineFileToLU reads it back through the router
                                        ' after the user accepts.
                                        fri.LSUserFrom = u.User_Id
                                        fri.RecipientCount = 1
                                        u.AddFileSendQueue(fri)

                                        ' Stored names split on "@D@" into parts 0 to 3. Type "F"
                                        ' is offered under ChrW(36). Any other type goes under
                                        ' ChrW(39) with the type included as an extra field. Both
                                        ' carry the stream's actual length and the router key.
                                        If (fileNameArray(1) = "F") Then

                                            data = Convert.ToChar(36) & gLINKSERVERID & "_" &
                                                fileNameArray(0) & "^" & fileNameArray(3) & "^" & fileStream.Length & "^" & key & "^" & fileNameArray(2)

                                        Else

                                            data = Convert.ToChar(39) & gLINKSERVERID & "_" & fileNameArray(0) & "^" & fileNameArray(3) & "^" & fileStream.Length & "^" & key & "^^" & fileNameArray(1) & "^" & fileNameArray(2)

                                        End If

                                        SendtoUser(u.User_Id, StringToBytes(data & ";"))

                                    End If

                                End Using

                                ' The method leaves after the first offered file, outside the
                                ' Using, so the stream is closed. Names without "@D@" are skipped
                                ' and, if none qualify, the text messages are delivered instead.
                                If isMsgPresent Then
                                    Exit Sub
                                End If

                            Catch ex As Exception
                                AppendFile("CheckOfflineMsgForLU-File: " & ex.Message)
                            End Try

                        Next

                        If Not isMsgPresent Then
                            SendOfflineMessage(offPath, u)
                        End If

                    Else

                        SendOfflineMessage(offPath, u)

                    End If

                Else

                    SendOfflineMessage(offPath, u)

                End If

            Next

        Catch ex As Exception
            AppendFile("CheckOfflineMsgForLU: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Sends every .txt file in the folder as one packet to the user, chat-logs it, deletes it, and
    ''' finally deletes the folder recursively with everything left in it. The display name is field
    ''' 4 of the first ";" segment when there are fewer than 10 "^" fields, else field 7. Exactly 5
    ''' fields are delivered but not logged.
    ''' </summary>
    Private Shared Sub SendOfflineMessage(ByVal path As String, ByVal u As LSUser)

        Dim fileInfos() As FileInfo
        Dim dirInfo As DirectoryInfo
        Dim fLen As Int64
        Dim bData() As Byte
        Dim displayName As String

        Try

            dirInfo = New DirectoryInfo(path)
            fileInfos = dirInfo.GetFiles("*.txt")

            For Each fileInfo As FileInfo In fileInfos

                ' The stream is opened outside the inner Try and disposed in its Finally, so the
                ' file is no longer open when Delete runs.
                Dim fileStream As FileStream = fileInfo.OpenRead
                Dim offdata() As String

                Try

                    fLen = fileStream.Length

                    If fLen > 0 Then

                        ReDim bData(fLen - 1)
                        fileStream.Read(bData, 0, CInt(fLen))

                        offdata = Split(Split(BytesToString(bData), ";")(0), "^")

                        If offdata.Length < 10 Then

                            ' With fewer than 5 fields this index throws. The exception passes the
                            ' Finally to the outer catch, leaving this and the later files and the
                            ' folder in place.
                            displayName = offdata(4)

                        Else

                            displayName = offdata(7)

                        End If

                        SendtoUser(u.User_Id, bData)

                        'Log Chat
                        If Not offdata.Length = 5 Then

                            ChatLog(u.User_Name & "@" & u.Host_Name, displayName, u.Display_Name, offdata(0))

                        End If

                    End If

                Finally

                    If (fileStream IsNot Nothing) Then
                        fileStream.Dispose()
                    End If
                End Try

                fileInfo.Delete()

            Next

            ' Recursive delete also removes the File subfolder, including files that were skipped
            ' because their names lack "@D@".
            Directory.Delete(path, True)

        Catch ex As Exception
            AppendFile("SendOfflineMessage: " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Functions sending file as offline"

    ''' <summary>
    ''' Stores a file for an offline user. data is "^"-separated: field 1 the file name, field 2 the
    ''' length and field 3 the key. The target is gOFFLINEPATH\toUserKey\File\display@D@name, and an
    ''' earlier file of that name is deleted first. A router holding that path is queued on the
    ''' sender. The sender is then answered with ChrW(38) and the key.
    ''' </summary>
    Private Shared Sub OfflineFileRequest(ByVal user As LSUser, ByVal toUserKey As String, ByVal data() As Byte, ByVal RequestSenderDelegate As FileRouter.MessageToSender)

        Dim str() As String
        Dim fileKey As String
        Dim fri As FileRouter

        Try

            str = BytesToString(data).Split("^"c)
            ' The destination and the stored file each name one folder or file.
            If Not IsLogFileName(toUserKey) OrElse Not IsLogFileName(user.Display_Name & "@D@" & str(1)) Then Exit Sub
            fileKey = str(3)
            ' A name failing IsLogFileName ends the request before any router, folder or file is
            ' created.
            fri = New FileRouter(user, fileKey, RequestSenderDelegate)

            ' sample file key = "O3-5"

            If (Not Directory.Exists(gOFFLINEPATH & "\" & toUserKey & "\File")) Then
                Directory.CreateDirectory(gOFFLINEPATH &
                                          "\" & toUserKey & "\File")
            End If

            fri.LSUserFrom = user.User_Id

            ' remove the previous file
            File.Delete(gOFFLINEPATH & "\" & toUserKey & "\File\" & user.Display_Name &
                     "@D@" & str(1))

            ' This path is what the upload fills. Its name later splits on "@D@" and "@" in
            ' CheckOfflineMsgForLU and SendOfflineFileToLU.
            fri.FileName = gOFFLINEPATH & "\" & toUserKey & "\File\" & user.Display_Name &
                     "@D@" & str(1)

            fri.FileLength = CLng(str(2))
            user.AddFileSendQueue(fri)

            user.Send(Convert.ToChar(38) & fileKey)

        Catch exp As Exception
            AppendFile("*** Error in OfflineFileRequest: " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Callback for routers queued by CheckOfflineMsgForLU. On accept, the file is sent to the
    ''' recipient (dest is that user's id) in 1019-byte frames numbered from 1. The file is then
    ''' deleted and the delivery chat-logged. A missing user, router or file sends nothing and keeps
    ''' the file. On reject, CheckOfflineMsgForLU runs again for s, so the next stored item is
    ''' offered.
    ''' </summary>
    Private Shared Function SendOfflineFileToLU(ByVal s As OMUser.User, ByVal from As OMUser.User, ByVal dest As String, ByVal fileKey As String, ByVal trans_event As FileRouter.Transfer_Event) As Boolean
        Dim filePath As String
        Dim cannotSend As Boolean
        Dim totLen As Int64

        Try
            If trans_event = FileRouter.Transfer_Event.SEND_ACCEPT Then
                Dim fri As FileRouter = Nothing

                Dim toUser As LSUser = LSUserCollection.GetUser(CInt(dest))

                If (toUser Is Nothing) Then
                    cannotSend = True
                End If

                If toUser IsNot Nothing Then fri = toUser.GetFileRouter(fileKey)

                If fri Is Nothing Then
                    cannotSend = True
                End If

                ' Without a router filePath stays Nothing; File.Exists then returns False, so
                ' cannotSend is already set.
                If fri IsNot Nothing Then filePath = fri.FileName

                If Not File.Exists(filePath) Then
                    cannotSend = True
                End If

                If cannotSend Then Exit Function

                Dim sData() As Byte, i As Int64, remLen As Integer
                Dim mb_len As Integer = 1019
                Dim pos As Int64 = 1

                Try
                    Using fileStream As New FileStream(filePath, FileMode.Open)
                        fileStream.Position = 0
                        Using reader As New BinaryReader(fileStream)
                            totLen = reader.BaseStream.Length
                            ' For a 2500-byte file this sends frames 1 and 2 of 1019 bytes and
                            ' then frame 3 with 462.
                            For i = 1 To totLen \ mb_len

                                sData = reader.ReadBytes(mb_len)
                                fri.sendtoSingleUser(
                                    FPack(sData, pos))
                                pos += 1

                            Next
                            If ((totLen Mod mb_len) <> 0) Then

                                remLen = CInt(totLen Mod mb_len)

                                sData = reader.ReadBytes(remLen)
                                fri.sendtoSingleUser(
                                    FPack(sData, pos))
                            End If
                        End Using
                    End Using
                Catch exp As Exception
                    ' The file stays for the next offer.
                    Exit Function
                End Try

                ' The file is deleted before the log entry is built, so a failure below still
                ' leaves it deleted.
                If (File.Exists(filePath)) Then
                    File.Delete(filePath)
                End If

                ' The stored name is split on "@": part 0 serves as the sender name and part 6 as
                ' the file name. A name with fewer parts throws into the outer catch, and no log
                ' entry is written.
                Dim fileData As String() = Split(System.IO.Path.GetFileName(filePath), "@")

                Dim msg As String = String.Format("[File: {0} - {1}KB]", fileData(6), totLen)
                ThreadPool.QueueUserWorkItem(
                    AddressOf ChatLog, New LogMessage With {
                        .UserName = String.Format("{0}@{1}", toUser.User_Name, toUser.Host_Name),
                        .FromName = fileData(0),
                        .ToName = toUser.Display_Name,
                        .Message = msg})

            ElseIf trans_event = FileRouter.Transfer_Event.SEND_REJECT Then
                '********************* check for offline message
                CheckOfflineMsgForLU(CType(s, LSUser))
            End If


        Catch exp As Exception
            AppendFile("*** Error in SendOfflineFileToLU: " & exp.Message)
        End Try
    End Function

    ''' <summary>
    ''' Cancels an offline file. A key containing "|" belongs to a transfer held elsewhere and is
    ''' forwarded to the central server at d with ChrW(124). A local key deletes the router's stored
    ''' file and removes the router. CheckOfflineMsgForLU then offers the next item. An unknown
    ''' local key does nothing.
    ''' </summary>
    Private Shared Sub OfflineFileCancel(ByVal u As LSUser, ByVal msg As String, ByVal d As String)

        Dim tempfri As FileRouter

        Try

            If InStr(msg, "|") > 0 Then

                gCSCon.SendToCS(5, d, Convert.ToChar(124) & msg)

            Else

                tempfri = u.GetFileRouter(msg)

                If (tempfri Is Nothing) Then Exit Sub

                ' The stored file is deleted before the router is dropped. An exception here is
                ' logged, and the router stays queued.
                File.Delete(tempfri.FileName)
                u.RemoveFileSendQueue(msg)

                ' check offline files for user
                CheckOfflineMsgForLU(u)


            End If

        Catch exp As Exception
            AppendFile("*** Error in OfflineFileCancel: " & exp.Message)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Reissues every local user's key after gLINKSERVERID may have changed. The first pass sets
    ''' L_Id, rewrites Details field 12 to the new "L_Id_User_Id", keeping fields 0 to 11, and sends
    ''' ChrW(4) with the key. Only after every Details is updated does the second pass send each
    ''' user the others' Details under ChrW(12).
    ''' </summary>
    Public Shared Sub ReSendUserstoAll()

        Dim i As Integer
        Dim details As String
        Dim user As LSUser
        Dim detail() As String
        Dim userAr() As OM.OMUser.User = LSUserCollection.GetUsers()

        Try
            For i = 0 To UBound(userAr)

                user = userAr(i)
                If (user Is Nothing) Then Continue For

                user.L_Id = gLINKSERVERID

                detail = Split(user.Details, "^")

                ' Details with fewer than 12 fields makes Join throw, and the catch ends both
                ' passes for all remaining users.
                user.Details = String.Join("^", detail, 0, 12) & "^" & user.L_Id & "_" & user.User_Id

                user.Send(Convert.ToChar(4) & user.L_Id & "_" & user.User_Id)

            Next

            For i = 0 To UBound(userAr)

                user = userAr(i)
                If (user Is Nothing) Then Continue For

                details = Collect_Local_Users(user.User_Id)

                If (details <> "") Then
                    user.Send(Convert.ToChar(12) & details)
                End If

            Next

        Catch exp As Exception
            AppendFile("*** Error in ReSendUserstoAll: " & exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Carries flag 17's arguments to Process_OfflineMessage on the pool thread: the raw
    ''' destination, the message bytes, the sender as "user@host" and the sender's display name.
    ''' </summary>
    Private Class OfflineMessage

        Public dest As String
        Public msg() As Byte
        Public suhname As String
        Public sdname As String
        Public Sub New(ByVal d As String, ByVal m() As Byte, ByVal uhname As String, ByVal dname As String)
            Me.dest = d
            Me.msg = m
            Me.suhname = uhname
            Me.sdname = dname
        End Sub

    End Class

End Class
