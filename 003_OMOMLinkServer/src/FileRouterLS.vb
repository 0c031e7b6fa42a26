' Routes one file transfer through CS connections on top of FileRouter. A "to CS" connection is
' registered under key "CS" once it connects, and its received data is dispatched by FileName. A
' "from CS" connection becomes FromUser when it connects. AddToConnection_AfterFromConnection
' defers adding a given user until that from-connection exists, using _tempToUser and the
' in-progress flag. Losing the to-CS connection aborts the transfer through CloseTransfer(True).
Imports OM.OMUser
Imports OM.OMCommon

Public Class FileRouterLS
    Inherits FileRouter

    Private _tempToUser As User
    Private _tempToUserKey As String

    Private _connectionInProgress As Boolean = False

    Public ReadOnly Property ConnectionInProgress As Boolean
        Get
            Return _connectionInProgress
        End Get
    End Property

    Public Sub New(ByVal u As User, ByVal filekey As String, ByVal RequestSenderDelegate As MessageToSender)
        MyBase.New(u, filekey, RequestSenderDelegate)
        Me.WaitInerval = 4000
    End Sub

    Public Sub AddToCSFileConnection()

        Dim CStoFileConnection As New CSAXConnection
        CStoFileConnection.TransferMode = CSAXConnection.TransMode.TO_CS
        CStoFileConnection.Key = "CS"
        CStoFileConnection.Pooling = True
        ' Valid file packets are limited to a single CS connection. Otherwise, when FileName is
        ' empty (VB treats a string compared to Nothing with = as ""), every send is acknowledged
        ' back to the from-user through onCSToFileConnection_Sent.
        If IsValidFilePacket Then
            CStoFileConnection.MaxCSConnections = 1
            CStoFileConnection.IsValidFilePacket = True
        Else
            If FileName = Nothing Then
                AddHandler CStoFileConnection.OnSent, AddressOf onCSToFileConnection_Sent
            End If
        End If
        AddHandler CStoFileConnection.Connected, AddressOf onConnectedTo
        AddHandler CStoFileConnection.Disconnected, AddressOf onCSToFileConnection_Disconnected
        CStoFileConnection.Connect()
    End Sub

    Private Sub onConnectedTo(s As CSAXConnection)
        ' The key is set again on the connected object, because File_SendStart_toCS looks the
        ' connection up under "CS".
        s.Key = "CS"
        AddHandler s.Received, AddressOf onCSToFileConnection_Received
        Me.AddToUser(s)
    End Sub

    Public Sub AddFromCSFileConnection()
        Dim CSFromFileConnection As New CSAXConnection
        CSFromFileConnection.TransferMode = CSAXConnection.TransMode.FROM_CS
        CSFromFileConnection.Pooling = True
        If IsValidFilePacket Then
            CSFromFileConnection.MaxCSConnections = 1
            CSFromFileConnection.IsValidFilePacket = True
        End If
        AddHandler CSFromFileConnection.Connected, AddressOf onConnectedFrom
        CSFromFileConnection.Connect()
    End Sub

    Private Sub onConnectedFrom(s As User)
        Me.FromUser = s
        ' The flag limits the deferred add to the first from-connection after
        ' AddToConnection_AfterFromConnection, and it is cleared before adding.
        If _connectionInProgress Then
            _connectionInProgress = False
            AddToUser(_tempToUser)
        End If
    End Sub

    Public Sub File_SendStart_toCS(data() As Byte)
        ' Count > 0 is the only check, so this relies on any to-user present being stored under
        ' "CS".
        If _toUsers.Count > 0 Then
            CType(_toUsers("CS"), CSAXConnection).Send_toCS(data)
        End If
    End Sub

    Public Sub AddToConnection_AfterFromConnection(fuser As User)
        _tempToUser = fuser

        _connectionInProgress = True
        AddFromCSFileConnection()

    End Sub

    ''' <summary>
    ''' connection to CS disconnected...
    ''' This happened when abnormal disconnection to CS (windows forced exit, or blue screen)
    ''' </summary>
    ''' <remarks>
    ''' Abnormal : connection lost, server down,
    ''' Normal : file sent succesfuly...
    ''' </remarks>
    Private Sub onCSToFileConnection_Disconnected()
        'Abnormal disconnect // abort this transfer signal
        CloseTransfer(True)
    End Sub

    Private Sub onCSToFileConnection_Received(sender As User, b() As Byte)
        ' Empty FileName relays the raw bytes. InStr returns 0 when "<D<" is absent, which selects
        ' offline-file delivery. Names that contain it send the central log instead.
        If FileName = "" Then
            ' hanya untuk file konfigurasi
            FromUser.Send(b)
        ElseIf InStr(FileName, "<D<") <= 0 Then
            CSConnection.SendOfflineFileToRemote(LSUserFrom, FileKey)
        Else
            CSConnection.SendCentralLog(LSUserFrom, FileKey)
        End If
    End Sub

    Private Sub onCSToFileConnection_Sent(sender As User, length As Integer)
        ' One acknowledgement goes out per send event: the character with code 121 followed by
        ' ";".
        _fromUser.Send(Func.StringToBytes(Convert.ToChar(121) & ";"))
    End Sub

End Class
