''' <summary>
''' Decides whether a client at this address may stay connected.
''' </summary>
Public Delegate Function ValidateDeligate(ByVal ep As IPEndPoint) As Boolean

''' <summary>
''' Accepts clients on one endpoint and hands their data on.
''' </summary>
Public MustInherit Class Listener
    Public MustOverride Sub StartListen(ByVal ipEndPt As IPEndPoint, ByVal processAnonymousData As OMConnection.ProcessAnonymousDataDeligate, Optional ByVal v As ValidateDeligate = Nothing, Optional ByVal ForWeb As Boolean = False)
    Public MustOverride Sub EndListen()
End Class
