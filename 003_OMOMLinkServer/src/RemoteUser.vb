' Plain data holder with the same profile fields as RUser plus two Long identifiers, L_Id and
' User_Id. It has no base class and no connection handling, and each property simply reads or
' writes its backing field.
Imports System
Imports System.Collections
Imports OM
Imports OM.OMCommon


Public Class RemoteUser
    Private mL_Id As Long
    Private mUser_Id As Long
    Private mUser_Name As String
    Private mEmail As String
    Private mDisplay_Name As String
    Private mGroup_Name As String
    Private mHost_Name As String
    ''' <summary>
    ''' Set to False explicitly. The Long fields start at 0 and the string fields stay Nothing until
    ''' assigned.
    ''' </summary>
    Private mbolFile As Boolean = False
    ''' <summary>
    ''' Typed Object, so any socket or connection type can be stored here and callers must cast it
    ''' back.
    ''' </summary>
    Private mToUserSocket As Object
    ''' <summary>
    ''' Created per instance, so Files is never Nothing unless a caller assigns Nothing. The setter
    ''' replaces the table rather than copying entries into it.
    ''' </summary>
    Private mFiles As New Hashtable
    Private mFilterType As String
    Private mFilterUsers As String
    Private mDetails As String

#Region "Properties"
    ''' <summary>
    ''' Neither identifier has checks, so any Long, including 0 or a negative value, is accepted and
    ''' stored as given.
    ''' </summary>
    Public Property L_Id() As Long
        Get
            Return mL_Id
        End Get
        Set(ByVal Value As Long)
            mL_Id = Value
        End Set
    End Property
    Public Property User_Id() As Long
        Get
            Return mUser_Id
        End Get
        Set(ByVal Value As Long)
            mUser_Id = Value
        End Set
    End Property
    Public Property User_Name() As String
        Get
            Return mUser_Name
        End Get
        Set(ByVal Value As String)
            mUser_Name = Value
        End Set
    End Property
    Public Property Email() As String
        Get
            Return mEmail
        End Get
        Set(ByVal Value As String)
            mEmail = Value
        End Set
    End Property
    Public Property Host_Name() As String
        Get
            Return mHost_Name
        End Get
        Set(ByVal Value As String)
            mHost_Name = Value
        End Set
    End Property
    Public Property Display_Name() As String
        Get
            Return mDisplay_Name
        End Get
        Set(ByVal Value As String)
            mDisplay_Name = Value
        End Set
    End Property

    Public Property Group_Name() As String
        Get
            Return mGroup_Name
        End Get
        Set(ByVal Value As String)
            mGroup_Name = Value
        End Set
    End Property
    Public Property bolFile() As Boolean
        Get
            Return mbolFile
        End Get
        Set(ByVal Value As Boolean)
            mbolFile = Value
        End Set
    End Property
    Public Property Files() As Hashtable
        Get
            Return mFiles
        End Get
        Set(ByVal Value As Hashtable)
            mFiles = Value
        End Set
    End Property
    Public Property ToUserSocket() As Object
        Get
            Return mToUserSocket
        End Get
        Set(ByVal Value As Object)
            mToUserSocket = Value
        End Set
    End Property

    Public Property FilterType() As String
        Get
            Return mFilterType
        End Get
        Set(ByVal Value As String)
            mFilterType = Value
        End Set
    End Property
    Public Property FilterUsers() As String
        Get
            Return mFilterUsers
        End Get
        Set(ByVal Value As String)
            mFilterUsers = Value
        End Set
    End Property
    Public Property Details() As String
        Get
            Return mDetails
        End Get
        Set(ByVal Value As String)
            mDetails = Value
        End Set
    End Property


#End Region
End Class
