Partial Module Module1
    Private ReadOnly logLock As New Object()

    ''' <summary>
    ''' Appends the time and the message as one UTF-8 line to the log beside config.json. The timer's
    ''' and the socket's threads both write here, so the lock keeps them apart.
    ''' </summary>
    Public Sub write_log(msg As String)
        SyncLock logLock
            IO.File.AppendAllText("D:\stk\cashreport.log", Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & msg & vbCrLf, Text.Encoding.UTF8)
        End SyncLock
    End Sub
End Module
