Public Class Constants
    ''' <summary>
    ''' The port that chat clients connect to.
    ''' </summary>
    Public Const LINK_SERVER_PORT As Integer = 14100
    ''' <summary>
    ''' The chat server's port, where CSServer names none (CSServer is host or host:port).
    ''' </summary>
    Public Const CHAT_SERVER_PORT As Integer = 14101
    ''' <summary>
    ''' Ready chat-server file connections kept in CSFileUserPool.
    ''' </summary>
    Public Const gMAX_POOL_CONNECTIONS As Integer = 5
End Class
