Option Compare Text
Imports nsoftware.IPWorks
Imports System.Timers

''' <summary>
''' Runs one outgoing session as a state machine driven by a 100 ms timer: the Ipport event handlers
''' only queue received bytes and record connection events, while each timer tick drains the queue,
''' turns CR-terminated lines into replies for the current state, and checks the connect and read
''' timeouts. The sequence is connect, wait for a POSYNCHELLO prompt, send POSYNCLOGON, then either
''' say BYE (test) or propose and send each pending transaction in turn. Any failure funnels into
''' SetFinalResult and EndSession.
''' </summary>
Public Class PostOfficeSyncOutgoing
    '
    ' The overall goal is to make a single connection to a remote station for the purposes of sending them transactions
    ' This session will continue until we have no more transactions to send, then hangup
    ' Any exceptions will cause the session to end - including connection failures or abnormal disconnections
    '
    ' The same code will handle both send and receive - the action (OUT or SYNC) determines which processing to do
    '
    Private Enum PoDataState
        ''' <summary>
        ''' GetLine accumulates characters into sbdInput until a CR ends the line; GetDataBlock
        ''' copies raw bytes into bytDataBlock until intBlockSize bytes have arrived.
        ''' </summary>
        GetLine = 0
        GetDataBlock = 1
    End Enum


    ''' <summary>
    ''' The path the code takes is NeedToConnect, Connecting, WaitingForLogonPrompt,
    ''' WaitingForLogonReply, then alternating ProposingTransaction and SendingTransaction, and
    ''' finally EndingConnection; ProcessInputLine dispatches received lines on this value.
    ''' </summary>
    Private Enum PoOutgoingStates
        Undefined = 0
        NeedToConnect = 1
        Connecting = 2
        WaitingForLogonPrompt = 3
        WaitingForLogonReply = 4
        SendNextTransaction = 5
        ProposingTransaction = 6
        SendingTransaction = 7
        Connected = 8
        WaitingForTransaction = 9
        EndingConnection = 10
        Disconnected = 11
    End Enum

    ' Constants
    Private Const NUL As Byte = &H0
    ''' <summary>
    ''' NUL and LF bytes are discarded and CR alone ends a line, so both CR and CR LF line endings
    ''' yield one line.
    ''' </summary>
    Private Const LF As Byte = &HA   ' LineFeed
    Private Const CR As Byte = &HD   ' Carriage return
    ''' <summary>
    ''' A response line may hold exactly this many characters; receiving one more ends the session.
    ''' </summary>
    Private Const intMaxCommandLineLength As Integer = 4096 ' Max size of a command line (longest being TR ######## ########## 30 30 0

    ''' <summary>
    ''' SendTransactions sends the station's queue; any other action logs on, says BYE and ends as a
    ''' test connection.
    ''' </summary>
    Private enmAction As PoOutgoingActionStates
    Private enmDataState As PoDataState = PoDataState.GetLine
    Private enmPoOutgoingState As PoOutgoingStates = PoOutgoingStates.Undefined

    ''' <summary>
    ''' A new Ipport is created on every connect attempt and the previous one is disconnected and
    ''' disposed first; handlers are attached with AddHandler in ConnectToPoServer.
    ''' </summary>
    Private WithEvents objServerConnection As Ipport = Nothing
    ''' <summary>
    ''' Supplies the address, port, callsign and password, and carries blnOutgoingSuccessful, which
    ''' Successful() reports.
    ''' </summary>
    Private objPoStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation
    Private strStationCallsign As String = ""
    ''' <summary>
    ''' Synchronized because OnDataIn enqueues on the Ipport event thread while OnSessionTimer
    ''' dequeues on a timer thread; each element is one received byte array.
    ''' </summary>
    Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))
    Private intActivityTimer As Integer = 0
    Private intResponseTimeout As Integer = 300 'Timeout after 5 minutes of no response
    Private dttResponseWaitStart As Date = Date.MaxValue
    ''' <summary>
    ''' UTC time the connect attempt began, compared against a 30-second limit while in the
    ''' Connecting state.
    ''' </summary>
    Private dttStartConnectionTime As Date
    ''' <summary>
    ''' Only one tick runs at a time, because OnSessionTimer stops the timer while it works and
    ''' restarts it afterwards.
    ''' </summary>
    Private WithEvents tmrSessionTimer As Timers.Timer

    Private intBlockSize, intBlockIndex As Integer
    Private strInputLine As String
    Private bytDataBlock As Byte()
    ''' <summary>
    ''' Holds the line being assembled; it is emptied by StartReadingRequest, which each handler
    ''' that expects a new reply calls, not by the CR handling itself.
    ''' </summary>
    Private sbdInput As New Text.StringBuilder
    Private strTransactionID As String
    ''' <summary>
    ''' First value written wins; later errors during shutdown cannot overwrite it.
    ''' </summary>
    Private strFinalResult As String = ""
    ''' <summary>
    ''' Snapshot of transaction IDs taken after logon; intNextTransactionIndex points at the next
    ''' one to propose.
    ''' </summary>
    Private aryPendingTransactions() As String
    Private intNumPendingTransactions As Integer = 0
    Private intNextTransactionIndex As Integer = 0
    ''' <summary>
    ''' The payload prepared for the current proposal, kept so it can be sent once the remote
    ''' answers OK.
    ''' </summary>
    Private bytTransactionToSend As Byte()
    Private strTransactionIDBeingSent As String
    ''' <summary>
    ''' Set by OnConnected and cleared by CloseConnection or OnDisconnected; OnDisconnected ignores
    ''' disconnects when it is already False.
    ''' </summary>
    Private blnConnected As Boolean = False

    ''' <summary>
    ''' Backing field for blnFinished, accessed only through the interlocked helpers because the
    ''' owner polls Finished() while the timer and Ipport threads write it.
    ''' </summary>
    Private intFinished As Integer = 0
    Private intTransactionsSent As Integer = 0
    Private intTransactionsRejected As Integer = 0
    ''' <summary>
    ''' Counts line text without the CR, plus every data block handed to SendData.
    ''' </summary>
    Private intTotalBytes As Integer = 0
    ''' <summary>
    ''' Backing field for blnStopping, which tells the timer and SendNextTransaction to do nothing
    ''' further once EndSession has begun.
    ''' </summary>
    Private intStopping As Integer = 0

    ''' <summary>
    ''' Also sent as the last field of each TR proposal, where Boolean.ToString renders it as True
    ''' or False.
    ''' </summary>
    Private blnCompressOutgoing As Boolean = True

    ''' <summary>
    ''' Date.MaxValue disables the read timeout; StartReadingRequest and StartReadingData set it to
    ''' the current UTC time to start the clock.
    ''' </summary>
    Private dttStartRead As Date = Date.MaxValue
    Private intReadTimeout As Integer = 60 'Time out if no data read for 60 seconds

    ''' <summary>
    ''' Clears the station's success flag so Successful() stays False unless a later success path
    ''' sets it, then starts the timer whose first tick, about 100 ms later, calls
    ''' ConnectToPoServer.
    ''' </summary>
    Public Sub New(ByVal objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation, ByVal argAction As PoOutgoingActionStates)
        objPoStation = objStation
        strStationCallsign = objPoStation.strCallsign
        objPoStation.blnOutgoingSuccessful = False
        enmAction = argAction
        blnFinished = False
        If enmAction = PoOutgoingActionStates.SendTransactions Then
            PoSyncLog("Outgoing: -----  Beginning session to send transactions from " & PoSyncCallsign() & " to " & strStationCallsign & "  -----")
        Else
            PoSyncLog("Outgoing: -----  Beginning test connection from " & PoSyncCallsign() & " to " & strStationCallsign & "  -----")
        End If
        dttStartRead = Date.MaxValue
        enmPoOutgoingState = PoOutgoingStates.NeedToConnect
        tmrSessionTimer = New Timers.Timer
        AddHandler tmrSessionTimer.Elapsed, AddressOf OnSessionTimer
        tmrSessionTimer.Enabled = False
        tmrSessionTimer.Interval = 100
        tmrSessionTimer.AutoReset = True
        ' Start enables the timer, overriding the Enabled = False set above; AutoReset makes it
        ' tick repeatedly until OnSessionTimer stops it.
        tmrSessionTimer.Start()
    End Sub

    ''' <summary>
    ''' Each step has its own Try so a failure in one does not skip the rest; setting the field to
    ''' Nothing makes the identity check in OnSessionTimer fail, so a tick already running will not
    ''' restart a closed timer.
    ''' </summary>
    Private Sub CloseSessionTimer()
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

    Private Property blnFinished As Boolean
        Get
            Return ReadInterlockedBoolean(intFinished)
        End Get
        Set(value As Boolean)
            WriteInterlockedBoolean(intFinished, value)
        End Set
    End Property

    Private Property blnStopping As Boolean
        Get
            Return ReadInterlockedBoolean(intStopping)
        End Get
        Set(value As Boolean)
            WriteInterlockedBoolean(intStopping, value)
        End Set
    End Property


    Public Function Finished() As Boolean
        ' Returns whether the incoming session is finished
        Return blnFinished
    End Function

    Public Function FinalResult() As String
        ' Returns the result of the session
        Return strFinalResult
    End Function

    Public Function Successful() As Boolean
        Return objPoStation.blnOutgoingSuccessful
    End Function

    Private Sub SetFinalResult(ByVal strResult As String)
        ' Sets the final result so it does not get overwritten after being set
        ' (we get errors or disconnects as we're teliing the other end we are closing)
        If strFinalResult = "" Then
            ' final result not yet set, so this becomes it
            strFinalResult = strResult
            If blnPoSyncTrace Then PoSyncLog("Outgoing: Set final results to: " & strResult)
        End If
    End Sub

    ''' <summary>
    ''' Order matters: blnStopping is raised first so a running tick or SendNextTransaction stops,
    ''' the state becomes EndingConnection before the socket is closed so OnDisconnected treats the
    ''' drop as normal, and blnFinished is set last so Finished() turns True only after the close.
    ''' Repeated calls, such as OnError after a close, log again and retry the close.
    ''' </summary>
    Private Sub EndSession()
        blnStopping = True
        PoSyncLog("Outgoing: Ending session with " & strStationCallsign & ". Transactions Sent=" & intTransactionsSent.ToString & "; Rejected=" & intTransactionsRejected.ToString & "; Bytes sent=" & intTotalBytes.ToString)
        CloseSessionTimer()
        enmPoOutgoingState = PoOutgoingStates.EndingConnection
        Try
            CloseConnection()
        Catch
        End Try
        blnFinished = True
    End Sub

    ''' <summary>
    ''' Runs on a thread pool thread for each tick, so all line handling, state changes and sends
    ''' triggered by received data happen here rather than on the Ipport thread.
    ''' </summary>
    Private Sub OnSessionTimer(ByVal s As Object, ByVal e As ElapsedEventArgs)
        ' Indicates that a session timer has expired
        Dim tmrTemp As Timers.Timer = tmrSessionTimer

        If blnStopping Then Exit Sub
        If tmrTemp Is Nothing Then Exit Sub
        Try
            tmrTemp.Stop()
        Catch ex As System.ObjectDisposedException
            Exit Sub
        End Try

        ' An error in any step ends the session, since the timer stays stopped.
        Try
            ' A handler called from here can end the session, so the loop also checks blnStopping
            ' after every buffer.
            Do While queDataInput.Count > 0 And blnStopping = False
                ProcessInputData(queDataInput.Dequeue)
            Loop
            If blnStopping Then Exit Sub
            Select Case enmPoOutgoingState
                Case PoOutgoingStates.NeedToConnect
                    ConnectToPoServer()
                Case PoOutgoingStates.Connecting
                    ' For example, with the attempt started at 0 s, a tick at 30.1 s ends the session;
                    ' ticks before 30 s keep waiting for OnConnected.
                    If (Date.UtcNow - dttStartConnectionTime).TotalSeconds >= 30 Then
                        If blnPoSyncTrace Then PoSyncLog("Outgoing: Timeout while trying to connect to " & strStationCallsign & " at " & objPoStation.strAddress & ":" & objPoStation.intPort.ToString)
                        SetFinalResult("Timeout while trying to connect to " & strStationCallsign & " at " & objPoStation.strAddress & ":" & objPoStation.intPort.ToString)
                        EndSession()
                        Exit Sub
                    End If
            End Select
            ' For example, a read started at 0 s and still incomplete at a tick at 61 s gives 0 < 1,
            ' so the session ends; Date.MaxValue never satisfies the test.
            If dttStartRead < Date.UtcNow.AddSeconds(-1 * intReadTimeout) Then
                PoSyncLog("Outgoing: Timeout while waiting for read from " & strStationCallsign)
                SetFinalResult("Timeout while waiting for read from " & strStationCallsign)
                EndSession()
                Exit Sub

            End If
        Catch ex As Exception
            PoSyncLog("Outgoing: Exception in session with " & strStationCallsign & ": " & ex.Message)
            SetFinalResult("Exception in session with " & strStationCallsign & ": " & ex.Message)
            EndSession()
            Exit Sub
        End Try
        ' Restarts only if the session is still running and the timer was not replaced or closed
        ' during this tick.
        If blnStopping = False And tmrTemp Is tmrSessionTimer Then
            Try
                tmrTemp.Start()
            Catch ex As System.ObjectDisposedException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The state guard and the immediate switch to Connecting keep later ticks from reconnecting;
    ''' they check the 30-second timeout instead. The return value is always an empty string.
    ''' </summary>
    Private Function ConnectToPoServer() As String
        ' Establishes a connection to a Post Office
        If enmPoOutgoingState <> PoOutgoingStates.NeedToConnect Then Return ""
        dttStartConnectionTime = Date.UtcNow
        enmPoOutgoingState = PoOutgoingStates.Connecting
        If Not objServerConnection Is Nothing Then
            If objServerConnection.Connected Then
                Try
                    objServerConnection.Disconnect()
                Catch
                End Try
            End If
            If Not objServerConnection Is Nothing Then objServerConnection.Dispose()
            objServerConnection = Nothing
        End If
        objServerConnection = New Ipport
        AddHandler objServerConnection.OnConnected, AddressOf OnConnected
        AddHandler objServerConnection.OnDataIn, AddressOf OnDataIn
        AddHandler objServerConnection.OnDisconnected, AddressOf OnDisconnected
        AddHandler objServerConnection.OnError, AddressOf OnError

        If blnPoSyncTrace Then PoSyncLog("Outgoing: Attempt to connect to " & strStationCallsign & " at " & objPoStation.strAddress & ":" & objPoStation.intPort.ToString)
        Try
            With objServerConnection
                .Timeout = 10
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .Connect(objPoStation.strAddress, objPoStation.intPort)
            End With
        Catch
            PoSyncLog("Outgoing: Unable to connect to " & strStationCallsign & " at " & objPoStation.strAddress & ":" & objPoStation.intPort.ToString & " (" & Err.Description & ")")
            SetFinalResult("Unable to connect to " & strStationCallsign & " at " & objPoStation.strAddress & ":" & objPoStation.intPort.ToString)
            ' The station is marked as failed in the database only on this immediate connect
            ' exception, not on the connect timeout or later errors.
            If Not objSQLdatabase Is Nothing Then objSQLdatabase.PoSyncFailed(objPoStation.strCallsign)
            EndSession()
            Return ""
        End Try

        Return ""

    End Function

    ''' <summary>
    ''' Resets the line parser and starts the read timeout. Callers run it before SendLine, because
    ''' it also clears queDataInput, and clearing after sending could discard a quick reply already
    ''' queued.
    ''' </summary>
    Private Sub StartReadingRequest()
        dttStartRead = Date.UtcNow
        enmDataState = PoDataState.GetLine
        queDataInput.Clear()
        sbdInput.Length = 0
    End Sub

    ''' <summary>
    ''' Switches the parser to raw-byte mode for intSize bytes and restarts the read timeout.
    ''' </summary>
    Private Sub StartReadingData(ByVal intSize As Integer)
        intBlockSize = intSize
        ReDim bytDataBlock(intBlockSize)
        intBlockIndex = 0
        queDataInput.Clear()
        dttStartRead = Date.UtcNow
        enmDataState = PoDataState.GetDataBlock
    End Sub

    ''' <summary>
    ''' Each byte is handled according to enmDataState at that moment, so a single received buffer
    ''' can complete a line and then continue into the next state.
    ''' </summary>
    Private Sub ProcessInputData(ByVal bytInput As Byte())
        ' Processes input data - either pulls out lines (starting with a command byte and terminated by a LF) or
        ' pulls out a series of bytes.  Is is called when we are looking for data
        For Each bytTemp As Byte In bytInput
            Select Case enmDataState
                Case PoDataState.GetLine
                    ' We haven't yet found the command byte - look for it
                    Select Case bytTemp
                        Case NUL, LF
                            ' Don't include
                        Case CR
                            ' End of line - process it
                            ProcessInputLine(sbdInput.ToString)
                        Case Else
                            ' The length check comes before the append, so a line of exactly
                            ' intMaxCommandLineLength characters is accepted.
                            If sbdInput.Length >= intMaxCommandLineLength Then
                                PoSyncLog("Outgoing: Response line from " & strStationCallsign & " exceeded " & intMaxCommandLineLength.ToString & " characters - disconnecting")
                                SetFinalResult("Response line exceeded " & intMaxCommandLineLength.ToString & " characters")
                                EndSession()
                                Exit Sub
                            End If
                            sbdInput.Append(Chr(bytTemp))
                    End Select

                Case PoDataState.GetDataBlock
                    ' We are looking for a series of bytes and this is the next one
                    bytDataBlock(intBlockIndex) = bytTemp
                    intBlockIndex += 1
                    ' When the block is complete, the read timeout is switched off by setting
                    ' dttStartRead back to Date.MaxValue.
                    If intBlockIndex = intBlockSize Then
                        ' We have completed the read
                        dttStartRead = Date.MaxValue
                        If enmPoOutgoingState <> PoOutgoingStates.WaitingForTransaction Then PoSyncLog("Incoming: Unexpected input data block")
                    End If
            End Select
        Next

    End Sub

    Private Sub ProcessDataBlock()
        ' Called when we have completed a data block - typically when a complete transaction has been read
    End Sub

    ''' <summary>
    ''' Lines are matched to the current state only; a line arriving in any other state is logged
    ''' and left in sbdInput.
    ''' </summary>
    Private Sub ProcessInputLine(ByVal strLine As String)
        ' Processes an input line - called when a complete input line has been received

        If blnPoSyncTrace Then PoSyncLog("Outgoing: Received line " & strLine)
        Select Case enmPoOutgoingState
            Case PoOutgoingStates.WaitingForLogonPrompt
                ' We are waiting for a logon prompt -- is this it
                SendOurLogon(strLine)
            Case PoOutgoingStates.WaitingForLogonReply
                ' We are waiting for the reply to our logon string
                ProcessLogonReply(strLine)
            Case PoOutgoingStates.ProposingTransaction
                ProcessTransactionProposalResponse(strLine)
            Case PoOutgoingStates.SendingTransaction
                ProcessTransactionSendResponse(strLine)
            Case Else
                PoSyncLog("Ougoing: Unhandled event state: " & enmPoOutgoingState.ToString)
        End Select
    End Sub

    ''' <summary>
    ''' The prompt is split on single spaces, so a prompt with only two pieces is answered without a
    ''' challenge response; with three pieces, the third is combined with the station password.
    ''' </summary>
    Private Sub SendOurLogon(ByVal strLogonPrompt As String)
        ' We got a logon prompt - send our login
        Dim strPieces() As String
        Dim strTemp As String


        ' strLine should be "POSYNCHELLO <remote callsign>" or "POSYNCHELLO <remote callsign> <challenge>"
        If blnPoSyncTrace Then PoSyncLog("Outgoing: Logon prompt received: " & strLogonPrompt)
        strPieces = strLogonPrompt.Split(" ")
        ' Option Compare Text makes this comparison case-insensitive, so a lowercase posynchello
        ' is also accepted.
        If strPieces.Count < 2 OrElse strPieces(0) <> "POSYNCHELLO" Then
            PoSyncLog("Outgoing: Invlid logon prompt received from " & strStationCallsign & ": " & strLogonPrompt)
            SetFinalResult("Invlid logon prompt received from " & strStationCallsign & ": " & strLogonPrompt)
            EndSession()
            Exit Sub
        End If
        strTemp = "POSYNCLOGON " & PoSyncCallsign()
        If strPieces.Count > 2 Then strTemp &= " " & MakeChallengeResponse(strPieces(2), objPoStation.strPassword)
        If blnPoSyncTrace Then PoSyncLog("Outgoing: Sending our logon string to " & strStationCallsign & ": " & strTemp)
        ' The state and the reader are reset before sending, so the reply is routed to
        ' ProcessLogonReply.
        enmPoOutgoingState = PoOutgoingStates.WaitingForLogonReply
        StartReadingRequest()
        SendLine(strTemp)
    End Sub

    Private Sub ProcessLogonReply(ByVal strReply As String)
        ' We received a reply to our logon - process it
        If blnPoSyncTrace Then PoSyncLog("Outgoing: Received logon response from " & strStationCallsign & ": " & strReply)
        ' Only the first space-separated word is checked, case-insensitively, so OK followed by
        ' any text succeeds; an empty reply splits to a single empty string and takes the failure
        ' path.
        If strReply.Split(" ")(0) = "OK" Then
            If blnPoSyncTrace Then PoSyncLog("Outgoing: Successfully logged onto " & strStationCallsign)
            If enmAction = PoOutgoingActionStates.SendTransactions Then
                BeginSendingTransactions()
                Exit Sub
            End If
            If blnPoSyncTrace Then PoSyncLog("Outgoing: Sending good bye to " & strStationCallsign)
            ' The far end may close as soon as it reads BYE; that is the normal end.
            enmPoOutgoingState = PoOutgoingStates.EndingConnection
            SendLine("BYE")
            ' Pauses so the BYE line can be transmitted before EndSession closes the socket.
            Threading.Thread.Sleep(500)
            SetFinalResult("Successfully connected to " & strStationCallsign)
            objPoStation.blnOutgoingSuccessful = True
            EndSession()
            Exit Sub
        End If
        PoSyncLog("Outgoing: Error loggong onto " & strStationCallsign & ": " & strReply)
        SetFinalResult("Error loggong onto " & strStationCallsign & ": " & strReply)
        EndSession()
    End Sub

    ''' <summary>
    ''' Works from a snapshot: transactions queued after this query wait for a later session.
    ''' </summary>
    Private Sub BeginSendingTransactions()
        ' Begin sending transactions after a successful logon string
        Dim intIndex As Integer
        Dim strTransactions As List(Of String)

        strTransactions = objSQLdatabase.GetPendingOutgoingTransactions(strStationCallsign)
        intNumPendingTransactions = strTransactions.Count
        If blnPoSyncTrace Then PoSyncLog("Outgoing: Number of pending transactions for " & strStationCallsign & " = " & intNumPendingTransactions.ToString)
        If intNumPendingTransactions = 0 Then
            ' There are no transactions to send
            If blnPoSyncTrace Then PoSyncLog("There are no pending transactions.  Ending the session.")
            objPoStation.blnOutgoingSuccessful = True
            EndSession()
            Exit Sub
        End If

        ' Set up the array of pending transactions
        Try
            ' For example, three IDs give indices 0 through 2.
            ReDim aryPendingTransactions(0 To intNumPendingTransactions - 1)
            intIndex = 0
            For Each strTransactionID As String In strTransactions
                aryPendingTransactions(intIndex) = strTransactionID
                intIndex += 1
            Next
        Catch
            PoSyncLog("Outgoing: Exception settting up array of transactions: " & Err.Description)
            SetFinalResult("Exception settting up array of transactions: " & Err.Description)
            EndSession()
            Exit Sub
        End Try

        intNextTransactionIndex = 0
        SendNextTransaction()

    End Sub

    ''' <summary>
    ''' Prepares the payload as the XML bytes followed directly by any MIME bytes, optionally
    ''' compressed, then proposes it. The index advances before the lookups, so a failed lookup
    ''' never retries the same ID.
    ''' </summary>
    Private Sub SendNextTransaction()

        Dim strTransactionXML As String
        Dim bytXML() As Byte
        Dim intLenXML, intLenMIME As Integer
        Dim bytMIME() As Byte
        If blnStopping Then Exit Sub
        ' Send the next transaction, if there is one
        ' if  no more, hang up

        If intNextTransactionIndex >= intNumPendingTransactions Then
            ' There are no more to send
            objPoStation.blnOutgoingSuccessful = True
            ' This recount runs only when tracing and queries the database again, so it reports
            ' transactions still pending, including any queued during the session.
            If blnPoSyncTrace Then
                Dim strTrans As List(Of String) = objSQLdatabase.GetPendingOutgoingTransactions(strStationCallsign)
                If strTrans.Count = 0 Then
                    PoSyncLog("Outgoing: Finished sending all transactions. Sending good bye to remote station.")
                Else
                    PoSyncLog("Outgoing: Finished sending, but " & strTrans.Count.ToString & " transactions pending. Sending good bye to remote station.")
                End If
            End If
            ' The far end may close as soon as it reads BYE; that is the normal end.
            enmPoOutgoingState = PoOutgoingStates.EndingConnection
            SendLine("BYE")
            Threading.Thread.Sleep(500)
            EndSession()
            Exit Sub
        End If

        ' There is another transaction to propose - do it

        strTransactionIDBeingSent = aryPendingTransactions(intNextTransactionIndex)
        intNextTransactionIndex += 1

        ' Get the transaction's XML
        strTransactionXML = objSQLdatabase.GetTransactionXml(strStationCallsign, strTransactionIDBeingSent)
        ' A transaction with no XML is deleted, and then the whole session ends instead of
        ' skipping to the next ID.
        If IsNothing(strTransactionXML) OrElse strTransactionXML.Length = 0 Then
            PoSyncLog("Outgoing: Error - Unable to get Xml for transaction " & strTransactionIDBeingSent)
            If objSQLdatabase.DeleteTransaction(strStationCallsign, strTransactionIDBeingSent) Then
                If blnPoSyncTrace Then PoSyncLog("Outgoing: Deleted outgoing transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent)
            Else
                PoSyncLog("Outgoing: Failure deleting outgoing transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent)
            End If
            SetFinalResult("Missing XML for transaction " & strTransactionIDBeingSent)
            EndSession()
            Exit Sub
        End If
        bytXML = StringToByteArray(strTransactionXML)
        intLenXML = bytXML.Length

        ' See if we have an attachment
        intLenMIME = 0
        bytMIME = objSQLdatabase.GetTransactionMIME(strStationCallsign, strTransactionIDBeingSent)
        If Not IsNothing(bytMIME) AndAlso bytMIME.Length > 0 Then
            intLenMIME = bytMIME.Length
            ' For example, 1200 bytes of XML and 300 of MIME resize the array to indices 0 through
            ' 1499, with the MIME copied into 1200 through 1499.
            ReDim Preserve bytXML(0 To intLenXML + intLenMIME - 1)
            For intIndex As Integer = 0 To intLenMIME - 1
                bytXML(intLenXML + intIndex) = bytMIME(intIndex)
            Next
        End If

        ' Now compress the resultant array (if requested)
        If blnCompressOutgoing Then
            ' A result of zero or less counts as failure; otherwise the compressed bytes are read
            ' from bytTransactionToSend.
            If Compression.Encode(bytXML, bytTransactionToSend, False) <= 0 Then
                PoSyncLog("Outgoing: Error compressing transaction " & strTransactionIDBeingSent)
                objSQLdatabase.DeleteTransaction(strStationCallsign, strTransactionIDBeingSent)
                SetFinalResult("Error compressing transaction " & strTransactionIDBeingSent)
                EndSession()
                Exit Sub
            End If
        Else
            bytTransactionToSend = bytXML
        End If

        ' A proposal is sent only for a non-empty payload and only while the session is still
        ' running.
        If IsNothing(bytTransactionToSend) = False AndAlso bytTransactionToSend.Length > 0 And blnStopping = False Then

            enmPoOutgoingState = PoOutgoingStates.ProposingTransaction

            StartReadingRequest()

            ' Note: intLenXML/intLenMIME are the uncompressed lengths.  The length in the proposal is the compressed size
            Dim intSize As Integer = bytTransactionToSend.Length

            ' Continuing the example, a 900-byte compressed payload gives "TR <id> 900 1200 300
            ' True".
            Dim strTemp = "TR " & strTransactionIDBeingSent & " " & intSize.ToString & " " & intLenXML.ToString & " " & intLenMIME.ToString & " " & blnCompressOutgoing.ToString
            If blnPoSyncTrace Then PoSyncLog("Outgoing: Proposal to " & strStationCallsign & ": " & strTemp)
            SendLine(strTemp)
        Else
            PoSyncLog("Outgoing: Unable to obtain actual transaction record for ID " & strTransactionIDBeingSent)
        End If
    End Sub

    ''' <summary>
    ''' Any reply whose first word is not OK, case-insensitively, counts as a rejection.
    ''' </summary>
    Private Sub ProcessTransactionProposalResponse(ByVal strResponse As String)

        ' We sent a transaction proposal - get the response.  Either OK <num> or BAD
        If strResponse.Split(" ")(0) = "OK" Then
            ' Send the transaction
            If blnPoSyncTrace Then PoSyncLog("Outgoing: Sending transaction " & strTransactionIDBeingSent)
            enmPoOutgoingState = PoOutgoingStates.SendingTransaction
            StartReadingRequest()
            ' The payload goes out as raw bytes with no CR; the remote's answer arrives as a line
            ' handled by ProcessTransactionSendResponse.
            If SendData(bytTransactionToSend) Then intTransactionsSent += 1
        Else
            ' Remote rejected us - try the next one
            intTransactionsRejected += 1

            If blnPoSyncTrace Then PoSyncLog("Outgoing: Station rejected transaction " & strTransactionIDBeingSent & " Response=" & strResponse)
            Dim blnDeleted As Boolean
            ' Under the shared lock, the rejection is recorded and the row deleted only if the
            ' station is still in dicPoSyncStations; otherwise the transaction stays in the
            ' database and the next one is tried.
            SyncLock objDicPoSyncStationsLock
                blnDeleted = dicPoSyncStations.ContainsKey(strStationCallsign)
                If blnDeleted Then objSQLdatabase.PoSyncSentTransaction(strStationCallsign, strTransactionIDBeingSent)
            End SyncLock
            If blnDeleted Then
                If objSQLdatabase.DeleteTransaction(strStationCallsign, strTransactionIDBeingSent) Then
                    If blnPoSyncTrace Then PoSyncLog("Outgoing: Deleted rejected transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent)
                Else
                    PoSyncLog("Outgoing: Error deleting rejected transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent)
                End If
            End If
            SendNextTransaction()
        End If
    End Sub

    ''' <summary>
    ''' Only an OK reply deletes the transaction and moves on; any other reply ends the session
    ''' without deleting it here.
    ''' </summary>
    Private Sub ProcessTransactionSendResponse(ByVal strResponse As String)
        ' We should have received back the result of the transaction

        If strResponse.Split(" ")(0) = "OK" Then
            ' Indicates we successfully sent the transaction
            If blnPoSyncTrace Then PoSyncLog("Outgoing: Transaction successfully sent to " & strStationCallsign & " Deleting: " & strTransactionIDBeingSent)
            If objSQLdatabase.DeleteTransaction(strStationCallsign, strTransactionIDBeingSent) Then
                If blnPoSyncTrace Then PoSyncLog("Outgoing: Deleted outgoing transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent)
            Else
                PoSyncLog("Outgoing: Failure deleting outgoing transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent)
            End If


            SendNextTransaction()
        Else
            PoSyncLog("Outoing: Error reported on transaction send: " & strResponse)
            SetFinalResult("Error sending transaction " & strTransactionIDBeingSent & " Response = " & strResponse)
            EndSession()
        End If
    End Sub


    ''' <summary>
    ''' Disconnects only when connected but always disposes the component. If Disconnect raises
    ''' OnDisconnected, blnConnected is still True at that point, so the EndingConnection state set
    ''' by EndSession is what marks the drop as normal.
    ''' </summary>
    Public Sub CloseConnection()
        If Not objServerConnection Is Nothing Then
            If objServerConnection.Connected Then
                If blnPoSyncTrace Then PoSyncLog("Outgoing: Closing connection to " & strStationCallsign)
                objServerConnection.Disconnect()
            End If
            If Not objServerConnection Is Nothing Then objServerConnection.Dispose()
            objServerConnection = Nothing
        End If
        blnConnected = False
    End Sub

    ' These event handlers manage the connection and state of the Ipport
    Private Sub OnConnected(s As Object, e As IpportConnectedEventArgs)
        ' Runs on the Ipport thread; the state check stops a late connect, after a timeout has
        ' already ended the session, from reviving it.
        blnConnected = True
        If enmPoOutgoingState = PoOutgoingStates.Connecting Then
            ' We successfully connected - expect a logon string
            If blnPoSyncTrace Then PoSyncLog("Outgoing: Connected to " & strStationCallsign & ". Waiting for logon prompt.")
            enmPoOutgoingState = PoOutgoingStates.WaitingForLogonPrompt
            StartReadingRequest()
        End If
    End Sub

    ''' <summary>
    ''' A drop in any state other than EndingConnection, such as mid-transaction, is treated as a
    ''' failure and ends the session.
    ''' </summary>
    Private Sub OnDisconnected(ByVal s As Object, ByVal e As IpportDisconnectedEventArgs)
        If blnConnected Then
            ' This was not a disconnect requested by us at the end of a succesfful session
            blnConnected = False
            If enmPoOutgoingState <> PoOutgoingStates.EndingConnection Then
                If blnPoSyncTrace Then PoSyncLog("Outgoing: Unexpected disconnecton from " & strStationCallsign)
                SetFinalResult("Unexpected disconnecton from " & strStationCallsign)
                EndSession()
                Exit Sub
            End If
            If blnPoSyncTrace Then PoSyncLog("Outgoing: Normal disconnection from " & strStationCallsign)
        End If
    End Sub


    ''' <summary>
    ''' Every reported socket error is fatal to the session; SetFinalResult keeps the first error
    ''' message if several arrive.
    ''' </summary>
    Private Sub OnError(ByVal s As Object, ByVal e As IpportErrorEventArgs)
        ' Indicates a data connection error
        Dim strError As String

        strError = e.Description
        If blnPoSyncTrace Then PoSyncLog("Outgoing: Error reported on connection to " & strStationCallsign & ": " & strError)
        SetFinalResult("Error reported on connection to " & strStationCallsign & ": " & strError)
        EndSession()
    End Sub

    ' Send a text or binary message followed by a CR to the server
    Private Function SendLine(ByVal strText As String, Optional ByVal blnWaitForReply As Boolean = True) As Boolean
        ' A missing or closed connection ends the session with the result "Outgoing:
        ' Disconnected", unless a result was already set.
        If objServerConnection Is Nothing OrElse Not objServerConnection.Connected Then
            SetFinalResult("Outgoing: Disconnected")
            EndSession()
            Return False
        End If

        ' Send the text
        Try
            Call objServerConnection.Send(GetBytes(strText & vbCr))
        Catch
            PoSyncLog("Outgoing: SendLine Error sending line: " & Err.Description)
            SetFinalResult("SendLine Error sending line: " & Err.Description)
            EndSession()
            Return False
        End Try

        ' Adds the text length without the CR.
        intTotalBytes += strText.Length

        Return True
    End Function

    ''' <summary>
    ''' The byte count is added before the send, so a failed send is still included in the total.
    ''' </summary>
    Private Function SendData(ByVal bytData As Byte()) As Boolean

        If objServerConnection Is Nothing OrElse Not objServerConnection.Connected Then
            SetFinalResult("Outgoing: Disconnected from station")
            EndSession()
            Return False
        End If

        ' Send the data

        intTotalBytes += bytData.Length
        Try
            Call objServerConnection.Send(bytData)

        Catch
            Exception("Outgoing: Error sending data: " & Err.Description)
            PoSyncLog("Error sending data: " & Err.Description)
            SetFinalResult("Error sending data: " & Err.Description)
            EndSession()
            Return False
        End Try
        ' A 10 ms pause after each successful data send.
        Threading.Thread.Sleep(10)
        Return True

    End Function
    ' Handle the OnDataIn event - called when data is received from the remote station
    Private Sub OnDataIn(s As Object, e As IpportDataInEventArgs)
        ' We just queue up the data for input processing in the timer thread
        If e IsNot Nothing AndAlso e.TextB IsNot Nothing AndAlso e.TextB.Length > 0 Then
            ' Only non-empty buffers are queued; they are processed on the next timer tick, up to
            ' about 100 ms later.
            queDataInput.Enqueue(e.TextB)
        End If

    End Sub


End Class
