Namespace Global.OM.OMUser
    ''' <summary>
    ''' One file on its way from a sender to its recipients, queued on its owner under FileKey.
    ''' Recipients join with AddToUser; once RecipientCount have joined, or WaitInerval has passed
    ''' with at least one, the owner is told to go through MessageToSender (SEND_ACCEPT, or
    ''' File_Send_Init when the sender's connection is already there); with none, SEND_REJECT and
    ''' File_Transfer_Cancel. What FromUser then sends is relayed to the recipients, or written to
    ''' FileName when there is one. The transfer closes when FileLength bytes have passed or the
    ''' sender leaves; a sender that leaves early aborts it.
    ''' </summary>
    Public Class FileRouter
        Public Enum Transfer_Event
            SEND_ACCEPT
            SEND_REJECT
            File_Send_Init
            File_Transfer_Cancel
        End Enum

        Public Delegate Function MessageToSender(ByVal s As User, ByVal from As User, ByVal dest As String, ByVal fileKey As String, ByVal e As Transfer_Event) As Boolean

        Protected _fromUser As User
        Protected _toUsers As New Dictionary(Of String, User)
        Private ReadOnly _owner As User
        Private ReadOnly _fileKey As String
        Private ReadOnly _messageToSender As MessageToSender
        Private ReadOnly _waitTimer As Timer
        Private _waitInterval As Integer = 20000
        Private _answered As Boolean
        Private _closed As Boolean
        Private _file As FileStream
        Private _passed As Long

        Public Property IsValidFilePacket As Boolean
        Public Property FileName As String
        Public Property LSUserFrom As String
        Public Property RecipientCount As Integer
        Public Property TempFileName As String
        Public Property FileLength As Long
        Public Property TempToUserKey As String
        Public Property TransferStarted As Boolean

        Public Sub New(ByVal u As User, ByVal fileKey As String, ByVal d As MessageToSender)
            _owner = u
            _fileKey = fileKey
            _messageToSender = d
            _waitTimer = New Timer(AddressOf WaitEnded, Nothing, _waitInterval, Timeout.Infinite)
        End Sub

        Public ReadOnly Property FileKey As String
            Get
                Return _fileKey
            End Get
        End Property

        ''' <summary>
        ''' Milliseconds the recipients have to accept, counted from when it is set.
        ''' </summary>
        Public Property WaitInerval As Integer
            Get
                Return _waitInterval
            End Get
            Set(ByVal value As Integer)
                _waitInterval = value
                _waitTimer.Change(value, Timeout.Infinite)
            End Set
        End Property

        Public Property FromUser As User
            Get
                Return _fromUser
            End Get
            Set(ByVal value As User)
                _fromUser = value
                AddHandler value.Received, AddressOf FromUser_Received
                AddHandler value.Disconnected, AddressOf FromUser_Disconnected
            End Set
        End Property

        Public Sub AddToUser(ByVal u As User)
            SyncLock _toUsers
                _toUsers(u.Key) = u
            End SyncLock
            If _toUsers.Count >= RecipientCount Then Answer(True)
        End Sub

        Private Sub WaitEnded(ByVal state As Object)
            ' A file with no recipients asked for (an offline file) waits for its sender alone.
            If RecipientCount > 0 Then Answer(_toUsers.Count > 0)
        End Sub

        Private Sub Answer(ByVal accepted As Boolean)
            SyncLock _toUsers
                ' An owner who has left is told nothing.
                If _answered OrElse _closed OrElse TransferStarted OrElse _owner.HasLeft() Then Exit Sub
                _answered = True
            End SyncLock
            _waitTimer.Change(Timeout.Infinite, Timeout.Infinite)
            If accepted Then
                _messageToSender(_owner, _fromUser, LSUserFrom, FileKey, If(_fromUser Is Nothing, Transfer_Event.SEND_ACCEPT, Transfer_Event.File_Send_Init))
            Else
                CloseTransfer(True)
                _messageToSender(_owner, _fromUser, LSUserFrom, FileKey, Transfer_Event.SEND_REJECT)
                _messageToSender(_owner, _fromUser, LSUserFrom, FileKey, Transfer_Event.File_Transfer_Cancel)
            End If
        End Sub

        Private Sub FromUser_Received(ByVal s As User, ByVal b() As Byte)
            SyncLock _toUsers
                If _closed Then Exit Sub
                If String.IsNullOrEmpty(FileName) Then
                    For Each u As User In _toUsers.Values
                        u.Send(b)
                    Next
                Else
                    If _file Is Nothing Then _file = New FileStream(FileName, FileMode.Create)
                    _file.Write(b, 0, b.Length)
                End If
                _passed += b.Length
            End SyncLock
            If FileLength > 0 AndAlso _passed >= FileLength Then CloseTransfer(False)
        End Sub

        Private Sub FromUser_Disconnected(ByVal s As User, ByVal e As EventArgs)
            CloseTransfer(_passed < FileLength)
        End Sub

        ''' <summary>
        ''' Sends to the one recipient of a stored file or log.
        ''' </summary>
        Public Sub sendtoSingleUser(ByVal b() As Byte)
            For Each u As User In _toUsers.Values
                u.Send(b)
                Exit For
            Next
        End Sub

        ''' <summary>
        ''' Takes the transfer off its owner's queue. An abort also closes every connection of it
        ''' and drops a partly written file.
        ''' </summary>
        Public Sub CloseTransfer(ByVal abort As Boolean)
            SyncLock _toUsers
                If _closed Then Exit Sub
                _closed = True
                If _file IsNot Nothing Then _file.Dispose()
            End SyncLock
            _waitTimer.Dispose()
            If _owner.GetFileRouter(FileKey) Is Me Then _owner.RemoveFileSendQueue(FileKey)
            If Not abort Then Exit Sub
            If _file IsNot Nothing Then File.Delete(FileName)
            If _fromUser IsNot Nothing Then _fromUser.CloseConnection()
            For Each u As User In _toUsers.Values
                u.CloseConnection()
            Next
        End Sub
    End Class
End Namespace
