Namespace Global.OM.OMLS.OMClientSockets
    ''' <summary>
    ''' A connection this server opened to another server. It works as a WinSocket over the
    ''' connected socket and reports each message it sends with Sent.
    ''' </summary>
    Public Class WinClientSocket
        Inherits OM.OMSockets.WinSocket

        Public Event Sent(ByVal s As OM.OMSockets.OMConnection, ByVal length As Integer)

        Public Sub New(ByVal connected As Socket, ByVal processAnonymousData As OM.OMSockets.OMConnection.ProcessAnonymousDataDeligate)
            MyBase.New(connected, processAnonymousData, New OM.BufferManagement.BufferPool(64 * 1024, 1, 1))
        End Sub

        Public Overrides Sub Send(ByVal m As OM.OMCommon.Message)
            MyBase.Send(m)
            RaiseEvent Sent(Me, m.Length)
        End Sub
    End Class
End Namespace
