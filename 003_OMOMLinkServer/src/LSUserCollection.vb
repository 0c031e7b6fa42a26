Imports System.Collections
Imports OM.OMCommon
Imports OM.OMUser
Imports OM.OMSockets

''' <summary>
''' Shared map from each connection to its user, the part of LSUserCollection keyed by
''' connection. Init must run before Add or Remove, because SyncLock on Nothing throws.
''' </summary>
Partial Public Class LSUserCollection

    Private Shared _userCollection As Hashtable

    Public Shared Sub Add(ByVal s As OMConnection, ByVal u As User)
        SyncLock _userCollection
            ' A duplicate connection is ignored, and the first user stored for it is kept.
            If _userCollection.ContainsKey(s) = False Then
                _userCollection.Add(s, u)
            End If
        End SyncLock
    End Sub

    Public Shared Sub Remove(ByVal s As OMConnection)
        SyncLock _userCollection
            If _userCollection.ContainsKey(s) Then
                _userCollection.Remove(s)
            End If
        End SyncLock
    End Sub
    Public Shared Function GetUser(ByVal s As OMConnection) As User
        If _userCollection IsNot Nothing Then
            If _userCollection.ContainsKey(s) Then
                Return CType(_userCollection.Item(s), User)
            End If
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first user with this Id in Hashtable order. That user must be an RUser for the
    ''' cast to succeed.
    ''' </summary>
    Public Shared Function GetRemoteUser(ByVal id As Long) As RUser
        If _userCollection IsNot Nothing Then
            SyncLock _userCollection
                For Each r As User In _userCollection.Values
                    If r.Id = id Then
                        Return CType(r, RUser)
                    End If
                Next
            End SyncLock
        End If
        Return Nothing
    End Function

End Class
