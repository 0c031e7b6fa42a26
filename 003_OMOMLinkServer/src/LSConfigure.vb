''' <summary>
''' The chat-server link's settings, read from ls.cfg at start.
''' </summary>
Public Class LSConfigure
    Public Shared Server As String = ""
    Public Shared LicenseKey As String = ""
    Public Shared EncryptType As String = ""
    Public Shared CustomEncryptKey As String = ""
    Public Shared UseProxy As Boolean
    Public Shared ProxyServer As String = ""
    Public Shared ProxyPort As Integer
    Public Shared ProxyUname As String = ""
    Public Shared ProxyPwd As String = ""

    ''' <summary>
    ''' True for the custom (C) and shared (S) encryption types.
    ''' </summary>
    Public Shared ReadOnly Property NeedEncrypt As Boolean
        Get
            Return EncryptType IsNot Nothing AndAlso (EncryptType.Trim() = "C" OrElse EncryptType.Trim() = "S")
        End Get
    End Property
End Class
