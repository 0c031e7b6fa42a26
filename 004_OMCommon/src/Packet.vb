Namespace OMCommon
    ''' <summary>
    ''' The packet encoding of the chat-server link and of the company encryption. The data is
    ''' XORed with a key stream drawn from SHA-256 of the id and key, behind one check byte. An
    ''' UnPack that fails returns a single byte, which callers treat as invalid.
    ''' </summary>
    Public Class Packet
        Private ReadOnly _stream() As Byte

        Public Sub New(ByVal id As String, ByVal key As String)
            Using sha As SHA256 = SHA256.Create()
                _stream = sha.ComputeHash(Encoding.UTF8.GetBytes(id & ChrW(0) & key))
            End Using
        End Sub

        Public Function Pack(ByVal b() As Byte) As Byte()
            Dim r(b.Length) As Byte
            Dim sum As Integer = 0
            For i As Integer = 0 To b.Length - 1
                sum = (sum + b(i)) And 255
                r(i + 1) = b(i) Xor KeyAt(i)
            Next
            r(0) = CByte(sum) Xor _stream(0)
            Return r
        End Function

        Public Function UnPack(ByVal b() As Byte) As Byte()
            If b Is Nothing OrElse b.Length < 2 Then Return New Byte() {0}
            Dim r(b.Length - 2) As Byte
            Dim sum As Integer = 0
            For i As Integer = 0 To r.Length - 1
                r(i) = b(i + 1) Xor KeyAt(i)
                sum = (sum + r(i)) And 255
            Next
            If (CByte(sum) Xor _stream(0)) <> b(0) Then Return New Byte() {0}
            Return r
        End Function

        Private Function KeyAt(ByVal i As Integer) As Byte
            Return _stream(i Mod _stream.Length) Xor CByte((i \ _stream.Length) And 255)
        End Function
    End Class
End Namespace
