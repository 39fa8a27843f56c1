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

    ''' <summary>
    ''' Reads the settings and the customer file, connects the socket and the database, and sets the
    ''' timer going. A failure is logged, and the window still opens.
    ''' </summary>
    Public Sub StartReporting()
        Try
            Dim config As AppConfig = LoadConfig()
            intervalMs = config.intervalMs
            xip = config.xip
            xsqlserver = config.xsqlserver
            xsqldata = config.xsqldata
            xpass_net = config.xpass_net
            write_log("⚙️ Settings read: every " & intervalMs & " ms to " & config.serverUrl)

            get_inf()
            write_log("👤 Customer " & customerCode & " " & customerName & ", company " & companyCode & " " & companyName & ", PC " & pcNumber & ", program " & prg)

            ConnectSocket()

            db = New ADODB.Connection
            db.Open("Provider=SQLOLEDB;Data Source=" & xip & "\" & xsqlserver & ";Initial Catalog=" & xsqldata & ";User ID=sa;Password=" & get_pass(xpass_net).pass_)
            write_log("🗄️ Database " & xsqldata & " on " & xip & " opened")

            aTimer = New System.Timers.Timer(intervalMs)
            AddHandler aTimer.Elapsed, AddressOf OnTimedEvent
            aTimer.Enabled = True
            write_log("⏱️ Timer started")
        Catch ex As Exception
            write_log("❌ Start: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each interval: registers the customer, then sends each vault row's changed fields.
    ''' </summary>
    Private Sub OnTimedEvent(sender As Object, e As System.Timers.ElapsedEventArgs)
        Try
            write_log(CheckAndInsertRecords(prg, get_pass(xpass_net).pass_))

            Dim xr1 As New ADODB.Recordset
            xr1.Open("SELECT * FROM cash_report", db)
            Do While Not xr1.EOF
                code_cash = xr1.Fields("code_cash").Value
                name_cash = xr1.Fields("name_cash").Value
                Dim changed As List(Of FieldData) = GetChangedFields(xr1)
                If changed.Count > 0 Then
                    write_log(CheckCashIS(code_cash, name_cash, prg))
                    write_log(SendCashRep(changed, code_cash))
                End If
                xr1.MoveNext()
            Loop
            xr1.Close()
        Catch ex As Exception
            write_log("❌ Report: " & ex.Message)
        End Try
    End Sub
End Module
