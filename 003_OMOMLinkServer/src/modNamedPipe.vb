''' <summary>
''' The Windows named-pipe calls behind the status pipe. Where there is no kernel32 they throw,
''' and MainListener prints that and goes on.
''' </summary>
Public Module modNamedPipe
    ''' <summary>
    ''' Handles come back and are passed on as Integer. lpSecurityAttributes is an IntPtr, where
    ''' IntPtr.Zero asks for the default security.
    ''' </summary>
    Public Declare Function CreateNamedPipe Lib "kernel32" Alias "CreateNamedPipeA" (ByVal lpName As String, ByVal dwOpenMode As Integer, ByVal dwPipeMode As Integer, ByVal nMaxInstances As Integer, ByVal nOutBufferSize As Integer, ByVal nInBufferSize As Integer, ByVal nDefaultTimeOut As Integer, ByVal lpSecurityAttributes As IntPtr) As Integer
    Public Declare Function ConnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function ReadFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Integer, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function WriteFile Lib "kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer
    ''' <summary>
    ''' On a pipe, this waits until the client has read what was written, so data is not lost by a
    ''' disconnect that follows.
    ''' </summary>
    Public Declare Function FlushFileBuffers Lib "kernel32" (ByVal hFile As Integer) As Integer
    ''' <summary>
    ''' Ends the client's session so that the same handle can take ConnectNamedPipe again.
    ''' </summary>
    Public Declare Function DisconnectNamedPipe Lib "kernel32" (ByVal hNamedPipe As Integer) As Integer
End Module
