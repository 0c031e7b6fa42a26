''' <summary>
''' The server's state, read from ls.cfg at start or given by the chat server, and its chat log.
''' </summary>
Public Module modCommon
    Public gOFFLINEPATH As String = Environment.CurrentDirectory
    Public gLINKSERVERID As Long
    Public gNETWORKADDR As String = ""
    Public gCOMPANYID As Long
    Public gCOMPANYNAME As String = ""
    Public gOMREGID As String = ""
    Public gCHATLOG As Boolean
    Public gCHATLOGPATH As String = ""
    Public gSTANDALONESERVER As Boolean
    Public gCSLINK As Boolean
    Public gCSCONNECTED As Boolean
    Public gCSCon As CSConnection
    Public gPack As Packet
    Public gMyPack As Packet
    Public gTrace As Boolean
    Public gUSERID As Long

    Private ReadOnly _logLock As New Object

    ''' <summary>
    ''' One message, for ChatLog through the thread pool.
    ''' </summary>
    Public Class LogMessage
        Public UserName As String
        Public FromName As String
        Public ToName As String
        Public Message As String
    End Class

    Public Sub ChatLog(ByVal lm As LogMessage)
        ChatLog(lm.UserName, lm.FromName, lm.ToName, lm.Message)
    End Sub

    ''' <summary>
    ''' Adds a line to user@host's log of today, &lt;ChatLogPath&gt;\yyyyMMdd\&lt;user@host&gt;.csv: the
    ''' time, sender, recipient and message, each quoted. Nothing is written while logging is off.
    ''' </summary>
    Public Sub ChatLog(ByVal userAtHost As String, ByVal fromName As String, ByVal toName As String, ByVal message As String)
        If Not gCHATLOG Then Exit Sub
        Try
            Dim folder As String = Path.Combine(gCHATLOGPATH, Now.ToString("yyyyMMdd"))
            Dim line As String = String.Join(",", {Now.ToString("HH:mm:ss"), fromName, toName, message}.Select(Function(v) """" & Replace(v, """", """""") & """"))
            SyncLock _logLock
                Directory.CreateDirectory(folder)
                File.AppendAllText(Path.Combine(folder, userAtHost & ".csv"), line & vbCrLf, Text.Encoding.GetEncoding("ISO-8859-1"))
            End SyncLock
        Catch ex As Exception
            AppendFile("*** Error in ChatLog: " & ex.Message)
        End Try
    End Sub

    Public Sub Write_Msg(ByVal text As String)
        Console.WriteLine(text)
    End Sub
End Module
