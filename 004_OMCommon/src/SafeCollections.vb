Namespace OMCommon
    ''' <summary>
    ''' A list that any thread may change.
    ''' </summary>
    Public Class SafeList(Of T)
        ''' <summary>
        ''' Every member locks on this private list, so each call is atomic on its own, but a
        ''' sequence of calls, such as a check and then an Add, is not.
        ''' </summary>
        Private ReadOnly _list As New List(Of T)

        Public Sub Add(ByVal item As T)
            SyncLock _list
                _list.Add(item)
            End SyncLock
        End Sub

        ''' <summary>
        ''' True when the item was there.
        ''' </summary>
        Public Function Remove(ByVal item As T) As Boolean
            SyncLock _list
                ' Returning from inside SyncLock still releases the lock. List.Remove drops only
                ' the first equal item, so an item added twice needs two calls to go.
                Return _list.Remove(item)
            End SyncLock
        End Function
    End Class

    ''' <summary>
    ''' A dictionary that any thread may change. Removing a missing key is no error; reading one
    ''' throws. Values and Copy are snapshots.
    ''' </summary>
    Public Class SafeDictionary(Of TKey, TValue)
        ''' <summary>
        ''' As with SafeList, each member locks this private dictionary. Between a ContainsKey and a
        ''' read of Item, another thread may still remove the key.
        ''' </summary>
        Private ReadOnly _dict As New Dictionary(Of TKey, TValue)

        Public Function ContainsKey(ByVal key As TKey) As Boolean
            SyncLock _dict
                Return _dict.ContainsKey(key)
            End SyncLock
        End Function

        Public Sub Add(ByVal key As TKey, ByVal value As TValue)
            SyncLock _dict
                ' Assigning through the indexer instead of calling Dictionary.Add means a second
                ' Add with the same key replaces the value instead of throwing.
                _dict(key) = value
            End SyncLock
        End Sub

        Public Sub Remove(ByVal key As TKey)
            SyncLock _dict
                _dict.Remove(key)
            End SyncLock
        End Sub

        Default Public ReadOnly Property Item(ByVal key As TKey) As TValue
            Get
                SyncLock _dict
                    ' A missing key throws KeyNotFoundException here.
                    Return _dict(key)
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                SyncLock _dict
                    Return _dict.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Values As List(Of TValue)
            Get
                ' Each read builds a new list, so reading Values inside a loop copies the whole
                ' dictionary every time.
                Return Copy()
            End Get
        End Property

        Public Sub Clear()
            SyncLock _dict
                _dict.Clear()
            End SyncLock
        End Sub

        Public Function Copy() As List(Of TValue)
            SyncLock _dict
                ' The copy is taken under the lock, so callers may iterate it while other threads
                ' add or remove entries.
                Return New List(Of TValue)(_dict.Values)
            End SyncLock
        End Function
    End Class
End Namespace
