Namespace OMCommon
    ''' <summary>
    ''' One block of bytes to send or just received. Offset counts what has been sent already.
    ''' </summary>
    Public Class Message
        Public Buffer() As Byte
        Public Length As Integer
        Public Offset As Integer

        Public Sub New(ByVal size As Integer)
            ReDim Buffer(size - 1)
            Length = size
        End Sub

        Public Sub New(ByVal b() As Byte)
            Buffer = b
            Length = b.Length
        End Sub

        Public Sub New(ByVal s As String)
            Me.New(Func.StringToBytes(s))
        End Sub

        Public ReadOnly Property Remaining As Integer
            Get
                Return Length - Offset
            End Get
        End Property
    End Class
End Namespace
