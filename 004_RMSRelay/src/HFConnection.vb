Option Compare Text

Imports System.Text
Imports System.Threading
Imports System.Timers
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Strings
Imports WinlinkServiceClasses
Imports System.Globalization
Imports System.Security.Cryptography

Public Class HFConnection

#Region "Class Data"
    ''' <summary>
    ''' Current phase of the B2 exchange. ProtocolCommands dispatches on it once the handshake is
    ''' accepted, and OnPollTimer checks it to decide whether an incoming block is binary message
    ''' data or CR-delimited command text.
    ''' </summary>
    Private enmB2State As B2States
    ''' <summary>
    ''' Handshake phase of the session. It starts at Connected, where SID, challenge, grid-square
    ''' and mode lines are read. It moves to Accepted when a line ending in "&gt;" arrives, and
    ''' after that B2 commands are processed. Disconnect sets it to Disconnecting, and
    ''' CancelDisconnectTimer sets it to Disconnected, where every line is ignored.
    ''' </summary>
    Private enmProtocolState As ProtocolStates
    ''' <summary>
    ''' Result reported through SuccessfulConnection. It stays ConnectFail until
    ''' NoteSuccessfulConnection runs or ParseInboundSID marks the peer NotHybridNode.
    ''' NoteSuccessfulConnection never overwrites NotHybridNode, so that result sticks for the rest
    ''' of the session.
    ''' </summary>
    Private enmConnectionResult As HFSession.ConnectionResult = HFSession.ConnectionResult.ConnectFail
    Private blnClose As Boolean
    ''' <summary>
    ''' Set when either side sends FQ. ConnectionCompletedNormally reads it, and it is cleared again
    ''' when the handshake prompt is accepted.
    ''' </summary>
    Private blnFQSeen As Boolean
    ''' <summary>
    ''' Set after B2PostOutboundMessages has handled an acceptance. When set, the next FC or FF seen
    ''' while waiting for a new command first runs B2ConfirmSentMessages, so the messages just sent
    ''' are recorded as delivered before the new exchange begins.
    ''' </summary>
    Private blnNeedAcknowledgement As Boolean
    ''' <summary>
    ''' Becomes True only after a numeric ";PQ:" challenge is received. It makes the handshake reply
    ''' include a ";PR:" response built from the stored challenge.
    ''' </summary>
    Private blnSecureLogin As Boolean = False
    ''' <summary>
    ''' Together with blnSendRadioNetworkMessages, this selects which pending messages the
    ''' connected-RMS proposal path asks the database for. Both flags are changed by the peer's SID
    ''' and by operating-mode lines.
    ''' </summary>
    Private blnSendCMSMessages As Boolean
    Private blnRadioNetworkConnection As Boolean
    Private blnSendRadioNetworkMessages As Boolean
    Private blnSendViaTelnet As Boolean
    ''' <summary>
    ''' While True, lines received and sent are kept out of the session display, so the telnet login
    ''' exchange is not shown. It is cleared once the password has been sent.
    ''' </summary>
    Private blnLoggingIn As Boolean = False
    Private blnUsedPartial As Boolean = False
    ''' <summary>
    ''' Cleared by ParseInboundSID when WantPMLines says the peer does not want pending-message
    ''' digests. blnSentPMlines makes sure the digests go out at most once per session.
    ''' </summary>
    Private blnSendPMlines As Boolean = True
    Private blnSentPMlines As Boolean = False
    ''' <summary>
    ''' Chooses the decoder for received messages: True when the peer's SID advertises B2, False
    ''' when it advertises C1.
    ''' </summary>
    Private blnIncomingCompression As Boolean = True
    ''' <summary>
    ''' Running checksum shared by the inbound and outbound proposal builders. Each builder resets
    ''' it before use, so the two directions never mix, provided a proposal block is finished before
    ''' the other direction starts one.
    ''' </summary>
    Private intCheckSum As Integer
    ''' <summary>
    ''' Number of accepted inbound messages still expected. It is decremented as each one decodes,
    ''' and B2MessageInbound hands the turn back to our side when it reaches zero.
    ''' </summary>
    Private intInboundMessageCount As Integer
    ''' <summary>
    ''' One-based index into cllInboundMessageIDs of the proposal whose binary data is arriving now.
    ''' Accepted messages must arrive in the same order they were accepted.
    ''' </summary>
    Private intInboundProposalIndex As Integer
    ''' <summary>
    ''' Number of proposal slots used in the last outbound block, never more than 5.
    ''' B2PostOutboundMessages requires exactly this many answers, then reduces it to the number of
    ''' accepted entries, which B2ConfirmSentMessages confirms.
    ''' </summary>
    Private intProposed As Integer
    Private lstDeferredMids As New List(Of String)
    Private intTotalMessagesSent As Integer = 0
    Private intTotalMessagesConfirmedDelivered As Integer = 0
    Private intTotalMessagesReceived As Integer = 0
    Private intCenterFrequency As Integer = 0
    ''' <summary>
    ''' Characters of proposal text received in the current block, counting one extra per line for
    ''' its terminator. It is held under 1 MiB so a flood of FC lines cannot grow without bound.
    ''' </summary>
    Private intInboundProposalTextLength As Integer = 0
    Private strChallengePhrase As String = ""
    Private strLastCommandReceived As String
    Private strSecureReply As String = ""
    Private strSID As String
    Private strOurCallsign As String = ""
    Private strCurrentCallsign As String
    ''' <summary>
    ''' Accepted inbound proposals in acceptance order. It is a one-based VB Collection indexed by
    ''' intInboundProposalIndex, and rejected proposals never enter it.
    ''' </summary>
    Private cllInboundMessageIDs As Collection = New Collection
    ''' <summary>
    ''' Proposals accepted so far in the current inbound block. CheckDuplicateProposal scans it to
    ''' refuse a message ID that appears twice in one block.
    ''' </summary>
    Private lstInboundProposalsAccept As List(Of Proposal) = New List(Of Proposal)
    ''' <summary>
    ''' Pending outbound entries. Items 1 to intProposed line up one-for-one with the answers in the
    ''' peer's FS line, and B2ConfirmSentMessages consumes them from the front.
    ''' </summary>
    Private cllPendingOutboundMessages As Collection = New Collection
    ''' <summary>
    ''' Message currently being assembled from binary input. It is Nothing between messages, and the
    ''' first byte of the next message creates a fresh one.
    ''' </summary>
    Private objMessageInbound As LocalMessage
    Private objTNCInterface As HFInterface
    Private objTelnetInterface As TelnetInterface
    Private objTelnetCmsInterface As TelnetCmsInterface
    ''' <summary>
    ''' Synchronized queue that carries raw blocks from the interface threads (through ChannelInput)
    ''' to the poll timer thread. Each poll tick takes at most one block.
    ''' </summary>
    Private queInboundData As Queue = Queue.Synchronized(New Queue(32000, 2))
    ''' <summary>
    ''' One-shot timer that delays the radio disconnect so replies already queued can still be
    ''' transmitted. It exists only while a disconnect is pending.
    ''' </summary>
    Private WithEvents tmrDisconnect As Timers.Timer
    ''' <summary>
    ''' Drives OnPollTimer every 100 ms. It is stopped while a block is being processed and started
    ''' again afterwards.
    ''' </summary>
    Private WithEvents tmrPoll As Timers.Timer
#End Region

#Region "Public Methods And Objects"
    ''' <summary>
    ''' Radio (TNC) session. It builds our SID once, enters the Connected handshake phase, and
    ''' starts the 100 ms poll. Nothing is processed until ChannelInput queues data.
    ''' </summary>
    Public Sub New(ByVal objInterface As HFInterface, ByVal blnRadioNetworkConnectionArg As Boolean)

        objTNCInterface = objInterface
        objTelnetInterface = Nothing
        objTelnetCmsInterface = Nothing
        blnSendViaTelnet = False
        ' The shared connection type starts at Normal. SID and mode lines may upgrade it later,
        ' and Close resets it.
        enmHFConnectionType = ConnectionType.Normal
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg
        blnSendCMSMessages = True
        blnSendRadioNetworkMessages = False
        enmConnectionResult = HFSession.ConnectionResult.ConnectFail
        strConnectedGridSquare = ""
        strCurrentCallsign = ""
        ' Our SID is built once per session and sent after the peer's prompt line has been
        ' accepted.
        strSID = MakeSID()
        ProtocolStateChange(ProtocolStates.Connected)
        tmrPoll = New Timers.Timer
        tmrPoll.Interval = 100
        tmrPoll.AutoReset = True
        tmrPoll.Start()
    End Sub

    ''' <summary>
    ''' Telnet session. It matches the radio constructor, except that blnLoggingIn is set so the
    ''' callsign and password prompt exchange stays out of the session display.
    ''' </summary>
    Public Sub New(ByVal objInterface As TelnetInterface, ByVal blnRadioNetworkConnectionArg As Boolean)

        objTelnetInterface = objInterface
        objTelnetCmsInterface = Nothing
        objTNCInterface = Nothing
        blnSendViaTelnet = True
        blnLoggingIn = True
        enmHFConnectionType = ConnectionType.Normal
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg
        blnSendCMSMessages = True
        blnSendRadioNetworkMessages = False
        enmConnectionResult = HFSession.ConnectionResult.ConnectFail
        strConnectedGridSquare = ""
        strCurrentCallsign = ""
        strSID = MakeSID()
        ProtocolStateChange(ProtocolStates.Connected)
        tmrPoll = New Timers.Timer
        tmrPoll.Interval = 100
        tmrPoll.AutoReset = True
        tmrPoll.Start()
    End Sub

    ''' <summary>
    ''' CMS telnet session. It is set up like the plain telnet constructor but uses the CMS
    ''' interface. Send, Disconnect and the binary send path fall back to this interface when the
    ''' other two are Nothing.
    ''' </summary>
    Public Sub New(ByVal objCmsInterface As TelnetCmsInterface, ByVal blnRadioNetworkConnectionArg As Boolean)

        objTelnetCmsInterface = objCmsInterface
        objTelnetInterface = Nothing
        objTNCInterface = Nothing
        blnSendViaTelnet = True
        blnLoggingIn = True
        enmHFConnectionType = ConnectionType.Normal
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg
        blnSendCMSMessages = True
        blnSendRadioNetworkMessages = False
        enmConnectionResult = HFSession.ConnectionResult.ConnectFail
        strConnectedGridSquare = ""
        strCurrentCallsign = ""
        strSID = MakeSID()
        ProtocolStateChange(ProtocolStates.Connected)
        tmrPoll = New Timers.Timer
        tmrPoll.Interval = 100
        tmrPoll.AutoReset = True
        tmrPoll.Start()
    End Sub

    Public Sub SetOurCallsign(ByVal strCallsign As String)

        strOurCallsign = strCallsign
    End Sub

    ''' <summary>
    ''' Peer callsign. It is used in logs, delivery records, routing decisions and the identity line
    ''' sent during the handshake.
    ''' </summary>
    Public Sub SetCallsign(ByVal strCallsign As String)

        strCurrentCallsign = strCallsign
    End Sub

    ''' <summary>
    ''' Frequency recorded with each radio-only message log entry, both sent and rejected.
    ''' </summary>
    Public Sub SetCenterFrequency(ByVal intFreq As Integer)

        intCenterFrequency = intFreq
    End Sub

    Public Function TotalMessagesSent() As Integer

        Return intTotalMessagesSent
    End Function

    ''' <summary>
    ''' Equals intTotalMessagesSent as of the last B2ConfirmSentMessages call, because that method
    ''' copies the count rather than adding to it.
    ''' </summary>
    Public Function TotalMessagesConfirmedDelivered() As Integer

        Return intTotalMessagesConfirmedDelivered
    End Function

    Public Function TotalMessagesReceived() As Integer

        Return intTotalMessagesReceived
    End Function

    ''' <summary>
    ''' Takes the ID from the TNC interface first, then the plain telnet interface. A CMS telnet
    ''' session yields an empty ID.
    ''' </summary>
    Private Function TelemetryConnectionAttemptID() As String

        If (objTNCInterface IsNot Nothing) Then
            Return objTNCInterface.TelemetryConnectionAttemptID()
        End If

        If (objTelnetInterface IsNot Nothing) Then
            Return objTelnetInterface.TelemetryConnectionAttemptID()
        End If

        Return ""
    End Function

    Private Function TelemetryRouteDecisionID() As String

        If (objTNCInterface IsNot Nothing) Then
            Return objTNCInterface.TelemetryRouteDecisionID()
        End If

        If (objTelnetInterface IsNot Nothing) Then
            Return objTelnetInterface.TelemetryRouteDecisionID()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Only the array reference is queued. Each block is later handled whole on the timer thread,
    ''' so the caller should not reuse the array afterwards.
    ''' </summary>
    Public Sub ChannelInput(ByRef bytData() As Byte)

        'Queue data received from our radio or telnet user.  It will be processed in OnPollTimer.
        queInboundData.Enqueue(bytData)
    End Sub
#End Region

#Region "Poll And Protocol Handlers"
    Private Sub OnPollTimer(source As Object, e As System.Timers.ElapsedEventArgs) Handles tmrPoll.Elapsed

        ' Timers.Timer raises Elapsed on thread-pool threads, so ticks can overlap. This static
        ' flag lets only one tick process data at a time.
        Static blnBusy As Boolean = False
        ' Static so that a command split across two radio or telnet blocks keeps assembling until
        ' its CR arrives. For example, blocks "F" and "F\r" together yield "FF".
        Static objTelCommand As New Text.StringBuilder
        Dim bytDequeue() As Byte
        Dim bytData() As Byte
        Dim enuChar As Byte
        Dim intIndex As Integer

        'Timer is stopped while we're processing data.  If we have to wait until 100 milliseconds to process
        '  incoming data serial data is blocking the port, causing problems.
        If blnBusy = True Then Exit Sub
        blnBusy = True
        ' After Close, ticks that are already queued do nothing.
        If blnClose Then
            'We're closing.
            blnBusy = False
            Exit Sub
        End If

        Try
            ' Stopped so a slow block, such as a decompression or a database write, cannot stack
            ' up further ticks behind it. It is restarted at the end.
            tmrPoll.Stop()
        Catch
        End Try

        'Read all queued data
        If queInboundData.Count > 0 Then
            ' Only one block is taken per tick. Any remaining blocks wait for the following 100 ms
            ' ticks.
            Try
                ' The dequeue can fail if the queue is emptied by a protocol error in
                ' B2MessageInbound on another tick, which clears queInboundData.
                bytDequeue = CType(queInboundData.Dequeue, Byte())
            Catch
                'Can't get data from the queue
                '  Normally shouldn't happen but potentially could happen when the HF session is being closed during a read operation
                '  This could happen since the Queue object is synchronized
                blnBusy = False
                tmrPoll.Start()
                Exit Sub
            End Try
            bytData = bytDequeue
            'Log data input
            IoTrace("In from user", bytData)
            Try
                ' In binary mode the whole block goes to the message assembler, with no CR/LF
                ' splitting, because message bytes may contain any value.
                If enmB2State = B2States.ReceivingB2Messages Then
                    'Save data bytes
                    B2MessageInbound(bytData)
                Else
                    'Process ASCII CR delimited commands
                    For intIndex = 0 To UBound(bytData)
                        'Start assembling the command string at the first valid character
                        enuChar = bytData(intIndex)
                        'Ignore LF
                        If enuChar = 10 Then Continue For
                        'Watch for a CR, signifying the end of the command.
                        If enuChar = 13 Then
                            'End of the command.  Process it.
                            If objTelCommand.Length <> 0 Then
                                ProtocolCommands(objTelCommand.ToString)
                                objTelCommand.Length = 0
                            End If
                        Else
                            'Ignore NULL
                            If enuChar <> 0 Then
                                ' Each byte maps straight to one character, so command text is
                                ' handled as single-byte characters.
                                objTelCommand.Append(Chr(enuChar))
                            End If
                            ' A line that grows past 1 MiB without a CR is treated as a protocol
                            ' error. The builder is emptied and the session ends with the delayed
                            ' disconnect.
                            If objTelCommand.Length > 1048576 Then
                                'Command is too long and won't be recognized anyway.
                                'Good time to ding the other station for a protocol error and disconnect
                                objTelCommand.Length = 0
                                Send("[210] Protocol Error - Input record exceeds one MiB...", True)
                                Disconnect(15000)
                                Exit For
                            End If
                        End If
                    Next
                End If
            Catch pException As Exception
                ' Any exception raised while handling a command or binary data ends the session.
                ' The partial command is discarded so it cannot leak into a later session state.
                Exception("[HFConnection.OnPollTimer] " & pException.Message, False)
                objTelCommand.Length = 0
                Disconnect(15000)
            End Try
        End If
        ' The busy flag is cleared before the restart so the next tick can run.
        blnBusy = False
        Try
            tmrPoll.Start()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Called when the peer's next FC, FF, FQ or prompt shows it has taken the messages just sent.
    ''' It walks the first intProposed entries (at most 5) in proposal order, records each as
    ''' delivered, logs it and traces it, then drops it from the front of the pending collection.
    ''' Only the accepted slots of the last proposal block remain by then, because the others are
    ''' dropped from the pending collection when the peer's answer is handled.
    ''' </summary>
    Private Sub B2ConfirmSentMessages()

        'Figure out how many messages were proposed and use this routine to mark them sent
        Dim intCount As Integer
        Dim intIndex As Integer
        Dim objEntry As PendingMessageEntry
        Dim objMessage As LocalMessage
        Dim strMid As String

        ' Capped at 5 to match the limit used when the proposals were built.
        intCount = intProposed
        If intCount > 5 Then intCount = 5

        ' Item(1) is always read because each pass removes the front entry, which shifts the next
        ' one forward.
        For intIndex = 1 To intCount
            If cllPendingOutboundMessages.Count = 0 Then Exit For
            objEntry = CType(cllPendingOutboundMessages.Item(1), PendingMessageEntry)
            objMessage = objEntry.objMessage
            If objMessage Is Nothing Then Exit For
            strMid = objEntry.strMessageId

            'Mark the message as delivered
            If GetMidRMS(strMid) <> "" Then
                'Local message is addressed to RMS
                objLocalDatabase.Delivered(strMid, strCurrentCallsign, strCurrentCallsign, MessageDeliveryMethod.Radio, False, TelemetryConnectionAttemptID(), TelemetryRouteDecisionID())
            Else
                'Local message is addressed to a regular user.  It may be directed to a CMS, in which case we don't know until we get the delivery confirmation
                objLocalDatabase.DeliveredToCMS(strMid)
                ' With blnKeepLocalCopy set, the message stays on record as pending for local
                ' users. Only when no copy is kept does the CMS hand-off also count as final
                ' delivery.
                If blnKeepLocalCopy = False Then
                    'If we're keeping messages addressed to us then message will no longer be pending (which counts as delivered to RMS)
                    'When we're not keeping the message, the delivery to CMS is the final delivery
                    objLocalDatabase.Delivered(strMid, strCurrentCallsign, strCurrentCallsign, MessageDeliveryMethod.Radio, False, TelemetryConnectionAttemptID(), TelemetryRouteDecisionID())
                End If
            End If

            ' The trace event name depends on the path: TelnetSentMsg or HFSentMsg.
            If blnSendViaTelnet = True Then
                'Mark message as sent via Telnet
                RoutingLog("Message sent via Telnet to " & strCurrentCallsign, False)
                objMessageTrace.TraceEvent(strMid, "TelnetSentMsg", "Message sent via Telnet to " & strCurrentCallsign, "", "", "", "", "", 0, 0)
            Else
                'Mark message as sent via radio
                RoutingLog("Message sent via radio to " & strCurrentCallsign, False)
                objMessageTrace.TraceEvent(strMid, "HFSentMsg", "Message sent via radio to " & strCurrentCallsign, "", "", "", "", "", 0, 0)
                ' Traceroute and IPING messages only get a forwarding report when they leave over
                ' radio, not over telnet.
                If IsTraceRoute(objMessage.Subject) = True Or objMessage.Subject.ToUpper.Contains("/IPING/") = True Then
                    'Generate a TraceRoute or IPING forwarding report
                    GenerateTracerouteForwardingReport(objMessage, strCurrentCallsign)
                End If
                ' Radio-only logging records the session's center frequency as an outbound event.
                ' Failure is only logged and does not stop the loop.
                If objLocalDatabase.LogRadioOnlyMessage(strMid, intCenterFrequency, EventType.Outbound) Then
                    RoutingLog("Logged message sent to " & strCurrentCallsign & " Radio-only = " & blnRadioNetworkConnection.ToString, False)
                Else
                    RoutingLog("Error trying to log message sent to " & strCurrentCallsign, False)
                End If
            End If
            Try
                ' If the removal fails, the loop still advances. The next pass would then read the
                ' same front entry again.
                cllPendingOutboundMessages.Remove(1)
            Catch
                Exception("[HFConnection.B2ConfirmSentMessages] " & Err.Description, False)
            End Try
        Next

        ' The confirmed count is set equal to the sent count rather than increased, so it is
        ' correct only while every sent message belongs to the block being confirmed.
        intTotalMessagesConfirmedDelivered = intTotalMessagesSent
        blnNeedAcknowledgement = False
        ' Hands control back to command parsing. Callers then start the inbound or outbound step
        ' that the peer's command asked for.
        StateChange(B2States.WaitingForNewCommand)
    End Sub

    ''' <summary>
    ''' Builds and saves a new message to the originator reporting that a traceroute or IPING
    ''' message was forwarded by this site to strDeliveredTo. It also appends trace entries for both
    ''' the original and the report, and posts a Delivered event for the original.
    ''' </summary>
    Private Sub GenerateTracerouteForwardingReport(ByVal objMessage As LocalMessage, ByVal strDeliveredTo As String)

        'Notify the sender that this message has been forwarded via radio to the next RMS
        Dim strMsgType As String
        Dim objReply As New LocalMessage
        Dim strDestinationRMS As String = ""
        Dim strBody As String
        Dim strReportToAddress As String
        Dim strNewMid As String

        ' A subject containing /IPING/ makes an IPING report. Any other subject, which the caller
        ' only passes after IsTraceRoute, gives a TraceRoute report.
        If objMessage.Subject.ToUpper.Contains("/IPING/") Then
            strMsgType = "IPING"
        Else
            strMsgType = "TraceRoute"
        End If

        'Create message and send back
        ' Get RMS destiantion callsign
        If objMessage.cllToAddresses.Count > 0 Then
            strDestinationRMS = CType(objMessage.cllToAddresses(1), LocalAddress).RadioAddress
        End If
        'Get sender's internet address
        strReportToAddress = IsTraceRouteReply(objMessage.Subject)
        If strReportToAddress = "" Then strReportToAddress = objMessage.Sender.RadioAddress

        'Update message object
        objReply.AddAddress(strReportToAddress, False)
        objReply.SetSender(strSiteCallsign)
        objReply.SetGridsquare(strGridSquare)
        objReply.SetSubject(strMsgType & " forwarding report from " & strSiteCallsign & " for " & objMessage.MessageId & " destination " & strDestinationRMS)
        objReply.SetSource("RMS_Relay")
        objReply.SetRMSOriginator(strSiteCallsign)
        ' The report gets its own random message ID, which is used in its trace entries and
        ' routing log line.
        strNewMid = GetNewRandomMid()
        objReply.SetMessageID(strNewMid)

        ' The body uses bare CR line breaks, matching how message text is sent elsewhere in this
        ' session.
        strBody = "---  " & strMsgType & " forwarding report from " & strSiteCallsign & " for " & objMessage.MessageId & " destination " & strDestinationRMS & "  ---" & vbCr _
            & vbCr _
            & "Report from: " & strSiteCallsign & vbCr _
            & "Destination RMS: " & strDestinationRMS & vbCr _
            & "Subject: " & objMessage.Subject & vbCr _
            & "Message path: " & MakeRMSPath(objMessage.RMSPath) & vbCr _
            & vbCr

        ' The forwarding time is stamped in UTC with a fixed format, so reports from different
        ' sites compare directly.
        strBody = strBody & strMsgType & " message for " & strDestinationRMS & " was forwarded by " & strSiteCallsign & " to " & strDeliveredTo & " at " & Format(Date.UtcNow, "yyyy/MM/dd HH:mm:ss UTC") & vbCr & vbCr
        objReply.SetBody(strBody)
        'Trace message
        objMessageTrace.TraceEvent(objMessage.MessageId, "GenerateReply", "Generate " & strMsgType & " forwarding report message: " & objReply.MessageId & " Send via Internet", objMessage.RMSOriginator, "", "", "", "", 0, 0)
        objMessageTrace.TraceEvent(objReply.MessageId, "QueueReply", "Post " & strMsgType & " forwarding report for " & objMessage.MessageId & " Send via Internet", objReply.RMSOriginator, "", "", objReply.Subject, objReply.Sender.RadioAddress, 0, 0)
        RoutingLog("Queue " & strMsgType & " forwarding report " & objReply.MessageId & " to " & strReportToAddress & " via Internet for " & strMsgType & " message " & objMessage.MessageId & " to " & strDestinationRMS, False)
        ' Saved with every option flag False, so the report enters the normal outgoing flow rather
        ' than this session's pending proposals.
        objReply.SaveNewMessage(False, False, False, False, False, False, False)
        ReportEvent("Delivered", objMessage.MessageId, strDeliveredTo, strDestinationRMS, strDestinationRMS, "", "", "", TelemetryConnectionAttemptID(), TelemetryRouteDecisionID())
    End Sub

    ''' <summary>
    ''' Collects one FC line per call and then, on F&gt;, checks the checksum, answers with an FS
    ''' line and either starts binary reception or hands the turn back. The static collection holds
    ''' the raw lines of the current block between calls. blnNew starts a fresh block, resetting the
    ''' checksum, the text length and the accepted list.
    ''' </summary>
    Private Sub B2InboundProposal(ByVal strText As String, Optional ByVal blnNew As Boolean = False)

        Static cllInboundProposalsText As Collection

        If blnNew Then
            'New set of proposals
            intCheckSum = 0
            intInboundProposalTextLength = 0
            cllInboundProposalsText = Nothing
            cllInboundProposalsText = New Collection
            lstInboundProposalsAccept.Clear()
        End If
        ' An FC line must have at least five space-separated fields: FC, type, message ID,
        ' uncompressed size and compressed size. Both sizes must be between 1 and 52428800 bytes
        ' (50 MiB).
        If strText.StartsWith("FC") Then
            'Save proposal, update and ongoing checksum
            Dim strItems() As String
            Dim chrNext As Char
            Dim intUncompressedSize As Integer = 0
            Dim intCompressedSize As Integer = 0

            'Parse items in proposal from client
            strItems = strText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If strItems.Length < 5 OrElse
               strItems(0) <> "FC" OrElse
               Not Integer.TryParse(strItems(3), intUncompressedSize) OrElse
               Not Integer.TryParse(strItems(4), intCompressedSize) OrElse
               intUncompressedSize <= 0 OrElse
               intCompressedSize <= 0 OrElse
               intUncompressedSize > 52428800 OrElse
               intCompressedSize > 52428800 Then
                Send("[211] Protocol Error - Invalid or oversized inbound proposal...", True)
                QueueSessionDisplay("*** [211] Protocol error - invalid or oversized inbound proposal")
                UserSessionLog("[211] Protocol error - invalid or oversized inbound proposal")
                Disconnect(15000)
                Return
            End If

            ' The sum is computed in Long so an oversized total cannot overflow before it is
            ' compared. The +1 counts the line's CR, which is not part of strText.
            If CLng(intInboundProposalTextLength) + CLng(strText.Length) + 1 > 1048576 Then
                Send("[213] Protocol Error - Inbound proposal batch is too large...", True)
                Disconnect(15000)
                Return
            End If

            intInboundProposalTextLength += strText.Length + 1
            cllInboundProposalsText.Add(strText)
            QueueSessionDisplay("*** Inbound message proposal: " & strText)
            'Update ongoing updated checksum
            For Each chrNext In strText
                intCheckSum += Asc(chrNext)
            Next
            intCheckSum += 13
        ElseIf strText.StartsWith("F>") Then
            'Last proposal
            Dim strItems() As String
            Dim bytCheckSum As Byte

            strItems = strText.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            'Get and validate the check sum
            intCheckSum = (-intCheckSum) And 255
            bytCheckSum = 0
            ' The F> line must be exactly "F>" and one hex byte. A missing, unparsable or
            ' mismatched value ends the session without any answer to the proposals.
            If strItems.Length <> 2 OrElse
               Not Byte.TryParse(strItems(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture, bytCheckSum) OrElse
               bytCheckSum <> intCheckSum Then
                Send("[201] Protocol error - inbound checksum does not match", True)
                QueueSessionDisplay("*** [201] Protocol error - inbound checksum does not match")
                UserSessionLog("[201] Protocol error - inbound checksum does not match")
                Disconnect(15000)
                Return
            End If

            ' Checksum passed: build the answer. There is one character, or a "!offset" run, per
            ' stored proposal, in the order the proposals were received.
            Dim intRejectCount As Integer = 0
            Dim sbdResponse As New StringBuilder
            Dim partialOffset As Integer
            Dim strItems2() As String
            Dim intUncompressedSize As Integer
            Dim strRejectDetail As String
            Dim proposalRecord As Proposal

            intInboundMessageCount = 0
            cllInboundMessageIDs.Clear()
            ' For example, for three proposals where the first ID was already seen, the second is
            ' new, and the third has a partial file at offset 1200, the answer is "FS NY!1200".
            sbdResponse.Append("FS ")
            For Each strItem As String In cllInboundProposalsText
                strItems2 = strItem.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                intUncompressedSize = 0
                ' The size was validated when the line was stored, so the parse succeeds here. The
                ' value feeds the storage check.
                Integer.TryParse(strItems2(3), intUncompressedSize)
                strRejectDetail = ""
                ' Rejection checks run in order: malformed storage ID, message already seen,
                ' duplicate in this block, then lack of relay storage space. The first check that
                ' fails answers N.
                If IsValidRoutedMessageStorageId(strItems2(2)) = False Then
                    UserSessionLog("Inbound proposal " & strItems2(2) & " rejected: Invalid routed message storage ID.")
                    sbdResponse.Append("N")
                ElseIf objLocalDatabase.IsMidSeen(strItems2(2)) Then
                    sbdResponse.Append("N")
                ElseIf CheckDuplicateProposal(strItems2(2)) Then
                    ' Reject message proposals already accepted in this set.
                    sbdResponse.Append("N")
                    intRejectCount += 1
                ElseIf CanAcceptRelayStorage(intUncompressedSize, strRejectDetail) = False Then
                    sbdResponse.Append("N")
                    UserSessionLog("Inbound proposal " & strItems2(2) & " rejected: " & strRejectDetail)
                Else
                    proposalRecord = New Proposal
                    proposalRecord.propCode = strItems2(0)
                    proposalRecord.msgType = strItems2(1)
                    proposalRecord.msgID = strItems2(2)
                    Integer.TryParse(strItems2(3), proposalRecord.uncompressedSize)
                    Integer.TryParse(strItems2(4), proposalRecord.compressedSize)
                    lstInboundProposalsAccept.Add(proposalRecord)
                    ' IsPartialMessage gives the offset held in a partial file for this ID and
                    ' size. Offsets under 250 are not worth resuming, so they get a plain Y and
                    ' the full message.
                    partialOffset = IsPartialMessage(proposalRecord.msgID, proposalRecord.compressedSize)
                    If (partialOffset >= 250) Then
                        ' We have an incomplete partial message file for this message
                        sbdResponse.Append("!" & partialOffset.ToString)
                        objMessageTrace.TraceEvent(strItems2(2), "PartialMsgHfRequest", "Partial message requested from " & strCurrentCallsign &
                                                   " Offset = " & partialOffset.ToString & ", Size = " & proposalRecord.compressedSize.ToString, "", "", "", "", "", 0, 0)
                        RoutingLog("Partial message " & strItems2(2) & " requested from " & strCurrentCallsign &
                                   " Offset = " & partialOffset.ToString & ", Size = " & proposalRecord.compressedSize.ToString, False)
                    Else
                        sbdResponse.Append("Y")
                    End If
                    ' Only accepted proposals are queued here, because the peer sends binary data
                    ' only for those, in this same order.
                    cllInboundMessageIDs.Add(proposalRecord)
                    intInboundMessageCount += 1
                End If
            Next
            Send(sbdResponse.ToString, True)
            ' Anything accepted switches the poll loop into binary mode starting at proposal 1. If
            ' nothing was accepted it is immediately our turn to propose.
            If intInboundMessageCount > 0 Then
                intInboundProposalIndex = 1
                ' Echo suppression keeps the binary data out of the session log until the messages
                ' are done or an error occurs.
                blnSuppressEcho = True
                UserSessionLog("(Binary data logging suppressed)")
                StateChange(B2States.ReceivingB2Messages)
            Else
                B2OutboundProposal()
            End If
        Else
            ' Any line other than FC or F> while a proposal block is open ends the session.
            QueueSessionDisplay("*** [413] Protocol error - Disconnecting")
            UserSessionLog("[413] Protocol error - Disconnecting")
            Disconnect(15000)
        End If
    End Sub

    ' Does this message proposal match a proposal already accepted in this set
    Private Function CheckDuplicateProposal(ByVal strMessageID As String) As Boolean
        ' A linear scan over the accepted list. Blocks hold few proposals, so this stays small.
        For Each objProposal As Proposal In lstInboundProposalsAccept
            If objProposal.msgID = strMessageID Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Feeds every received byte to the current LocalMessage's BinaryInput and acts on its status.
    ''' 1 means the message is complete: check its size, decompress, decode, check storage, save it,
    ''' then move to the next proposal or hand back the turn. 2 means a block boundary, where
    ''' partial data may be flushed. 3 means resume data must be injected. A negative status is an
    ''' error. Any other value means keep feeding bytes.
    ''' </summary>
    Private Sub B2MessageInbound(ByVal bytInbound() As Byte)

        ' Static byte counter for the radio progress display. It is reset to zero whenever a new
        ' message starts.
        Static ByteCount As Integer
        Dim intStatus As Integer
        Dim proposalRecord As Proposal
        Dim intIndex As Integer
        Dim bytReceived As Byte

        ByteCount += bytInbound.Length
        If Not objTNCInterface Is Nothing Then
            queByteCountDisplay.Enqueue(ByteCount)
        End If

        'Process all the binary data received.  This routine is called when a block of data has been received
        'When the entire process has been completed, this routine will issue acknowledgement and change states back
        '  to look for more commands
        For intIndex = 0 To bytInbound.Length - 1
            'Handle new message
            bytReceived = bytInbound(intIndex)
            ' The first byte of each message creates a LocalMessage bound to the proposal at
            ' intInboundProposalIndex. Its ID, sizes and partial-recovery state then come from
            ' what was accepted.
            If objMessageInbound Is Nothing Then
                ByteCount = 0
                If Not objTNCInterface Is Nothing Then
                    queByteCountDisplay.Enqueue(ByteCount)
                End If
                'Set up to hold incoming message
                objMessageInbound = New LocalMessage
                If intInboundMessageCount > 0 And intInboundProposalIndex > 0 Then
                    proposalRecord = CType(cllInboundMessageIDs.Item(intInboundProposalIndex), Proposal)
                    objMessageInbound.MessageIdRMS = proposalRecord.msgID
                    objMessageInbound.intUncompressedSize = proposalRecord.uncompressedSize
                    ' Gives the assembler the proposed compressed size, which it uses for
                    ' partial-file handling.
                    objMessageInbound.SetInputPartialMessage("HFConnection", proposalRecord.compressedSize)
                End If
            End If

            'Save byte and see if message is complete
            intStatus = objMessageInbound.BinaryInput(bytReceived)

            If intStatus = 1 Then
                'Complete message received.

                'Warn other end if the message size got corrupted.
                If objMessageInbound.CompressedSize <> CType(cllInboundMessageIDs.Item(intInboundProposalIndex), Proposal).compressedSize Then
                    Send("[212] Protocol Error - Received message size does not match proposal...", True)
                    QueueSessionDisplay("*** [212] Protocol error - received message size does not match proposal")
                    UserSessionLog("[212] Protocol error - received message size does not match proposal")
                    objMessageInbound.Close()
                    objMessageInbound = Nothing
                    Disconnect(15000)
                    ' Binary data still queued for the dead exchange is thrown away so it cannot
                    ' be parsed as commands.
                    queInboundData.Clear()
                    Exit Sub
                End If
                intTotalMessagesReceived += 1

                'Accept message and decode it
                blnSuppressEcho = False
                ' The partial file is removed once the full message is in hand. Its result records
                ' whether a partial file was involved, which only changes the log wording below.
                blnUsedPartial = DeletePartialMessage(objMessageInbound.MessageIdRMS)
                'Warn the other end if we're having trouble
                Dim blnDecompressed As Boolean
                ' B2 peers send compressed data. C1 peers are decoded without decompression.
                If blnIncomingCompression Then
                    blnDecompressed = objMessageInbound.Decompress(True, "HFConnection")
                Else
                    'No compression in C1 protocol
                    blnDecompressed = objMessageInbound.DecompressNoCompression(True, "HFConnection")
                End If
                If blnDecompressed Then
                    If blnUsedPartial Then
                        RoutingLog("[HFConnection] Successfully decompressed message with partial file injected", False)
                    End If
                Else
                    objMessageTrace.TraceEvent(objMessageInbound.MessageIdRMS, "DecompError", "Error decompressing message", "", "", "", "", "", 0, 0)
                    If blnUsedPartial Then
                        RoutingLog("Error decompressing message with partial file injected in HFConnection " & objMessageInbound.MessageIdRMS, False)
                        ReportEvent("DecodeError", objMessageInbound.MessageIdRMS, "", "", "", "Error decompressing message with partial file injected", "", "", "", "")
                    Else
                        RoutingLog("Error decompressing message in HFConnection " & objMessageInbound.MessageIdRMS, False)
                        ReportEvent("DecodeError", objMessageInbound.MessageIdRMS, "", "", "", "Error decompressing message", "", "", "", "")
                    End If
                    Send("[207] Protocol Error - Unable to decompress received binary compressed message...", True)
                    objMessageInbound.Close()
                    objMessageInbound = Nothing
                    Disconnect(15000)
                    queInboundData.Clear()
                    Exit Sub
                End If
                If objMessageInbound.DecodeB2Message = False Then
                    'Warn the other end if we're having trouble
                    ReportEvent("DecodeError", objMessageInbound.MessageIdRMS, "", "", "", "Error decoding message", "", "", "", "")
                    objMessageTrace.TraceEvent(objMessageInbound.MessageIdRMS, "DecodeError", "Error decoding message", "", "", "", "", "", 0, 0)
                    RoutingLog("Error decoding message in HFConnection " & objMessageInbound.MessageIdRMS, False)
                    Send("[208] Protocol Error - Unable to decode received binary compressed message...", True)
                    objMessageInbound.Close()
                    objMessageInbound = Nothing
                    Disconnect(15000)
                    queInboundData.Clear()
                    Exit Sub
                End If
                ' The index and count move on before the storage check, so an early exit here
                ' still leaves the counters past the message just read.
                intInboundProposalIndex += 1
                intInboundMessageCount -= 1
                Dim strSizeLimitReply As String = ""
                ' The size limit is checked again against the actual decoded size, because the
                ' proposed size came from the peer.
                If CanAcceptRelayStorage(objMessageInbound.UncompressedSize, strSizeLimitReply) = False Then
                    Send("[214] " & strSizeLimitReply, True)
                    UserSessionLog(strSizeLimitReply)
                    objMessageInbound.Close()
                    objMessageInbound = Nothing
                    Disconnect(15000)
                    queInboundData.Clear()
                    Exit Sub
                End If
                ' Filing rule. With no RMS destination, and when this is not a radio-network link,
                ' the message goes to the outbound spool. With a destination other than this site,
                ' it is queued for forwarding. Otherwise it is stored as inbound for this site.
                If objMessageInbound.RMSDestination = "" And blnRadioNetworkConnection = False Then
                    'Outbound message, save into the outbound spool
                    objMessageInbound.SaveNewMessage(False, False, False, True, False, False, True)
                ElseIf objMessageInbound.RMSDestination <> strSiteCallsign Then
                    'Something other than inbound message, create outbound proposal to forward
                    objMessageInbound.SaveNewMessage(True, False, False, False, False, False, False)
                Else
                    'Inbound message, save in the inbound spool
                    objMessageInbound.SaveNewMessage(False, False, False, False, False, False, False)
                End If
                QueueSessionDisplay("*** " & objMessageInbound.MessageId & " - " & objMessageInbound.UncompressedSize.ToString & "/" & objMessageInbound.CompressedSize.ToString & " bytes received")

                'If no more messages, look for additional commands
                'The other end may propose additional messages back to us in that case
                If intInboundMessageCount = 0 Then
                    objMessageInbound.Close()
                    objMessageInbound = Nothing
                    StateChange(B2States.SendingB2Proposal)
                    'Offer any messages we have to the other station
                    B2OutboundProposal()
                    Exit For
                End If

                objMessageInbound.Close()
                objMessageInbound = Nothing
            ElseIf intStatus = 2 Then
                ' The message is not done but this block may be flushed to disk if it was flagged for partial message recovery.
                If objMessageInbound.blnWritePartial Then
                    ' When a flush fails, the returned False switches off further partial writes
                    ' for this message.
                    objMessageInbound.blnWritePartial = objMessageInbound.FlushDataBlock(objMessageInbound.MessageIdRMS)
                End If
            ElseIf intStatus = 3 Then
                ' Status 3 asks for the partial file contents to be spliced in at the resume
                ' point, so the message continues from the offset we requested in the FS answer.
                blnUsedPartial = True
                Dim intPositionAfterInject As Integer = objMessageInbound.InjectPartialMessage()
                ' A positive return is the position reached after the splice. Anything else means
                ' the partial file cannot be used, so it is deleted and the session ends.
                If intPositionAfterInject > 0 Then
                    objMessageTrace.TraceEvent(objMessageInbound.MessageIdRMS, "PartialMsgInject", "Injected partial message.  Size = " & intPositionAfterInject.ToString, "", "", "", "", "", 0, 0)
                    RoutingLog("[HFConnection] Injected partial message for " & objMessageInbound.MessageIdRMS & "  Size = " & intPositionAfterInject.ToString, False)
                Else
                    RoutingLog("Error injecting partial message. Deleting partial file: " & objMessageInbound.MessageIdRMS, False)
                    DeletePartialMessage(objMessageInbound.MessageIdRMS)
                    Dim strProtFail As String = "Unexpected result from inserting partial recovery message" & vbCr
                    Send(strProtFail, True)
                    Disconnect(15000)
                    queInboundData.Clear()
                    Exit Sub
                End If
            ElseIf intStatus < 0 Then
                ' Negative statuses are assembler errors. The status is sent to the peer inside
                ' the error text.
                blnSuppressEcho = False
                Send("[209/" & intStatus.ToString & "] Protocol Error - Problem receiving B2 message...", True)
                Exception("[HFConnection] Message decoding error: " & intStatus.ToString, False)
                objMessageInbound.Close()
                objMessageInbound = Nothing
                Disconnect(15000)
                queInboundData.Clear()
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds and sends our proposal block for the turn: up to 5 pending messages, together at most
    ''' 10000 compressed bytes unless a single first message is larger, then the F&gt; checksum.
    ''' With nothing to send it sends FF, or FQ and disconnects if the peer has just sent FF.
    ''' Radio-network links with a network connection type use B2ConnectedOutboundProposal instead.
    ''' </summary>
    Private Sub B2OutboundProposal()

        blnSuppressEcho = False
        If blnRadioNetworkConnection = True And (enmHFConnectionType = ConnectionType.RadioNetwork Or enmHFConnectionType = ConnectionType.RadioNetworkAndInternet) Then
            B2ConnectedOutboundProposal(strCurrentCallsign)
            Exit Sub
        End If
        'Get all outbound messages Not addressed to a station we just connected to as an RMS
        cllPendingOutboundMessages = objLocalDatabase.GetPendingOutboundMessages(Not UploadThroughInternet(), False, False, blnHoldLocalUserMail)

        Dim strProposal As String
        Dim intCount As Integer
        Dim intIndex As Integer
        Dim objMessage As LocalMessage
        Dim intTotalBytes As Integer = 0
        Dim blnBufferFull As Boolean = False
        Dim strCheckSum As String

        'Propose all messages not addressed to any RMS.  If necessary we could limit to 5 or so to not take forever to clear out the spool
        intCheckSum = 0
        intProposed = 0
        ' Messages the peer deferred in this session are not proposed to it again.
        For intIndex = cllPendingOutboundMessages.Count To 1 Step -1
            If lstDeferredMids.Contains(CType(cllPendingOutboundMessages.Item(intIndex), PendingMessageEntry).strMessageId) Then cllPendingOutboundMessages.Remove(intIndex)
        Next
        intCount = cllPendingOutboundMessages.Count
        If intCount = 0 Then
            'We're all done.
            If Not strLastCommandReceived Is Nothing AndAlso strLastCommandReceived.StartsWith("FF") Then
                'And we didn't really start the session, immediately quit
                NoteSuccessfulConnection()

                StateChange(B2States.WaitingForNewCommand)
                Send("FQ")
                blnFQSeen = True
                QueueSessionDisplay("Session End")
                Disconnect(15000)
            Else
                'And we originally initiated the protocol.  Just send FF
                NoteSuccessfulConnection()

                StateChange(B2States.WaitingForNewCommand)
                Send("FF")
            End If
        Else
            'We have outbound proposals
            If blnSendPMlines = True And blnSentPMlines = False Then
                ' Send digests of pending messages address to this stations's Airmail user callsigns
                Dim strPMlines As List(Of String) = GeneratePMList(cllPendingOutboundMessages)
                If Not (strPMlines Is Nothing) Then
                    For Each strPMline As String In strPMlines
                        Send(strPMline, True)
                    Next
                End If
                blnSentPMlines = True
            End If
            ' At most 5 proposals per block, matching the cap in the methods that read the
            ' answers.
            If intCount > 5 Then intCount = 5
            For intIndex = 1 To intCount
                objMessage = CType(cllPendingOutboundMessages.Item(intIndex), PendingMessageEntry).objMessage

                'Don't send more than 10K bytes in one FS block for better utilization of the channel
                If intIndex = 1 Then
                    intTotalBytes = objMessage.CompressedSize
                Else
                    If intTotalBytes + objMessage.CompressedSize > 10000 Then
                        'Don't send any more if we have more than 10000 bytes in the set of messages
                        blnBufferFull = True
                    Else
                        intTotalBytes = intTotalBytes + objMessage.CompressedSize
                    End If
                End If
                If blnBufferFull Then Exit For
                intProposed = intIndex
                strProposal = objMessage.B2Proposal("", "")
                ' Only lines actually sent enter the checksum, each with 13 added for its CR,
                ' matching how the peer sums the received lines.
                If strProposal <> "" Then
                    'Update checksum
                    For Each chrNext As Char In strProposal
                        intCheckSum += Asc(chrNext)
                    Next
                    intCheckSum += 13
                    Send(strProposal, True)
                End If
            Next

            ' Two's complement of the sum, low byte in two hex digits. A sum of 1000 gives -1000
            ' And 255 = 24, sent as "18". A value of 10 would be padded to "0A" by the Right/"0"
            ' prefix.
            intCheckSum = -intCheckSum
            strCheckSum = Right("0" & Conversion.Hex(intCheckSum And 255), 2)
            ' The state changes before F> is sent so the peer's FS reply is parsed as an
            ' acceptance.
            StateChange(B2States.ReceivingB2Acceptance)
            Send("F> " & strCheckSum, True)
        End If
    End Sub

    ''' <summary>
    ''' Proposal builder for radio-network links. From the pending messages it keeps only those
    ''' whose RMS destination is elsewhere and for which ConnectedRouteTest approves routing through
    ''' strConnectedRMS. It then proposes them under the same 5-message and 10000-byte limits as
    ''' B2OutboundProposal and finishes with the F&gt; checksum. The filtered list replaces
    ''' cllPendingOutboundMessages so later answer matching uses it.
    ''' </summary>
    Private Sub B2ConnectedOutboundProposal(ByVal strConnectedRMS As String)

        'Propose outbound message based on connected RMS and similarity to distance to the message destination
        'This is called only for connected RMSs
        Dim strProposal As String
        Dim intCount As Integer
        Dim intIndex As Integer
        Dim objEntry As PendingMessageEntry
        Dim objMessage As LocalMessage
        Dim intTotalBytes As Integer = 0
        Dim blnBufferFull As Boolean = False
        Dim strCheckSum As String
        Dim strRoutingFlag As String = ""
        Dim strMid As String
        Dim strDestination As String
        Dim cllWorkPending As Collection
        Dim objEntry2 As PendingMessageEntry
        Dim blnAllowAutoForward As Boolean = False

        'Propose all messages not addressed to any RMS.  If necessary we could limit to 5 or so to not take forever to clear out the spool
        intCheckSum = 0
        intProposed = 0

        cllWorkPending = New Collection

        'Get all pending outbound messages the connected RMS should get directly
        cllPendingOutboundMessages = objLocalDatabase.GetPendingOutboundMessages(blnSendCMSMessages, blnSendRadioNetworkMessages)
        For intIndex = cllPendingOutboundMessages.Count To 1 Step -1
            If lstDeferredMids.Contains(CType(cllPendingOutboundMessages.Item(intIndex), PendingMessageEntry).strMessageId) Then cllPendingOutboundMessages.Remove(intIndex)
        Next

        For intIndex = 1 To cllPendingOutboundMessages.Count
            objEntry2 = CType(cllPendingOutboundMessages.Item(intIndex), PendingMessageEntry)
            strMid = objEntry2.strMessageId
            objMessage = objEntry2.objMessage
            strDestination = objMessage.RMSDestination
            ' A message is skipped when it has no RMS destination, when it is destined for this
            ' site, or when its ID names this site as the RMS.
            If strDestination <> "" _
               And strDestination <> strSiteCallsign _
               And GetMidRMS(strMid) <> strSiteCallsign Then
                ' The message's path so far and the current unreachable list are passed to the
                ' route test so it can judge whether this peer is a suitable next hop.
                Dim strDestinationsList As List(Of RoutingLib.BlockClass) = RMSPathToList(objMessage.RMSPath)
                blnAllowAutoForward = objMessage.AutoForward
                Dim strUnreachableRMSList As List(Of RoutingLib.BlockClass) = UnreachableRMSList(True, True)
                Dim strRouteDetail As String = ""
                If ConnectedRouteTest(strConnectedRMS,
                                       strSiteCallsign,
                                       strDestination,
                                       blnAllowAutoForward,
                                       strRouteDetail,
                                       objMessage.CompressedSize,
                                       -1,
                                       strDestinationsList,
                                       strUnreachableRMSList) Then
                    ' Kept under its message ID as the key, in the order fetched, so the proposal
                    ' order follows the database order.
                    cllWorkPending.Add(objEntry2, strMid)
                    RoutingLog("Send pending message " & strMid & " for " & strDestination & " through connected RMS " & strConnectedRMS)
                End If

            End If
        Next
        cllPendingOutboundMessages = cllWorkPending
        cllWorkPending = Nothing
        intCount = cllPendingOutboundMessages.Count
        If intCount = 0 Then
            'We're all done.
            If Not strLastCommandReceived Is Nothing AndAlso strLastCommandReceived.StartsWith("FF") Then
                'And we didn't really start the session, immediately quit
                NoteSuccessfulConnection()

                StateChange(B2States.WaitingForNewCommand)
                Send("FQ")
                blnFQSeen = True
                QueueSessionDisplay("Session End")
                ' Disconnect's default 15000 ms delay applies here.
                Disconnect()
            Else
                'And we originally initiated the protocol.  Just send FF
                NoteSuccessfulConnection()

                StateChange(B2States.WaitingForNewCommand)
                Send("FF")
            End If
            Exit Sub
        End If

        'We have outbound proposals
        If intCount > 5 Then intCount = 5
        For intIndex = 1 To intCount
            objEntry = CType(cllPendingOutboundMessages.Item(intIndex), PendingMessageEntry)
            strMid = objEntry.strMessageId
            ' The routing flag comes from the message ID unless the message itself carries one,
            ' which then takes precedence.
            strRoutingFlag = GetMidForwarding(strMid)
            objMessage = objEntry.objMessage
            If objMessage.RoutingFlag <> "" Then strRoutingFlag = objMessage.RoutingFlag

            'Don't send more than 10K bytes in one FS block for better utilization of the channel
            If intIndex = 1 Then
                intTotalBytes = objMessage.CompressedSize
            Else
                If intTotalBytes + objMessage.CompressedSize > 10000 Then
                    'Don't send any more if we have more than 10000 bytes in the set of messages
                    blnBufferFull = True
                Else
                    intTotalBytes = intTotalBytes + objMessage.CompressedSize
                End If
            End If
            If blnBufferFull Then Exit For
            intProposed = intIndex
            ' Unlike the normal path, these proposals name the RMS destination and routing flag so
            ' the next hop can keep routing the message.
            strProposal = objMessage.B2Proposal(objMessage.RMSDestination, strRoutingFlag)
            If strProposal <> "" Then
                'Update checksum
                For Each chrNext As Char In strProposal
                    intCheckSum += Asc(chrNext)
                Next
                intCheckSum += 13
                Send(strProposal, True)
            End If
        Next
        ' Same two's-complement checksum as the normal path: a sum of 1000 is sent as "18".
        intCheckSum = (-intCheckSum) And 255
        strCheckSum = Right("0" + Conversion.Hex(intCheckSum And 255), 2)
        StateChange(B2States.ReceivingB2Acceptance)
        Send("F> " & strCheckSum, True)
    End Sub

    ''' <summary>
    ''' Moves digits gathered by B2ParseAcceptance into the result as one offset entry and empties
    ''' the buffer. An empty buffer adds nothing and succeeds. A value that is not numeric, is
    ''' negative, or is above 52428800 fails, which makes the whole answer invalid.
    ''' </summary>
    Private Function AddB2AcceptanceOffset(ByVal cllResponse As Collection, ByVal sbdText As StringBuilder) As Boolean

        Dim intOffset As Integer = 0
        'Add the accumulated answer into the collection, bail if it's invalid
        If sbdText.Length = 0 Then Return True

        If Integer.TryParse(sbdText.ToString, intOffset) = False OrElse
           intOffset < 0 OrElse
           intOffset > 52428800 Then
            Return False
        End If
        cllResponse.Add(intOffset)
        sbdText.Length = 0
        Return True
    End Function

    ''' <summary>
    ''' Turns an FS answer into one integer per proposal: 0 for accept, -1 for reject, -2 for defer,
    ''' or a positive resume offset. Characters outside the recognised set, including the leading
    ''' "FS" and the spaces, are skipped. For example, "FS YN!1200" gives 0, -1 and 1200. The "!"
    ''' flushes nothing, then 1200 collects as digits and is flushed at the end. Nothing is returned
    ''' if an offset is invalid.
    ''' </summary>
    Private Function B2ParseAcceptance(ByVal strText As String) As Collection

        Dim cllTextParse As Collection = New Collection()
        Dim sbdNumber As StringBuilder = New StringBuilder
        Dim chrNext As Char

        ' Process responses per the B2 spec. Offset can be sent with each response as a course of action to handle partial transfers
        For Each chrNext In strText
            Select Case chrNext
                Case "Y"c, "+"c
                    'Send
                    If AddB2AcceptanceOffset(cllTextParse, sbdNumber) = False Then Return Nothing
                    cllTextParse.Add(CType(0, Integer))
                Case "N"c, "R"c, "-"c
                    ' N denotes message rejected. R reject is undefined in B2F but should be treated as N.
                    ' Reject the proposal
                    If AddB2AcceptanceOffset(cllTextParse, sbdNumber) = False Then Return Nothing
                    cllTextParse.Add(CType(-1, Integer))
                Case "H"c, "L"c, "="c
                    ' H Defer HOLD - not specified in B2F and not supported by RMS. Treat as defer.
                    ' Defer the proposal - L LATER deprecated but treat as =
                    If AddB2AcceptanceOffset(cllTextParse, sbdNumber) = False Then Return Nothing
                    cllTextParse.Add(CType(-2, Integer))
                Case "!"c
                    'Offset into a compressed message
                    If AddB2AcceptanceOffset(cllTextParse, sbdNumber) = False Then Return Nothing
                    ' The "!" only marks where an offset starts. Its digits are committed by the
                    ' next letter or by the end of the text.
                    sbdNumber.Length = 0
                Case "0"c To "9"c
                    'Add to position
                    sbdNumber.Append(chrNext)
                Case Else
                    ' Ignore punctuation, controls, padding bytes
            End Select
        Next
        ' Commits a trailing offset, such as the 1200 at the end of "FS YN!1200".
        If AddB2AcceptanceOffset(cllTextParse, sbdNumber) = False Then Return Nothing
        Return cllTextParse
    End Function

    ''' <summary>
    ''' Handles the peer's FS answer to our block. If the number of answers matches intProposed
    ''' (capped at 5), each accepted entry is encoded from its offset and sent as binary data.
    ''' Rejected entries are marked delivered. Deferred entries (-2) stay pending, but are not
    ''' proposed again in this session. The
    ''' session then waits for acknowledgement if anything was sent. A missing or mismatched answer
    ''' ends the session.
    ''' </summary>
    Private Sub B2PostOutboundMessages(ByVal strText As String)

        Dim intCount As Integer
        Dim objEntry As PendingMessageEntry
        Dim objMessage As LocalMessage
        Dim strMid As String
        Dim cllResponse As Collection
        Dim intIndex As Integer
        Dim intPartialOffset As Integer
        Dim lstNotSent As New List(Of Integer)

        intCount = intProposed
        If intCount > 5 Then intCount = 5
        cllResponse = B2ParseAcceptance(strText)
        ' The answer count must equal the number of proposal slots. For example, three proposals
        ' answered "FS YN" give two entries and end the session.
        If Not cllResponse Is Nothing AndAlso cllResponse.Count = intCount Then
            'We have a valid response in this state
            StateChange(B2States.SendingB2Messages)
            For intIndex = 1 To intCount
                intPartialOffset = CInt(cllResponse.Item(intIndex))
                objEntry = CType(cllPendingOutboundMessages.Item(intIndex), PendingMessageEntry)
                strMid = objEntry.strMessageId
                objMessage = objEntry.objMessage
                If objMessage Is Nothing = False Then
                    If intPartialOffset >= 0 Then
                        'Proposal was accepted - send the message
                        blnSuppressEcho = True
                        UserSessionLog("(Binary data logging suppressed)")
                        ' A positive offset means the peer holds the first part already. An offset
                        ' larger than the compressed size cannot be served and ends the session.
                        If intPartialOffset > 0 Then
                            If intPartialOffset > objMessage.CompressedSize Then
                                QueueSessionDisplay("*** [429] Protocol error - Partial offset exceeds message size")
                                Disconnect(15000)
                                Exit Sub
                            End If
                            objMessageTrace.TraceEvent(strMid, "PartialMsgHfSend", "Partial message delivered via radio to " & strCurrentCallsign &
                                                   " Offset = " & intPartialOffset.ToString, "", "", "", "", "", 0, 0)
                            RoutingLog("Partial message " & strMid & " delivered via radio to " & strCurrentCallsign &
                                       " Offset = " & intPartialOffset.ToString, False)
                        End If
                        'Send the message
                        Dim bytEncodedMessage() As Byte = objMessage.B2Output(intPartialOffset)
                        ' An encoding shorter than 6 bytes is treated as a failed encode. The
                        ' session is ended instead of sending it.
                        If bytEncodedMessage.Length < 6 Then
                            ' Protect against malformed B2 message encoding
                            QueueSessionDisplay("*** [428] Protocol error - Message Id: " & strMid & " Offset: " &
                                                intPartialOffset.ToString & " Failure to encode B2 format.")
                            Disconnect(15000)
                            blnSuppressEcho = False
                            Exit Sub
                        End If
                        ' On radio-network links the log shows the pending entry's ID. Elsewhere
                        ' it shows the base form of the message's own ID.
                        If blnRadioNetworkConnection = True And (enmHFConnectionType = ConnectionType.RadioNetwork Or enmHFConnectionType = ConnectionType.RadioNetworkAndInternet) Then
                            QueueSessionDisplay("*** Sending " & strMid)
                            RoutingLog("Sending message " & strMid & " to " & strCurrentCallsign, False)
                        Else
                            QueueSessionDisplay("*** Sending " & GetBaseMid(objMessage.MessageId))
                            RoutingLog("Sending message " & GetBaseMid(objMessage.MessageId) & " to " & strCurrentCallsign, False)
                        End If
                        ' Binary data goes straight to the first interface that exists, bypassing
                        ' Send so no CR is appended.
                        If objTNCInterface IsNot Nothing Then
                            objTNCInterface.DataToSend(bytEncodedMessage)
                        ElseIf objTelnetInterface IsNot Nothing Then
                            objTelnetInterface.DataToSend(bytEncodedMessage)
                        Else
                            objTelnetCmsInterface.DataToSend(bytEncodedMessage)
                        End If
                        blnSuppressEcho = False
                        ' Any message sent moves the state to waiting for acknowledgement.
                        ' B2ConfirmSentMessages later records the delivery when the peer moves on.
                        StateChange(B2States.WaitingForAcknowledgement)
                        intTotalMessagesSent += 1
                    ElseIf intPartialOffset = -1 Then
                        'Proposal was rejected.  Mark this message as delivered
                        RoutingLog("Message " & strMid & " was rejected by " & strCurrentCallsign, False)
                        ' A rejected message is also marked delivered, with no recipient
                        ' callsigns, so it is not proposed again.
                        objLocalDatabase.Delivered(strMid, "", "", MessageDeliveryMethod.Radio, False, TelemetryConnectionAttemptID(), TelemetryRouteDecisionID())
                        If blnRadioNetworkConnection = True Then
                            objLocalDatabase.LogRadioOnlyMessage(strMid, intCenterFrequency, EventType.Outbound)
                        End If
                    End If
                    If intPartialOffset < 0 Then lstNotSent.Add(intIndex)
                    If intPartialOffset = -2 Then lstDeferredMids.Add(strMid)
                End If
            Next
            ' Entries the peer did not take are dropped from the pending list, so only messages
            ' actually sent are confirmed later.
            For intIndex = lstNotSent.Count - 1 To 0 Step -1
                cllPendingOutboundMessages.Remove(lstNotSent(intIndex))
            Next
            intProposed = intCount - lstNotSent.Count

            'Accepted proposals need acknowledgement
            If enmB2State = B2States.WaitingForAcknowledgement Then blnNeedAcknowledgement = True
            'If state hasn't been switched to something else assume we go back and look for new commands
            If enmB2State <> B2States.WaitingForAcknowledgement Then StateChange(B2States.WaitingForNewCommand)
        Else
            'Unexpected response, post an error
            QueueSessionDisplay("*** [418] Protocol error: " & strText)
            Disconnect(15000)
        End If
    End Sub

    ''' <summary>
    ''' Builds a numeric challenge line. Four cryptographically random bytes form an unsigned value,
    ''' which is reduced modulo 100000001 to a value from 0 to 100000000 and sent as ";PQ: n"
    ''' followed by CR.
    ''' </summary>
    Private Function ChallengePhrase() As String

        Dim intRandom As Integer
        Dim bytRandom(3) As Byte

        Using objRandom As RandomNumberGenerator = RandomNumberGenerator.Create()
            objRandom.GetBytes(bytRandom)
        End Using
        intRandom = CInt(BitConverter.ToUInt32(bytRandom, 0) Mod 100000001UI)
        Return ";PQ: " & intRandom.ToString & vbCr
    End Function

    ''' <summary>
    ''' Stops and disposes both timers and sets blnClose, so any poll tick still pending exits at
    ''' once. Each disposal is wrapped because either timer may already be disposed.
    ''' </summary>
    Public Sub Close()

        'System is shutting down
        If tmrDisconnect IsNot Nothing Then
            Try
                tmrDisconnect.Close()
            Catch
            End Try
            Try
                tmrDisconnect.Dispose()
            Catch
            End Try
        End If
        If Not tmrPoll Is Nothing Then
            Try
                tmrPoll.Close()
            Catch
            End Try
            Try
                tmrPoll.Dispose()
            Catch
            End Try
        End If
        strConnectedGridSquare = ""
        enmHFConnectionType = ConnectionType.Normal
        blnClose = True
    End Sub

    'Disconnect the session
    Private Sub Disconnect(Optional ByVal intInterval As Integer = 15000)

        enmProtocolState = ProtocolStates.Disconnecting
        If objTelnetInterface IsNot Nothing Then
            objTelnetInterface.Disconnect()
            Exit Sub
        ElseIf objTelnetCmsInterface IsNot Nothing Then
            objTelnetCmsInterface.Disconnect()
            Exit Sub
        End If

        If tmrDisconnect IsNot Nothing Then
            'This waits briefly to process any outstanding commands
            Try
                tmrDisconnect.Stop()
            Catch
            End Try
            Try
                tmrDisconnect.Dispose()
            Catch
            End Try
            tmrDisconnect = Nothing
        End If
        ' AutoReset False makes the timer fire once. Its Elapsed handler then disposes it and
        ' drops the link.
        tmrDisconnect = New System.Timers.Timer
        tmrDisconnect.AutoReset = False
        tmrDisconnect.Interval = intInterval
        tmrDisconnect.Enabled = True
    End Sub

    ''' <summary>
    ''' Cancels a pending delayed disconnect. The protocol state becomes Disconnected only if a
    ''' timer was actually pending, and after that ProtocolCommands ignores all input.
    ''' </summary>
    Public Sub CancelDisconnectTimer()

        If tmrDisconnect IsNot Nothing Then
            Try
                tmrDisconnect.Stop()
            Catch
            End Try
            Try
                tmrDisconnect.Dispose()
            Catch
            End Try
            tmrDisconnect = Nothing
            enmProtocolState = ProtocolStates.Disconnected
        End If
    End Sub

    ''' <summary>
    ''' Runs once when the delay ends. It drops the link on whichever interface this session uses,
    ''' checking the TNC first, then telnet, then CMS telnet.
    ''' </summary>
    Private Sub OnDisconnectTimer(source As Object, e As System.Timers.ElapsedEventArgs) Handles tmrDisconnect.Elapsed

        'Stop our disconnect timer and disconnect from the TNC
        Try
            tmrDisconnect.Dispose()
        Catch
        End Try
        tmrDisconnect = Nothing
        If Not objTNCInterface Is Nothing Then
            objTNCInterface.Disconnect()
        ElseIf Not objTelnetInterface Is Nothing Then
            objTelnetInterface.Disconnect()
        Else
            objTelnetCmsInterface.Disconnect()
        End If
    End Sub
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Looks for a Maidenhead locator between the first "(" and the first ")" of a line. It accepts
    ''' 4, 6 or 8 characters: two letters A–X and two digits, optionally followed by two letters
    ''' A–X. A valid locator is stored, cut to at most 6 characters. For example, "(fn42ab)" has its
    ''' parentheses 7 apart, the text inside becomes "FN42AB", and that is stored.
    ''' </summary>
    Private Function IsGridSquare(ByVal strCommandLine As String) As Boolean

        Dim intOPen As Integer
        Dim intClose As Integer
        Dim strGrid As String
        Dim strLetters As String = "ABCDEFGHIJKLMNOPQRSTUVWX"
        Dim strNumbers As String = "0123456789"

        intOPen = strCommandLine.IndexOf("(")
        intClose = strCommandLine.IndexOf(")")
        If intOPen = -1 Or intClose = -1 Then Return False
        ' Fewer than 4 characters between the parentheses cannot be a locator.
        If intClose - intOPen < 5 Then Return False
        strGrid = strCommandLine.Substring(1 + intOPen, intClose - (intOPen + 1)).Trim.ToUpper
        If strGrid.Length <> 4 And strGrid.Length <> 6 And strGrid.Length <> 8 Then Return False
        If strLetters.IndexOf(strGrid.Substring(0, 1)) = -1 Then Return False
        If strLetters.IndexOf(strGrid.Substring(1, 1)) = -1 Then Return False
        If strNumbers.IndexOf(strGrid.Substring(2, 1)) = -1 Then Return False
        If strNumbers.IndexOf(strGrid.Substring(3, 1)) = -1 Then Return False

        If strGrid.Length = 4 Then
            strConnectedGridSquare = strGrid
            Return True
        End If

        ' For 8-character input only the first six are checked and kept. The last two characters
        ' are never examined.
        If strGrid.Length >= 6 Then
            If strLetters.IndexOf(strGrid.Substring(4, 1)) = -1 Then Return False
            If strLetters.IndexOf(strGrid.Substring(5, 1)) = -1 Then Return False
            strConnectedGridSquare = strGrid.Substring(0, 6)
            Return True
        End If

        Return False
    End Function

    Private Sub ParseInboundSID(ByVal strText As String)

        Dim strItems() As String
        Dim strSidType As String

        'Get everthing from right of the SID type
        RoutingLog("Connected to " & strCurrentCallsign & " SID = " & strText, False)
        strText = strText.ToUpper
        If Not strText.Contains("AIRMAIL") _
           AndAlso Not strText.Contains("PACLINK") _
           AndAlso Not strText.Contains("FBB") _
           AndAlso Not strText.Contains("OUTPOST") _
           AndAlso Not strText.Contains("RMS EXPRESS") Then

            If strText.Contains("RMS RELAY RADIO NETWORK") OrElse
                    strText.Contains("WL2K-RADIO_NETWORK") Then
                enmHFConnectionType = ConnectionType.RadioNetwork
                blnSendCMSMessages = False
                blnSendRadioNetworkMessages = True
            ElseIf strText.Contains("RMS RELAY RADIO/INTERNET NETWORK") OrElse
                    strText.Contains("WL2K-RADIO/INTERNET_NETWORK") Then
                enmHFConnectionType = ConnectionType.RadioNetworkAndInternet
                blnSendCMSMessages = True
                blnSendRadioNetworkMessages = True
            ElseIf strText.Contains("RMS RELAY LOCAL STORE") OrElse
                    strText.Contains("WL2K-LOCAL_STORE") Then
                enmHFConnectionType = ConnectionType.LocalDatabase
            ElseIf strText.Contains("RMS RELAY") Then
                'Not radio-only, radio/network or local store, so we leave it normal
            End If

        End If

        '[RMS Express-1.1.7.0-B2FHM$]
        '[RMS Express-1.1.7.0-B2FIHJM$]
        '[RMS Relay-3.3.4.0-B2FHIM$]
        strItems = strText.Split(New Char() {"-"c})
        ' The capability field is whatever follows the last hyphen, "B2FHIM$]" in the example. A
        ' SID with no hyphen uses the whole text.
        strSidType = strItems(UBound(strItems))

        'Watch for B2F protocol in use.
        If strSidType.IndexOf("B2") >= 0 Then
            blnIncomingCompression = True
        ElseIf strSidType.IndexOf("C1") >= 0 Then
            blnIncomingCompression = False
        Else
            Send("B2F protocol required", True)
            Disconnect(15000)
            Exit Sub
        End If
        blnSendPMlines = WantPMLines(strText)
        ' On a radio-network connection the peer must advertise a radio-network mode. Otherwise it
        ' is recorded as unreachable for 21600 with a reason, and the session result becomes
        ' NotHybridNode.
        If blnRadioNetworkConnection AndAlso Not blnSendRadioNetworkMessages Then
            RecordUnreachableRMS(strCurrentCallsign, 21600, "Not a hybrid network station", "HFConnection", "RadioNetworkCapabilityCheck", False)
            enmConnectionResult = HFSession.ConnectionResult.NotHybridNode
        End If
    End Sub

    ''' <summary>
    ''' Recognises operating-mode comment lines, which arrive already uppercased. It sets the
    ''' connection type and message filters the same way a SID would. A bare ";RMS RELAY" line is
    ''' consumed without changing anything. It returns False for any other line so the caller can
    ''' try its remaining checks.
    ''' </summary>
    Private Function ParseInboundOperatingMode(ByVal strText As String) As Boolean

        Dim blnParsed As Boolean = False
        If strText.StartsWith(";RMS RELAY RADIO NETWORK") OrElse
           strText.StartsWith(";WL2K-RADIO_NETWORK") Then
            blnParsed = True
            enmHFConnectionType = ConnectionType.RadioNetwork
            blnSendCMSMessages = False
            blnSendRadioNetworkMessages = True
        ElseIf strText.StartsWith(";RMS RELAY RADIO/INTERNET NETWORK") OrElse
           strText.StartsWith(";WL2K-RADIO/INTERNET_NETWORK") Then
            blnParsed = True
            enmHFConnectionType = ConnectionType.RadioNetworkAndInternet
            blnSendCMSMessages = True
            blnSendRadioNetworkMessages = True
        ElseIf strText.StartsWith(";RMS RELAY LOCAL STORE") OrElse
           strText.StartsWith(";WL2K-LOCAL_STORE") Then
            blnParsed = True
            enmHFConnectionType = ConnectionType.LocalDatabase
        ElseIf strText.StartsWith(";RMS RELAY") Then
            blnParsed = True
        End If
        Return blnParsed
    End Function

    ''' <summary>
    ''' Handles one complete command line. In the Connected phase it reads login prompts, the SID,
    ''' the challenge, the grid square and mode lines until the prompt line ending in "&gt;"
    ''' triggers our handshake reply and first proposal. In the Accepted phase it dispatches on the
    ''' B2 state to the proposal, acceptance and confirmation handlers. Matching uses an uppercased
    ''' copy, while handlers that store or parse text get the original line.
    ''' </summary>
    Private Sub ProtocolCommands(ByVal strText As String)

        Dim strText2 As String

        If blnLoggingIn = False Then
            'Record the line of text from the digital connection in the user's session
            QueueSessionDisplay(strText)
        End If
        strText2 = strText.ToUpper
        ' Pending-message digest lines from the peer are ignored in every phase.
        If strText2.StartsWith(";PM:") Then
            Exit Sub
        End If
        Select Case enmProtocolState
            Case ProtocolStates.Connected
                'Do grid square tests until report.  Do only once
                If strConnectedGridSquare = "" Then IsGridSquare(strText2)
                ' Telnet login prompts are answered with our callsign, then a fixed password.
                ' Display is enabled once the password has been sent.
                If strText.ToUpper.StartsWith("CALLSIGN :") Then
                    ' telnet
                    Send(strOurCallsign, True)
                ElseIf strText.ToUpper.StartsWith("PASSWORD :") Then
                    ' telnet
                    Send("CMSTelnet", True)
                    blnLoggingIn = False
                End If
                If strText2.StartsWith("[") And strText.EndsWith("]") Then
                    ParseInboundSID(strText)
                ElseIf strText.EndsWith(">") Then
                    ProtocolStateChange(ProtocolStates.Accepted)
                    If blnSendCMSMessages And blnEnableIncomingMailCheck Then
                        Send(objLocalDatabase.GetFRString(strCurrentChallenge, True), True)
                    Else
                        Send(";FR:", True)
                    End If
                    Send(MakeOperatingModeComment(), True)
                    Send(strSID, True)
                    If blnSecureLogin Then
                        strSecureReply = ";PR: " & MakeChallengeResponse(strChallengePhrase, strPassword)
                        Send(strSecureReply, True)
                    End If
                    Send("; " & strCurrentCallsign & " DE " & strSiteCallsign & " (" & strGridSquare & ")", True)
                    StateChange(B2States.WaitingForNewCommand)
                    'Clear this in preparation for the next command
                    blnFQSeen = False
                    'Look for outbound messages
                    B2OutboundProposal()
                ElseIf strText2.StartsWith(";PQ: ") Then
                    'Save password challange
                    strChallengePhrase = strText2.Substring(4).Trim
                    'Make sure it's numeric only
                    If Not IsNumeric(strChallengePhrase) Then
                        QueueSessionDisplay("*** Non-numeric challange phrase - ending connection")
                        Disconnect(15000)
                        Exit Sub
                    End If
                    blnSecureLogin = True
                ElseIf ParseInboundOperatingMode(strText2) Then
                ElseIf strText2.StartsWith("THIS IS A RADIO-ONLY HUB") Then
                    enmHFConnectionType = ConnectionType.LocalDatabase
                ElseIf strText2.StartsWith("THIS IS A RADIO NETWORK HUB") Then
                    enmHFConnectionType = ConnectionType.RadioNetwork
                    blnSendCMSMessages = False
                    blnSendRadioNetworkMessages = True
                ElseIf strText2.StartsWith("THIS IS A RADIO/INTERNET NETWORK HUB") _
                        Or strText2.StartsWith("MESSAGE WILL BE SENT TO A CMS THROUGH THE INTERNET AND ALSO FORWARDED") Then
                    enmHFConnectionType = ConnectionType.RadioNetworkAndInternet
                    blnSendCMSMessages = True
                    blnSendRadioNetworkMessages = True
                ElseIf strText2.Contains("MESSAGES WILL BE HELD UNTIL") Then
                    enmHFConnectionType = ConnectionType.HoldingForInternet
                End If
            Case ProtocolStates.Accepted
                ' Kept uppercased so the outbound proposal builders can tell whether the peer's
                ' last word was FF.
                strLastCommandReceived = strText2
                Select Case enmB2State
                    Case B2States.WaitingForNewCommand
                        'While we're waiting for a reply, do what's needed.
                        If strText2.StartsWith(";") Then
                            'Ignore all status and comments
                        ElseIf strText2.StartsWith("FC") Then
                            ' An FC or FF arriving while acknowledgement is still owed also
                            ' confirms the messages sent in the last block before the new exchange
                            ' starts.
                            If blnNeedAcknowledgement Then B2ConfirmSentMessages()
                            StateChange(B2States.ReceivingB2Proposal)
                            B2InboundProposal(strText, True)
                        ElseIf strText2.StartsWith("FF") Then
                            If blnNeedAcknowledgement Then B2ConfirmSentMessages()
                            B2OutboundProposal()
                        ElseIf strText2.StartsWith("S") Then
                            Send("[202] - Command:" & Chr(34) & strText2 & Chr(34) & " not recognized - disconnecting", True)
                            Disconnect(15000)
                        ElseIf strText2.StartsWith("B") Then
                            'We send and receive the same thing
                            Disconnect(15000)
                        ElseIf strText2.StartsWith("FQ") Then
                            'Mark time of termination credit and close
                            blnFQSeen = True
                            Disconnect(15000)
                        ElseIf strText2.EndsWith(">") Then
                            'We're already here.  Don't care.
                        ElseIf strText2.StartsWith("*** RECONNECTED TO") Then
                            Disconnect(15000)
                        Else
                            Send("[203] - Command: " & Chr(34) & strText2 & Chr(34) & "  not recognized - disconnecting", True)
                            Disconnect(15000)
                        End If
                    ' In this state every line, comments included, goes to B2PostOutboundMessages.
                    ' Anything that is not a well-formed FS answer ends the session.
                    Case B2States.ReceivingB2Acceptance
                        'Waiting for acceptance.  We ignore all commands except our desired entry and anything that causes an error
                        B2PostOutboundMessages(strText)
                    ' Any FC, FF, FQ or prompt from the peer counts as acknowledgement of what we
                    ' sent, so confirmation always runs before the matching next step.
                    Case B2States.WaitingForAcknowledgement
                        'Waiting for message confirmation from other RMS.
                        If strText2.StartsWith(";") Then
                            'Ignore all status and comments
                        ElseIf strText2.StartsWith("FC") Then
                            'Mark sent messages as confirmed
                            B2ConfirmSentMessages()
                            StateChange(B2States.ReceivingB2Proposal)
                            B2InboundProposal(strText, True)
                        ElseIf strText2.StartsWith("FF") Then
                            B2ConfirmSentMessages()
                            B2OutboundProposal()
                        ElseIf strText2.StartsWith("FQ") Then
                            B2ConfirmSentMessages()
                            Disconnect(15000)
                            blnFQSeen = True
                        ElseIf strText2.EndsWith(">") Then
                            B2ConfirmSentMessages()
                            'Look for more negotiation
                            B2OutboundProposal()
                        ElseIf strText2.StartsWith("S") Then
                            Send("[204] - Command:" & Chr(34) & strText2 & Chr(34) & " not recognized - disconnecting", True)
                            Disconnect(15000)
                        ElseIf strText2.StartsWith("B") Then
                            'We send and receive the same thing
                            Disconnect(15000)
                        ElseIf strText2.StartsWith("*** RECONNECTED TO") Then
                            Disconnect(15000)
                        Else
                            Send("[205] - Command: " & Chr(34) & strText2 & Chr(34) & "  not recognized - disconnecting", True)
                            Disconnect(15000)
                        End If
                    ' Further FC lines and the closing F> line are added to the open proposal
                    ' block.
                    Case B2States.ReceivingB2Proposal
                        B2InboundProposal(strText, False)
                    ' Command text should not arrive while binary data is expected, because
                    ' OnPollTimer sends every block to the assembler in that state.
                    Case B2States.ReceivingB2Messages
                        Send("[206] Protocol error - disconnecting", True)
                        Disconnect(15000)
                End Select
            ' After CancelDisconnectTimer the session ignores all further lines.
            Case ProtocolStates.Disconnected

        End Select
    End Sub

    ''' <summary>
    ''' Only records the new handshake phase. The per-state branches take no action.
    ''' </summary>
    Private Sub ProtocolStateChange(ByVal enmNewState As ProtocolStates)

        If enmProtocolState <> enmNewState Then
            enmProtocolState = enmNewState
            Select Case enmProtocolState
                Case ProtocolStates.Accepted

                Case ProtocolStates.Connected

                Case ProtocolStates.Disconnected

                Case ProtocolStates.Disconnecting

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Sends one text line to whichever interface exists, checking the TNC first, then telnet, then
    ''' CMS telnet. A CR is appended unless blnCR is False, so callers never add their own line end.
    ''' Outgoing text is also echoed to the session display unless a telnet login is in progress.
    ''' </summary>
    Private Sub Send(ByVal strText As String, Optional ByVal blnCR As Boolean = True)

        If blnLoggingIn = False Then
            'Post comments to the other station's user to the displayed session
            QueueSessionDisplay("   " & strText)
        End If
        If Not objTNCInterface Is Nothing Then
            'Command to the TNC
            If blnCR Then
                objTNCInterface.DataToSend(strText & vbCr)
            Else
                objTNCInterface.DataToSend(strText)
            End If
        ElseIf Not objTelnetInterface Is Nothing Then
            If blnCR Then
                objTelnetInterface.DataToSend(strText & vbCr)
            Else
                objTelnetInterface.DataToSend(strText)
            End If
        Else
            If blnCR Then
                objTelnetCmsInterface.DataToSend(strText & vbCr)
            Else
                objTelnetCmsInterface.DataToSend(strText)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the B2 state and shows a label for the states an operator cares about. The waiting,
    ''' proposing and acceptance states change nothing on screen.
    ''' </summary>
    Private Sub StateChange(ByVal enmNewState As B2States)

        enmB2State = enmNewState
        Select Case enmNewState
            Case B2States.Disconnecting
                QueueSessionDisplay("Disconnecting")
            Case B2States.ReceivingB2Messages
                QueueSessionDisplay("Receiving Messages")
            Case B2States.ReceivingB2Proposal
                QueueSessionDisplay("Receiving Proposal")
            Case B2States.SendingB2Messages
                QueueSessionDisplay("Sending Messages")
            Case B2States.WaitingForAcknowledgement
                'This is only used if the RMS waits a while to confirm delivery 'We don't so we never display it
            Case B2States.WaitingForNewCommand 'We don't display these states
            Case B2States.SendingB2Proposal 'We don't display these states
            Case B2States.ReceivingB2Acceptance 'We don't display these states
        End Select
    End Sub

    ''' <summary>
    ''' Marks the session a success and records the peer as reachable, unless it has already been
    ''' classed as not a hybrid node.
    ''' </summary>
    Private Sub NoteSuccessfulConnection()

        If enmConnectionResult = HFSession.ConnectionResult.NotHybridNode Then
            Return
        End If
        enmConnectionResult = HFSession.ConnectionResult.Success
        RecordRechableRMS(strCurrentCallsign, True, "Established outgoing connection")
    End Sub

    Public Function SuccessfulConnection() As HFSession.ConnectionResult

        Return enmConnectionResult
    End Function

    ''' <summary>
    ''' Normal completion means FQ was exchanged and the peer was not rejected as a non-hybrid node.
    ''' </summary>
    Public Function ConnectionCompletedNormally() As Boolean

        Return (blnFQSeen AndAlso Not (enmConnectionResult = HFSession.ConnectionResult.NotHybridNode))
    End Function

    ''' <summary>
    ''' Radio sessions feed the radio session display queue. Telnet sessions of either kind feed the
    ''' telnet display queue.
    ''' </summary>
    Private Sub QueueSessionDisplay(ByVal strText As String)

        If objTNCInterface IsNot Nothing Then
            queSessionDisplay.Enqueue(strText)
        Else
            queTelnetDisplay.Enqueue(strText)
        End If
    End Sub
#End Region

#Region "Enumerations"
    ''' <summary>
    ''' Phases of a B2 exchange. The order of values has no meaning, and the code refers to them
    ''' only by name.
    ''' </summary>
    Public Enum B2States

        WaitingForNewCommand
        ReceivingB2Proposal
        ReceivingB2Messages
        SendingB2Proposal
        ReceivingB2Acceptance
        SendingB2Messages
        WaitingForAcknowledgement
        Disconnecting
    End Enum

    ''' <summary>
    ''' Handshake phases. Undefined is the default value before the constructor moves the session to
    ''' Connected.
    ''' </summary>
    Public Enum ProtocolStates

        Undefined
        Connected
        Accepted
        Disconnecting
        Disconnected
    End Enum

#End Region

End Class
