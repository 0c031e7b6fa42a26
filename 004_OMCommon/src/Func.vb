Namespace OMCommon
    ''' <summary>
    ''' Helpers shared by the sockets and the link server: the server's log file, frames,
    ''' ISO-8859-1 text (one byte a char) and the compression of batches to the chat server.
    ''' </summary>
    Public Module Func
        Private ReadOnly _latin As Encoding = Encoding.GetEncoding("ISO-8859-1")
        Private ReadOnly _logLock As New Object

        ''' <summary>
        ''' Appends a timestamped line to omls.log in the current directory. A failure to write is
        ''' ignored, since this is where failures are reported.
        ''' </summary>
        Public Sub AppendFile(ByVal text As String)
            Try
                SyncLock _logLock
                    File.AppendAllText(Path.Combine(Environment.CurrentDirectory, "omls.log"), Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & text & vbCrLf)
                End SyncLock
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' A frame: 2-byte big-endian length of flag and data, the flag byte, then the data.
        ''' </summary>
        Public Function SUPack(ByVal cmd As UShort, ByVal s As String) As Byte()
            Dim data() As Byte = StringToBytes(s)
            Dim b(data.Length + 2) As Byte
            b(0) = CByte((data.Length + 1) >> 8)
            b(1) = CByte((data.Length + 1) And 255)
            b(2) = CByte(cmd)
            Buffer.BlockCopy(data, 0, b, 3, data.Length)
            Return b
        End Function

        Public Function StringToBytes(ByVal s As String) As Byte()
            Return _latin.GetBytes(s)
        End Function

        Public Function BytesToString(ByVal b() As Byte) As String
            Return _latin.GetString(b)
        End Function

        Public Function BytesToString(ByVal b() As Byte, ByVal index As Integer, ByVal count As Integer) As String
            Return _latin.GetString(b, index, count)
        End Function

        Public Function Compress(ByVal s As String) As Byte()
            Using ms As New MemoryStream
                Using z As New DeflateStream(ms, CompressionMode.Compress)
                    Dim b() As Byte = StringToBytes(s)
                    z.Write(b, 0, b.Length)
                End Using
                Return ms.ToArray()
            End Using
        End Function

        Public Function Decompress(ByVal b() As Byte) As Byte()
            Using z As New DeflateStream(New MemoryStream(b), CompressionMode.Decompress), ms As New MemoryStream
                z.CopyTo(ms)
                Return ms.ToArray()
            End Using
        End Function
    End Module
End Namespace
