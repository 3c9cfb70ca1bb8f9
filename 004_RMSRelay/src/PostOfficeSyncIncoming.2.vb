' Runs the receiving side of one post office sync connection: it greets the peer with a
' POSYNCHELLO prompt, checks its POSYNCLOGON reply, then accepts transaction proposals and their
' data blocks. Bytes arrive through DataIn into a synchronized queue, and a 100 ms timer drains
' that queue, so all parsing and state changes happen in the timer handler. A byte-level parser
' switches between collecting CR-terminated lines and filling a fixed-size block, and the session
' state decides whether a line is a logon or a request. Option Compare Text makes every string
' comparison here case-insensitive, including command names and the password response.
Option Compare Text

Public Class PostOfficeSyncIncoming
    Private Enum PoIncmingStates
        Undefined = 0
        NewConnection = 1
        WaitingForLogon = 2
        WaitingForRequest = 3
        WaitingForTransaction = 4
        EndingConnection = 5
    End Enum

    Private Enum PoIncomingDataState
        GetLine = 0
        GetDataBlock = 1
    End Enum

    Private Const NUL As Byte = 0
    Private Const LF As Byte = 10
    Private Const CR As Byte = 13
    ''' <summary>
    ''' Session stage, which decides how a completed line is routed; it is set by the prompt, logon,
    ''' request and shutdown steps.
    ''' </summary>
    Private enmPoIncomingState As PoIncmingStates = PoIncmingStates.Undefined
    ''' <summary>
    ''' Chooses whether incoming bytes are collected as a text line or copied into bytDataBlock.
    ''' </summary>
    Private enmDataState As PoIncomingDataState = PoIncomingDataState.GetLine
    Private objIncomingStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = Nothing
    Public strConnectionId As String
    Public Timestamp As DateTime
    Private objPoSyncParent As PostOfficeSync
    Private dttSessionStart As DateTime
    Private WithEvents tmrSessionTimer As Timers.Timer
    Private strClientIP As String
    Private strConnectingCallsign As String = ""
    Private strPasswordChallenge As String = ""
    Private WithEvents objIPPort As nsoftware.IPWorks.Ipdaemon
    ''' <summary>
    ''' Synchronized because DataIn enqueues from the network side while the timer handler, on a
    ''' thread-pool thread, dequeues.
    ''' </summary>
    Private queDataInput As System.Collections.Queue = Collections.Queue.Synchronized(New Queue(32000, 2))
    ''' <summary>
    ''' Collects the current line; it is reset only by StartReadingRequest, not after each line.
    ''' </summary>
    Private sbdInput As New Text.StringBuilder
    Private intLengthXml As Integer
    Private intLengthPacket As Integer
    Private intLengthMIME As Integer
    Private intBlockSize As Integer
    Private intBlockIndex As Integer
    Private strInputLine As String
    Private bytDataBlock() As Byte
    Private strTransactionID As String
    Private blnStopping As Boolean = False
    Private blnIncomingCompressed As Boolean = False

    ''' <summary>
    ''' Time the current read began; Date.MaxValue means no read is pending, so the timeout test can
    ''' never fire.
    ''' </summary>
    Private dttStartRead As DateTime
    ''' <summary>
    ''' Seconds a pending read may go without new data before the session is ended.
    ''' </summary>
    Private intReadTimeout As Integer = 60

    Public Sub New(parent As PostOfficeSync, argIPPort As nsoftware.IPWorks.Ipdaemon, strNewConnectionId As String, strConnectingIP As String)
        Timestamp = DateTime.UtcNow
        objPoSyncParent = parent
        objIPPort = argIPPort
        strConnectionId = strNewConnectionId
        strClientIP = strConnectingIP
        dttSessionStart = Now.AddMinutes(5)
        ' No read timeout is armed until data or a read request starts one.
        dttStartRead = Date.MaxValue
        enmPoIncomingState = PoIncmingStates.NewConnection

        'Send prompt to connecting station. Their reply will start transaction.
        PoSyncLog("Incoming: -----  Starting incoming connection session. Connecting IP = " & strClientIP & "  -----", False)

        'Set timer so session will be automatically closed if peer doesn't connect within time limit.
        tmrSessionTimer = New Timers.Timer
        AddHandler tmrSessionTimer.Elapsed, AddressOf OnSessionTimer
        ' Start enables the timer, so the Enabled assignment only matters until then; AutoReset
        ' keeps it firing every 100 ms while running.
        tmrSessionTimer.Enabled = False
        tmrSessionTimer.Interval = 100
        tmrSessionTimer.AutoReset = True
        tmrSessionTimer.Start()

        'Send prompt for logon to initiate P2P session.
        PromptForLogon()
    End Sub

    Public Sub TerminateSession()
        Shutdown()
    End Sub

    Private Sub EndSession()
        objPoSyncParent.EndIncomingSession(strConnectionId)
    End Sub

    ''' <summary>
    ''' Sets blnStopping first so any timer tick still in flight exits at once, and clears the
    ''' station's active flag set by a successful logon.
    ''' </summary>
    Private Sub Shutdown()
        blnStopping = True
        enmPoIncomingState = PoIncmingStates.EndingConnection
        If blnPoSyncTrace Then PoSyncLog("Incoming: Beginning to shut down the session with " & strConnectingCallsign, False)
        If Not IsNothing(objIncomingStation) Then
            objIncomingStation.blnIncomingActive = False
        End If
        If Not tmrSessionTimer Is Nothing Then tmrSessionTimer.Stop()
    End Sub

    ''' <summary>
    ''' Only queues the bytes; they are parsed later on the timer thread.
    ''' </summary>
    Public Sub DataIn(bytData() As Byte)
        queDataInput.Enqueue(bytData)
    End Sub

    Private Sub OnSessionTimer(s As Object, e As Timers.ElapsedEventArgs)
        Dim bytInput As Byte()

        If blnStopping Then Exit Sub
        ' Stopping the timer while this handler runs keeps ticks from overlapping, since one pass
        ' can take longer than 100 ms.
        tmrSessionTimer.Stop()

        ' An error in any step ends the session, since the timer stays stopped.
        Try
            If enmPoIncomingState = PoIncmingStates.NewConnection Then
                'Send initial logon prompt.
                PromptForLogon()
            Else
                ' Drains every queued chunk in arrival order before checking the read timeout.
                Do While queDataInput.Count > 0
                    bytInput = queDataInput.Dequeue
                    ProcessInputData(bytInput)
                Loop
            End If
        Catch ex As Exception
            PoSyncLog("Incoming: Exception in session with " & strConnectingCallsign & ": " & ex.Message, False)
            EndSession()
            Exit Sub
        End Try
        ' With the 60 second limit, a read armed at 12:00:00 with no data since ends the session
        ' on the first tick after 12:01:00; otherwise the timer is restarted.
        If dttStartRead < DateTime.UtcNow.AddSeconds(-intReadTimeout) Then
            'Peer is not sending required data. Probably dead link. Terminate session.
            PoSyncLog("Incoming: Timeout while waiting for read from " & strConnectingCallsign, False)
            EndSession()
        Else
            If Not IsNothing(tmrSessionTimer) Then tmrSessionTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Moves to WaitingForLogon in line mode; when a password is configured, a fresh challenge is
    ''' added and kept so ProcessLogon can check the peer's answer.
    ''' </summary>
    Private Sub PromptForLogon()
        Dim strPrompt As String
        strPrompt = "POSYNCHELLO " & PoSyncCallsign("")
        If strPoSynPassword <> "" Then
            strPasswordChallenge = GetRandomChallengePhrase()
            strPrompt &= " " & strPasswordChallenge
        End If
        If blnPoSyncTrace Then PoSyncLog("Incoming: Sending prompt for logon: " & strPrompt, False)
        enmPoIncomingState = PoIncmingStates.WaitingForLogon
        enmDataState = PoIncomingDataState.GetLine
        ' A failed send has already logged and ended the session inside SendLine.
        If Not SendLine(strPrompt) Then
            EndSession()
        End If

    End Sub

    ''' <summary>
    ''' Re-arms the read timeout and returns to line mode for the next request. Clearing the queue
    ''' discards chunks not yet dispatched, while later bytes of the chunk being parsed still go
    ''' through the new state.
    ''' </summary>
    Private Sub StartReadingRequest()
        queDataInput.Clear()
        sbdInput.Length = 0
        dttStartRead = DateTime.UtcNow
        enmDataState = PoIncomingDataState.GetLine
        enmPoIncomingState = PoIncmingStates.WaitingForRequest
    End Sub

    Private Sub StartReadingData(intSize As Integer)
        intBlockSize = intSize
        ' ReDim gives an upper bound of intBlockSize, so the array holds one more element than the
        ' block; completion is detected by the count, not the array length.
        ReDim bytDataBlock(intBlockSize)
        queDataInput.Clear()
        intBlockIndex = 0
        dttStartRead = DateTime.UtcNow
        enmDataState = PoIncomingDataState.GetDataBlock
    End Sub

    ''' <summary>
    ''' Each received chunk refreshes the read time, then every byte is routed by the current data
    ''' state, which may change partway through the chunk.
    ''' </summary>
    Private Sub ProcessInputData(bytInput As Byte())
        Dim bytOneByte As Byte

        dttStartRead = DateTime.UtcNow

        For Each bytOneByte In bytInput
            Select Case enmDataState
                Case PoIncomingDataState.GetLine
                    ' NUL and LF are dropped, CR ends the line, and any other byte becomes one
                    ' character via Chr.
                    If bytOneByte <> NUL And bytOneByte <> LF Then
                        If bytOneByte <> CR Then
                            sbdInput.Append(Chr(bytOneByte))
                        Else
                            'CR is end of line.
                            ProcessInputLine(sbdInput.ToString)
                        End If
                    End If
                Case PoIncomingDataState.GetDataBlock
                    bytDataBlock(intBlockIndex) = bytOneByte
                    intBlockIndex += 1
                    ' For a proposal with packet length 1200, the block completes after the 1200th
                    ' byte, at intBlockIndex 1200.
                    If intBlockIndex = intBlockSize Then
                        'Input data block is completed.
                        dttStartRead = Date.MaxValue
                        If enmPoIncomingState = PoIncmingStates.WaitingForTransaction Then
                            ' The block and the lengths from the TR proposal are passed on
                            ' together; request reading is reset before the reply is sent so a
                            ' fast next request is not discarded by the queue clear.
                            Dim strResponse As String = objPostOfficeSync.ProcessDataBlock(strConnectingCallsign, strClientIP, strTransactionID, bytDataBlock, intLengthPacket, intLengthXml, intLengthMIME, blnIncomingCompressed)
                            StartReadingRequest()
                            If strResponse <> "" Then
                                SendLine(strResponse)
                            End If
                        Else
                            PoSyncLog("Incoming: Unexpected input data block", False)
                        End If
                        ' Leaves only the Select; the loop continues, and any remaining bytes in
                        ' this chunk are parsed as a new request line.
                        Exit Select
                    End If

            End Select
        Next
    End Sub


    ''' <summary>
    ''' Disarms the read timeout while the line is handled; the next read step re-arms it.
    ''' </summary>
    Private Sub ProcessInputLine(strLine As String)
        dttStartRead = Date.MaxValue
        If blnPoSyncTrace Then PoSyncLog("Incoming: Received line " & strLine, False)

        If enmPoIncomingState = PoIncmingStates.WaitingForLogon Then
            ProcessLogon(strLine)
        Else
            ProcessRequest(strLine)
        End If
    End Sub

    Private Sub ProcessLogon(strLogon As String)
        Dim strResponse As String = ""

        If blnPoSyncTrace Then PoSyncLog("Incoming: Received logon request: " & strLogon, False)
        ' "POSYNCLOGON AB1CD xyz" gives the command, the requested callsign and, when a password
        ' is set, the challenge response in the third part.
        Dim aryParts() As String = strLogon.Split(" ")
        If aryParts.Length < 2 OrElse aryParts(0) <> "POSYNCLOGON" Then
            'Invalid logon. End the session.
            PoSyncLog("Incoming: Invalid logon request: " & strLogon & ".  Connecting IP = " & strClientIP, False)
            ' The session stays open in WaitingForLogon, so a further line is again treated as a
            ' logon.
            Exit Sub
        End If

        Dim strRequestedCall As String = aryParts(1).Trim
        ' An empty result means the callsign is not in the known station list; otherwise the known
        ' form of the callsign is used.
        strConnectingCallsign = LookupPoSyncCallsign(strRequestedCall, strClientIP)
        If strConnectingCallsign = "" Then
            'Requesting station is not in our secret list.
            If blnPoSyncOnlyKnown Then
                'Reject sessions from stations not in our list.
                PoSyncLog("Incoming: Rejecting connection from station not in our sync list " & strRequestedCall & ".  Connecting IP = " & strClientIP, False)
                strResponse = "ERROR Connecting station is not in our list of known stations"
            Else
                'Accept connection. Secret list is just a list of special names which may be referred by other stations.
                PoSyncLog("Incoming: Received connection from station not in our sync list " & strRequestedCall & ".  Connecting IP = " & strClientIP, False)
            End If
            ' Unknown stations keep the callsign they asked for, whether or not they are rejected.
            strConnectingCallsign = strRequestedCall
        Else
            If strConnectingCallsign <> strRequestedCall Then
                PoSyncLog("Translated specified callsign " & strRequestedCall & " to known callsign " & strConnectingCallsign, False)
            End If
        End If

        If strResponse = "" And strPoSynPassword <> "" Then 'If password has been set up and no prior error has occurred.
            'Check the password response from connecting station.
            'The connecting station adds a hash of the password using the rule in MakeChallengeResponse()
            Dim strExpectedResponse As String = MakeChallengeResponse(strPasswordChallenge, strPoSynPassword)
            ' A missing third part fails the same way as a wrong one.
            If aryParts.Length < 3 OrElse aryParts(2) <> strExpectedResponse Then
                strResponse = "ERROR Incorrect password received"
            End If
        End If

        If strResponse = "" Then

            'Acknowledge successful logon.
            PoSyncLog("Incoming: Received valid logon from " & strConnectingCallsign & ".  Connecting IP = " & strClientIP, False)
            'Save timestamp of successful logon
            If dicPoSyncStations.ContainsKey(strConnectingCallsign) Then
                objSQLdatabase.UpdateLastIncoming(strConnectingCallsign, DateTime.Now)
                objIncomingStation = dicPoSyncStations(strConnectingCallsign)
                objIncomingStation.blnIncomingActive = True
            End If
            enmPoIncomingState = PoIncmingStates.WaitingForRequest
            ' Reading is reset before OK is sent so the peer's first request, arriving right after
            ' OK, is not cleared from the queue.
            StartReadingRequest()

            SendLine("OK")
        Else
            PoSyncLog("Incoming: " & strResponse & " from " & strConnectingCallsign & ".  Connecting IP = " & strClientIP, False)
            SendLine(strResponse)
            'Delay to allow error message to be transmitted.
            System.Threading.Thread.Sleep(500)
            enmPoIncomingState = PoIncmingStates.EndingConnection
            EndSession()
        End If
    End Sub

    Private Sub ProcessRequest(strRequest As String)
        If strRequest = "" Then Exit Sub 'Ignore the blank request that terminated the login to follow.
        If blnPoSyncTrace Then PoSyncLog("Incoming: Process request: " & strRequest, False)
        Dim aryParts() As String = strRequest.Split(" ")
        ' Matched case-insensitively under Option Compare Text, so "tr" and "bye" are accepted
        ' too.
        Select Case aryParts(0)
            Case "TR"
                'Transaction proposal.
                If aryParts.Count < 6 Then
                    'Invalid transaction request.
                    PoSyncLog("Incoming: Invalid transaction request: " & strRequest, False)
                    EndSession()
                    Exit Sub
                End If
                strTransactionID = aryParts(1)

                'Check whether we've already processed this transaction (transaction may have multiple recipients).
                If objSQLdatabase.PoSyncCheckProcessedTransaction(strTransactionID) Then
                    If blnPoSyncTrace Then PoSyncLog("Incoming: Reject duplicate transaction: " & strTransactionID, False)
                    StartReadingRequest()
                    SendLine("NO")
                    Exit Sub
                Else
                    If blnPoSyncTrace Then PoSyncLog("Incoming: Accept proposal for transaction: " & strTransactionID, False)
                End If
                Dim intPacket, intXml, intMIME As Integer
                Dim blnCompressed As Boolean
                ' "TR abc 1200 800 400 True" passes these checks; Integer.MaxValue is refused
                ' because the block array is allocated one element larger than the packet length.
                If Not Integer.TryParse(aryParts(2), intPacket) OrElse Not Integer.TryParse(aryParts(3), intXml) OrElse
                   Not Integer.TryParse(aryParts(4), intMIME) OrElse Not Boolean.TryParse(aryParts(5), blnCompressed) OrElse
                   intPacket < 0 OrElse intPacket = Integer.MaxValue OrElse intXml < 0 OrElse intMIME < 0 Then
                    'Invalid transaction request.
                    PoSyncLog("Incoming: Invalid transaction request: " & strRequest, False)
                    EndSession()
                    Exit Sub
                End If
                ' The lengths are stored for ProcessDataBlock, and data mode is entered before OK
                ' is sent so bytes following the reply are collected into the block.
                enmPoIncomingState = PoIncmingStates.WaitingForTransaction
                intLengthPacket = intPacket
                intLengthXml = intXml
                intLengthMIME = intMIME
                blnIncomingCompressed = blnCompressed
                StartReadingData(intLengthPacket)
                SendLine("OK")

            Case "BYE"
                EndSession()

            ' An unknown request is only logged; the session stays open.
            Case Else
                PoSyncLog("Incoming: Received unrecognized request type: " & strRequest, False)
        End Select
    End Sub

    ''' <summary>
    ''' Appends CR as the line terminator and sends through the shared daemon by connection id; on
    ''' failure it logs, ends the session and returns False.
    ''' </summary>
    Private Function SendLine(strText As String, Optional blnWaitForReply As Boolean = True) As Boolean
        'Send one line of text to station.
        'If blnWaitForReply, wait for reply.
        Try
            objIPPort.Send(strConnectionId, GetBytes(strText & vbCr))
        Catch
            PoSyncLog("Incoming: Error sending line of data " & Err.Description, False)
            EndSession()
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sends the text without a terminator, then pauses 10 ms after a successful send; failures are
    ''' handled as in SendLine.
    ''' </summary>
    Private Function SendData(strData As String, Optional blnWaitForReply As Boolean = True) As Boolean
        'Send data to station.
        'If blnWaitForReply, wait for reply.
        Try
            objIPPort.Send(strConnectionId, GetBytes(strData))
        Catch
            PoSyncLog("Incoming: Error sending data: " & Err.Description, False)
            EndSession()
            Return False
        End Try
        Threading.Thread.Sleep(10)
        Return True
    End Function

End Class
