Option Compare Text

''' <summary>
''' Works as a polled state machine. The socket layer pushes raw byte chunks in through DataIn,
''' and a 100 ms timer drains them. Each byte either goes into a CR-terminated command line or
''' is copied into a fixed-length data block, depending on the data state. Handling a line moves
''' the session from logon to request to transaction, and the exit paths call EndSession so the
''' parent can drop the connection.
''' </summary>
Public Class PostOfficeSyncIncoming

    ''' <summary>
    ''' NUL and LF are ignored while reading a line and CR ends it, so a peer may end lines with
    ''' either CR or CR LF.
    ''' </summary>
    Private Const NUL As Byte = &H0
    Private Const LF As Byte = &HA
    Private Const CR As Byte = &HD

    ''' <summary>
    ''' Limit on buffered command-line characters; reaching it drops the connection rather than
    ''' letting the buffer grow without bound.
    ''' </summary>
    Private Const intMaxCommandLineLength As Integer = 4096

    ''' <summary>
    ''' Session phase. A completed line goes to ProcessLogon only in WaitingForLogon; in every
    ''' other phase it is treated as a request.
    ''' </summary>
    Private Enum PoIncmingStates
        Undefined
        NewConnection
        WaitingForLogon
        WaitingForRequest
        WaitingForTransaction
        EndingConnection
    End Enum

    Private enmPoIncomingState As PoIncmingStates = PoIncmingStates.Undefined

    ''' <summary>
    ''' Chooses how ProcessInputData uses each byte. It is re-read for every byte, so a change
    ''' made while handling one line takes effect for the rest of the same received chunk.
    ''' </summary>
    Private Enum PoIncomingDataState
        GetLine
        GetDataBlock
    End Enum

    Private enmDataState As PoIncomingDataState = PoIncomingDataState.GetLine

    ''' <summary>
    ''' Set only when the logged-on callsign is a key in dicPoSyncStations. It stays Nothing for
    ''' accepted unknown stations, which skips both the active flag and the LastIncoming update.
    ''' </summary>
    Private objIncomingStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = Nothing

    Public strConnectionId As String

    Public Timestamp As Date = Date.UtcNow

    Private objPoSyncParent As PostOfficeSync

    Private dttSessionStart As Date ' Connection is automatically dropped when this time is reached
    Private WithEvents tmrSessionTimer As System.Timers.Timer
    Private strClientIP As String

    Private strConnectingCallsign As String = ""
    ''' <summary>
    ''' Random phrase sent with the hello; the logon reply must carry the response derived from
    ''' it and the shared password.
    ''' </summary>
    Private strPasswordChallenge As String = ""

    Private WithEvents objIPPort As nsoftware.IPWorks.Ipdaemon

    ''' <summary>
    ''' Synchronized because DataIn runs on the caller's thread while the timer's Elapsed
    ''' handler dequeues on a thread-pool thread.
    ''' </summary>
    Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))

    ''' <summary>
    ''' Holds the current command line. It is reset only by StartReadingRequest or the
    ''' unrecognized-request branch, not when a CR is seen.
    ''' </summary>
    Private sbdInput As New Text.StringBuilder

    ''' <summary>
    ''' Lengths from the last accepted TR request, passed unchanged to ProcessDataBlock together
    ''' with the received block.
    ''' </summary>
    Private intLengthXml As Integer
    Private intLengthPacket As Integer
    Private intLengthMIME As Integer
    Private intBlockSize As Integer
    ''' <summary>
    ''' Next write position in bytDataBlock; the block is complete when it equals intBlockSize.
    ''' </summary>
    Private intBlockIndex As Integer
    Private strInputLine As String
    Private bytDataBlock() As Byte
    Private strTransactionID As String

    ''' <summary>
    ''' Integer backing field so the stop flag can be read and written with interlocked
    ''' operations from both the timer thread and the caller of TerminateSession.
    ''' </summary>
    Private intStopping As Integer = 0
    Private Property blnStopping As Boolean
        Get
            Return ReadInterlockedBoolean(intStopping)
        End Get
        Set(value As Boolean)
            WriteInterlockedBoolean(intStopping, value)
        End Set
    End Property

    Private blnIncomingCompressed As Boolean = False

    ''' <summary>
    ''' Start of the current read wait. Date.MaxValue switches the read timeout off, so it is
    ''' set to MaxValue while the session is busy with its own processing rather than waiting on
    ''' the peer.
    ''' </summary>
    Private dttStartRead As Date
    ''' <summary>
    ''' Seconds of silence allowed during a read before OnSessionTimer ends the session.
    ''' </summary>
    Private intReadTimeout As Integer = 60
    Public ReadOnly Property ClientIP As String
        Get
            Return strClientIP
        End Get
    End Property

    ''' <summary>
    ''' Sends the hello at once and then relies on the timer to drain incoming data.
    ''' dttStartRead starts at MaxValue, so no read timeout runs until the first chunk arrives.
    ''' </summary>
    Public Sub New(parent As PostOfficeSync, argIPPort As nsoftware.IPWorks.Ipdaemon, strNewConnectionId As String, strConnectingIP As String)
        objPoSyncParent = parent
        objIPPort = argIPPort
        strConnectionId = strNewConnectionId
        strClientIP = strConnectingIP
        dttSessionStart = Now.AddMinutes(5)
        dttStartRead = Date.MaxValue
        enmPoIncomingState = PoIncmingStates.NewConnection
        PoSyncLog($"Incoming: -----  Starting incoming connection session. Connecting IP = {strClientIP}  -----", False)
        tmrSessionTimer = New System.Timers.Timer()
        AddHandler tmrSessionTimer.Elapsed, AddressOf OnSessionTimer
        tmrSessionTimer.Enabled = False
        ' Ticks every 100 ms. OnSessionTimer stops the timer on entry and restarts it on exit,
        ' so two ticks never overlap.
        tmrSessionTimer.Interval = 100
        tmrSessionTimer.AutoReset = True
        tmrSessionTimer.Start()
        PromptForLogon()
    End Sub

    ''' <summary>
    ''' Direct the daemon to terminate this session gracefully
    ''' </summary>
    Public Sub TerminateSession()
        ' Only stops local processing and the timer; unlike EndSession, it does not notify the
        ' parent.
        Shutdown()
    End Sub

    ''' <summary>
    ''' Tell the parent daemon that we are ending this session
    ''' </summary>
    Private Sub EndSession()
        ' Ending the session is handed to the parent, keyed by connection ID; this class does
        ' not close the socket itself.
        objPoSyncParent.EndIncomingSession(strConnectionId)
    End Sub

    ''' <summary>
    ''' Gracefully shut down this class
    ''' </summary>
    Private Sub Shutdown()
        ' Set first so that any later tick returns at its first check without processing more
        ' input.
        blnStopping = True
        enmPoIncomingState = PoIncmingStates.EndingConnection
        If blnPoSyncTrace Then PoSyncLog($"Incoming: Beginning to shut down the session with {strConnectingCallsign}", False)
        If Not IsNothing(objIncomingStation) Then
            ' Clears the station's active flag that ProcessLogon set.
            objIncomingStation.blnIncomingActive = False
        End If
        CloseSessionTimer()
    End Sub

    ''' <summary>
    ''' Close the System.Timers.Timer
    ''' </summary>
    Private Sub CloseSessionTimer()
        ' Each step is guarded separately so that a failure in Stop or RemoveHandler still
        ' lets the timer be disposed and cleared.
        If Not tmrSessionTimer Is Nothing Then
            Try
                tmrSessionTimer.Stop()
            Catch
            End Try
            Try
                RemoveHandler tmrSessionTimer.Elapsed, AddressOf OnSessionTimer
            Catch
            End Try
            Try
                tmrSessionTimer.Dispose()
            Catch
            End Try
            tmrSessionTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Queue an input data block for later processing
    ''' </summary>
    ''' <param name="bytData"></param>
    Public Sub DataIn(bytData As Byte())
        ' Only queues the bytes. Parsing happens on the timer thread, so a chunk waits up to
        ' about one 100 ms tick.
        queDataInput.Enqueue(bytData)
    End Sub

    ''' <summary>
    ''' Timer handler to read data from the queue
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="e"></param>
    Private Sub OnSessionTimer(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' Takes a local copy because Shutdown may set the field to Nothing on another thread
        ' during the tick.
        Dim tmr As System.Timers.Timer = tmrSessionTimer
        If blnStopping OrElse tmr Is Nothing Then Return
        Try : tmr.Stop() : Catch ex As ObjectDisposedException : Dim dispEx As ObjectDisposedException = ex : Return : End Try
        ' An error in any step ends the session, since the timer stays stopped.
        Try
            ' Runs only while the state is still NewConnection. PromptForLogon moves it to
            ' WaitingForLogon, so the hello is normally sent just once, from the constructor.
            If enmPoIncomingState = PoIncmingStates.NewConnection Then
                PromptForLogon()
            Else
                ' Drains every queued chunk in arrival order before the timeout check, so the read
                ' time reflects the latest data.
                While queDataInput.Count > 0
                    ProcessInputData(queDataInput.Dequeue())
                End While
            End If
        Catch ex As Exception
            PoSyncLog($"Incoming: Exception in session with {strConnectingCallsign}: {ex.Message}", False)
            EndSession()
            Return
        End Try

        ' Detect read time out
        If dttStartRead < Date.UtcNow.AddSeconds(-intReadTimeout) Then
            ' For example, a read started at time T times out on the first tick after T plus
            ' 60 seconds. MaxValue is never earlier than the limit, so no timeout fires while
            ' the session is idle.
            PoSyncLog($"Incoming: Timeout while waiting for read from {strConnectingCallsign}", False)
            ' Returns without restarting the timer, so no further ticks run for this session.
            EndSession()
            Return
        End If

        ' Restarts only if the field still holds the same timer; after CloseSessionTimer it is
        ' Nothing and ticking stops for good.
        If tmrSessionTimer Is tmr Then
            Try : tmr.Start() : Catch ex As ObjectDisposedException : Dim dispEx As ObjectDisposedException = ex : End Try
        End If
    End Sub

    ''' <summary>
    ''' Send a prompt for logon
    ''' </summary>
    Private Sub PromptForLogon()
        ' We are waiting for a logon request
        Dim strHello As String = "POSYNCHELLO " & PoSyncCallsign("")
        ' With no configured password the hello carries only the callsign, and ProcessLogon
        ' skips the password check.
        If strPoSynPassword <> "" Then
            ' Challenge with a password
            strPasswordChallenge = GetRandomChallengePhrase()
            strHello &= " " & strPasswordChallenge
        End If
        If blnPoSyncTrace Then PoSyncLog($"Incoming: Sending prompt for logon: {strHello}", False)
        ' The state is set before the hello is sent, so the reply is parsed as a logon.
        enmPoIncomingState = PoIncmingStates.WaitingForLogon
        enmDataState = PoIncomingDataState.GetLine
        ' On a send failure the session is ended rather than left waiting for a logon that
        ' cannot arrive.
        If Not SendLine(strHello) Then
            EndSession()
        End If
    End Sub

    ''' <summary>
    ''' Start looking for a request line
    ''' </summary>
    Private Sub StartReadingRequest()
        ' Throws away any input still queued and any partial line, so each request starts from
        ' an empty buffer; the read timeout restarts now.
        queDataInput.Clear()
        sbdInput.Length = 0
        dttStartRead = Date.UtcNow
        enmDataState = PoIncomingDataState.GetLine
        enmPoIncomingState = PoIncmingStates.WaitingForRequest
    End Sub

    ''' <summary>
    ''' Start looking for the indicated size of data
    ''' </summary>
    ''' <param name="intSize">Size of the data block to look for</param>
    Private Sub StartReadingData(intSize As Integer)
        ' Callers pass intLengthPacket, which ProcessRequest has already checked to be between
        ' 1 and 20971520, so the array size is always positive.
        intBlockSize = intSize
        ReDim bytDataBlock(0 To intBlockSize - 1)
        ' Clearing the queue does not touch the chunk ProcessInputData is currently looping
        ' over; its remaining bytes go straight into this block.
        queDataInput.Clear()
        intBlockIndex = 0
        dttStartRead = Date.UtcNow
        enmDataState = PoIncomingDataState.GetDataBlock
    End Sub

    ''' <summary>
    ''' Process a data input buffer
    ''' </summary>
    ''' <param name="bytInput"></param>
    Private Sub ProcessInputData(bytInput As Byte())
        ' Any received chunk counts as activity and restarts the read timeout.
        dttStartRead = Date.UtcNow
        ' Example: a chunk holding "TR id 10 6 4 False", a CR, then ten bytes. The CR ends the
        ' line, ProcessRequest switches to GetDataBlock, and the ten following bytes in the
        ' same loop fill the block.
        For Each bytOneByte As Byte In bytInput
            Select Case enmDataState
                Case PoIncomingDataState.GetLine
                    ' Get a line of text to work with
                    If Not (bytOneByte = NUL Or bytOneByte = LF) Then
                        ' The line is handed on without the CR; clearing the buffer is left to
                        ' the handlers it reaches.
                        If bytOneByte = CR Then
                            ProcessInputLine(sbdInput.ToString)
                        Else
                            ' The check runs before appending, so at most 4096 characters are
                            ' kept and the 4097th byte that is not a line ending ends the
                            ' session.
                            If sbdInput.Length >= intMaxCommandLineLength Then
                                PoSyncLog($"Incoming: Command line from {strClientIP} exceeded {intMaxCommandLineLength.ToString} characters - disconnecting", False)
                                EndSession()
                                Exit Sub
                            Else
                                ' Chr maps each byte through the system's ANSI code page, so
                                ' lines are handled as single-byte text.
                                sbdInput.Append(Chr(bytOneByte))
                            End If
                        End If
                    End If

                Case PoIncomingDataState.GetDataBlock
                    ' Get a block of data of a specified length

                    bytDataBlock(intBlockIndex) = bytOneByte
                    intBlockIndex += 1
                    If intBlockIndex = intBlockSize Then
                        ' The block is complete, and the timeout is paused while it is
                        ' processed.
                        dttStartRead = Date.MaxValue
                        If enmPoIncomingState = PoIncmingStates.WaitingForTransaction Then
                            ' Process the data block
                            Try
                                ' The block and all three lengths from the TR line go to
                                ' ProcessDataBlock; its returned text, if any, is sent back as
                                ' one reply line.
                                Dim strResponse As String = objPostOfficeSync.ProcessDataBlock(strConnectingCallsign, strClientIP, strTransactionID, bytDataBlock, intLengthPacket, intLengthXml, intLengthMIME, blnIncomingCompressed)
                                ' Switches back to line reading before replying, so any bytes
                                ' after the block in the same chunk are parsed as the next
                                ' request.
                                StartReadingRequest()
                                If strResponse <> "" Then
                                    SendLine(strResponse)
                                End If
                            Catch ex As Exception
                                PoSyncLog($"Incoming: Error processing transaction data block for {strTransactionID}: {ex.Message}", False)
                                EndSession()
                            End Try
                        Else
                            ' A full block outside WaitingForTransaction is only logged; the
                            ' session is not ended.
                            PoSyncLog($"Incoming: Unexpected input data block", False)
                        End If
                    End If

            End Select
        Next
    End Sub

    ''' <summary>
    ''' Process a text line of input
    ''' </summary>
    ''' <param name="strLine"></param>
    Private Sub ProcessInputLine(strLine As String)
        ' The timeout pauses while the line is handled; StartReadingRequest or
        ' StartReadingData restarts it when the next read begins.
        dttStartRead = Date.MaxValue
        If blnPoSyncTrace Then PoSyncLog($"Incoming: Received line {strLine}", False)
        If enmPoIncomingState = PoIncmingStates.WaitingForLogon Then
            ' If we are waiting for logon, assume that this input line is a logon request
            ProcessLogon(strLine)
        Else
            ProcessRequest(strLine)
        End If

    End Sub

    ''' <summary>
    ''' Process a logon request
    ''' </summary>
    ''' <param name="strLogon"></param>
    Private Sub ProcessLogon(strLogon As String)
        Dim strError As String = ""
        If blnPoSyncTrace Then PoSyncLog($"Incoming: Received logon request: {strLogon}", False)
        ' Tokens are split on single spaces, so "POSYNCLOGON CALL RESPONSE" gives three
        ' tokens. Option Compare Text makes the keyword check case-insensitive.
        Dim arrTokens() As String = strLogon.Split({" "c})
        If (arrTokens.Length < 2) OrElse arrTokens(0) <> "POSYNCLOGON" Then
            PoSyncLog($"Incoming: Invalid logon request: {strLogon}.  Connecting IP = {strClientIP}", False)
            ' An invalid logon gets no reply and the state stays WaitingForLogon, so the next
            ' line is again treated as a logon.
            Exit Sub
        End If

        ' See if we know the connecting station.
        Dim strLogonCallsign As String = arrTokens(1).Trim
        ' The lookup uses both the callsign and the client IP. It returns the known callsign,
        ' which may differ from the one given, or an empty string when there is no match.
        strConnectingCallsign = LookupPoSyncCallsign(strLogonCallsign, strClientIP)
        If strConnectingCallsign = "" Then
            ' We don't know about this connecting station, so reject or accept
            If blnPoSyncOnlyKnown Then
                ' We don't want to service connections from unknown stations
                PoSyncLog($"Incoming: Rejecting connection from station not in our sync list {strLogonCallsign}.  Connecting IP = {strClientIP}", False)
                strError = "ERROR Connecting station is not in our list of known stations"
            Else
                PoSyncLog($"Incoming: Received connection from station not in our sync list {strLogonCallsign}.  Connecting IP = {strClientIP}", False)
            End If
            ' Unknown stations continue under the callsign they gave; with blnPoSyncOnlyKnown
            ' set, the error above still ends the session below.
            strConnectingCallsign = strLogonCallsign
        ElseIf strConnectingCallsign <> strLogonCallsign Then
            PoSyncLog($"Translated specified callsign {strLogonCallsign} to known callsign {strConnectingCallsign}", False)
        End If

        ' If we don't already have an error and we are privacy protecting, did they send their password?
        If strError = "" And strPoSynPassword <> "" Then
            ' The expected value is built from this session's challenge and the shared
            ' password. A missing third token counts as a wrong password.
            Dim strExpectedLogonResponse = Globals.MakeChallengeResponse(strPasswordChallenge, Globals.strPoSynPassword)
            If arrTokens.Length < 3 OrElse Not Globals.ConstantTimeEquals(arrTokens(2), strExpectedLogonResponse) Then
                ' Didn't send a correct password
                strError = "ERROR Incorrect password received"
            End If
        End If

        ' All right, do we now accept this connection?
        If strError = "" Then
            'We are accepting this connection
            PoSyncLog($"Incoming: Received valid logon from {strConnectingCallsign}.  Connecting IP = {strClientIP}", False)
            ' Mark this station as connected
            SyncLock objDicPoSyncStationsLock
                ' Only stations already in dicPoSyncStations are marked active; the lock
                ' guards the shared dictionary.
                If dicPoSyncStations.ContainsKey(strConnectingCallsign) Then
                    objIncomingStation = dicPoSyncStations(strConnectingCallsign)
                    objIncomingStation.blnIncomingActive = True
                End If
            End SyncLock
            If Not objIncomingStation Is Nothing AndAlso Not objSQLdatabase Is Nothing Then
                ' Update LastIncoming
                objSQLdatabase.UpdateLastIncoming(strConnectingCallsign, Date.UtcNow)
            End If
            ' And wait for a request
            enmPoIncomingState = PoIncmingStates.WaitingForRequest
            ' Request reading starts before OK is sent, so clearing the queue cannot discard
            ' the peer's first request after the OK.
            StartReadingRequest()
            SendLine("OK")
        Else
            PoSyncLog($"Incoming: {strError} from {strConnectingCallsign}.  Connecting IP = {strClientIP}", False)
            ' The error line is sent before EndSession, so the peer learns why it was refused.
            SendLine(strError)
            enmPoIncomingState = PoIncmingStates.EndingConnection
            EndSession()
        End If

    End Sub

    ''' <summary>
    ''' Process a request line
    ''' </summary>
    ''' <param name="strRequest"></param>
    Private Sub ProcessRequest(strRequest As String)
        ' Should be a processing request
        If strRequest = "" Then Return
        If blnPoSyncTrace Then PoSyncLog($"Incoming: Process request: {strRequest}", False)
        Dim arrTokens As String() = strRequest.Split({" "c})
        Dim strCommand As String = arrTokens(0)
        Select Case strCommand
            ' Option Compare Text makes command matching case-insensitive. A TR line needs six
            ' tokens: TR, transaction ID, packet length, XML length, MIME length and a
            ' compressed flag.
            Case "TR"
                'Transaction request
                If arrTokens.Count < 6 Then
                    PoSyncLog($"Incoming: Invalid transaction request: {strRequest}", False)
                    EndSession()
                    Return
                Else
                    strTransactionID = arrTokens(1)
                    ' The duplicate check needs a database; without one, every transaction is
                    ' accepted as new.
                    If Not (objSQLdatabase Is Nothing) AndAlso objSQLdatabase.PoSyncCheckProcessedTransaction(strTransactionID) Then
                        ' Already processed. Reject it
                        If blnPoSyncTrace Then PoSyncLog($"Incoming: Reject duplicate transaction: {strTransactionID}", False)
                        ' A duplicate is answered NO, and the session stays ready for the next
                        ' request instead of reading the data.
                        StartReadingRequest()
                        SendLine("NO")
                    Else
                        ' Parse and validate all numeric fields and the size limits.
                        Dim intNewLengthPacket As Integer
                        Dim intNewLengthXml As Integer
                        Dim intNewLengthMime As Integer
                        Dim blnCompressed As Boolean
                        ' Worked example: "TR id 10 6 4 False" passes because 6 plus 4 equals
                        ' 10. With True the packet length may differ, for instance 7, because
                        ' only uncompressed packets must equal XML plus MIME. Each length, and
                        ' the XML plus MIME total, is capped at 20971520 bytes, with the sum
                        ' computed in Long.
                        If Not Integer.TryParse(arrTokens(2), intNewLengthPacket) _
                           OrElse Not Integer.TryParse(arrTokens(3), intNewLengthXml) _
                           OrElse Not Integer.TryParse(arrTokens(4), intNewLengthMime) _
                           OrElse Not Boolean.TryParse(arrTokens(5), blnCompressed) _
                           OrElse intNewLengthPacket <= 0 _
                           OrElse intNewLengthXml < 0 _
                           OrElse intNewLengthMime < 0 _
                           OrElse intNewLengthPacket > 20971520 _
                           OrElse intNewLengthXml > 20971520 _
                           OrElse intNewLengthMime > 20971520 _
                           OrElse (CLng(intNewLengthXml) + CLng(intNewLengthMime) > 20971520L) _
                           OrElse (Not blnCompressed AndAlso CLng(intNewLengthXml) + CLng(intNewLengthMime) <> intNewLengthPacket) Then
                            PoSyncLog($"Incoming: Invalid or out-of-range transaction size in request: {strRequest}", False)
                            EndSession()
                            Return
                        End If
                        If blnPoSyncTrace Then PoSyncLog($"Incoming: Accept proposal for transaction: {strTransactionID}", False)
                        ' Sizes are stored only after every check passes, so a rejected
                        ' request never changes the stored values.
                        enmPoIncomingState = PoIncmingStates.WaitingForTransaction
                        intLengthPacket = intNewLengthPacket
                        intLengthXml = intNewLengthXml
                        intLengthMIME = intNewLengthMime
                        blnIncomingCompressed = blnCompressed
                        ' The data state switches before OK is sent, so block bytes arriving
                        ' after the reply are copied as data rather than parsed as a line.
                        StartReadingData(intLengthPacket)
                        SendLine("OK")
                    End If
                End If

            ' BYE gets no reply; the parent is told to end the session.
            Case "BYE"
                'End of session
                EndSession()
            Case Else
                PoSyncLog($"Incoming: Received unrecognized request type: {strRequest}", False)
                ' Clears the buffer that still holds the rejected line, so the next request
                ' starts fresh; the session stays open.
                sbdInput.Clear()

        End Select
    End Sub

    ''' <summary>
    ''' Send data we have prepared
    ''' </summary>
    ''' <param name="strText"></param>
    ''' <param name="blnWaitForReply"></param>
    Private Function SendLine(strText As String, Optional ByVal blnWaitForReply As Boolean = True) As Boolean
        Try
            ' Every outgoing line ends with a single CR, the same terminator the reader here
            ' uses to end incoming lines.
            objIPPort.Send(strConnectionId, GetBytes(strText & vbCr))
        Catch
            PoSyncLog($"Incoming: Error sending line of data {Err.Description}", False)
            EndSession()
            ' A send failure ends the session and returns False.
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Send binary data we have prepared
    ''' </summary>
    ''' <param name="strData"></param>
    ''' <param name="blnWaitForReply"></param>
    ''' <returns></returns>
    Private Function SendData(strData As String, Optional ByVal blnWaitForReply As Boolean = True) As Boolean
        Try
            ' Sends the text as is, with no CR added, unlike SendLine.
            objIPPort.Send(strConnectionId, GetBytes(strData))
        Catch
            PoSyncLog($"Incoming: Error sending data: {Err.Description}", False)
            EndSession()
            Return False
        End Try

        Return True
    End Function

End Class
