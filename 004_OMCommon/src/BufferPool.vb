Namespace BufferManagement
    ''' <summary>
    ''' A block of pooled memory. Dispose gives it back to its pool.
    ''' </summary>
    Public Interface IBuffer
        Inherits IDisposable
        ReadOnly Property Size As Integer
        ReadOnly Property IsDisposed As Boolean
        Function GetSegments() As IList(Of ArraySegment(Of Byte))
        Sub CopyTo(ByVal dest() As Byte, ByVal offset As Integer, ByVal count As Integer)
    End Interface

    ''' <summary>
    ''' Hands out blocks cut from large slabs, so that receive buffers do not each take a new
    ''' array. New(slabSize, initialSlabs, slabsPerGrowth): slabs of slabSize bytes, initialSlabs
    ''' of them at once, and slabsPerGrowth more whenever they are used up. Blocks given back are
    ''' reused for any request they are large enough for; a request larger than a slab gets an
    ''' array of its own.
    ''' </summary>
    Public Class BufferPool
        Private ReadOnly _slabSize As Integer
        Private ReadOnly _slabsPerGrowth As Integer
        Private ReadOnly _slabs As New Queue(Of Byte())
        Private ReadOnly _free As New List(Of ArraySegment(Of Byte))
        Private _slab() As Byte
        Private _slabUsed As Integer

        Public Sub New(ByVal slabSize As Integer, ByVal initialSlabs As Integer, ByVal slabsPerGrowth As Integer)
            _slabSize = slabSize
            _slabsPerGrowth = Math.Max(1, slabsPerGrowth)
            For i As Integer = 1 To initialSlabs
                _slabs.Enqueue(New Byte(slabSize - 1) {})
            Next
        End Sub

        Public Function GetBuffer(ByVal size As Integer) As IBuffer
            SyncLock _free
                For i As Integer = 0 To _free.Count - 1
                    If _free(i).Count >= size Then
                        Dim seg = _free(i)
                        _free.RemoveAt(i)
                        Return New PooledBuffer(Me, seg)
                    End If
                Next
                If size > _slabSize Then Return New PooledBuffer(Me, New ArraySegment(Of Byte)(New Byte(size - 1) {}))
                If _slab Is Nothing OrElse _slabUsed + size > _slabSize Then
                    If _slabs.Count = 0 Then
                        For i As Integer = 1 To _slabsPerGrowth
                            _slabs.Enqueue(New Byte(_slabSize - 1) {})
                        Next
                    End If
                    _slab = _slabs.Dequeue()
                    _slabUsed = 0
                End If
                _slabUsed += size
                Return New PooledBuffer(Me, New ArraySegment(Of Byte)(_slab, _slabUsed - size, size))
            End SyncLock
        End Function

        Private Sub GiveBack(ByVal seg As ArraySegment(Of Byte))
            SyncLock _free
                _free.Add(seg)
            End SyncLock
        End Sub

        Private Class PooledBuffer
            Implements IBuffer

            Private ReadOnly _pool As BufferPool
            Private ReadOnly _seg As ArraySegment(Of Byte)
            Private _disposed As Boolean

            Public Sub New(ByVal pool As BufferPool, ByVal seg As ArraySegment(Of Byte))
                _pool = pool
                _seg = seg
            End Sub

            Public ReadOnly Property Size As Integer Implements IBuffer.Size
                Get
                    Return _seg.Count
                End Get
            End Property

            Public ReadOnly Property IsDisposed As Boolean Implements IBuffer.IsDisposed
                Get
                    Return _disposed
                End Get
            End Property

            Public Function GetSegments() As IList(Of ArraySegment(Of Byte)) Implements IBuffer.GetSegments
                Return New List(Of ArraySegment(Of Byte)) From {_seg}
            End Function

            Public Sub CopyTo(ByVal dest() As Byte, ByVal offset As Integer, ByVal count As Integer) Implements IBuffer.CopyTo
                Buffer.BlockCopy(_seg.Array, _seg.Offset, dest, offset, count)
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                SyncLock Me
                    If _disposed Then Return
                    _disposed = True
                End SyncLock
                _pool.GiveBack(_seg)
            End Sub
        End Class
    End Class
End Namespace
