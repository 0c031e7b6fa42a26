' Adds a user's profile fields on top of OMUser.User: names, e-mail, host, group, file-transfer
' data, a target socket typed as Object, filter settings and details. Each property only reads or
' writes its backing field. The receive, disconnect and send overrides have empty bodies, so for
' this type arriving bytes, disconnects and sends do nothing. LSUserCollection.GetRemoteUser casts
' the users it finds to this type.
Imports System.Text
Imports System.Collections
Imports OM
Imports OM.OMCommon
Imports OM.OMSockets

Public Class RUser
    Inherits OMUser.User

    Private _userName As String
    Private _email As String
    Private _hostName As String
    Private _displayName As String
    Private _groupName As String
    Private _bolFile As Boolean
    ''' <summary>
    ''' Each instance gets its own table, and the Files setter can replace it with another table or
    ''' with Nothing.
    ''' </summary>
    Private _files As New Hashtable
    Private _toUserSocket As Object
    Private _filterType As String
    Private _filterUsers As String
    Private _details As String
    ''' <summary>
    ''' SplitData refills this buffer with the text after the last ";".
    ''' </summary>
    Private _receivedData As New StringBuilder

    Public Property User_Name() As String
        Get
            Return _userName
        End Get
        Set(ByVal Value As String)
            _userName = Value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            _email = Value
        End Set
    End Property
    Public Property Host_Name() As String
        Get
            Return _hostName
        End Get
        Set(ByVal Value As String)
            _hostName = Value
        End Set
    End Property
    Public Property Display_Name() As String
        Get
            Return _displayName
        End Get
        Set(ByVal Value As String)
            _displayName = Value
        End Set
    End Property

    Public Property Group_Name() As String
        Get
            Return _groupName
        End Get
        Set(ByVal Value As String)
            _groupName = Value
        End Set
    End Property
    Public Property bolFile() As Boolean
        Get
            Return _bolFile
        End Get
        Set(ByVal Value As Boolean)
            _bolFile = Value
        End Set
    End Property
    Public Property Files() As Hashtable
        Get
            Return _files
        End Get
        Set(ByVal Value As Hashtable)
            _files = Value
        End Set
    End Property
    Public Property ToUserSocket() As Object
        Get
            Return _toUserSocket
        End Get
        Set(ByVal Value As Object)
            _toUserSocket = Value
        End Set
    End Property

    Public Property FilterType() As String
        Get
            Return _filterType
        End Get
        Set(ByVal Value As String)
            _filterType = Value
        End Set
    End Property
    Public Property FilterUsers() As String
        Get
            Return _filterUsers
        End Get
        Set(ByVal Value As String)
            _filterUsers = Value
        End Set
    End Property
    Public Property Details() As String
        Get
            Return _details
        End Get
        Set(ByVal Value As String)
            _details = Value
        End Set
    End Property

    Protected Overloads Overrides Sub OnReceived(ByVal s As OMConnection, ByVal b As Byte())

    End Sub

    Protected Overloads Overrides Sub onDisconnected(ByVal s As OMConnection, ByVal e As System.EventArgs)

    End Sub

    Overrides Sub Send(ByVal b As Byte())

    End Sub

    ''' <summary>
    ''' Logs the raw text, splits it on ";" and resets _receivedData once for each ";" found. After
    ''' the loop, i equals UBound, so only the last piece (the text after the final ";") is
    ''' appended. For "a;b;c" the buffer ends as "c". For "abc", with no ";", the loop does not run
    ''' and "abc" is added to whatever the buffer already held. Errors are only logged.
    ''' </summary>
    Private Sub SplitData(ByVal strData As String)
        Try
            AppendFile(strData + vbCrLf)
            Dim strEvents() As String
            Dim i As Integer
            strEvents = Split(strData, ";")
            For i = 0 To UBound(strEvents) - 1
                _receivedData = New StringBuilder
            Next i
            _receivedData.Append(strEvents(i))
        Catch ex As Exception
            AppendFile("*** Error in Split_Data: " + ex.Message)
        End Try
    End Sub

End Class
