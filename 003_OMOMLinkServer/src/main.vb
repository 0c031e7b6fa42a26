' Console entry point that starts MainListener and ends its listening on Ctrl+C.
Imports OM.OMCommon
Imports OM.OMLS
Imports OM.OMUser
Imports OM.OMSockets

Public Class main

    Public Sub Start()

        MainListener.Start()

    End Sub

    Public Sub StopServer()

        MainListener.EndListen()
    End Sub

    ''' <summary>
    ''' The program's start: runs the server until Ctrl+C stops it.
    ''' </summary>
    Public Shared Sub Main()
        Dim server As New main
        AddHandler Console.CancelKeyPress, Sub(sender, e)
                                               ' Cancelling the default Ctrl+C termination lets
                                               ' StopServer end listening, while the main thread's
                                               ' endless sleep keeps the process alive.
                                               e.Cancel = True
                                               server.StopServer()
                                           End Sub
        server.Start()
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Class
