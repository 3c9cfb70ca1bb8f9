' Runs one B2 message-forwarding session over a TNC, telnet or CMS telnet link, answering the
' peer's handshake, proposals and messages and sending its own. Bytes passed to ChannelInput are
' queued and drained by a 100 ms poll timer, which either feeds them to the binary message
' receiver or assembles CR-terminated lines for ProtocolCommands. ProtocolCommands drives two
' nested states: the protocol state covers login, SID exchange and the peer's prompt, and the B2
' state then alternates between receiving proposals and messages and sending proposals and
' messages, at most five per batch. Sent messages stay in the pending list until the peer's next
' command confirms them, when they are marked delivered and logged. Disconnect closes telnet links
' at once but closes TNC links from a one-shot timer, and Close stops both timers. Option Compare
' Text makes VB string operators such as = and <> ignore case, while .NET methods such as
' StartsWith keep their own case rules.
Option Compare Text

Imports System.Text
Imports System.Timers
Imports System.Threading

''' <summary>
''' Holds the state of one session; when sending, the first non-null link is used in the order TNC,
''' telnet, CMS telnet.
''' </summary>
Public Class HFConnection
    ''' <summary>
    ''' Current B2 sub-state; OnPollTimer reads it to decide whether a chunk is binary message data,
    ''' and ProtocolCommands uses it to route each line once the session is Accepted.
    ''' </summary>
    Dim enmB2State As B2States
    ''' <summary>
    ''' Outer session state: Connected covers login and the SID exchange, Accepted covers the B2
    ''' exchange, and in any other state ProtocolCommands only displays incoming lines.
    ''' </summary>
    Dim enmProtocolState As ProtocolStates
    ''' <summary>
    ''' Returned by SuccessfulConnection; stays ConnectFail until NoteSuccessfulConnection runs, and
    ''' a NotHybridNode value set by ParseInboundSID is never replaced.
    ''' </summary>
    Dim enmConnectionResult As HFSession.ConnectionResult = HFSession.ConnectionResult.ConnectFail
    Dim blnClose As Boolean
    Dim blnFQSeen As Boolean
    ''' <summary>
    ''' Set after a batch of messages is sent; tells the WaitingForNewCommand handler to confirm
    ''' that batch before acting on the next FC or FF.
    ''' </summary>
    Dim blnNeedAcknowledgement As Boolean
    ''' <summary>
    ''' Becomes True when the peer sends a numeric ;PQ: challenge, which makes the prompt handler
    ''' send a ;PR: response.
    ''' </summary>
    Dim blnSecureLogin As Boolean = False
    Dim blnSendCMSMessages As Boolean
    Dim blnRadioNetworkConnection As Boolean
    Dim blnSendRadioNetworkMessages As Boolean
    Dim blnSendViaTelnet As Boolean
    ''' <summary>
    ''' True while a telnet login is in progress; suppresses echo of received and sent lines on the
    ''' session display until the password prompt has been answered.
    ''' </summary>
    Dim blnLoggingIn As Boolean = False
    Dim blnUsedPartial As Boolean = False
    ''' <summary>
    ''' Comes from the peer's SID through WantPMLines; blnSentPMlines below makes the PM list go out
    ''' at most once per connection.
    ''' </summary>
    Dim blnSendPMlines As Boolean = True
    Dim blnSentPMlines As Boolean = False
    ''' <summary>
    ''' Set by ParseInboundSID from the last SID field: B2 means received messages are decompressed,
    ''' C1 means they are decoded without decompression.
    ''' </summary>
    Dim blnIncomingCompression As Boolean = True
    ''' <summary>
    ''' Running B2 checksum shared by the inbound and outbound proposal code: each proposal line
    ''' adds its character codes plus 13 for the CR, and the low byte of the negated total is sent
    ''' or checked in the F&gt; line.
    ''' </summary>
    Dim intCheckSum As Integer
    ''' <summary>
    ''' Accepted inbound proposals whose message has not yet arrived; B2MessageInbound decrements it
    ''' per completed message and leaves receiving mode when it reaches zero.
    ''' </summary>
    Dim intInboundMessageCount As Integer
    ''' <summary>
    ''' One-based index into cllInboundMessageIDs of the proposal whose message is received next.
    ''' </summary>
    Dim intInboundProposalIndex As Integer
    ''' <summary>
    ''' Number of outbound messages proposed in the last batch; B2PostOutboundMessages and
    ''' B2ConfirmSentMessages both cap it at 5 and walk that many pending entries from the front.
    ''' </summary>
    Dim intProposed As Integer
    Dim intTotalMessagesSent As Integer = 0
    Dim intTotalMessagesReceived As Integer = 0
    Dim intCenterFrequency As Integer = 0
    Dim strChallengePhrase As String = ""
    ''' <summary>
    ''' Upper-cased last line received in Accepted state; lets the outbound proposal code see that
    ''' the peer also had nothing to send (FF) and end the session with FQ.
    ''' </summary>
    Dim strLastCommandReceived As String
    Dim strSecureReply As String = ""
    Dim strSID As String
    Dim strOurCallsign As String = ""
    Dim strCurrentCallsign As String
    ''' <summary>
    ''' Accepted inbound proposals in the order they were answered, which is the order in which the
    ''' peer sends the message bodies.
    ''' </summary>
    Dim cllInboundMessageIDs As New Collection
    ''' <summary>
    ''' Every proposal of the current batch that was not already in the database;
    ''' CheckDuplicateProposal searches it so a MID repeated within one batch is answered N after
    ''' its first occurrence.
    ''' </summary>
    Dim lstInboundProposalsAccept As New List(Of Proposal)
    ''' <summary>
    ''' PendingMessageEntry items in proposal order; the first intProposed entries pair one-for-one
    ''' with the acceptance codes, and B2ConfirmSentMessages removes them from the front.
    ''' </summary>
    Dim cllPendingOutboundMessages As New Collection
    ''' <summary>
    ''' Parsed codes of the last FS reply: 0 or a positive offset means send, -1 means rejected, -2
    ''' means deferred.
    ''' </summary>
    Dim cllLastAcceptance As Collection
    ''' <summary>
    ''' Message currently being assembled from binary input; Nothing between messages, so the next
    ''' byte starts a new one.
    ''' </summary>
    Dim objMessageInbound As LocalMessage
    Dim objTNCInterface As HFInterface
    Dim objTelnetInterface As TelnetInterface
    Dim objTelnetCmsInterface As TelnetCmsInterface
    ''' <summary>
    ''' Synchronized wrapper, so ChannelInput and the poll timer's thread-pool thread can enqueue
    ''' and dequeue at the same time; each element is one received byte array.
    ''' </summary>
    Dim queInboundData As Queue = Queue.Synchronized(New Queue(32000, 2))
    ''' <summary>
    ''' One-shot timer created by Disconnect for TNC links; OnDisconnectTimer drops the link when it
    ''' fires.
    ''' </summary>
    Private WithEvents tmrDisconnect As Timers.Timer
    ''' <summary>
    ''' Auto-reset 100 ms timer that drives all inbound processing through OnPollTimer.
    ''' </summary>
    Private WithEvents tmrPoll As Timers.Timer

    ''' <summary>
    ''' Sub-states of the B2 exchange once the session is Accepted; StateChange sets them and shows
    ''' four of them on the session display.
    ''' </summary>
    Enum B2States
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
    ''' Only Connected, Accepted and Disconnecting are assigned by the shown methods, and
    ''' Disconnected only by CancelDisconnectTimer.
    ''' </summary>
    Enum ProtocolStates
        Undefined
        Connected
        Accepted
        Disconnecting
        Disconnected
    End Enum

    ''' <summary>
    ''' Constructor for a TNC link; there is no login phase, so lines are echoed to the session
    ''' display from the start. Each constructor builds a fresh SID, enters Connected state and
    ''' starts the poll timer last, after every field it reads has been set.
    ''' </summary>
    Sub New(objInterface As HFInterface, blnRadioNetworkConnectionArg As Boolean)
        objTNCInterface = objInterface
        objTelnetInterface = Nothing
        objTelnetCmsInterface = Nothing
        blnSendViaTelnet = False
        enmHFConnectionType = ConnectionType.Normal
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg
        blnSendCMSMessages = True
        blnSendRadioNetworkMessages = False
        enmConnectionResult = HFSession.ConnectionResult.ConnectFail
        strConnectedGridSquare = ""
        strCurrentCallsign = ""

        strSID = MakeSID()
        ProtocolStateChange(ProtocolStates.Connected)
        tmrPoll = New System.Timers.Timer
        tmrPoll.Interval = 100
        tmrPoll.AutoReset = True
        tmrPoll.Start()
    End Sub

    ''' <summary>
    ''' Constructor for a telnet link; blnLoggingIn stays True until the password prompt is
    ''' answered, which keeps the login exchange off the session display.
    ''' </summary>
    Sub New(objInterface As TelnetInterface, blnRadioNetworkConnectionArg As Boolean)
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
        tmrPoll = New System.Timers.Timer
        tmrPoll.Interval = 100
        tmrPoll.AutoReset = True
        tmrPoll.Start()
    End Sub
    ''' <summary>
    ''' Same as the telnet constructor but for a CMS telnet link; Disconnect closes this link
    ''' directly rather than through the disconnect timer.
    ''' </summary>
    Sub New(objCmsInterface As TelnetCmsInterface, blnRadioNetworkConnectionArg As Boolean)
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
        tmrPoll = New System.Timers.Timer
        tmrPoll.Interval = 100
        tmrPoll.AutoReset = True
        tmrPoll.Start()
    End Sub

    ''' <summary>
    ''' Callsign sent in reply to a telnet CALLSIGN prompt.
    ''' </summary>
    Public Sub SetOurCallsign(strCallsign As String)
        strOurCallsign = strCallsign
    End Sub
    ''' <summary>
    ''' Peer callsign used in logs, delivery records, routing decisions and the identification
    ''' comment.
    ''' </summary>
    Public Sub SetCallsign(strCallsign As String)
        strCurrentCallsign = strCallsign
    End Sub
    ''' <summary>
    ''' Frequency recorded with each radio-only delivery log entry.
    ''' </summary>
    Public Sub SetCenterFrequency(intFreq As Integer)
        intCenterFrequency = intFreq
    End Sub
    Public Function TotalMessagesSent() As Integer
        Return intTotalMessagesSent
    End Function
    Public Function TotalMessagesReceived() As Integer
        Return intTotalMessagesReceived
    End Function


    ''' <summary>
    ''' Entry point for received link data; it only queues the array, so all parsing happens on the
    ''' poll timer thread, one chunk per tick.
    ''' </summary>
    Public Sub ChannelInput(ByRef bytData() As Byte)
        queInboundData.Enqueue(bytData)
    End Sub

    ' Sub called periodically from a timer.  To avoid re-entrancy problems
    ' if we call it again before it has finished executing we use a static boolean variable
    ' to singal that it is in use and ignore the call
    Private Sub OnPollTimer(source As Object, e As System.Timers.ElapsedEventArgs) Handles tmrPoll.Elapsed
        ' Static locals here are kept per instance: blnInUse skips a tick that overlaps a running
        ' handler, and sb keeps a partial line across chunks until its CR arrives.
        Static blnInUse As Boolean = False
        Static sb As StringBuilder = New StringBuilder
        If Not blnInUse Then
            blnInUse = True
            ' Stopping the timer while a chunk is handled makes the next tick come 100 ms after
            ' the handler ends rather than during it.
            tmrPoll.Stop()
            If queInboundData.Count > 0 Then
                Dim bytInbound() As Byte
                Try
                    bytInbound = CType(queInboundData.Dequeue(), Byte())
                Catch

                    tmrPoll.Start()
                    Exit Sub
                End Try
                IoTrace("In from user", bytInbound)
                ' The B2 state is read once per chunk, so the whole chunk goes either to the
                ' binary receiver or through the line assembler.
                If enmB2State = B2States.ReceivingB2Messages Then
                    B2MessageInbound(bytInbound)
                Else
                    ' NUL and LF are dropped, CR ends a line and empty lines are skipped; for
                    ' example the bytes F, F, CR, LF produce exactly one call
                    ' ProtocolCommands("FF").
                    For Each b As Byte In bytInbound
                        Select Case b
                            Case &H0
                            Case &HD
                                If sb.Length <> 0 Then
                                    ProtocolCommands(sb.ToString)
                                    sb.Length = 0
                                End If
                            Case &HA
                            Case Else
                                sb.Append(Chr(b))
                        End Select
                    Next
                End If
            End If
            blnInUse = False
            ' The restart is wrapped because Close may already have disposed the timer, and Start
            ' on a disposed timer throws.
            Try
                tmrPoll.Start()
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Called when the peer's next command shows the last batch arrived. Walks min(intProposed, 5)
    ''' pending entries, always taking entry 1 because each pass removes it, so loop position i
    ''' matches acceptance code i.
    ''' </summary>
    Private Sub B2ConfirmSentMessages()
        Dim intCount As Integer = intProposed ' So we have a constant count if intProposed is modified during the loop
        If intCount > 5 Then
            intCount = 5
        End If
        For i As Integer = 1 To intCount
            ' Stops early if the pending list or a message object runs out before the count is
            ' reached.
            If cllPendingOutboundMessages.Count = 0 Then
                Exit For
            End If
            Dim objEntry As PendingMessageEntry = CType(cllPendingOutboundMessages(1), PendingMessageEntry)
            Dim objMessage As LocalMessage = objEntry.objMessage
            If objMessage Is Nothing Then
                Exit For
            End If
            ' Entries the peer rejected or deferred (negative code) are only dropped from the
            ' list; code -1 was already recorded as delivered in B2PostOutboundMessages.
            If cllLastAcceptance IsNot Nothing AndAlso i <= cllLastAcceptance.Count AndAlso CInt(cllLastAcceptance(i)) < 0 Then
                cllPendingOutboundMessages.Remove(1)
                Continue For
            End If
            Dim strBaseMid As String = objEntry.strMessageId
            ' Both branches record delivery to the peer by radio; only the user branch also
            ' records the hand-off to CMS, and it keeps the message undelivered locally when
            ' blnKeepLocalCopy is set.
            If GetMidRMS(strBaseMid) <> "" Then
                ' Message from Rad local store or internet RMS
                objLocalDatabase.Delivered(strBaseMid, strCurrentCallsign, strCurrentCallsign, MessageDeliveryMethod.Radio, False)
            Else
                ' Message from a directly connected user or telnet user
                objLocalDatabase.DeliveredToCMS(strBaseMid)
                If Not blnKeepLocalCopy Then
                    objLocalDatabase.Delivered(strBaseMid, strCurrentCallsign, strCurrentCallsign, MessageDeliveryMethod.Radio, False)
                End If
            End If

            ' Telnet sessions only log and trace; radio sessions also send traceroute or IPING
            ' forwarding reports and add a radio-only log entry with the centre frequency.
            If blnSendViaTelnet Then
                RoutingLog("Message sent via Telnet to " & strCurrentCallsign, False)
                objMessageTrace.NewEvent(strBaseMid, "TelnetSentMsg", "Message sent via Telnet to " & strCurrentCallsign, "", "", "", "", "", 0, 0)
            Else
                RoutingLog("Message sent via radio to " & strCurrentCallsign, False)
                objMessageTrace.NewEvent(strBaseMid, "HFSentMsg", "Message sent via radio to " & strCurrentCallsign, "", "", "", "", "", 0, 0)
                ' For a traceroute message, check if there is a routing request
                ' If so, generate a traceroute forwarding report to the destination that requested the routing.
                If IsTraceRoute(objMessage.Subject) Or objMessage.Subject.ToUpper.Contains("/IPING/") Then
                    GenerateTracerouteForwardingReport(objMessage, strCurrentCallsign)
                End If
                If objLocalDatabase.LogRadioOnlyMessage(strBaseMid, intCenterFrequency, WinlinkServiceClasses.EventType.RadioOnly) Then
                    RoutingLog("Logged message sent to " & strCurrentCallsign & " Radio-only = " & blnRadioNetworkConnection.ToString, False)
                Else
                    RoutingLog("Error trying to log message sent to " & strCurrentCallsign, False)
                End If
            End If
            ' A failed removal is reported through Exception instead of ending the loop.
            Try
                cllPendingOutboundMessages.Remove(1)
            Catch
                Exception("[HFConnection.B2ConfirmSentMessages] " & Err.Description, False)
            End Try
        Next
        ' Always leaves the B2 state at WaitingForNewCommand; callers set a new state afterwards
        ' where needed.
        StateChange(B2States.WaitingForNewCommand)
    End Sub

    ''' <summary>
    ''' Builds and saves a new message reporting that a traceroute or IPING message was forwarded to
    ''' strDeliveredTo, addressed to the station that asked for the route.
    ''' </summary>
    Private Sub GenerateTracerouteForwardingReport(objMessage As LocalMessage, strDeliveredTo As String)
        Dim strSubject As String
        ' Subject line is /TRACEROUTE/ or /IPING/
        If objMessage.Subject.ToUpper.Contains("/IPING/") Then
            strSubject = "IPING"
        Else
            strSubject = "TraceRoute"
        End If
        ' Generate a traceroute forwarding report for the technical routing request originator
        Dim objReply As New LocalMessage
        ' The report names the message's first To address as the destination RMS; it stays empty
        ' when the message has no To addresses.
        Dim strSenderCall As String = ""
        If objMessage.cllToAddresses.Count > 0 Then
            strSenderCall = CType(objMessage.cllToAddresses(1), LocalAddress).RadioAddress
        End If
        ' IsTraceRouteReply yields a reply address from the subject when there is one; when it
        ' returns empty, the report goes back to the original sender.
        Dim strReplySender As String = IsTraceRouteReply(objMessage.Subject)
        If strReplySender = "" Then
            strReplySender = objMessage.Sender.RadioAddress
        End If
        objReply.AddAddress(strReplySender, False)
        objReply.SetSender(strSiteCallsign)
        objReply.SetGridsquare(strGridSquare)
        objReply.SetSubject(strSubject & " forwarding report from " & strSiteCallsign & " for " & objMessage.MessageId & " destination " & strSenderCall)
        objReply.SetSource("RMS_Relay")
        objReply.SetRMSOriginator(strSiteCallsign)
        ' The report gets its own random MID, so it is traced and stored apart from the message it
        ' describes.
        Dim strNewMID As String = GetNewRandomMid()
        objReply.SetMessageID(strNewMID)
        Dim strBody As String
        ' Body lines are separated by CR alone, with a blank line after the title and after the
        ' message path.
        strBody = "---  " & strSubject & " forwarding report from " & strSiteCallsign & " for " & objMessage.MessageId & " destination " & strSenderCall & "  ---" & vbCr & vbCr
        strBody = strBody & "Report from: " & strSiteCallsign & vbCr
        strBody = strBody & "Destination RMS: " & strSenderCall & vbCr
        strBody = strBody & "Subject: " & objMessage.Subject & vbCr
        strBody = strBody & "Message path: " & MakeRMSPath(objMessage.RMSPath) & vbCr & vbCr
        strBody = strBody & strSubject & " message for " & strSenderCall & " was forwarded by " & strSiteCallsign & " to " & strDeliveredTo
        ' The time stamp is taken in UTC and formatted year first, for example 2000/01/31 13:05:00
        ' UTC.
        strBody = strBody & " at " & Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss UTC") & vbCr & vbCr
        objReply.SetBody(strBody)

        ' Two trace events are written: one under the original MID and one under the new report
        ' MID.
        objMessageTrace.NewEvent(objMessage.MessageId, "GenerateReply", "Generate " & strSubject & " forwarding report message: " & objReply.MessageId & " Send via Internet", objMessage.RMSOriginator, "", "", "", "", 0, 0)

        objMessageTrace.NewEvent(objReply.MessageId, "QueueReply", "Post " & strSubject & " forwarding report for " & objMessage.MessageId & " Send via Internet", objReply.RMSOriginator, "", "", objReply.Subject, objReply.Sender.RadioAddress, 0, 0)
        RoutingLog("Queue " & strSubject & " forwarding report " & objReply.MessageId & " to " & strReplySender & " via Internet for " & strSubject & " message " & objMessage.MessageId & " to " & strSenderCall, False)
        ' The report is stored as a new message, then ReportEvent records the original message as
        ' Delivered to strDeliveredTo.
        objReply.SaveNewMessage(False, False, False, False, False, False)
        ReportEvent("Delivered", objMessage.MessageId, strDeliveredTo, strSenderCall, "", "")
    End Sub

    ''' <summary>
    ''' Handles each line of an inbound proposal block. The first FC line is passed with blnNew so
    ''' the checksum and both lists start empty; later FC lines add to them, and the F&gt; line
    ''' checks the checksum and sends the FS answer.
    ''' </summary>
    Private Sub B2InboundProposal(strText As String, Optional blnNew As Boolean = False)
        ' Static, so the raw proposal lines survive between calls for the same batch; it is only
        ' created when blnNew is True.
        Static cllRawProposals As Collection
        Dim intCount As Integer = 0
        If blnNew Then
            intCheckSum = 0
            cllRawProposals = Nothing
            cllRawProposals = New Collection
            lstInboundProposalsAccept.Clear()
        End If
        If strText.StartsWith("FC") Then
            Dim strProposalFields() As String = strText.Split(New Char() {" "c})
            Dim intSize As Integer
            ' An FC line needs at least five space-separated fields with integer sizes in fields 3
            ' and 4; intSize only serves the parse test. For example FC EM MID1 1500 800 passes,
            ' while FC EM MID1 1500 fails.
            If strProposalFields.Length < 5 OrElse Not Integer.TryParse(strProposalFields(3), intSize) OrElse Not Integer.TryParse(strProposalFields(4), intSize) Then
                QueueSessionDisplay("*** [413] Protocol error - Disconnecting")
                UserSessionLog("[413] Protocol error - Disconnecting")
                Disconnect()
                Exit Sub
            End If
            cllRawProposals.Add(strText)
            QueueSessionDisplay("*** Inbound message proposal: " & strText)
            ' Update checksum
            For Each ch As Char In strText
                ' Asc gives each character's code, so the sum covers every character of the line
                ' as received.
                intCheckSum += Asc(ch)
            Next
            intCheckSum += 13 ' add the CR
        ElseIf strText.StartsWith("F>") Then
            ' End of proposals
            Dim strFields() As String = strText.Split(New Char() {" "c})
            ' Negating and masking gives the byte that brings the total to zero modulo 256; for a
            ' running sum of 4660 (hex 1234), -4660 And 255 is 204, so the peer must send F> CC.
            intCheckSum = (-intCheckSum) And 255
            ' Val with the &H prefix reads the peer's field as hex; a missing field or a different
            ' value ends the session with error 201.
            If strFields.Length < 2 OrElse Val("&H" & strFields(1)) <> intCheckSum Then
                Send("[201] Protocol error - inbound checksum does not match")
                QueueSessionDisplay("*** [201] Protocol error - inbound checksum does not match")
                UserSessionLog("[201] Protocol error - inbound checksum does not match")
                Disconnect()
                Exit Sub
            End If
            ' The list of accepted messages is rebuilt from scratch for each batch.
            intInboundMessageCount = 0
            cllInboundMessageIDs.Clear()
            Dim objReply As StringBuilder = New StringBuilder
            objReply.Append("FS ")
            ' One answer character per proposal in arrival order: N for a MID already in the
            ' database or already accepted earlier in this batch, !offset to resume a partial
            ' download, Y otherwise. Three proposals of which the second is already known give FS
            ' YNY.
            For Each strProposal As String In cllRawProposals
                Dim strFieldsSplit() As String = strProposal.Split(New Char() {" "c})
                If objLocalDatabase.IsMidSeen(strFieldsSplit(2)) Then
                    objReply.Append("N")
                ElseIf CheckDuplicateProposal(strFieldsSplit(2)) Then
                    objReply.Append("N")
                    intCount += 1
                Else
                    Dim objProposal As New Proposal
                    objProposal.propCode = strFieldsSplit(0)
                    objProposal.msgType = strFieldsSplit(1)
                    objProposal.msgID = strFieldsSplit(2)
                    objProposal.uncompressedSize = Convert.ToInt32(strFieldsSplit(3))
                    objProposal.compressedSize = Convert.ToInt32(strFieldsSplit(4))
                    lstInboundProposalsAccept.Add(objProposal)

                    Dim intPartialOffset As Integer

                    ' IsPartialMessage gives the offset of data already held; only offsets of 250
                    ' or more are requested as a resume, smaller ones fetch the whole message.
                    intPartialOffset = IsPartialMessage(strFieldsSplit(2), strFieldsSplit(3))
                    If intPartialOffset >= 250 Then

                        objReply.Append("!" & intPartialOffset.ToString)
                        objMessageTrace.NewEvent(strFieldsSplit(2), "PartialMsgHfRequest", "Partial message requested from " & strCurrentCallsign & " Offset = " & intPartialOffset.ToString & ", Size = " & objProposal.compressedSize.ToString, "", "", "", "", "", 0, 0)
                        RoutingLog("Partial message " & strFieldsSplit(2) & " requested from " & strCurrentCallsign & " Offset = " & intPartialOffset.ToString & ", Size = " & objProposal.compressedSize.ToString, False)
                    Else
                        objReply.Append("Y")
                    End If
                    ' Proposals answered Y or !offset are both expected as binary data, in this
                    ' order.
                    cllInboundMessageIDs.Add(objProposal)
                    intInboundMessageCount += 1
                End If
            Next
            Send(objReply.ToString)
            ' With at least one acceptance, incoming bytes now go to B2MessageInbound starting at
            ' proposal 1; with none, this side makes its own proposals at once.
            If intInboundMessageCount > 0 Then
                intInboundProposalIndex = 1
                blnSuppressEcho = True
                UserSessionLog("(Binary data logging suppressed)")
                StateChange(B2States.ReceivingB2Messages)
            Else
                B2OutboundProposal()
            End If
        Else
            ' Any line other than FC or F> inside a proposal block is a protocol error.
            QueueSessionDisplay("*** [413] Protocol error - Disconnecting")
            UserSessionLog("[413] Protocol error - Disconnecting")
            Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' Linear search of this batch's list by MID; True means the MID was already accepted once in
    ''' the current batch.
    ''' </summary>
    Private Function CheckDuplicateProposal(strMessageID As String) As Boolean
        For Each objProposal As Proposal In lstInboundProposalsAccept
            If objProposal.msgID = strMessageID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Feeds received binary data byte by byte into the current LocalMessage. BinaryInput's result
    ''' drives each step: 1 completes a message, 2 asks for the partial buffer to be flushed, 3 asks
    ''' for earlier partial data to be injected, a negative value is an error, and any other value
    ''' just continues.
    ''' </summary>
    Private Sub B2MessageInbound(bytInbound() As Byte)
        ' Static running byte count shown on the TNC display; reset whenever a new message starts.
        Static intByteCount As Integer
        intByteCount += bytInbound.Length
        If Not objTNCInterface Is Nothing Then
            queByteCountDisplay.Enqueue(intByteCount)
        End If
        Dim intResult As Integer
        Dim intCtdown As Integer = 0
        For Each b As Byte In bytInbound
            ' A new message starts at the first byte after the previous one finished, so messages
            ' that follow each other within one chunk are split at the right byte.
            If objMessageInbound Is Nothing Then
                intByteCount = 0
                If Not objTNCInterface Is Nothing Then
                    queByteCountDisplay.Enqueue(intByteCount)
                End If
                objMessageInbound = New LocalMessage
                ' Proposal data is only attached while proposals remain; the MID and uncompressed
                ' size come from the proposal at the current index.
                If (intInboundMessageCount > 0) And (intInboundProposalIndex > 0) Then
                    ' Running through a set of multiple proposals
                    Dim objProposal As Proposal = CType(cllInboundMessageIDs(intInboundProposalIndex), Proposal)
                    objMessageInbound.MessageIdRMS = objProposal.msgID
                    objMessageInbound.intUncompressedSize = objProposal.uncompressedSize
                    ' For new CMS transfer protocol version 3.2.9.0, this will only be invoked at the CMS.
                    ' We always request a partial download of a message even if starting at offset 0.  If we
                    ' then received the entire message, the message will be saved directly without requiring
                    ' injection of previous data.
                    objMessageInbound.SetInputPartialMessage("HFConnection")
                End If
            End If
            intCtdown += 1
            intResult = objMessageInbound.BinaryInput(b)
            Select Case intResult
                Case 1
                    intTotalMessagesReceived += 1
                    blnSuppressEcho = False
                    ' The partial file is deleted once a message completes; the returned flag only
                    ' changes the wording of the log lines that follow.
                    blnUsedPartial = DeletePartialMessage(objMessageInbound.MessageIdRMS)

                    Dim blnDecomp As Boolean
                    ' blnIncomingCompression was chosen from the peer's SID.
                    If blnIncomingCompression Then
                        blnDecomp = objMessageInbound.Decompress(True, "HFConnection")
                    Else
                        blnDecomp = objMessageInbound.DecompressNoCompression(True, "HFConnection")
                    End If
                    If blnDecomp Then
                        If blnUsedPartial Then
                            RoutingLog("[HFConnection] Successfully decompressed message with partial file injected", False)
                        End If
                    Else
                        objMessageTrace.NewEvent(objMessageInbound.MessageIdRMS, "DecompError", "Error decompressing message", "", "", "", "", "", 0, 0)
                        If blnUsedPartial Then
                            RoutingLog("Error decompressing message with partial file injected in HFConnection " & objMessageInbound.MessageIdRMS, False)
                            ' Report event here to apply the action to remove the message ID from the trace index
                            ReportEvent("DecodeError", objMessageInbound.MessageIdRMS, "", "", "", "Error decompressing message with partial file injected")
                        Else
                            RoutingLog("Error decompressing message in HFConnection " & objMessageInbound.MessageIdRMS, False)
                            ReportEvent("DecodeError", objMessageInbound.MessageIdRMS, "", "", "", "Error decompressing message")
                        End If
                        ' Decompression and decode failures both end the session and clear the
                        ' input queue, so no further chunk is parsed as part of the broken
                        ' message.
                        Send("[207] Protocol Error - Unable to decompress received binary compressed message...")
                        Disconnect()
                        queInboundData.Clear()
                        Exit Sub
                    End If

                    If Not objMessageInbound.DecodeB2Message() Then
                        ReportEvent("DecodeError", objMessageInbound.MessageIdRMS, "", "", "", "Error decoding message")
                        objMessageTrace.NewEvent(objMessageInbound.MessageIdRMS, "DecodeError", "Error decoding message", "", "", "", "", "", 0, 0)
                        RoutingLog("Error decoding message in HFConnection " & objMessageInbound.MessageIdRMS, False)
                        Send("[208] Protocol Error - Unable to decode received binary compressed message...")
                        Disconnect()
                        queInboundData.Clear()
                        Exit Sub
                    End If
                    ' Advancing the index and reducing the count here pairs the next message with
                    ' the next accepted proposal.
                    intInboundProposalIndex += 1
                    intInboundMessageCount -= 1
                    ' The save flags depend on the destination: an empty RMS destination on a
                    ' session that is not a radio network connection sets the fourth flag, a
                    ' destination other than this site sets the first flag, and mail for this site
                    ' sets none. The comparison with strSiteCallsign ignores case.
                    If (objMessageInbound.RMSDestination = "") And Not blnRadioNetworkConnection Then
                        ' sending call is an RMS relay which cannot receive nor forward CMS messages.
                        objMessageInbound.SaveNewMessage(False, False, False, True, False, False)
                    ElseIf objMessageInbound.RMSDestination <> strSiteCallsign Then
                        objMessageInbound.SaveNewMessage(True, False, False, False, False, False)
                    Else
                        objMessageInbound.SaveNewMessage(False, False, False, False, False, False)
                    End If
                    QueueSessionDisplay("*** " & objMessageInbound.MessageId & " - " & objMessageInbound.UncompressedSize.ToString & "/" & objMessageInbound.CompressedSize.ToString & " bytes received")
                    ' After the last accepted message this side proposes its own messages; Exit
                    ' Sub discards any bytes left in the chunk.
                    If intInboundMessageCount = 0 Then
                        objMessageInbound.Close()
                        objMessageInbound = Nothing
                        StateChange(B2States.SendingB2Proposal)
                        B2OutboundProposal()
                        Exit Sub
                    Else
                        objMessageInbound.Close()
                        objMessageInbound = Nothing
                    End If
                Case 2
                    ' Flush partial buffer if needed
                    If objMessageInbound.blnWritePartial Then
                        objMessageInbound.blnWritePartial = objMessageInbound.FlushDataBlock(objMessageInbound.MessageIdRMS)
                    End If
                Case 3
                    ' Partial download with injection of previous content of the message.  Partial downloads 
                    ' are now always requested, even if the starting offset is 0.  This means that we will
                    ' always end up executing case 3 and injecting even if there is no partial file.  
                    ' The result will be the same as if no injection had been requested since the blank 
                    ' partial file will insert no data.
                    blnUsedPartial = True
                    ' A positive size means earlier data was placed before the new bytes and is
                    ' traced; zero or less deletes the partial file and ends the session.
                    Dim intInjSize As Integer = objMessageInbound.InjectPartialMessage()
                    If intInjSize > 0 Then
                        objMessageTrace.NewEvent(objMessageInbound.MessageIdRMS, "PartialMsgInject", "Injected partial message.  Size = " & intInjSize.ToString, "", "", "", "", "", 0, 0)
                        RoutingLog("[HFConnection] Injected partial message for " & objMessageInbound.MessageIdRMS & "  Size = " & intInjSize.ToString, False)
                    Else
                        ' Problem with partial injection.
                        ' 1. If we requested a download starting at offset 0, then we send a partial file with no 
                        '    partial data.  The result will be the same as though we set blnInjectPrevious to False.
                        '    We will still end up here, but there will be no data to inject and no error
                        '    return.
                        ' 2. If we are piecing together a partial download, but we fail to locate the partial file,
                        '    the we request a complete re-send from the beginning.  This case should almost never
                        '    happen, but the recovery action here is to reset to the beginning.
                        ' 3. If the injection fails for any other reason, then we also reset and re-request
                        '    a complete message.
                        RoutingLog("Error injecting partial message. Deleting partial file: " & objMessageInbound.MessageIdRMS, False)
                        DeletePartialMessage(objMessageInbound.MessageIdRMS)
                        Dim strError As String = "Unexpected result from inserting partial recovery message" & vbCr
                        Send(strError)
                        Disconnect()
                        queInboundData.Clear()
                        Exit Sub
                    End If
                Case Is < 0
                    ' Send Error
                    blnSuppressEcho = False
                    ' The negative result is included both in the 209 error sent to the peer and
                    ' in the exception log.
                    Send("[209/" & intResult.ToString() & "] Protocol Error - Problem receiving B2 message...")
                    Exception("[HFConnection] Message decoding error: " & intResult.ToString(), False)
                    Disconnect()
                    queInboundData.Clear()
                    Exit Sub
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Builds and sends this side's proposal block. Radio network connections whose type is
    ''' RadioNetwork or RadioNetworkAndInternet go to B2ConnectedOutboundProposal; otherwise all
    ''' eligible pending messages are fetched, up to five are proposed under a byte cap, and the
    ''' F&gt; checksum line follows.
    ''' </summary>
    Private Sub B2OutboundProposal()
        blnSuppressEcho = False
        If blnRadioNetworkConnection And (enmHFConnectionType = ConnectionType.RadioNetwork Or enmHFConnectionType = ConnectionType.RadioNetworkAndInternet) Then
            B2ConnectedOutboundProposal(strCurrentCallsign)
            Exit Sub
        End If
        ' The pending list is replaced on every call, so it always holds the entries behind the
        ' proposals just sent.
        cllPendingOutboundMessages = objLocalDatabase.GetPendingOutboundMessages(Not UploadThroughInternet(), False, False, blnHoldLocalUserMail)
        Dim intProposedCount As Integer = cllPendingOutboundMessages.Count
        Dim intTxBytes As Integer = 0
        Dim blnTxLimit As Boolean = False
        intCheckSum = 0
        intProposed = 0
        If intProposedCount <> 0 Then
            ' PM lines are sent at most once per connection and only when the peer's SID asks for
            ' them.
            If blnSendPMlines And Not blnSentPMlines Then
                Dim lstPM As List(Of String) = GeneratePMList(cllPendingOutboundMessages)
                If Not lstPM Is Nothing Then
                    For Each strPMline As String In lstPM
                        ' Send as text since the length of these lines doesn't match the length of the real proposal
                        Send(strPMline)
                    Next
                End If
                blnSentPMlines = True
            End If
            ' At most five proposals per batch.
            If intProposedCount > 5 Then
                intProposedCount = 5
            End If
            ' Byte cap: the first message always goes; later ones end the batch once the running
            ' compressed total would pass 10000. For sizes 6000, 3000 and 2000 the totals are 6000
            ' and 9000, the third would reach 11000, so intProposed ends at 2.
            For i As Integer = 1 To intProposedCount
                Dim objMessage As LocalMessage = CType(cllPendingOutboundMessages(i), PendingMessageEntry).objMessage
                If i = 1 Then
                    ' No cumlative limit if no messages have been sent yet
                    intTxBytes = objMessage.CompressedSize
                Else
                    If intTxBytes + objMessage.CompressedSize > 10000 Then
                        ' Limit the amount of cumulative data we want to send before receiver confirmation
                        blnTxLimit = True
                    Else
                        intTxBytes += objMessage.CompressedSize
                    End If
                End If
                If blnTxLimit Then Exit For
                ' 2.0.0.2 Only count messages that will actually be proposed
                intProposed = i
                Dim strProposal As String = objMessage.B2Proposal("", "")
                If strProposal <> "" Then
                    Dim strFields() As String = strProposal.Split(New Char() {" "c})
                    For Each ch As Char In strProposal
                        intCheckSum += Asc(ch)
                    Next
                    intCheckSum += 13 ' add the CR
                    Send(strProposal)
                End If
            Next
            ' Same rule as inbound: the low byte of the negated sum is sent as two hex digits,
            ' padded so that 10 becomes 0A.
            intCheckSum = (-intCheckSum)
            Dim strCheckSum As String = Right("0" & Hex(intCheckSum And 255), 2)
            ' The state changes before the F> line goes out, so the peer's FS reply is handed to
            ' B2PostOutboundMessages.
            StateChange(B2States.ReceivingB2Acceptance)
            Send("F> " & strCheckSum)
        Else
            ' Nothing to send: if the peer's last command was also FF, both sides are done and FQ
            ' ends the session; otherwise FF passes the turn to the peer.
            If strLastCommandReceived IsNot Nothing Then
                If strLastCommandReceived.StartsWith("FF") Then
                    NoteSuccessfulConnection()
                    StateChange(B2States.WaitingForNewCommand)
                    Send("FQ")
                    blnFQSeen = True
                    QueueSessionDisplay("Session End")
                    Disconnect()
                    Exit Sub
                End If
            End If
            NoteSuccessfulConnection()
            StateChange(B2States.WaitingForNewCommand)
            Send("FF")
        End If
    End Sub

    ''' <summary>
    ''' Radio network variant of the outbound proposal. Pending messages are first filtered to those
    ''' with a remote RMS destination that the routing object accepts for the connected station,
    ''' then proposed under the same five-message limit, byte cap and checksum as
    ''' B2OutboundProposal.
    ''' </summary>
    Private Sub B2ConnectedOutboundProposal(strConnectedRMS As String)
        Dim intProposedCount As Integer
        Dim intTxBytes As Integer = 0
        Dim blnTxLimit As Boolean = False
        Dim blnSendQTC As Boolean = False
        intCheckSum = 0
        intProposed = 0
        Dim strBaseMID As String
        Dim strMessageForwardingFlag As String
        Dim strDestination As String
        Dim cllTempList As New Collection
        ' Which kinds of message are fetched depends on blnSendCMSMessages and
        ' blnSendRadioNetworkMessages, set from the peer's mode comment, hub announcement or SID.
        cllPendingOutboundMessages = objLocalDatabase.GetPendingOutboundMessages(blnSendCMSMessages, blnSendRadioNetworkMessages, False, blnHoldLocalUserMail)
        For i As Integer = 1 To cllPendingOutboundMessages.Count
            Dim objEntry As PendingMessageEntry = CType(cllPendingOutboundMessages(i), PendingMessageEntry)
            strBaseMID = objEntry.strMessageId
            Dim objMessage As LocalMessage = objEntry.objMessage
            strDestination = objMessage.RMSDestination
            ' Messages for this site, with no destination, or whose MID names this site as its RMS
            ' are skipped.
            If strDestination <> "" And strDestination <> strSiteCallsign And GetMidRMS(strBaseMID) <> strSiteCallsign Then
                Dim lstReversePath As List(Of BlockClass) = RMSPathToList(objMessage.RMSPath)
                blnSendQTC = objMessage.AutoForward
                Dim lstRmsUnreachable As List(Of RoutingLib.BlockClass) = UnreachableRMSList(True)
                ' UseConnectedRMS runs while holding objPropagationLock and is given the message
                ' size, its reverse path built from RMSPath, the unreachable RMS list and the
                ' AutoForward value.
                SyncLock objPropagationLock
                    If objRouting.UseConnectedRMS(strConnectedRMS, strSiteCallsign, strDestination, blnSendQTC, objMessage.CompressedSize, -1, lstReversePath, lstRmsUnreachable) Then
                        cllTempList.Add(objEntry, strBaseMID)
                        RoutingLog("Send pending message " & strBaseMID & " for " & strDestination & " through connected RMS " & strConnectedRMS, False)
                    End If
                End SyncLock
            End If
        Next
        ' The filtered list replaces the pending list, so proposal positions and later acceptance
        ' codes refer to it.
        cllPendingOutboundMessages = cllTempList
        cllTempList = Nothing
        intProposedCount = cllPendingOutboundMessages.Count
        If intProposedCount <> 0 Then
            If intProposedCount > 5 Then
                intProposedCount = 5
            End If
            For i As Integer = 1 To intProposedCount
                Dim objEntry As PendingMessageEntry = CType(cllPendingOutboundMessages(i), PendingMessageEntry)
                strBaseMID = objEntry.strMessageId
                strMessageForwardingFlag = GetMidForwarding(strBaseMID)
                Dim objMessage As LocalMessage = objEntry.objMessage
                ' Override the given message forwarding flag if the objMessage as a revised routing flag
                ' This is set when messages are received with MF or QTC commands, to force a forwarding
                ' destination rather than a return destination for a reply messafe
                If objMessage.RoutingFlag <> "" Then
                    strMessageForwardingFlag = objMessage.RoutingFlag
                End If
                If i = 1 Then
                    ' No cumlative limit if no messages have been sent yet
                    intTxBytes = objMessage.CompressedSize
                Else
                    If intTxBytes + objMessage.CompressedSize > 10000 Then
                        ' Limit the amount of cumulative data we want to send before receiver confirmation
                        blnTxLimit = True
                    Else
                        intTxBytes += objMessage.CompressedSize
                    End If
                End If
                If blnTxLimit Then Exit For
                ' 2.0.0.2 Only count messages that will actually be proposed
                intProposed = i
                ' Unlike the plain variant, each proposal here carries the RMS destination and
                ' forwarding flag.
                Dim strProposal As String = objMessage.B2Proposal(objMessage.RMSDestination, strMessageForwardingFlag)
                If strProposal <> "" Then
                    Dim strFields() As String = strProposal.Split(New Char() {" "c})
                    For Each ch As Char In strProposal
                        intCheckSum += Asc(ch)
                    Next
                    intCheckSum += 13 ' add the CR
                    Send(strProposal)
                End If
            Next
            intCheckSum = (-intCheckSum)
            Dim strCheckSum As String = Right("0" & Hex(intCheckSum And 255), 2)
            StateChange(B2States.ReceivingB2Acceptance)
            Send("F> " & strCheckSum)
        Else
            If strLastCommandReceived IsNot Nothing Then
                If strLastCommandReceived.StartsWith("FF") Then
                    NoteSuccessfulConnection()
                    StateChange(B2States.WaitingForNewCommand)
                    Send("FQ")
                    blnFQSeen = True
                    QueueSessionDisplay("Session End")
                    Disconnect()
                    Exit Sub
                End If
            End If
            NoteSuccessfulConnection()
            StateChange(B2States.WaitingForNewCommand)
            Send("FF")
        End If
    End Sub

    ''' <summary>
    ''' Turns an FS answer into one integer per proposal: Y or + gives 0, N, R or - give -1, H, L or
    ''' = give -2, and digits give a resume offset. Any other character, including the FS prefix and
    ''' spaces, is skipped.
    ''' </summary>
    Private Function B2ParseAcceptance(strText As String) As Collection
        Dim cllResult As New Collection
        ' sb collects digits; the next code character or the end of the text flushes them as one
        ' number before that character's own code is added.
        Dim sb As StringBuilder = New StringBuilder
        For Each ch As Char In strText
            Select Case ch
                Case "Y"c, "+"c
                    If sb.Length > 0 Then
                        Try
                            cllResult.Add(CInt(sb.ToString))
                        Catch
                        End Try
                        sb.Length = 0
                    End If
                    cllResult.Add(0)
                Case "N"c, "R"c, "-"c
                    If sb.Length > 0 Then
                        Try
                            cllResult.Add(CInt(sb.ToString))
                        Catch
                        End Try
                        sb.Length = 0
                    End If
                    cllResult.Add(-1)
                Case "H"c
                    If sb.Length > 0 Then
                        Try
                            cllResult.Add(CInt(sb.ToString))
                        Catch
                        End Try
                        sb.Length = 0
                    End If
                    cllResult.Add(-2)
                Case "L"c, "="c
                    If sb.Length > 0 Then
                        Try
                            cllResult.Add(CInt(sb.ToString))
                        Catch
                        End Try
                        sb.Length = 0
                    End If
                    cllResult.Add(-2)
                ' The ! only flushes pending digits and clears the buffer, so the digits after it
                ' become one entry; for example FS YN!1200H gives 0, -1, 1200, -2.
                Case "!"c
                    If sb.Length > 0 Then
                        Try
                            cllResult.Add(CInt(sb.ToString))
                        Catch
                            cllResult.Add(0)
                        End Try
                        sb.Length = 0
                    End If
                    sb.Length = 0
                Case "0"c To "9"c
                    sb.Append(ch)
            End Select
        Next
        ' Digits at the end of the text, as after a final !offset, are flushed here.
        If sb.Length > 0 Then
            Try
                cllResult.Add(CInt(sb.ToString))
            Catch
            End Try
        End If
        Return cllResult
    End Function

    ''' <summary>
    ''' Handles the FS reply: the number of parsed codes must equal min(intProposed, 5), else error
    ''' 418 ends the session. Each code applies to the pending entry at the same position; for FS
    ''' Y-!500 after three proposals, message 1 is sent from offset 0, message 2 is recorded as
    ''' rejected, and message 3 is sent from byte 500.
    ''' </summary>
    Private Sub B2PostOutboundMessages(strText As String)
        Dim intCount As Integer = intProposed ' So we have a constant count if intProposed is modified during the loop.
        If intCount > 5 Then
            intCount = 5
        End If
        Dim cllAcceptance As Collection = B2ParseAcceptance(strText)
        ' Kept for B2ConfirmSentMessages, which drops entries with negative codes.
        cllLastAcceptance = cllAcceptance
        If cllAcceptance.Count = intCount Then
            StateChange(B2States.SendingB2Messages)
            For i As Integer = 1 To intCount
                Dim intSendOffset As Integer = CInt(cllAcceptance(i))
                Dim objEntry As PendingMessageEntry = CType(cllPendingOutboundMessages(i), PendingMessageEntry)
                Dim strBaseMID As String = objEntry.strMessageId
                Dim objMessage As LocalMessage = objEntry.objMessage
                ' Non-negative codes send the message's B2 binary encoding from that offset
                ' straight to the link, without going through Send.
                If intSendOffset >= 0 Then
                    blnSuppressEcho = True
                    UserSessionLog("(Binary data logging suppressed)")
                    If intSendOffset > 0 Then
                        objMessageTrace.NewEvent(strBaseMID, "PartialMsgHfSend", "Partial message delivered via radio to " & strCurrentCallsign & " Offset = " & intSendOffset.ToString, "", "", "", "", "", 0, 0)
                        RoutingLog("Partial message " & strBaseMID & " delivered via radio to " & strCurrentCallsign & " Offset = " & intSendOffset.ToString, False)
                    End If
                    Dim bytOutput() As Byte = objMessage.B2Output(intSendOffset)
                    ' An encoding shorter than 6 bytes counts as a failure: error 428 is shown and
                    ' the session ends.
                    If bytOutput.Length < 6 Then
                        QueueSessionDisplay("*** [428] Protocol error - Message Id: " & strBaseMID & " Offset: " & intSendOffset.ToString & " Failure to encode B2 format.")
                        Disconnect()
                        blnSuppressEcho = False
                        Exit Sub
                    Else
                        ' Radio network sessions log the pending entry's MID; other sessions log
                        ' the base MID of the message.
                        If blnRadioNetworkConnection And (enmHFConnectionType = ConnectionType.RadioNetwork Or enmHFConnectionType = ConnectionType.RadioNetworkAndInternet) Then
                            QueueSessionDisplay("*** Sending " & strBaseMID)
                            RoutingLog("Sending message " & strBaseMID & " to " & strCurrentCallsign, False)
                        Else
                            QueueSessionDisplay("*** Sending " & GetBaseMid(objMessage.MessageId))
                            RoutingLog("Sending message " & GetBaseMid(objMessage.MessageId) & " to " & strCurrentCallsign, False)
                        End If
                        If Not objTNCInterface Is Nothing Then
                            objTNCInterface.DataToSend(bytOutput)
                        ElseIf Not objTelnetInterface Is Nothing Then
                            objTelnetInterface.DataToSend(bytOutput)
                        Else
                            objTelnetCmsInterface.DataToSend(bytOutput)
                        End If
                        blnSuppressEcho = False
                    End If
                    ' Entering WaitingForAcknowledgement makes the peer's next command confirm the
                    ' batch.
                    StateChange(B2States.WaitingForAcknowledgement)
                    intTotalMessagesSent += 1
                ElseIf intSendOffset = -1 Then
                    ' Outbound message rejected.  If it is a multi-messages to be forwarded, we should not resend it.
                    ' Better to flag a delivery failure and report it in the delivery report, which can then be re-forwarded
                    ' as seperate messages to an alternate destination.
                    RoutingLog("Message " & strBaseMID & " was rejected by " & strCurrentCallsign, False)
                    ' Rejected messages are recorded as delivered with empty callsigns; deferred
                    ' codes (-2) are neither sent nor recorded here.
                    objLocalDatabase.Delivered(strBaseMID, "", "", MessageDeliveryMethod.Radio, False)
                    If blnRadioNetworkConnection Then
                        objLocalDatabase.LogRadioOnlyMessage(strBaseMID, intCenterFrequency, WinlinkServiceClasses.EventType.RadioOnly)
                    End If
                End If
            Next
            ' Set whenever codes were applied, even if every one was a rejection, so the next FC
            ' or FF first runs B2ConfirmSentMessages.
            If intCount > 0 Then
                blnNeedAcknowledgement = True
            End If
            ' Set state to WaitingForNewCommand unless we have begun waiting for an acknowledgement
            If enmB2State <> B2States.WaitingForAcknowledgement Then
                StateChange(B2States.WaitingForNewCommand)
            End If
        Else
            ' A count mismatch, which includes an empty or unparsable reply, is a protocol error.
            QueueSessionDisplay("*** [418] Protocol error: " & strText)
            Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' Builds a ;PQ: challenge line with a random whole number from 0 to 100000000 and a trailing
    ''' CR.
    ''' </summary>
    Private Function ChallengePhrase() As String
        Return ";PQ: " & CInt(Rnd() * 100000000).ToString & Chr(13)
    End Function

    ''' <summary>
    ''' Stops and disposes both timers and resets the shared grid square and connection type, so the
    ''' next session starts from defaults; blnClose marks this object as closed.
    ''' </summary>
    Public Sub Close()
        If Not tmrDisconnect Is Nothing Then
            tmrDisconnect.Close()
            tmrDisconnect.Dispose()
        End If
        If Not tmrPoll Is Nothing Then
            tmrPoll.Close()
            tmrPoll.Dispose()
        End If
        strConnectedGridSquare = ""
        enmHFConnectionType = ConnectionType.Normal
        blnClose = True
    End Sub

    ''' <summary>
    ''' Marks the session Disconnecting, after which ProtocolCommands only displays incoming lines.
    ''' Telnet links close at once; TNC links close when a one-shot timer fires, after 15000 ms by
    ''' default.
    ''' </summary>
    Private Sub Disconnect(Optional intInterval As Integer = 15000)
        enmProtocolState = ProtocolStates.Disconnecting
        If Not objTelnetInterface Is Nothing Then
            objTelnetInterface.Disconnect()
        ElseIf Not objTelnetCmsInterface Is Nothing Then
            objTelnetCmsInterface.Disconnect()
        Else
            tmrDisconnect = New Timers.Timer()
            tmrDisconnect.AutoReset = False
            tmrDisconnect.Interval = intInterval
            tmrDisconnect.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Only acts when a disconnect timer is pending; cancelling it leaves the TNC link open and
    ''' sets the protocol state to Disconnected.
    ''' </summary>
    Sub CancelDisconnectTimer()
        If Not tmrDisconnect Is Nothing Then
            tmrDisconnect.Stop()
            tmrDisconnect.Dispose()
            tmrDisconnect = Nothing
            enmProtocolState = ProtocolStates.Disconnected
        End If
    End Sub

    ''' <summary>
    ''' Runs once: the timer is disposed and cleared before the link is closed through the first
    ''' non-null interface.
    ''' </summary>
    Private Sub OnDisconnectTimer(source As Object, e As System.Timers.ElapsedEventArgs) Handles tmrDisconnect.Elapsed
        tmrDisconnect.Dispose()
        tmrDisconnect = Nothing
        If Not objTNCInterface Is Nothing Then
            objTNCInterface.Disconnect()
        ElseIf Not objTelnetInterface Is Nothing Then
            objTelnetInterface.Disconnect()
        Else
            objTelnetCmsInterface.Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' Looks for a grid square between the first ( and the first ) of a line and stores it in
    ''' strConnectedGridSquare. The text must be 4, 6 or 8 characters, starting with two letters A
    ''' to X and two digits; a 4-character square is stored whole, longer ones keep their first six
    ''' characters if the fifth and sixth are letters A to X. For example (jo22ab) stores JO22AB.
    ''' </summary>
    Private Function IsGridSquare(strCommandLine As String) As Boolean
        Dim intStart As Integer = strCommandLine.IndexOf("(")
        Dim intEnd As Integer = strCommandLine.IndexOf(")")
        Dim strLetters As String = "ABCDEFGHIJKLMNOPQRSTUVWX"
        Dim strDigits As String = "0123456789"
        ' At least four characters must lie between the brackets; a ) before the ( gives a
        ' negative difference and also fails.
        If (intStart = -1) Or (intEnd = -1) Or (intEnd - intStart < 5) Then
            Return False
        End If
        Dim strCandidateGS As String = strCommandLine.Substring(intStart + 1, intEnd - (intStart + 1)).Trim.ToUpper
        If (strCandidateGS.Length = 4) Or (strCandidateGS.Length = 6) Or (strCandidateGS.Length = 8) Then
            If (strLetters.IndexOf(strCandidateGS.Substring(0, 1)) <> -1) And
                   (strLetters.IndexOf(strCandidateGS.Substring(1, 1)) <> -1) And
                   (strDigits.IndexOf(strCandidateGS.Substring(2, 1)) <> -1) And
                   (strDigits.IndexOf(strCandidateGS.Substring(3, 1)) <> -1) Then
                If strCandidateGS.Length = 4 Then
                    strConnectedGridSquare = strCandidateGS
                    Return True
                End If
                If (strCandidateGS.Length >= 6) AndAlso ((strLetters.IndexOf(strCandidateGS.Substring(4, 1)) <> -1) And
                   (strLetters.IndexOf(strCandidateGS.Substring(5, 1)) <> -1)) Then
                    strConnectedGridSquare = strCandidateGS.Substring(0, 6)
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads the peer's bracketed SID. Network-mode markers are applied only when none of the
    ''' listed client names appears, the last dash-separated field decides compression, WantPMLines
    ''' decides PM lines, and a radio network session whose peer does not send radio network
    ''' messages marks the peer unreachable and NotHybridNode.
    ''' </summary>
    Private Sub ParseInboundSID(strText As String)
        Dim strFields() As String
        Dim strLastSid As String
        RoutingLog("Connected to " & strCurrentCallsign & " SID = " & strText, False)
        strText = strText.ToUpper
        If Not strText.Contains("AIRMAIL") AndAlso Not strText.Contains("PACLINK") AndAlso Not strText.Contains("FBB") AndAlso Not strText.Contains("OUTPOST") AndAlso Not strText.Contains("RMS EXPRESS") Then
            ' Only reset operating mode if there is no SID indication of a known account type
            If strText.Contains("RMS RELAY RADIO NETWORK") Or strText.Contains("WL2K-RADIO_NETWORK") Then
                enmHFConnectionType = ConnectionType.RadioNetwork
                blnSendCMSMessages = False
                blnSendRadioNetworkMessages = True
            ElseIf strText.Contains("RMS RELAY RADIO/INTERNET NETWORK") Or strText.Contains("WL2K-RADIO/INTERNET_NETWORK") Then
                enmHFConnectionType = ConnectionType.RadioNetworkAndInternet
                blnSendCMSMessages = True
                blnSendRadioNetworkMessages = True
            ElseIf strText.Contains("RMS RELAY LOCAL STORE") Or strText.Contains("WL2K-LOCAL_STORE") Then
                enmHFConnectionType = ConnectionType.LocalDatabase
            ElseIf strText.Contains("RMS RELAY") Then
            End If
        End If
        ' For [NAME-1.0-B2FHM$] the last field is B2FHM$], which contains B2, so received messages
        ' are decompressed; a last field with neither B2 nor C1 ends the session.
        strFields = strText.Split(New Char() {"-"c})
        strLastSid = strFields(UBound(strFields))
        ' Check for B2F protocol support
        If strLastSid.IndexOf("B2") >= 0 Then
            blnIncomingCompression = True
        ElseIf strLastSid.IndexOf("C1") >= 0 Then
            blnIncomingCompression = False
        Else
            Send("B2F protocol required")
            Disconnect()
        End If
        blnSendPMlines = WantPMLines(strText)
        ' blnSendRadioNetworkMessages is only True here if this SID, an earlier mode comment or a
        ' hub announcement set a radio network mode.
        If blnRadioNetworkConnection And Not blnSendRadioNetworkMessages Then
            ' Invoked through RadioOnlyCheck
            RecordUnreachableRMS(strCurrentCallsign, 21600, "Not a hybrid network station")
            enmConnectionResult = HFSession.ConnectionResult.NotHybridNode
        End If
    End Sub

    ''' <summary>
    ''' Sets the connection type and message kinds from a mode comment seen before the SID, and
    ''' returns True for any line starting with one of the listed prefixes or ;RMS RELAY, so
    ''' ProtocolCommands treats that line as handled.
    ''' </summary>
    Private Function ParseInboundOperatingMode(strText As String) As Boolean
        Dim blnInboundMode As Boolean = False
        ' Initially, determine the operating mode from the operator instruction.  In case of changes, 
        ' wait for the SID to be sent.
        If strText.StartsWith(";RMS RELAY RADIO NETWORK") Or strText.StartsWith(";WL2K-RADIO_NETWORK") Then
            blnInboundMode = True
            enmHFConnectionType = ConnectionType.RadioNetwork
            blnSendCMSMessages = False
            blnSendRadioNetworkMessages = True
        ElseIf strText.StartsWith(";RMS RELAY RADIO/INTERNET NETWORK") Or strText.StartsWith(";WL2K-RADIO/INTERNET_NETWORK") Then
            blnInboundMode = True
            enmHFConnectionType = ConnectionType.RadioNetworkAndInternet
            blnSendCMSMessages = True
            blnSendRadioNetworkMessages = True
        ElseIf strText.StartsWith(";RMS RELAY LOCAL STORE") Or strText.StartsWith(";WL2K-LOCAL_STORE") Then
            blnInboundMode = True
            enmHFConnectionType = ConnectionType.LocalDatabase
        ElseIf strText.StartsWith(";RMS RELAY") Then
            blnInboundMode = True
        End If
        Return blnInboundMode

    End Function

    ''' <summary>
    ''' Dispatches one received text line. In Connected state it handles login prompts, grid square,
    ''' SID, challenge and mode lines until a line ending in &gt; switches to Accepted and starts
    ''' the B2 exchange; in Accepted state each line is routed by B2 sub-state, and in other states
    ''' lines are only displayed.
    ''' </summary>
    Private Sub ProtocolCommands(strText As String)
        If Not blnLoggingIn Then
            QueueSessionDisplay(strText)
        End If
        Dim strTextClean As String = strText.ToUpper
        ' ;PM: lines are dropped in every state.
        If strTextClean.StartsWith(";PM:") Then
            Exit Sub
        End If
        Select Case enmProtocolState
            Case ProtocolStates.Connected 'Idle
                ' Each Connected-state line is scanned for a grid square until one is found.
                If strConnectedGridSquare = "" Then
                    Call IsGridSquare(strTextClean)
                End If
                If strText.ToUpper.StartsWith("CALLSIGN :") Then
                    Send(strOurCallsign)
                ElseIf strText.ToUpper.StartsWith("PASSWORD :") Then
                    Send("CMSTelnet")
                    blnLoggingIn = False
                End If
                ' Start of session
                If strTextClean.StartsWith("[") And strText.EndsWith("]") Then
                    ParseInboundSID(strText)
                ElseIf strText.EndsWith(">") Then
                    ' End of SID
                    ProtocolStateChange(ProtocolStates.Accepted)
                    If (blnSendCMSMessages) And blnEnableIncomingMailCheck Then
                        Send(objLocalDatabase.GetFRString(strCurrentChallenge, True))
                    Else
                        Send(";FR:")
                    End If
                    Send(MakeOperatingModeComment())
                    Send(strSID)
                    If blnSecureLogin Then
                        strSecureReply = ";PR: " & MakeChallengeResponse(strChallengePhrase, strPassword)
                        Send(strSecureReply)
                    End If
                    Send("; " & strCurrentCallsign & " DE " & strSiteCallsign & " (" & strGridSquare & ")")
                    StateChange(B2States.WaitingForNewCommand)
                    blnFQSeen = False
                    B2OutboundProposal()
                ElseIf strTextClean.StartsWith(";PQ: ") Then
                    ' Substring(4) drops ;PQ: and Trim removes the space, so ;PQ: 12345 gives
                    ' 12345; a non-numeric value ends the session.
                    strChallengePhrase = strTextClean.Substring(4).Trim
                    If Not IsNumeric(strChallengePhrase) Then
                        QueueSessionDisplay("*** Non-numeric challange phrase - ending connection")
                        Disconnect()
                        Exit Sub
                    End If
                    blnSecureLogin = True
                ElseIf ParseInboundOperatingMode(strTextClean) Then
                ElseIf strTextClean.StartsWith("THIS IS A RADIO-ONLY HUB") Then
                    ' Not used anymore
                    enmHFConnectionType = ConnectionType.LocalDatabase
                ElseIf strTextClean.StartsWith("THIS IS A RADIO NETWORK HUB") Then
                    enmHFConnectionType = ConnectionType.RadioNetwork
                    blnSendCMSMessages = False
                    blnSendRadioNetworkMessages = True
                ElseIf strTextClean.StartsWith("THIS IS A RADIO/INTERNET NETWORK HUB") Or strTextClean.StartsWith("MESSAGE WILL BE SENT TO A CMS THROUGH THE INTERNET AND ALSO FORWARDED") Then
                    enmHFConnectionType = ConnectionType.RadioNetworkAndInternet
                    blnSendCMSMessages = True
                    blnSendRadioNetworkMessages = True
                ElseIf strTextClean.Contains("MESSAGES WILL BE HELD UNTIL") Then
                    enmHFConnectionType = ConnectionType.HoldingForInternet
                Else
                    ' Not start of session, so ignore this line
                End If
            Case ProtocolStates.Accepted
                ' Saved so the outbound proposal code can tell that the peer's last command was
                ' FF.
                strLastCommandReceived = strTextClean
                Select Case enmB2State
                    ' Lines arriving in these states are ignored.
                    Case B2States.SendingB2Proposal, B2States.SendingB2Messages, B2States.Disconnecting
                    Case B2States.WaitingForNewCommand
                        If strTextClean.StartsWith(";") Then
                            ' Do nothing
                        ElseIf strTextClean.StartsWith("FC") Then
                            ' A batch still awaiting confirmation is confirmed before the peer's
                            ' proposals or turn-pass are handled.
                            If blnNeedAcknowledgement Then
                                B2ConfirmSentMessages()
                            End If
                            StateChange(B2States.ReceivingB2Proposal)
                            B2InboundProposal(strText, True)
                        ElseIf strTextClean.StartsWith("FF") Then
                            If blnNeedAcknowledgement Then
                                B2ConfirmSentMessages()
                            End If
                            B2OutboundProposal()
                        ElseIf strTextClean.StartsWith("S") Then
                            Send("[202] - Command:""" & strTextClean & """ not recognized - disconnecting")
                            Disconnect()
                        ElseIf strTextClean.StartsWith("B") Then
                            Disconnect()
                        ElseIf strTextClean.StartsWith("FQ") Then
                            blnFQSeen = True
                            Disconnect()
                        ElseIf strTextClean.EndsWith(">") Then
                            ' End of new command
                        ElseIf strTextClean.StartsWith("*** RECONNECTED TO") Then
                            Disconnect()
                        Else
                            Send("[203] - Command: """ & strTextClean & """  not recognized - disconnecting")
                            Disconnect()
                        End If
                    Case B2States.ReceivingB2Acceptance
                        B2PostOutboundMessages(strText)
                    ' Any of FC, FF, FQ or a prompt line counts as acknowledgement of the sent
                    ' batch and runs B2ConfirmSentMessages first.
                    Case B2States.WaitingForAcknowledgement
                        If strTextClean.StartsWith(";") Then
                            ' ignore
                        ElseIf strTextClean.StartsWith("FC") Then
                            B2ConfirmSentMessages()
                            StateChange(B2States.ReceivingB2Proposal)
                            B2InboundProposal(strText, True)
                        ElseIf strTextClean.StartsWith("FF") Then
                            B2ConfirmSentMessages()
                            B2OutboundProposal()
                        ElseIf strTextClean.StartsWith("FQ") Then
                            B2ConfirmSentMessages()
                            Disconnect()
                            blnFQSeen = True
                        ElseIf strTextClean.EndsWith(">") Then
                            B2ConfirmSentMessages()
                            B2OutboundProposal()
                        ElseIf strTextClean.StartsWith("S") Then
                            Send("[204] - Command:""" & strTextClean & """ not recognized - disconnecting")
                            Disconnect()
                        ElseIf strTextClean.StartsWith("B") Then
                            Disconnect()
                        ElseIf strTextClean.StartsWith("*** Reconnected to") Then
                            Disconnect()
                        Else
                            Send("[205] - Command: """ & strTextClean & """  not recognized - disconnecting")
                            Disconnect()
                        End If
                    Case B2States.ReceivingB2Proposal
                        B2InboundProposal(strText)
                    ' A text line is a protocol error while binary data is expected.
                    Case B2States.ReceivingB2Messages
                        Send("[206] Protocol error - disconnecting")
                        Disconnect()
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Only stores a changed state; the Select has no cases, so the change has no other effect.
    ''' </summary>
    Private Sub ProtocolStateChange(enmNewState As ProtocolStates)
        If enmProtocolState <> enmNewState Then
            enmProtocolState = enmNewState
            Select Case enmProtocolState
                Case Else
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Sends a text line over the active link, adding CR unless blnCR is False, and echoes it
    ''' indented on the session display except during a telnet login.
    ''' </summary>
    Private Sub Send(strText As String, Optional blnCR As Boolean = True)
        If Not blnLoggingIn Then
            QueueSessionDisplay("   " & strText)
        End If
        If Not objTNCInterface Is Nothing Then
            If blnCR Then
                objTNCInterface.DataToSend(strText & Chr(13))
            Else
                objTNCInterface.DataToSend(strText)
            End If
        ElseIf Not objTelnetInterface Is Nothing Then
            If blnCR Then
                objTelnetInterface.DataToSend(strText & Chr(13))
            Else
                objTelnetInterface.DataToSend(strText)
            End If
        Else
            If blnCR Then
                objTelnetCmsInterface.DataToSend(strText & Chr(13))
            Else
                objTelnetCmsInterface.DataToSend(strText)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the B2 state unconditionally and shows a label for four of the states.
    ''' </summary>
    Private Sub StateChange(enmNewState As B2States)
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
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Marks success and records the peer as reachable, unless ParseInboundSID already set
    ''' NotHybridNode, which then remains the result.
    ''' </summary>
    Private Sub NoteSuccessfulConnection()
        If enmConnectionResult <> HFSession.ConnectionResult.NotHybridNode Then
            enmConnectionResult = HFSession.ConnectionResult.Success
            RecordRechableRMS(strCurrentCallsign, True, "Established outgoing connection")
        End If
    End Sub

    Function SuccessfulConnection() As HFSession.ConnectionResult
        Return enmConnectionResult
    End Function

    ''' <summary>
    ''' TNC sessions use the radio session display queue; telnet sessions use the telnet display
    ''' queue.
    ''' </summary>
    Private Sub QueueSessionDisplay(ByVal strText As String)
        If Not objTNCInterface Is Nothing Then
            queSessionDisplay.Enqueue(strText)
        Else
            queTelnetDisplay.Enqueue(strText)
        End If
    End Sub

End Class
