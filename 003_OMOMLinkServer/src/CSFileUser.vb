' Wraps one server-side file connection and re-raises its socket events with itself as the sender,
' so subscribers receive this wrapper rather than the underlying connection. Received bytes and
' disconnects go through the base class's raise helpers, and a successful server connection hooks
' the socket's Sent event before raising Connected. Authentication state and sending both pass
' straight through to _userConnection.
Imports OM.OMSockets
Imports OM.OMCommon
Imports OM.OMUser
Imports OM.OMLS.OMClientSockets

Public Class CSFileUser
    Inherits CSBaseConnection

    Public Event Connected(ByVal s As User)
    Public Event OnSent(ByVal s As User, ByVal length As Integer)

    Private _tag As String

    Public Property Authenticated As Boolean
        Get
            Return _userConnection.Authenticated
        End Get
        Set(value As Boolean)
            _userConnection.Authenticated = value
        End Set
    End Property

    Protected Overrides Sub OnReceived(s As OMConnection, b() As Byte)
        ' kirim ke client
        RaiseEvent_Received(Me, b)
    End Sub

    Protected Overrides Sub OnServerErrorConnecttion(s As Object, e As EventArgs)
    End Sub

    Protected Overrides Sub OnReceived_Anonymous(s As OMConnection, b() As Byte)
    End Sub

    ''' <summary>
    ''' Reports the wrapper, not s, so listeners can cast the sender back to CSFileUser.
    ''' </summary>
    Protected Overrides Sub onDisconnected(s As OMConnection, e As System.EventArgs)
        RaiseEvent_Disconnected(Me, e)
    End Sub

    Protected Overrides Sub ServerConnected(s As Object)
        ' CType throws InvalidCastException if the connected object is not a WinClientSocket.
        Dim cws = CType(s, WinClientSocket)
        ' The Sent hook is attached before Connected is raised, so sends made by Connected
        ' listeners are already reported through OnSent.
        AddHandler cws.Sent, AddressOf onSent_handler

        RaiseEvent Connected(Me)
    End Sub

    Private Sub onSent_handler(s As OMConnection, length As Integer)
        RaiseEvent OnSent(Me, length)
    End Sub

    Public Property Tag As String
        Get
            Return _tag
        End Get
        Set(value As String)
            _tag = value
        End Set
    End Property

    ''' <summary>
    ''' When _userConnection is Nothing the data is dropped without an error.
    ''' </summary>
    Public Overrides Sub Send(bSend() As Byte)
        If Not _userConnection Is Nothing Then
            _userConnection.Send(bSend)
        End If
    End Sub

End Class
