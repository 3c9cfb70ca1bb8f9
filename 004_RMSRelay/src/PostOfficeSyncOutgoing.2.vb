' Runs one outgoing post office sync session to a remote station, either a logon test or delivery
' of every pending transaction. A 100 ms timer drives the work. Each tick drains the bytes that
' the Ipport OnDataIn event queued, splits them into CR-terminated lines and hands each line to
' the handler for the current state, then starts a connection or the next send when the state asks
' for it. The state moves from connecting, through the POSYNCHELLO/POSYNCLOGON logon, to a TR
' proposal, OK, payload, OK cycle per transaction, and ends with BYE. Any failure records one
' final result and calls EndSession.
Option Compare Text
Option Strict On

Imports System.Text
Imports System.Threading
Imports nsoftware.IPWorks
Imports System.Timers
Imports RMSDatabaseLib.RMSDatabaseLib

Public Class PostOfficeSyncOutgoing
    ''' <summary>
    ''' Byte values that ProcessInputData treats specially: NUL and LF are dropped, and CR ends a
    ''' line.
    ''' </summary>
    Const NUL As Byte = &H0
    Const LF As Byte = &HA
    Const CR As Byte = &HD

    ''' <summary>
    ''' Selects how incoming bytes are read: as text lines, or as a fixed-length block of
    ''' intBlockSize bytes.
    ''' </summary>
    Private Enum PoDataState
        GetLine
        GetDataBlock
    End Enum

    ''' <summary>
    ''' Set once by the constructor. Any value other than SendTransactions makes the session a logon
    ''' test that sends BYE right after a successful logon.
    ''' </summary>
    Private enmAction As PoOutgoingActionStates

    Private enmDataState As PoDataState = PoDataState.GetLine

    ''' <summary>
    ''' The timer acts on NeedToConnect, Connecting and SendNextTransaction. ProcessInputLine
    ''' dispatches lines in WaitingForLogonPrompt, WaitingForLogonReply, ProposingTransaction and
    ''' SendingTransaction, and only logs lines that arrive in any other state.
    ''' </summary>
    Private Enum PoOutgoingStates
        Undefined
        ' Before connection to remote
        NeedToConnect
        Connecting
        ' After connection established
        WaitingForLogonPrompt
        WaitingForLogonReply
        'Logon successful, waiting for transactions
        SendNextTransaction
        ProposingTransaction
        SendingTransaction
        Connected
        WaitingForTransaction
        ' Connection has ended, sessions is closed
        EndingConnection
        Disconnected
    End Enum

    Private enmPoOutgoingState As PoOutgoingStates = PoOutgoingStates.Undefined

    ''' <summary>
    ''' Created anew on each connect attempt and released by CloseConnection, which also removes the
    ''' four handlers added in ConnectToPoServer.
    ''' </summary>
    Private WithEvents objServerConnection As Ipport = Nothing

    Private objPoStation As PoSyncStation

    Private strStationCallsign As String = ""

    ''' <summary>
    ''' OnDataIn fills this queue on the Ipport event thread and the timer thread drains it, hence
    ''' the synchronized wrapper. Each item is one received byte array.
    ''' </summary>
    Private queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))

    Private intActivityTimer As Integer

    Private intResponseTimeout As Integer = 300

    Private dttResponseWaitStart As DateTime = DateTime.MaxValue

    ' How long does it take to actually connect to remote station.
    Private dttStartConnectionTime As DateTime

    ''' <summary>
    ''' Ticks every 100 ms. OnSessionTimer stops it on entry and restarts it on exit, so the work of
    ''' one tick does not run alongside the next even though AutoReset is on.
    ''' </summary>
    Private WithEvents tmrSessionTimer As Timers.Timer

    Private intBlockSize As Integer
    Private intBlockIndex As Integer
    Private strInputLine As String
    Private bytDataBlock() As Byte
    Private sbdInput As New StringBuilder

    Private strTransactionID As String
    Private strFinalResult As String = ""
    ''' <summary>
    ''' Snapshot of the pending transaction IDs taken after logon. intNextTransactionIndex walks it
    ''' in order.
    ''' </summary>
    Private aryPendingTransactions() As String
    Private intNumPendingTransactions As Integer = 0
    Private intNextTransactionIndex As Integer = 0
    ''' <summary>
    ''' Holds the compressed or raw payload between the proposal and the remote's OK, when
    ''' ProcessTransactionProposalResponse sends it.
    ''' </summary>
    Private bytTransactionToSend() As Byte
    Private strTransactionIDBeingSent As String
    ''' <summary>
    ''' Lets OnDisconnected ignore a disconnect event once the connection has already been marked
    ''' down.
    ''' </summary>
    Private blnConnected As Boolean = False
    Private blnFinished As Boolean = False
    Private intTransactionsSent As Integer = 0
    Private intTransactionsRejected As Integer = 0
    Private intTotalBytes As Integer = 0
    ''' <summary>
    ''' EndSession sets this first. The timer, the queue-draining loop and SendNextTransaction all
    ''' check it, so nothing more is sent once ending has begun.
    ''' </summary>
    Private blnStopping As Boolean = False
    ''' <summary>
    ''' Fixed at True here, so every proposal announces compression and every payload goes through
    ''' Compression.Encode.
    ''' </summary>
    Private blnCompressOutgoing As Boolean = True

    ''' <summary>
    ''' Resets the station's success flag so Successful reports False unless this session sets it.
    ''' It does not connect: it only sets NeedToConnect and starts the timer, whose first tick calls
    ''' ConnectToPoServer.
    ''' </summary>
    Public Sub New(objStation As PoSyncStation, argAction As PoOutgoingActionStates)
        objPoStation = objStation
        strStationCallsign = objPoStation.strCallsign
        objPoStation.blnOutgoingSuccessful = False
        enmAction = argAction
        blnFinished = False

        If enmAction = PoOutgoingActionStates.SendTransactions Then
            PoSyncLog("Outgoing: -----  Beginning session to send transactions from " & PoSyncCallsign("") & " to " & strStationCallsign & "  -----", False)
        Else
            PoSyncLog("Outgoing: -----  Beginning test connection from " & PoSyncCallsign("") & " to " & strStationCallsign & "  -----", False)
        End If
        ' MaxValue keeps the read timeout check in OnSessionTimer from firing until
        ' StartReadingRequest records a real start time.
        dttStartRead = DateTime.MaxValue

        enmPoOutgoingState = PoOutgoingStates.NeedToConnect

        With Me
            tmrSessionTimer = New Timers.Timer
            AddHandler tmrSessionTimer.Elapsed, AddressOf OnSessionTimer
            .tmrSessionTimer.Enabled = False
            .tmrSessionTimer.Interval = 100
            .tmrSessionTimer.AutoReset = True
            .tmrSessionTimer.Start()
        End With
    End Sub

    ''' <summary>
    ''' Polled by the owner. Becomes True only at the end of EndSession, after the connection is
    ''' closed.
    ''' </summary>
    Public Function Finished() As Boolean
        Return blnFinished
    End Function

    Public Function FinalResult() As String
        Return strFinalResult
    End Function

    ''' <summary>
    ''' Reads the flag on the station object, which is set on a completed send run, on an empty
    ''' pending list, or on a successful logon test.
    ''' </summary>
    Public Function Successful() As Boolean
        Return objPoStation.blnOutgoingSuccessful
    End Function

    ''' <summary>
    ''' Keeps only the first result. A failure followed by EndSession and a disconnect event still
    ''' reports the original failure, because later calls find strFinalResult already filled.
    ''' </summary>
    Private Sub SetFinalResult(strResult As String)
        If strFinalResult = "" Then
            strFinalResult = strResult
            If blnPoSyncTrace Then
                PoSyncLog("Outgoing: Set final results to: " & strResult, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks stopping before anything else so the timer and senders back off. It sets
    ''' EndingConnection before CloseConnection so the disconnect event this causes is logged as
    ''' normal instead of ending the session again.
    ''' </summary>
    Private Sub EndSession()
        blnStopping = True
        PoSyncLog("Outgoing: Ending session with " & strStationCallsign & ". Transactions Sent=" & intTransactionsSent.ToString & "; Rejected=" & intTransactionsRejected.ToString & "; Bytes sent=" & intTotalBytes.ToString, False)
        If tmrSessionTimer IsNot Nothing Then
            tmrSessionTimer.Stop()
        End If
        enmPoOutgoingState = PoOutgoingStates.EndingConnection
        CloseConnection()
        blnFinished = True
    End Sub

    ''' <summary>
    ''' Runs on a thread pool thread, separate from the Ipport events that fill the queue. All line
    ''' handling, and the state changes driven by received data, happen here.
    ''' </summary>
    Private Sub OnSessionTimer(s As Object, e As ElapsedEventArgs)
        If blnStopping Or IsNothing(tmrSessionTimer) Then
            Exit Sub
        End If
        tmrSessionTimer.Stop()

        ' An error in any step ends the session, since the timer stays stopped.
        Try
            ' Drains every queued chunk before acting on the state, so a reply received since the
            ' last tick is handled first. A handler that calls EndSession stops the loop.
            Do While queDataInput.Count > 0 And (Not blnStopping)
                Dim bytInput = DirectCast(queDataInput.Dequeue, Byte())
                ProcessInputData(bytInput)
            Loop

            If blnStopping Then
                Exit Sub
            End If

            ' NeedToConnect starts the connection. SendNextTransaction is set only when a
            ' transaction was skipped, so the next one is tried on this tick.
            Select Case enmPoOutgoingState
                Case PoOutgoingStates.NeedToConnect
                    ConnectToPoServer()
                Case PoOutgoingStates.SendNextTransaction
                    SendNextTransaction()
                Case PoOutgoingStates.Connecting
                    ' Gives the connection 30 seconds from ConnectToPoServer to raise OnConnected.
                    ' A start at time t gives up on the first tick at or after t plus 30 s.
                    If (System.DateTime.UtcNow - dttStartConnectionTime).TotalSeconds >= 30 Then
                        If blnPoSyncTrace Then
                            PoSyncLog("Outgoing: Timeout while trying to connect to " & strStationCallsign & " at " & objPoStation.strAddress & ":" & objPoStation.intPort.ToString, False)
                        End If
                        SetFinalResult("Timeout while trying to connect to " & strStationCallsign & " at " & objPoStation.strAddress & ":" & objPoStation.intPort.ToString)
                        EndSession()
                        Exit Sub
                    End If
            End Select

            ' With intReadTimeout at 60, a read started at time t fails on the first tick after t
            ' plus 60 s. MaxValue is never below the current time, so while no read is in progress
            ' there is no timeout.
            If dttStartRead < System.DateTime.UtcNow.AddSeconds(-intReadTimeout) Then
                PoSyncLog("Outgoing: Timeout while waiting for read from " & strStationCallsign, False)
                SetFinalResult("Timeout while waiting for read from " & strStationCallsign)
                EndSession()
                Exit Sub
            End If
        Catch ex As Exception
            PoSyncLog("Outgoing: Exception in session with " & strStationCallsign & ": " & ex.Message, False)
            SetFinalResult("Exception in session with " & strStationCallsign & ": " & ex.Message)
            EndSession()
            Exit Sub
        End Try

        If Not blnStopping And Not IsNothing(tmrSessionTimer) Then
            Try
                tmrSessionTimer.Start()
            Catch
                ' Ignore
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Called only by the timer in NeedToConnect. It switches to Connecting before calling Connect,
    ''' so later ticks apply the 30 second check instead of connecting again. Always returns an
    ''' empty string.
    ''' </summary>
    Private Function ConnectToPoServer() As String
        If enmPoOutgoingState <> PoOutgoingStates.NeedToConnect Then Return ""

        dttStartConnectionTime = System.DateTime.UtcNow

        enmPoOutgoingState = PoOutgoingStates.Connecting

        If Not objServerConnection Is Nothing Then
            objServerConnection = Nothing
        End If

        objServerConnection = New Ipport

        ' Handlers are added by hand rather than through Handles, and CloseConnection removes the
        ' same four.
        AddHandler objServerConnection.OnConnected, AddressOf OnConnected
        AddHandler objServerConnection.OnDataIn, AddressOf OnDataIn
        AddHandler objServerConnection.OnDisconnected, AddressOf OnDisconnected
        AddHandler objServerConnection.OnError, AddressOf OnError

        If blnPoSyncTrace Then
            PoSyncLog("Outgoing: Attempt to connect to " & strStationCallsign & " at " & objPoStation.strAddress & ":" & objPoStation.intPort.ToString, False)
        End If

        Try
            With objServerConnection
                .Timeout = 10
                .Linger = True
                .KeepAlive = True
                .AcceptData = True
                .Connect(objPoStation.strAddress, objPoStation.intPort)
            End With
        Catch
            ' A Connect that throws also marks the sync as failed in the database for this
            ' station, unlike the 30 second timeout path, which only ends the session.
            PoSyncLog("Outgoing: Unable to connect to " & strStationCallsign & " at " & objPoStation.strAddress & ":" & objPoStation.intPort.ToString & " (" & Err.Description & ")", False)
            SetFinalResult("Unable to connect to " & strStationCallsign & " at " & objPoStation.strAddress & ":" & objPoStation.intPort.ToString)
            objSQLdatabase.PoSyncFailed(objPoStation.strCallsign)
            EndSession()
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Start of the current read. OnSessionTimer compares it against intReadTimeout seconds.
    ''' </summary>
    Private dttStartRead As Date
    Private intReadTimeout As Integer = 60

    ''' <summary>
    ''' Prepares to read the next reply line: clears the queue and the line buffer and restarts the
    ''' read timer. Callers invoke it before SendLine so the clear cannot drop a reply to the line
    ''' just sent.
    ''' </summary>
    Private Sub StartReadingRequest()
        dttStartRead = System.DateTime.UtcNow
        enmDataState = PoDataState.GetLine
        queDataInput.Clear()
        sbdInput.Length = 0
    End Sub

    ''' <summary>
    ''' Switches to block mode for intSize bytes, clearing queued input and restarting the read
    ''' timer.
    ''' </summary>
    Private Sub StartReadingData(intSize As Integer)
        intBlockSize = intSize
        ReDim bytDataBlock(intBlockSize)
        intBlockIndex = 0
        queDataInput.Clear()
        dttStartRead = System.DateTime.UtcNow
        enmDataState = PoDataState.GetDataBlock
    End Sub

    ''' <summary>
    ''' In line mode each CR hands the text gathered so far to ProcessInputLine. The buffer is
    ''' emptied only by StartReadingRequest, which the handlers that expect another line call. Bytes
    ''' are mapped to characters one at a time with Chr.
    ''' </summary>
    Private Sub ProcessInputData(bytInput As Byte())
        For Each bytDataItem In bytInput

            Select Case enmDataState
                Case PoDataState.GetLine

                    ' For example, the bytes O, K, CR, LF give the line OK. The LF after the CR is
                    ' dropped, not turned into an empty line.
                    If bytDataItem <> NUL And bytDataItem <> LF Then
                        If bytDataItem = CR Then
                            ProcessInputLine(sbdInput.ToString)
                        Else
                            sbdInput.Append(Chr(bytDataItem))
                        End If
                    End If
                Case PoDataState.GetDataBlock
                    ' Block mode stores bytes until intBlockSize have arrived, then clears the
                    ' read timer. A block is expected only in WaitingForTransaction.
                    bytDataBlock(intBlockIndex) = bytDataItem
                    intBlockIndex += 1
                    If intBlockIndex = intBlockSize Then
                        ' All data received
                        dttStartRead = DateTime.MaxValue

                        If enmPoOutgoingState <> PoOutgoingStates.WaitingForTransaction Then
                            PoSyncLog("Incoming: Unexpected input data block", False)
                        End If
                    End If
            End Select
        Next
    End Sub

    Private Sub ProcessDataBlock()
        ' We can never send a data block, so this can not happen.
    End Sub

    ''' <summary>
    ''' Routes one complete reply line by state. The state was set by whichever step sent the line
    ''' being answered.
    ''' </summary>
    Private Sub ProcessInputLine(strLine As String)
        If blnPoSyncTrace Then
            PoSyncLog("Outgoing: Received line " & strLine, False)
        End If

        Select Case enmPoOutgoingState
            Case PoOutgoingStates.WaitingForLogonPrompt
                SendOurLogon(strLine)
            Case PoOutgoingStates.WaitingForLogonReply
                ProcessLogonReply(strLine)
            Case PoOutgoingStates.ProposingTransaction
                ProcessTransactionProposalResponse(strLine)
            Case PoOutgoingStates.SendingTransaction
                ProcessTransactionSendResponse(strLine)

            Case Else
                PoSyncLog("Ougoing: Unhandled event state: " & enmPoOutgoingState.ToString, False)
        End Select

    End Sub

    ''' <summary>
    ''' Expects POSYNCHELLO followed by at least one word, with an optional third word as a
    ''' challenge. A prompt of POSYNCHELLO X C1 yields POSYNCLOGON, our callsign, and
    ''' MakeChallengeResponse of C1 with the station password. A prompt of POSYNCHELLO X yields no
    ''' response part.
    ''' </summary>
    Private Sub SendOurLogon(strLogonPrompt As String)
        If blnPoSyncTrace Then
            PoSyncLog("Outgoing: Logon prompt received: " & strLogonPrompt, False)
        End If
        Dim aryParts = strLogonPrompt.Split(" "c)
        ' Option Compare Text makes the keyword match case-insensitive.
        If aryParts.Count < 2 OrElse aryParts(0) <> "POSYNCHELLO" Then
            PoSyncLog("Outgoing: Invlid logon prompt received from " & strStationCallsign & ": " & strLogonPrompt, False)
            SetFinalResult("Invlid logon prompt received from " & strStationCallsign & ": " & strLogonPrompt)
            EndSession()
            Exit Sub
        End If
        Dim strOurLogonToSend = "POSYNCLOGON " & PoSyncCallsign("")
        If aryParts.Count > 2 Then
            strOurLogonToSend &= " " & MakeChallengeResponse(aryParts(2), objPoStation.strPassword)
        End If
        If blnPoSyncTrace Then
            PoSyncLog("Outgoing: Sending our logon string to " & strStationCallsign & ": " & strOurLogonToSend, False)
        End If
        ' The state change and read reset come before the send, so the reply is routed to
        ' ProcessLogonReply and not cleared away.
        enmPoOutgoingState = PoOutgoingStates.WaitingForLogonReply
        StartReadingRequest()
        SendLine(strOurLogonToSend, True)
    End Sub

    ''' <summary>
    ''' Only the first word is tested. OK, in any case given Option Compare Text, continues;
    ''' anything else ends the session with the reply as the result.
    ''' </summary>
    Private Sub ProcessLogonReply(strReply As String)
        If blnPoSyncTrace Then
            PoSyncLog("Outgoing: Received logon response from " & strStationCallsign & ": " & strReply, False)
        End If
        Dim aryParts = strReply.Split(" "c)
        If aryParts(0) = "OK" Then
            If blnPoSyncTrace Then
                PoSyncLog("Outgoing: Successfully logged onto " & strStationCallsign, False)
            End If

            ' 20191012 Handle test connection only case here.
            If enmAction <> PoOutgoingActionStates.SendTransactions Then
                If blnPoSyncTrace Then
                    PoSyncLog("Outgoing: Sending good bye to " & strStationCallsign, False)
                End If
                ' The far end may close as soon as it reads BYE; that is the normal end.
                enmPoOutgoingState = PoOutgoingStates.EndingConnection
                SendLine("BYE", True)
                ' The pause gives BYE time to go out before EndSession closes the socket.
                Thread.Sleep(500)
                SetFinalResult("Successfully connected to " & strStationCallsign)
                objPoStation.blnOutgoingSuccessful = True
                EndSession()
                Exit Sub
            End If

            BeginSendingTransactions()
        Else
            PoSyncLog("Outgoing: Error loggong onto " & strStationCallsign & ": " & strReply, False)
            SetFinalResult("Error loggong onto " & strStationCallsign & ": " & strReply)
            EndSession()
        End If
    End Sub

    ''' <summary>
    ''' Copies the pending IDs into an array once, so transactions queued during the session wait
    ''' for the next one. An empty list counts as success and ends the session without sending BYE.
    ''' </summary>
    Private Sub BeginSendingTransactions()
        Dim lstTransactionIDs = objSQLdatabase.GetPendingOutgoingTransactions(strStationCallsign)
        intNumPendingTransactions = lstTransactionIDs.Count
        If blnPoSyncTrace Then
            PoSyncLog("Outgoing: Number of pending transactions for " & strStationCallsign & " = " & intNumPendingTransactions.ToString, False)
        End If
        If intNumPendingTransactions = 0 Then
            If blnPoSyncTrace Then
                PoSyncLog("There are no pending transactions.  Ending the session.", False)
            End If
            objPoStation.blnOutgoingSuccessful = True
            EndSession()
            Exit Sub
        End If

        Try
            ReDim aryPendingTransactions(intNumPendingTransactions - 1)
            Dim i = 0
            For Each strPendingID As String In lstTransactionIDs
                aryPendingTransactions(i) = strPendingID
                i += 1
            Next
        Catch
            PoSyncLog("Outgoing: Exception settting up array of transactions: " & Err.Description, False)
            SetFinalResult("Exception settting up array of transactions: " & Err.Description)
            EndSession()
            Exit Sub
        End Try

        ' Starts the send loop. From here each OK reply to a sent transaction calls
        ' SendNextTransaction again.
        intNextTransactionIndex = 0
        SendNextTransaction()
    End Sub

    ''' <summary>
    ''' Sends one TR proposal and returns; the reply drives the next step. When the index passes the
    ''' end of the snapshot, the run counts as successful, BYE is sent and the session ends.
    ''' </summary>
    Private Sub SendNextTransaction()
        If blnStopping Then
            Exit Sub
        End If
        If intNextTransactionIndex >= intNumPendingTransactions Then
            objPoStation.blnOutgoingSuccessful = True
            If blnPoSyncTrace Then
                ' This re-query only feeds the log, reporting whether other transactions are still
                ' pending for the station.
                Dim lstTransactionIDs = objSQLdatabase.GetPendingOutgoingTransactions(strStationCallsign)
                Dim intRemaining As Integer = lstTransactionIDs.Count
                If intRemaining = 0 Then
                    PoSyncLog("Outgoing: Finished sending all transactions. Sending good bye to remote station.", False)
                Else
                    PoSyncLog("Outgoing: Finished sending, but " & intRemaining.ToString & " transactions pending. Sending good bye to remote station.", False)
                End If
            End If
            ' The far end may close as soon as it reads BYE; that is the normal end.
            enmPoOutgoingState = PoOutgoingStates.EndingConnection
            SendLine("BYE", True)
            Thread.Sleep(500)
            EndSession()
            Exit Sub
        End If
        strTransactionIDBeingSent = aryPendingTransactions(intNextTransactionIndex)
        ' The index advances before loading, so a transaction that fails to load or compress is
        ' skipped, not retried.
        intNextTransactionIndex += 1
        Dim strXml = objSQLdatabase.GetTransactionXml(strStationCallsign, strTransactionIDBeingSent)
        ' A transaction with no XML is deleted, and the state is set so the next timer tick moves
        ' on.
        If IsNothing(strXml) OrElse strXml.Length = 0 Then
            PoSyncLog("Outgoing: Error - Unable to get Xml for transaction " & strTransactionIDBeingSent, False)
            If objSQLdatabase.DeleteTransaction(strStationCallsign, strTransactionIDBeingSent) Then
                If blnPoSyncTrace Then
                    PoSyncLog("Outgoing: Deleted outgoing transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent, False)
                End If
            Else
                PoSyncLog("Outgoing: Failure deleting outgoing transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent, False)
            End If

            enmPoOutgoingState = PoOutgoingStates.SendNextTransaction
            Exit Sub
        End If
        ' The payload is the XML bytes followed by any MIME bytes. For example, 1000 bytes of XML
        ' and 500 of MIME make a 1500 byte buffer, with indexes 1000 to 1499 holding the MIME.
        Dim bytXml() As Byte = StringToByteArray(strXml)
        Dim intXmlLen = bytXml.Length
        Dim intMimeLen As Integer = 0
        Dim bytMime = objSQLdatabase.GetTransactionMIME(strStationCallsign, strTransactionIDBeingSent)
        If Not IsNothing(bytMime) AndAlso bytMime.Length > 0 Then
            intMimeLen = bytMime.Length
            ReDim Preserve bytXml(intXmlLen + intMimeLen - 1)
            For intI As Integer = 0 To intMimeLen - 1
                bytXml(intXmlLen + intI) = bytMime(intI)
            Next
        End If
        If blnCompressOutgoing Then
            ' A result of zero or less is treated as failure. The transaction is deleted and
            ' skipped, like one with no XML.
            Dim result = Compression.Encode(bytXml, bytTransactionToSend, False)
            If result <= 0 Then
                PoSyncLog("Outgoing: Error compressing transaction " & strTransactionIDBeingSent, False)
                objSQLdatabase.DeleteTransaction(strStationCallsign, strTransactionIDBeingSent)
                enmPoOutgoingState = PoOutgoingStates.SendNextTransaction
                Exit Sub
            End If
        Else
            bytTransactionToSend = bytXml
        End If

        If Not IsNothing(bytTransactionToSend) AndAlso bytTransactionToSend.Length > 0 And Not blnStopping Then
            enmPoOutgoingState = PoOutgoingStates.ProposingTransaction
            ' 20190122 Added next statement. - Was forgotten before just after above statement.
            StartReadingRequest()
            Dim intCompressedLen As Integer = bytTransactionToSend.Length

            Dim strProposal As String
            ' Announces the ID, the payload length on the wire, the XML length, the MIME length
            ' and the compression flag. For example, 1500 bytes compressed to 600 give TR, the ID,
            ' then 600 1000 500 True, so the receiver knows how many bytes follow and where to
            ' split them.
            strProposal = "TR " & strTransactionIDBeingSent & " " & intCompressedLen.ToString & " " & intXmlLen.ToString & " " & intMimeLen.ToString & " " & blnCompressOutgoing.ToString
            If blnPoSyncTrace Then
                PoSyncLog("Outgoing: Proposal to " & strStationCallsign & ": " & strProposal, False)
            End If
            SendLine(strProposal, True)

        Else
            PoSyncLog("Outgoing: Unable to obtain actual transaction record for ID " & strTransactionIDBeingSent, False)
        End If

    End Sub

    ''' <summary>
    ''' An OK reply sends the payload held in bytTransactionToSend and waits in SendingTransaction
    ''' for the final reply. The sent count rises only if SendData succeeds.
    ''' </summary>
    Private Sub ProcessTransactionProposalResponse(strResponse As String)
        Dim aryParts = strResponse.Split(" "c)
        If aryParts(0) = "OK" Then
            If blnPoSyncTrace Then
                PoSyncLog("Outgoing: Sending transaction " & strTransactionIDBeingSent, False)
            End If
            enmPoOutgoingState = PoOutgoingStates.SendingTransaction
            StartReadingRequest()
            If SendData(bytTransactionToSend) Then intTransactionsSent += 1
        Else
            ' Any other reply counts as a rejection. For a known station the ID is recorded as
            ' sent and the row deleted, so it is not offered again, and the next one is proposed
            ' at once.
            intTransactionsRejected += 1
            If blnPoSyncTrace Then
                PoSyncLog("Outgoing: Station rejected transaction " & strTransactionIDBeingSent & " Response=" & strResponse, False)
            End If

            ' 20190103 START -------------------------
            ' New code, send to temp table instead
            If dicPoSyncStations.ContainsKey(strStationCallsign) Then
                objSQLdatabase.PoSyncSentTransaction(strStationCallsign, strTransactionIDBeingSent)
                If objSQLdatabase.DeleteTransaction(strStationCallsign, strTransactionIDBeingSent) Then
                    If blnPoSyncTrace Then
                        PoSyncLog("Outgoing: Deleted rejected transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent, False)
                    End If
                Else
                    PoSyncLog("Outgoing: Error deleting rejected transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent, False)
                End If
            End If
            SendNextTransaction()
        End If
    End Sub

    ''' <summary>
    ''' An OK after the payload deletes the transaction and moves on. Any other reply ends the whole
    ''' session, leaving this transaction and later ones pending.
    ''' </summary>
    Private Sub ProcessTransactionSendResponse(strResponse As String)
        Dim aryParts = strResponse.Split(" "c)
        If aryParts(0) = "OK" Then
            If blnPoSyncTrace Then
                PoSyncLog("Outgoing: Transaction successfully sent to " & strStationCallsign & " Deleting: " & strTransactionIDBeingSent, False)
            End If
            If objSQLdatabase.DeleteTransaction(strStationCallsign, strTransactionIDBeingSent) Then
                If blnPoSyncTrace Then
                    PoSyncLog("Outgoing: Deleted outgoing transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent, False)
                End If
            Else
                PoSyncLog("Outgoing: Failure deleting outgoing transaction for " & strStationCallsign & ": " & strTransactionIDBeingSent, False)
            End If
            SendNextTransaction()
        Else
            PoSyncLog("Outoing: Error reported on transaction send: " & strResponse, False)
            SetFinalResult("Error sending transaction " & strTransactionIDBeingSent & " Response = " & strResponse)
            EndSession()
        End If
    End Sub

    ''' <summary>
    ''' Each step checks for Nothing, so a second call does no harm. Disconnect runs while
    ''' blnConnected is still True, so a disconnect event raised during it reaches OnDisconnected's
    ''' normal-end branch when EndSession has set EndingConnection.
    ''' </summary>
    Public Sub CloseConnection()
        If objServerConnection IsNot Nothing AndAlso objServerConnection.Connected Then
            If blnPoSyncTrace Then
                PoSyncLog("Outgoing: Closing connection to " & strStationCallsign, False)
            End If
            objServerConnection.Disconnect()
        End If
        If objServerConnection IsNot Nothing Then
            RemoveHandler objServerConnection.OnConnected, AddressOf OnConnected
            RemoveHandler objServerConnection.OnDataIn, AddressOf OnDataIn
            RemoveHandler objServerConnection.OnDisconnected, AddressOf OnDisconnected
            RemoveHandler objServerConnection.OnError, AddressOf OnError
            objServerConnection.Dispose()
        End If
        objServerConnection = Nothing
        blnConnected = False
    End Sub

    ''' <summary>
    ''' Only a connect during Connecting advances to waiting for the logon prompt and starts the
    ''' read timer, which then limits how long the prompt may take.
    ''' </summary>
    Private Sub OnConnected(s As Object, e As IpportConnectedEventArgs)
        blnConnected = True
        If enmPoOutgoingState = PoOutgoingStates.Connecting Then
            If blnPoSyncTrace Then
                PoSyncLog("Outgoing: Connected to " & strStationCallsign & ". Waiting for logon prompt.", False)
            End If
            enmPoOutgoingState = PoOutgoingStates.WaitingForLogonPrompt
            StartReadingRequest()
        End If

    End Sub

    ''' <summary>
    ''' A disconnect outside EndingConnection is a failure. During EndingConnection, which
    ''' EndSession and the BYE paths set first, it is only logged.
    ''' </summary>
    Private Sub OnDisconnected(s As Object, e As IpportDisconnectedEventArgs)
        If Not blnConnected Then
            Exit Sub
        End If
        blnConnected = False
        If enmPoOutgoingState = PoOutgoingStates.EndingConnection Then
            If blnPoSyncTrace Then
                PoSyncLog("Outgoing: Normal disconnection from " & strStationCallsign, False)
            End If
        Else
            If blnPoSyncTrace Then
                PoSyncLog("Outgoing: Unexpected disconnecton from " & strStationCallsign, False)
            End If
            SetFinalResult("Unexpected disconnecton from " & strStationCallsign)
            EndSession()
        End If
    End Sub

    ''' <summary>
    ''' Any component error ends the session with the error text as the result, unless an earlier
    ''' result was already set.
    ''' </summary>
    Private Sub OnError(s As Object, e As IpportErrorEventArgs)
        Dim strError = e.Description
        If blnPoSyncTrace Then
            PoSyncLog("Outgoing: Error reported on connection to " & strStationCallsign & ": " & strError, False)
        End If
        SetFinalResult("Error reported on connection to " & strStationCallsign & ": " & strError)
        EndSession()
    End Sub

    ''' <summary>
    ''' Appends CR, the same terminator ProcessInputData uses for replies. A closed connection or a
    ''' send error ends the session and returns False; the callers here ignore the return value.
    ''' </summary>
    Private Function SendLine(strText As String, Optional blnWaitForReply As Boolean = True) As Boolean
        Static bytTerminator() As Byte = {&HD}
        If objServerConnection Is Nothing OrElse Not objServerConnection.Connected Then
            SetFinalResult("Outgoing: Disconnected")
            EndSession()
            Return False
        End If
        Dim strLine As String = strText & Chr(&HD)
        Try
            objServerConnection.Send(GetBytes(strLine))
        Catch
            PoSyncLog("Outgoing: SendLine Error sending line: " & Err.Description, False)
            SetFinalResult("SendLine Error sending line: " & Err.Description)
            EndSession()
            Return False
        End Try
        intTotalBytes += strText.Length
        Return True
    End Function

    ''' <summary>
    ''' Counts the bytes before sending, then sends the whole array in one call. A short pause
    ''' follows each send.
    ''' </summary>
    Private Function SendData(bytData() As Byte) As Boolean
        If objServerConnection Is Nothing OrElse Not objServerConnection.Connected Then
            ' No validation that all data was sent, so all assumed sent.
            SetFinalResult("Outgoing: Disconnected from station")
            EndSession()
            Return False
        End If

        intTotalBytes += bytData.Length

        Try
            ' Works but as may as permit amount (8192) so we could chunk but for now requires max tw 128
            objServerConnection.Send(bytData)
        Catch
            Globals.Exception("Outgoing: Error sending data: " & Err.Description, False)
            PoSyncLog("Error sending data: " & Err.Description, False)
            SetFinalResult("Error sending data: " & Err.Description)
            EndSession()
            Return False
        End Try

        Thread.Sleep(10)
        Return True
    End Function

    ''' <summary>
    ''' Runs on the component's event thread and only queues the bytes, leaving parsing and state
    ''' changes to OnSessionTimer.
    ''' </summary>
    Private Sub OnDataIn(s As Object, e As IpportDataInEventArgs)
        If e IsNot Nothing AndAlso e.TextB IsNot Nothing AndAlso e.TextB.Length > 0 Then
            queDataInput.Enqueue(e.TextB)
        End If
    End Sub

End Class
