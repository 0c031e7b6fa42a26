Namespace Global.OM.OMUser
    ''' <summary>
    ''' A party of the server: a logged-in user, a file connection, a remote user or the chat
    ''' server link. It routes its connection's events to OnReceived and onDisconnected, and
    ''' queues the file transfers it owns by FileKey.
    ''' </summary>
    Public MustInherit Class User
        Public Event Received(ByVal s As User, ByVal b() As Byte)
        Public Event Disconnected(ByVal s As User, ByVal e As EventArgs)

        Protected _userConnection As OMConnection
        Private ReadOnly _fileSendQueue As New SafeDictionary(Of String, FileRouter)
        Private _closeDelay As Integer

        Public Property Id As Long
        Public Property Key As String
        Public Property L_Id As Long
        Public Property User_Id As Long

        Public Sub setConnection(ByVal c As OMConnection)
            _userConnection = c
            AddHandler c.Received, AddressOf OnReceived
            AddHandler c.Disconnected, AddressOf onDisconnected
        End Sub

        Protected MustOverride Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)
        Protected MustOverride Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        Public MustOverride Sub Send(ByVal b() As Byte)

        Protected Sub RaiseEvent_Received(ByVal u As User, ByVal b() As Byte)
            RaiseEvent Received(u, b)
        End Sub

        Protected Sub RaiseEvent_Disconnected(ByVal u As User, ByVal e As EventArgs)
            RaiseEvent Disconnected(u, e)
        End Sub

        Public Sub CloseConnection()
            If _userConnection IsNot Nothing Then _userConnection.CloseConnection()
        End Sub

        Public Function isConnected() As Boolean
            Return _userConnection IsNot Nothing AndAlso _userConnection.isConnected()
        End Function

        ''' <summary>
        ''' True once the user's own connection has closed. A user with none, such as a remote
        ''' user, has not left.
        ''' </summary>
        Public Function HasLeft() As Boolean
            Return _userConnection IsNot Nothing AndAlso Not _userConnection.isConnected()
        End Function

        ''' <summary>
        ''' Gives what was last sent time to leave before Dispose closes the connection: a second,
        ''' or five when extended.
        ''' </summary>
        Public Sub ExtendTimeOut(ByVal extend As Boolean)
            _closeDelay = If(extend, 5000, 1000)
        End Sub

        ''' <summary>
        ''' Drops the user's transfers and its connection, which no longer reports to this user.
        ''' </summary>
        Public Sub Dispose()
            For Each fr As FileRouter In _fileSendQueue.Copy()
                fr.CloseTransfer(True)
            Next
            Dim c As OMConnection = _userConnection
            If c Is Nothing Then Exit Sub
            RemoveHandler c.Received, AddressOf OnReceived
            RemoveHandler c.Disconnected, AddressOf onDisconnected
            If _closeDelay = 0 Then
                c.CloseConnection()
            Else
                Tasks.Task.Delay(_closeDelay).ContinueWith(Sub(t) c.CloseConnection())
            End If
        End Sub

        Public Sub AddFileSendQueue(ByVal fr As FileRouter)
            _fileSendQueue.Add(fr.FileKey, fr)
        End Sub

        ''' <summary>
        ''' Drops a queued transfer, which then waits for no one any more.
        ''' </summary>
        Public Sub RemoveFileSendQueue(ByVal key As String)
            Dim fr As FileRouter = GetFileRouter(key)
            _fileSendQueue.Remove(key)
            If fr IsNot Nothing Then fr.CloseTransfer(False)
        End Sub

        Public Function GetFileRouter(ByVal key As String) As FileRouter
            If Not _fileSendQueue.ContainsKey(key) Then Return Nothing
            Return _fileSendQueue(key)
        End Function
    End Class
End Namespace
