' Sends JSON requests to a socket.io server and blocks for up to three seconds waiting for a
' check_response event. ConnectSocket must run first: it opens the connection from config and
' registers the handler that fills LastResponse and signals ResponseEvent. Each request resets the
' event, emits, and then waits. On a timeout it records an owed reply, so that the stray answer is
' dropped when it arrives later. CheckCashIS stores the vault, program and record id that
' SendCashRep then reuses, so CheckCashIS must be called first.
Imports SocketIoLibrary
Imports Newtonsoft.Json

Module ModuleSocket
    Private client As New SocketClient()
    ''' <summary>
    ''' All requests share this event and LastResponse, so only one request may wait at a time. A
    ''' check_response sets it unless it is the late answer of a request that timed out.
    ''' </summary>
    Private ReadOnly ResponseEvent As New Threading.ManualResetEvent(False)
    Private LastResponse As String = String.Empty
    ''' <summary>
    ''' Answers still due to requests that timed out on the connection LateOn. The server answers in
    ''' turn, so the next answers there are theirs; a new connection gets none of them.
    ''' </summary>
    Private LateReplies As Integer
    Private LateOn As String
    Public IsConnected As Boolean = False


    ' الاتصال الأولي
    Public Sub ConnectSocket()
        Try
            ' The config is read again from disk on each connect.
            client.ConnectAsync(LoadConfig().serverUrl).GetAwaiter().GetResult()
            IsConnected = True
            write_log("✅ Connected to server")

            ' The handler is added only after a successful connect, and a failed connect leaves
            ' IsConnected False.
            client.On("check_response", Sub(response)
                                            write_log("📩 Response received: " & response)
                                            SyncLock ResponseEvent
                                                ' For example, two timed-out requests on connection
                                                ' A leave LateReplies at 2, so the next two answers
                                                ' on A are discarded and the third one wakes the
                                                ' waiter.
                                                If LateReplies > 0 AndAlso LateOn = client.Id Then
                                                    LateReplies -= 1
                                                Else
                                                    LastResponse = response
                                                    ResponseEvent.Set()
                                                End If
                                            End SyncLock
                                        End Sub)
        Catch ex As Exception
            write_log("❌ Connection error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Notes that a request sent on the connection sentOn timed out, unless its answer came just now.
    ''' </summary>
    Private Sub ExpectLateAnswer(sentOn As String)
        SyncLock ResponseEvent
            ' If the event is already signalled, the reply arrived between the timeout and this
            ' lock, so nothing is owed.
            If ResponseEvent.WaitOne(0) Then Return
            ' Answers owed on an earlier connection will not arrive on this one, so the count
            ' starts again from zero.
            If LateOn <> sentOn Then LateReplies = 0
            LateOn = sentOn
            LateReplies += 1
        End SyncLock
    End Sub

    Public Function CheckAndInsertRecords(prg As Integer, pass As String) As String
        Try
            ' Only this request checks the connection flag; the two cash requests emit whether or
            ' not the socket is connected.
            If IsConnected Then
                Dim obj = New With {
             .customerCode = customerCode,
             .customerName = customerName,
             .companyCode = companyCode,
             .companyName = companyName,
             .pass = pass,
             .pcNumber = pcNumber,
             .pcName = pcName,
             .prg_id = prg
         }

                Dim json As String = JsonConvert.SerializeObject(obj)
                write_log("➡️ Sending: check_and_insert_records")

                ' Resetting before emitting stops an earlier signal from being taken as the reply
                ' to this request.
                ResponseEvent.Reset()
                ' The id is captured before the emit, so a timeout is charged to the connection
                ' the request actually went out on.
                Dim sentOn = client.Id
                client.EmitAsync("check_and_insert_records", json)

                If ResponseEvent.WaitOne(3000) Then
                    Return LastResponse
                Else
                    ExpectLateAnswer(sentOn)
                    Return "Timeout waiting for response"
                End If
            End If
            Return "Socket not connected"
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' These are set by CheckCashIS and read by SendCashRep, so a report carries the record of the
    ''' most recent check.
    ''' </summary>
    Private cash_code As Integer
    Private cash_name As String
    Private record_id As String
    Private prg_ As Integer
    Public Function CheckCashIS(vaultCode As Integer,
                             vaultName As String,
                             prg As Integer) As String

        cash_code = vaultCode
        cash_name = vaultName
        prg_ = prg
        ' The values are joined with no separator; for example, vault 5, company 12, customer 300
        ' and program 2 give "5123002".
        record_id = vaultCode & companyCode & customerCode & prg
        Dim obj = New With {
            .cash_code = cash_code,
            .customerCode = customerCode,
            .vaultCode = vaultCode,
            .vaultName = vaultName,
            .companyCode = companyCode,
            .record_id = record_id,
            .prg_id = prg_
        }

        Dim json As String = JsonConvert.SerializeObject(obj)
        write_log("➡️ Sending (check_cash): " & json)

        ResponseEvent.Reset()
        Dim sentOn = client.Id
        client.EmitAsync("check_cash", json)

        If ResponseEvent.WaitOne(3000) Then
            Return LastResponse
        Else
            ExpectLateAnswer(sentOn)
            Return "⏰ Timeout waiting for response"
        End If
    End Function

    ''' <summary>
    ''' Uses prg_ and record_id from the last CheckCashIS call; before any such call they hold 0 and
    ''' Nothing.
    ''' </summary>
    Public Function SendCashRep(fd As Object, cash_codes As Integer) As String
        Dim obj = New With {
            .cash_code = cash_codes,
            .companyCode = companyCode,
            .customerCode = customerCode,
            .prg_id = prg_,
            .fd = fd,
            .record_id = record_id
        }

        Dim json As String = JsonConvert.SerializeObject(obj)
        write_log("➡️ Sending (send_cash_rep): " & json)

        ResponseEvent.Reset()
        Dim sentOn = client.Id
        client.EmitAsync("send_cash_rep", json)

        If ResponseEvent.WaitOne(3000) Then
            Return LastResponse
        Else
            ExpectLateAnswer(sentOn)
            Return "⏰ Timeout waiting for response"
        End If
    End Function

End Module
