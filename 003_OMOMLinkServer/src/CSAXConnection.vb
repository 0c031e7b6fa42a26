Imports OM.OMLS.OMClientSockets

''' <summary>
''' A file connection to the chat server: TO_CS carries a file to it, FROM_CS brings one from
''' it. With Pooling it takes a connection that the chat server has already marked ready from
''' CSFileUserPool, and has MaxCSConnections new ones made ready for later transfers; without
''' one ready it connects by itself. Connected is raised once it can be used.
''' </summary>
Public Class CSAXConnection
    Inherits CSBaseConnection

    Public Enum TransMode
        TO_CS
        FROM_CS
    End Enum

    Public Event Connected(ByVal s As CSAXConnection)
    Public Event OnSent(ByVal sender As User, ByVal length As Integer)

    Public Property TransferMode As TransMode
    Public Property Pooling As Boolean
    Public Property MaxCSConnections As Integer
    Public Property IsValidFilePacket As Boolean
    Private _pooled As CSFileUser

    Public Overrides Function Connect() As Boolean
        If Pooling Then
            _pooled = CSFileUserPool.Pull()
            For i As Integer = 1 To MaxCSConnections
                Dim c As New CSFileUser
                AddHandler c.Connected, Sub(u) c.Authenticated = True
                If c.Connect() Then CSFileUserPool.WaitAndAdd(c)
            Next
            If _pooled IsNot Nothing Then
                AddHandler _pooled.Received, Sub(s, b) RaiseEvent_Received(Me, b)
                AddHandler _pooled.Disconnected, Sub(s, e) RaiseEvent_Disconnected(Me, e)
                AddHandler _pooled.OnSent, Sub(s, length) RaiseEvent OnSent(Me, length)
                RaiseEvent Connected(Me)
                Return True
            End If
        End If
        Return MyBase.Connect()
    End Function

    Protected Overrides Sub ServerConnected(ByVal sender As Object)
        AddHandler CType(sender, WinClientSocket).Sent, Sub(s, length) RaiseEvent OnSent(Me, length)
        _userConnection.Authenticated = True
        RaiseEvent Connected(Me)
    End Sub

    Protected Overrides Sub OnServerErrorConnecttion(ByVal s As Object, ByVal e As EventArgs)
        RaiseEvent_Disconnected(Me, e)
    End Sub

    Protected Overrides Sub OnReceived_Anonymous(ByVal s As OMConnection, ByVal b() As Byte)
        RaiseEvent_Received(Me, b)
    End Sub

    Protected Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b() As Byte)
        RaiseEvent_Received(Me, b)
    End Sub

    Protected Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As EventArgs)
        RaiseEvent_Disconnected(Me, e)
    End Sub

    Public Overrides Sub Send(ByVal b() As Byte)
        If _pooled IsNot Nothing Then
            _pooled.Send(b)
        ElseIf _userConnection IsNot Nothing Then
            _userConnection.Send(b)
        End If
    End Sub

    Public Sub Send_toCS(ByVal b() As Byte)
        Send(b)
    End Sub

    Public Sub Send_toFromCS(ByVal b() As Byte)
        Send(b)
    End Sub
End Class
