Imports BELREDOR.OMCommon
Imports BELREDOR.OMLS
Imports BELREDOR.OMUser
Imports BELREDOR.OMSockets

''' <summary>
''' Start and stop only hand off to the shared listener.
''' </summary>
Public Class main

    Public Sub Start()

        MainListener.Start()

    End Sub

    Public Sub StopServer()

        MainListener.EndListen()
    End Sub

End Class
