' Runs one incoming relay session for a single connection, from login through message exchange, on
' behalf of a parent TCPConnection. Received bytes enter through ChannelInput, which holds a lock
' and does one of two things: it hands raw bytes to B2MessageInbound while a binary message is
' arriving, or it builds CR-terminated lines for ProtocolCommands, the dispatcher keyed on
' enmState. Login moves from Callsign through Password, SecureServerLogin or SecureLogin into
' ASCIICommands, where a bracketed SID chooses ASCII or B2 and loads pending outbound messages
' into cllOutboundMessages. In B2 mode the FC/F>/FS/FF/FQ turn-taking is split among
' B2InboundProposal, B2OutboundProposal, B2Acceptance and B2ConfirmSentMessages, which share the
' batch size, checksum and acknowledgement fields. A self-rearming one-second timer enforces the
' login deadline, and Close or ErrorDisconnect stop it and suspend all further input.
Option Compare Text

''' <summary>
''' Option Compare Text makes every =, &lt;&gt; and Select Case string comparison in this class
''' case-insensitive, so password tokens, MIDs and callsigns compared that way match in any case.
''' StartsWith, Contains and IndexOf are not affected and stay case-sensitive.
''' </summary>
Public Class LocalConnection

    ''' <summary>
    ''' Current protocol state. It starts at the enum's first member, Initializing, so the
    ''' constructor's NewState(States.Callsign) is not skipped as a repeat. ChannelInput and
    ''' ProtocolCommands branch on it, and OnSendTimer reads it to apply the login deadline.
    ''' </summary>
    Private enmState As States
    ''' <summary>
    ''' Link type taken from the mode indicator of a password line or a ;SR: line. It stays TCP_IP
    ''' when no indicator is given, and it is sent with the connection result report.
    ''' </summary>
    Private enmLinkType As Globals.LinkType = Globals.LinkType.TCP_IP
    Private enmClientType As Globals.ClientType = Globals.ClientType.Simple
    Private enmProtocol As Globals.Protocols

    Private intChannelFrequency As Integer
    ''' <summary>
    ''' Holds -1 until PasswordLogin or the SecureServerLogin branch parses a numeric mode
    ''' indicator.
    ''' </summary>
    Private intModeIndicator As Integer = -1

    Private intSentMessageCount As Integer
    Private intSentByteCount As Integer

    Private intReceivedMessageCount As Integer
    Private intReceivedByteCount As Integer

    ''' <summary>
    ''' Running B2 proposal checksum, used in both directions. B2InboundProposal adds the peer's FC
    ''' lines into it, and B2OutboundProposal zeroes it and adds this side's lines. Each line
    ''' contributes the ASCII code of every character plus 13 for its CR.
    ''' </summary>
    Private intCheckSum As Integer
    ''' <summary>
    ''' Number of proposals accepted in the last FS reply that have not yet arrived. It counts down
    ''' as B2MessageInbound completes each message, and zero ends the inbound batch.
    ''' </summary>
    Private intInboundMessageCount As Integer
    ''' <summary>
    ''' 1-based index into cllInboundMessageIDs of the proposal whose message is being received now.
    ''' </summary>
    Private intInboundProposalIndex As Integer
    Private intInboundMessagesPosted As Integer
    ''' <summary>
    ''' Per-session counters read by the owner and written into the connection result report.
    ''' </summary>
    Private intTotalMessagesSent As Integer = 0
    ''' <summary>
    ''' Set equal to intTotalMessagesSent whenever B2ConfirmSentMessages runs, which happens when
    ''' the peer's next B2 command shows that the previous batch was handled.
    ''' </summary>
    Private intTotalMessagesConfirmedDelivered As Integer = 0
    Private intTotalMessagesReceived As Integer = 0

    ''' <summary>
    ''' Upper limit on the messages in one B2 batch. B2OutboundProposal, B2Acceptance and
    ''' B2ConfirmSentMessages all cap their counts at this value, so the three agree on which
    ''' collection items make up the current batch.
    ''' </summary>
    Private intMaxMsgPerBatch As Integer = 5
    ''' <summary>
    ''' Characters of FC text received in the current inbound batch, counting one extra character
    ''' per line for its CR. It caps the batch at one MiB.
    ''' </summary>
    Private intInboundProposalTextLength As Integer = 0
    ''' <summary>
    ''' Acceptance codes stored by ParseAcceptance: -1 for N, R or - (rejected, handled as a
    ''' duplicate) and -3 for H (held). A third negative code, -2, is written as a literal for L, =
    ''' or E.
    ''' </summary>
    Private Const conDupMessage As Integer = -1
    Private Const conHoldMessage As Integer = -3

    Private strConnectionId As String
    ''' <summary>
    ''' Per-session identifier: a new GUID formatted as 32 hex digits without dashes. It is attached
    ''' to every delivery record and telemetry event of this connection.
    ''' </summary>
    Private strTelemetryConnectionAttemptID As String = Guid.NewGuid.ToString("N")
    ''' <summary>
    ''' Stays empty until CallsignLogin or a first ;FW: line sets it. The login timeout and the
    ''' rejection report use the empty value to tell whether a callsign ever arrived.
    ''' </summary>
    Private strLoginCallsign As String = ""
    ''' <summary>
    ''' Base form of the login callsign from Globals.GetBaseCallsign. It appears in trace and
    ''' routing logs and in the radio-network routing decisions.
    ''' </summary>
    Private strRemoteBaseCallsign As String
    Private strServerCallsign As String = ""
    Private strHeader As String
    Private strSubject As String
    ''' <summary>
    ''' Holds the eight-digit ;SQ: challenge during secure server login. Entering ASCIICommands
    ''' later overwrites it with Globals.strCurrentChallenge.
    ''' </summary>
    Private strChallengePhrase As String = ""
    ''' <summary>
    ''' Last line seen by ProtocolCommands. B2OutboundProposal checks whether it began with FF to
    ''' choose between ending with FQ and answering FF.
    ''' </summary>
    Private strLastCommand As String = ""
    Private strMinutesUsed As String = ""
    Private strRemoteHost As String

    ''' <summary>
    ''' Transcript of this session, with each line stamped by SessionLog. It is written to the user
    ''' session log and cleared on Close, and it is copied into exception logs when errors occur.
    ''' </summary>
    Private sbdLog As New Text.StringBuilder
    ''' <summary>
    ''' Body of an ASCII SP message being composed. Entering the Body state replaces it with a fresh
    ''' builder that starts with CRLF.
    ''' </summary>
    Private sbdBody As New Text.StringBuilder

    ''' <summary>
    ''' Set by Disconnect. Once it is true, OnSendTimer stops checking the login deadline.
    ''' </summary>
    Private blnDisconnect As Boolean
    ''' <summary>
    ''' Read from the local database at callsign login. When true, the banner sends a ;PQ:
    ''' challenge, the SID moves the session to SecureLogin, and plain ASCII commands are refused
    ''' until a ;PR: line succeeds.
    ''' </summary>
    Private blnSecureLoginRequired As Boolean
    Private blnLoggedIn As Boolean = False
    Private blnHF As Boolean = False
    ''' <summary>
    ''' blnHF can be switched on later by a frequency or mode indicator, but blnHFcall reflects only
    ''' the constructor argument. Close therefore decrements the global HF count only for calls that
    ''' were counted at construction.
    ''' </summary>
    Private blnHFcall As Boolean = False
    Private blnTelpac As Boolean
    Private blnRMSPacket As Boolean = False
    Private blnRMSPactor As Boolean = False
    Private blnMARS As Boolean

    ''' <summary>
    ''' True after the first ;FW: line. Any later ;FW: lines only add callsigns to the handled list.
    ''' </summary>
    Private blnFW As Boolean
    ''' <summary>
    ''' Set by ParseInboundSID when the SID's last segment advertises B2 or C1 together with F. It
    ''' sends login on to B2Commands instead of staying in ASCIICommands.
    ''' </summary>
    Private blnB2 As Boolean
    ''' <summary>
    ''' True from the time a batch's acceptance is processed until the peer's next FC, FF, FQ or
    ''' prompt, which is taken as confirmation. B2ConfirmSentMessages then retires the batch and
    ''' clears this flag.
    ''' </summary>
    Private blnNeedAcknowledgement As Boolean
    ''' <summary>
    ''' Set by Close and ErrorDisconnect. Once it is true, ProtocolCommands returns immediately and
    ''' ChannelInput stops passing on bytes and completed lines, so nothing more is processed while
    ''' the parent drops the link.
    ''' </summary>
    Private blnSuspend As Boolean
    Private blnPMBOTestCalled As Boolean ' 3.2.25
    Private blnRadioNetworkRequest As Boolean = False
    Private blnRadioOnlyRequest As Boolean = False
    ''' <summary>
    ''' True for ordinary user clients. SID or ; lines that identify another relay, a radio network
    ''' or a local store clear it. The value is passed to the pending-message query, and when it is
    ''' false and radio-network sending is also off, ParseInboundSID records the station as
    ''' unreachable.
    ''' </summary>
    Private blnClientConnection As Boolean = True
    Private blnSendCMSMessages As Boolean
    Private blnSendRadioNetworkMessages As Boolean
    ''' <summary>
    ''' Set once a stored partial message has been injected into the inbound stream. It changes only
    ''' the wording of the later decompression and decode logs.
    ''' </summary>
    Private blnUsedPartial As Boolean = False
    ''' <summary>
    ''' blnSendPMlines comes from Globals.WantPMLines applied to the SID. blnSentPMlines makes sure
    ''' PM lines are sent only before the first outbound proposal of the session.
    ''' </summary>
    Private blnSendPMlines As Boolean = True
    Private blnSentPMlines As Boolean = False
    ''' <summary>
    ''' Cleared when the SID advertises C1 rather than B2. B2MessageInbound then uses
    ''' DecompressNoCompression.
    ''' </summary>
    Private blnIncomingCompression As Boolean = True
    ''' <summary>
    ''' Constructor flag. It is passed to SaveNewMessage and is also the starting value of
    ''' blnLocalDatabase.
    ''' </summary>
    Private blnLocalUserHold As Boolean
    Private blnRelayForwarding As Boolean
    ''' <summary>
    ''' Set only when the session ends through FQ, whether sent or received. Together with
    ''' blnRelayForwarding, it decides whether Close reports a good connection.
    ''' </summary>
    Private blnCompleteConnection As Boolean = False
    ''' <summary>
    ''' An Integer rather than a Boolean so that Interlocked.CompareExchange in Close can swap it
    ''' from 0 to 1 exactly once, even if Close runs on two threads.
    ''' </summary>
    Private intHistoryOutcomeReported As Integer = 0
    Private blnIncomingRejectionReported As Boolean = False
    Private blnLocalDatabase As Boolean = False

    ''' <summary>
    ''' Deadline set 60 seconds after entering Callsign. It is not reset on entering Password, so
    ''' the callsign and the password together must arrive within that minute.
    ''' </summary>
    Private dttLoginTimer As Date
    Private dttStartTime As Date
    Private dttLastIO As Date

    ''' <summary>
    ''' One-second, non-repeating timer that OnSendTimer re-arms. CloseProtocolTimer disposes it and
    ''' sets the field to Nothing, and OnSendTimer treats that as the signal to stop.
    ''' </summary>
    Private tmrProtocol As New Timers.Timer

    Private objTCPConnection As TCPConnection
    ''' <summary>
    ''' Message being assembled byte by byte in ReceivingB2Messages. It is replaced with a new
    ''' instance after each completed message.
    ''' </summary>
    Private objMessageInbound As LocalMessage
    ''' <summary>
    ''' FC lines of the current inbound batch, keyed by MID; Collection keys match regardless of
    ''' case. A repeated MID is stored under MID_Duplicate so that the F&gt; pass rejects it.
    ''' </summary>
    Private cllInboundProposals As New Collection
    ''' <summary>
    ''' Pending messages for the handled callsigns, keyed by MID. The first intMaxMsgPerBatch items
    ''' form the batch being proposed, and B2ConfirmSentMessages removes that many items from the
    ''' front once the peer moves on.
    ''' </summary>
    Private cllOutboundMessages As New Collection


    ''' <summary>
    ''' Serializes ChannelInput so that bytes from overlapping receive calls are not interleaved
    ''' through the state machine.
    ''' </summary>
    Private ReadOnly _protocolLock As New Object

    ''' <summary>
    ''' Callsigns whose pending messages this session collects and marks delivered. The login
    ''' callsign comes first, followed by valid callsigns from ;FW: lines. A first ;FW: line
    ''' overwrites item 0.
    ''' </summary>
    Private aryUsersHandled As New ArrayList

    ''' <summary>
    ''' Proposals accepted so far in the current F&gt; pass. CheckDuplicateProposal scans it so that
    ''' a MID offered twice is accepted only once.
    ''' </summary>
    Private lstInboundProposalsAccept As New List(Of Globals.Proposal)
    ''' <summary>
    ''' Accepted proposals in FS order. intInboundProposalIndex indexes into it while messages are
    ''' received.
    ''' </summary>
    Private cllInboundMessageIDs As New Collection

    ''' <summary>
    ''' Builds the session in Callsign state. It records the parent connection and flags, sets CMS
    ''' sending from Globals.UploadThroughInternet, counts HF calls globally and starts the protocol
    ''' timer. It also resets the shared Globals.enmLocalConnectionType to Normal; SID and ; lines
    ''' can change it later.
    ''' </summary>
    Public Sub New(ByVal objParent As TCPConnection, ByVal strNewConnectionId As String, ByVal strNewRemoteHost As String, ByVal blnRadioMessage As Boolean, blnRadioOnlyMessage As Boolean,
                   ByVal blnHFconnection As Boolean, ByVal blnLocalUserHoldArg As Boolean, ByVal blnRelayForwardingArg As Boolean)

        objTCPConnection = objParent

        blnLocalUserHold = blnLocalUserHoldArg

        blnRMSPacket = False
        blnRMSPactor = False
        blnLoggedIn = False
        blnHF = blnHFconnection
        blnHFcall = blnHFconnection
        blnRelayForwarding = blnRelayForwardingArg
        Globals.enmLocalConnectionType = Globals.ConnectionType.Normal
        blnSendCMSMessages = True
        blnSendRadioNetworkMessages = False
        blnClientConnection = True

        strRemoteHost = strNewRemoteHost
        dttStartTime = Now
        dttLastIO = Now

        blnRadioNetworkRequest = blnRadioMessage
        blnRadioOnlyRequest = blnRadioOnlyMessage

        ' When uploads go through the Internet, this session does not send CMS messages.
        ' ParseInboundSID repeats the check after the SID may have turned the flag back on.
        If Globals.UploadThroughInternet() Then
            blnSendCMSMessages = False
        Else
            blnSendCMSMessages = True
        End If

        blnSendRadioNetworkMessages = False

        ' The count taken here is undone in Close, which checks only blnHFcall.
        If blnHF Or blnHFcall Then
            Globals.IncrementHFconnections()
        End If

        ' With AutoReset off, each Elapsed event fires once. OnSendTimer restarts the timer
        ' itself, so a tick never overlaps the next one, and stopping the timer just means not
        ' restarting it.
        AddHandler tmrProtocol.Elapsed, AddressOf Me.OnSendTimer
        tmrProtocol.AutoReset = False
        tmrProtocol.Interval = 1000
        tmrProtocol.Enabled = True

        strConnectionId = strNewConnectionId
        enmClientType = Globals.ClientType.Simple
        enmProtocol = Globals.Protocols.ASCII

        ' Entering Callsign also sets the 60-second login deadline.
        NewState(States.Callsign)
        SessionLog("*** Connected to RMS Relay")

        Globals.RoutingLog("Starting new local session for " & strNewRemoteHost & " RadioMessage = " & blnRadioMessage.ToString & "  RadioOnlyMessage = " & blnRadioOnlyMessage.ToString, False)

    End Sub

    ''' <summary>
    ''' Counts messages whose transfer began because the peer returned an offset of zero or more. It
    ''' does not count confirmed deliveries.
    ''' </summary>
    Public Function TotalMessagesSent() As Integer
        Return intTotalMessagesSent
    End Function

    Public Function TotalMessagesConfirmedDelivered() As Integer
        Return intTotalMessagesConfirmedDelivered
    End Function

    Public Function TotalMessagesReceived() As Integer
        Return intTotalMessagesReceived
    End Function

    ''' <summary>
    ''' Handles the peer's FS reply to this side's proposals. ParseAcceptance turns the reply into
    ''' one value per proposal, and the number of values must equal the batch size,
    ''' min(cllOutboundMessages.Count, intMaxMsgPerBatch), or the session is disconnected. Offsets
    ''' of zero or more send the message from that byte offset, and negative codes send nothing.
    ''' Afterwards the state returns to B2Commands.
    ''' </summary>
    Private Sub B2Acceptance(ByVal strText As String)

        Dim intOffset As Integer
        Dim intOutgoingPartialCount As Integer

        Dim strCurrent As String = "starting"


        Try

            strCurrent = "Get message count"
            Dim intCount As Integer = cllOutboundMessages.Count

            If intCount > intMaxMsgPerBatch Then
                intCount = intMaxMsgPerBatch
            End If

            strCurrent = "Parse acceptance"
            Dim cllResponse As Collection = ParseAcceptance(strText)

            ' Example: with three messages pending, the reply 'FS Y!1200N' parses to 0, 1200, -1.
            ' The first message is sent whole, the second from byte 1200, and the third is
            ' recorded as a rejected duplicate.
            If Not cllResponse Is Nothing AndAlso cllResponse.Count = intCount Then

                strCurrent = "Loop through messages"
                intOutgoingPartialCount = 0
                For intN As Integer = 1 To intCount

                    strCurrent = "Get offset"
                    intOffset = CInt(cllResponse(intN))

                    strCurrent = "Get message"
                    Dim objMessage As LocalMessage = CType(cllOutboundMessages(intN), LocalMessage)

                    If intOffset >= 0 Then

                        ' An offset beyond the compressed size cannot be honoured, so it ends the
                        ' session instead of sending an empty slice.
                        If intOffset > objMessage.CompressedSize Then
                            ErrorDisconnect("[131] RMS Relay partial offset exceeds message size", 5000)
                            Exit Sub
                        End If

                        intTotalMessagesSent += 1

                        ' Echo suppression is switched on only around the binary Send, so the
                        ' compressed bytes do not appear in the echoed log; it is switched off
                        ' again immediately afterwards.
                        Globals.blnSuppressEcho = False
                        If intOffset > 0 Then
                            strCurrent = "Offset > 0"
                            Globals.objMessageTrace.TraceEvent(objMessage.MessageIdRMS, "PartialMsgLocalSend", "Partial message delivered via radio to " & strLoginCallsign & " Offset = " & intOffset.ToString & ", Size = " & objMessage.CompressedSize.ToString, "", "", "", "", "", 0, 0)
                            Globals.RoutingLog("Partial message " & objMessage.MessageIdRMS & " delivered via radio to " & strLoginCallsign & " Offset = " & intOffset.ToString & ", Size = " & objMessage.CompressedSize.ToString, False)
                        End If

                        strCurrent = "Get byte"
                        ' B2Output returns the data to transmit, starting at the accepted offset.
                        ' Anything shorter than six bytes ends the session.
                        Dim bytBuffer() As Byte = objMessage.B2Output(intOffset)
                        If bytBuffer.Length < 6 Then
                            Disconnect("bytBuffer.Length < 6")
                            Exit Sub
                        End If

                        strCurrent = "Generate log entries"
                        SessionLog("MID " & objMessage.MessageIdRMS & " queued - size: " & bytBuffer.Length.ToString)
                        Globals.RoutingLog("Sending " & objMessage.MessageIdRMS & " to " & strLoginCallsign, False)

                        Globals.blnSuppressEcho = True
                        Globals.UserSessionLog("(Binary data logging suppressed)")

                        strCurrent = "Send response"
                        Send(bytBuffer)

                        Globals.blnSuppressEcho = False

                        strCurrent = "Increment byte count"
                        ' Adds the full compressed size even when only part of the message is
                        ' sent.
                        IncrementSentByteCount(objMessage.CompressedSize)

                        ' Marks the batch as awaiting confirmation. The peer's next FC, FF, FQ or
                        ' prompt calls B2ConfirmSentMessages.
                        blnNeedAcknowledgement = True

                        intOutgoingPartialCount += 1

                    ElseIf intOffset < 0 Then

                        strCurrent = "Offset < 0"
                        ' Rejected, held and already-existing messages still need the batch
                        ' cleared by B2ConfirmSentMessages, so they set the flag too. Code -2 (L,
                        ' = or E) has no further action here.
                        blnNeedAcknowledgement = True

                        If intOffset = conDupMessage Then
                            ' Mark the message as delivered so it won't get sent again.
                            Globals.RoutingLog("Message " & objMessage.MessageIdRMS & " rejected as duplicate by " & strLoginCallsign, False)
                            ' Recording the rejected duplicate as delivered keeps it out of later
                            ' pending lists.
                            Globals.objLocalDatabase.Delivered(objMessage.MessageIdRMS, strLoginCallsign, strLoginCallsign, DeliveredVia, False, strTelemetryConnectionAttemptID, "")
                        ElseIf intOffset = conHoldMessage Then
                            ' The held message keeps this flag. B2ConfirmSentMessages removes it
                            ' from the collection without marking it delivered, and
                            ' B2OutboundProposal clears the flag if the message is proposed again.
                            objMessage.blnHold = True
                        End If

                    End If

                Next

                strCurrent = "new state B2Commands"
                NewState(States.B2Commands)     ' Ready for the next FF or FQ
                ' If messages remain beyond this batch, no FF is sent here; the peer's next
                ' command triggers confirmation and the next proposal.
                If intCount = cllOutboundMessages.Count Then
                    Send("FF", True)        ' No more messages.  Ready for the next FF or FQ
                End If

            Else

                Disconnect("cllResponse.Count <> intCount")

            End If

        Catch ex As Exception
            Globals.Exception("[LocalConnection.B2Acceptance] (" & strCurrent & ") & Offset: " & intOffset.ToString & " " & strText, False)
            ErrorDisconnect("[101] RMS Relay Error processing a message acceptance response: '" & strText & "' - " & strCurrent, 5000)
        End Try


    End Sub

    ''' <summary>
    ''' Retires the current outbound batch after the peer's next command. It removes item 1 up to
    ''' min(count, intMaxMsgPerBatch) times, so it must match the batch that B2OutboundProposal
    ''' proposed. Non-held messages are marked delivered: one record under the first handled user
    ''' when Globals.GetMidRMS returns a value for the MID, otherwise one record per handled
    ''' callsign, or under the login callsign when the list is empty. Afterwards every sent message
    ''' counts as confirmed.
    ''' </summary>
    Private Sub B2ConfirmSentMessages()

        '' NOTE: Management of cllOutboundMessages is confusing.  Pending messages all get deleted from 
        '' the collection.  Confirmed messages stay on the collection until a subsequent FF password is sent,
        '' then those messages get marked as delivered in the database and removed from the collection.


        Dim strMid As String

        Try

            Dim intCount As Integer = cllOutboundMessages.Count

            If intCount > intMaxMsgPerBatch Then
                intCount = intMaxMsgPerBatch
            End If

            For intN As Integer = 1 To intCount

                ' Always index 1, because each pass removes the front item.
                Dim objMessage As LocalMessage = CType(cllOutboundMessages(1), LocalMessage)

                If objMessage.MessageId.Length <> 0 Then
                    If objMessage.blnHold = False Then

                        strMid = objMessage.MessageIdRMS

                        If Globals.GetMidRMS(strMid) <> "" Then
                            Dim userHandled As String = strLoginCallsign
                            If aryUsersHandled.Count > 0 Then
                                userHandled = aryUsersHandled.Item(0)
                            End If
                            Globals.objLocalDatabase.Delivered(strMid, userHandled, strLoginCallsign, DeliveredVia, False, strTelemetryConnectionAttemptID, "")
                        Else

                            If aryUsersHandled.Count > 0 Then
                                For Each userMid As String In aryUsersHandled
                                    Globals.objLocalDatabase.Delivered(strMid, userMid, strLoginCallsign, DeliveredVia, False, strTelemetryConnectionAttemptID, "")
                                Next
                            Else
                                Globals.objLocalDatabase.Delivered(strMid, strLoginCallsign, strLoginCallsign, DeliveredVia, False, strTelemetryConnectionAttemptID, "")
                            End If

                        End If
                    End If
                End If

                ' A failed removal is logged and the loop carries on with the remaining batch
                ' items.
                Try
                    cllOutboundMessages.Remove(1)
                Catch
                    Globals.Exception("[LocalConnection.B2ConfirmSentMessages] " & Err.Description, False)
                End Try

            Next

            intTotalMessagesConfirmedDelivered = intTotalMessagesSent
            blnNeedAcknowledgement = False

        Catch ex As Exception
            Globals.Exception("[LocalConnection.B2ConfirmSentMessages] " & Err.Description, False)
            Globals.Exception("[LocalConnection.B2ConfirmSentMessages] " & sbdLog.ToString, False)
            ErrorDisconnect("[102] RMS Relay Error confirming sent message", 5000)
        End Try


    End Sub

    ''' <summary>
    ''' Collects the peer's FC proposal lines and answers with FS on F&gt;. blnNew is true for the
    ''' first FC of a batch and resets the checksum, text length and collections. Each FC needs at
    ''' least five tokens, with both sizes between 1 and 52428800, and the batch text may not exceed
    ''' one MiB. After FS, the first accepted message is prepared for binary reception; when nothing
    ''' is accepted, the turn passes to B2OutboundProposal.
    ''' </summary>
    Private Sub B2InboundProposal(ByVal strText As String, Optional ByVal blnNew As Boolean = False)

        Dim bytCheckSum As Byte

        Dim intOffset As Integer = 0
        Dim intCompressedSize As Integer
        Dim intUncompressedSize As Integer

        Globals.UserSessionLog("Inbound proposal: " & strText)

        Try

            If blnNew Then

                intCheckSum = 0
                intInboundProposalTextLength = 0
                cllInboundProposals = Nothing
                cllInboundProposals = New Collection

                lstInboundProposalsAccept.Clear()

            End If

            If strText.StartsWith("FC") Then

                Dim strToken() As String = strText.Split(New Char() {CChar(" ")}, StringSplitOptions.RemoveEmptyEntries)

                If strToken.Length < 5 _
                        OrElse strToken(0) <> "FC" _
                        OrElse Not Integer.TryParse(strToken(3), intUncompressedSize) _
                        OrElse Not Integer.TryParse(strToken(4), intCompressedSize) _
                        OrElse intUncompressedSize < 1 _
                        OrElse intCompressedSize < 1 _
                        OrElse intUncompressedSize > 52428800 _
                        OrElse intCompressedSize > 52428800 Then

                    ErrorDisconnect("[129] RMS Relay invalid or oversized B2 proposal")
                    Exit Sub

                End If

                ' CLng prevents overflow in the sum. Example: 1048570 characters so far, plus a
                ' 10-character line, plus 1 for its CR, gives 1048581, which is over the limit.
                If CLng(intInboundProposalTextLength) + strText.Length + 1 > 1048576 Then
                    ErrorDisconnect("[133] RMS Relay B2 proposal batch exceeds one MiB")
                    Exit Sub
                End If

                intInboundProposalTextLength += strText.Length + 1

                ' Collection keys ignore case, so a MID repeated in any case is stored as a
                ' duplicate. A third copy collides with the _Duplicate key, throws, and ends in
                ' the Catch below.
                If cllInboundProposals.Contains(strToken(2)) Then
                    cllInboundProposals.Add(strText & " Duplicate", strToken(2) & "_Duplicate")
                Else
                    cllInboundProposals.Add(strText, strToken(2))
                End If

                ' The checksum covers every character of the line as received, including the FC
                ' prefix, plus 13 for the CR the sender counted.
                For Each ch As Char In strText
                    intCheckSum += Asc(ch)
                Next ch
                intCheckSum += 13       ' For the <CR>

            ElseIf strText.StartsWith("F>") Then

                Dim strToken() As String = strText.Split(New Char() {CChar(" ")}, StringSplitOptions.RemoveEmptyEntries)


                ' The sender transmits the low byte of the negated sum. Example: a sum of 0x1234
                ' gives -0x1234 And &HFF = 0xCC, so the line must read 'F> CC'. Hex parsing
                ' accepts either letter case.
                intCheckSum = -intCheckSum And &HFF
                bytCheckSum = 0

                If strToken.Length <> 2 OrElse Not Byte.TryParse(strToken(1), Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, bytCheckSum) OrElse bytCheckSum <> intCheckSum Then
                    ErrorDisconnect("[103] RMS Relay Protocol error - inbound checksum does not match", 5000)
                    Exit Sub
                End If

                ' The count and ID list are rebuilt for this FS. The letters below are appended in
                ' the order the FC lines were stored, one letter per stored proposal.
                intInboundMessageCount = 0
                cllInboundMessageIDs.Clear()

                Dim sbdFS As New Text.StringBuilder
                sbdFS.Append("FS ")

                For Each strProposal As String In cllInboundProposals

                    strToken = strProposal.Split(New Char() {CChar(" ")}, StringSplitOptions.RemoveEmptyEntries)
                    Dim intUncompressedSizeFs As Integer = 0
                    Integer.TryParse(strToken(3), intUncompressedSizeFs)
                    Dim rejectionText As String = ""

                    ' Order of checks for each proposal: invalid storage ID, then already seen or
                    ' marked duplicate, then already accepted earlier in this pass, then no
                    ' storage room; otherwise the proposal is accepted with Y or !offset. Each
                    ' branch appends exactly one code, which keeps FS aligned with the proposals.
                    If Not Globals.IsValidRoutedMessageStorageId(strToken(2)) Then
                        Globals.UserSessionLog("Inbound proposal " & strToken(2) & " rejected: Invalid routed message storage ID.")
                        sbdFS.Append("N")
                    ElseIf Globals.objLocalDatabase.IsMidSeen(strToken(2)) _
                            Or strProposal.Contains("Duplicate") Then
                        sbdFS.Append("N")
                        cllInboundProposals.Remove(strToken(2))
                    ElseIf CheckDuplicateProposal(strToken(2)) Then
                        sbdFS.Append("N")
                        intOffset += 1
                        ' 3.2.24a
                    ElseIf Not Globals.CanAcceptRelayStorage(intUncompressedSizeFs, rejectionText) Then
                        sbdFS.Append("N")
                        Globals.UserSessionLog("Inbound proposal " & strToken(2) & " rejected: " & rejectionText)
                    Else
                        Dim objProposal As New Globals.Proposal
                        objProposal.propCode = strToken(0)
                        objProposal.msgType = strToken(1)
                        objProposal.msgID = strToken(2)
                        Integer.TryParse(strToken(3), objProposal.uncompressedSize)
                        Integer.TryParse(strToken(4), objProposal.compressedSize)

                        ' Save the proposal in case there are duplicate MIDs in the FS line (spec trusts implementation to prevent/detect this error)
                        lstInboundProposalsAccept.Add(objProposal)

                        ' A positive result means part of this message is already stored, and
                        ' !offset asks the sender to resume from there. Example: a result of 4000
                        ' appends '!4000'.
                        intOffset = Globals.IsPartialMessage(objProposal.msgID, objProposal.compressedSize)
                        If intOffset > 0 Then
                            sbdFS.Append("!" & intOffset.ToString)
                            Globals.objMessageTrace.TraceEvent(strToken(2), "PartialMsgLocalRequest", "Partial message requested from " & strRemoteBaseCallsign & " Offset = " & intOffset.ToString, "", "", "", "", "", 0, 0)
                            Globals.RoutingLog("Partial message " & strToken(2) & " requested from " & strRemoteBaseCallsign & " Offset = " & intOffset.ToString, False)
                        Else
                            sbdFS.Append("Y")
                        End If

                        cllInboundMessageIDs.Add(objProposal)

                        intInboundMessageCount += 1
                    End If

                Next

                ' The reply goes out before the state changes. ChannelInput holds its lock during
                ' this call, so message bytes that arrive later are processed only after the state
                ' is ReceivingB2Messages.
                Send(sbdFS.ToString, True)

                If intInboundMessageCount > 0 Then

                    ' Prepares a fresh object with the first accepted proposal's MID, uncompressed
                    ' size and compressed size before any bytes arrive.
                    objMessageInbound = New LocalMessage
                    intInboundProposalIndex = 1
                    Dim objProposal As Globals.Proposal = CType(cllInboundMessageIDs(intInboundProposalIndex), Globals.Proposal)
                    objMessageInbound.MessageIdRMS = objProposal.msgID
                    objMessageInbound.intUncompressedSize = objProposal.uncompressedSize
                    objMessageInbound.SetInputPartialMessage("B2InboundProposal", objProposal.compressedSize)

                    NewState(States.ReceivingB2Messages)

                Else

                    ' Nothing was accepted, so nothing will arrive; this side takes its turn and
                    ' proposes its own messages.
                    B2OutboundProposal()
                    Exit Sub

                End If


            Else
                ErrorDisconnect("[104] RMS Relay Error processing a B2 proposal: " & strText)
            End If


        Catch ex As Exception
            Globals.Exception("[LocalConnection.B2InboundProposal] " & Err.Description, False)
            Globals.Exception("[LocalConnection.B2InboundProposal] " & sbdLog.ToString, False)
            ErrorDisconnect("[105] RMS Relay Error processing a B2 proposal: " & strText)
        End Try

    End Sub

    ''' <summary>
    ''' Linear scan of the proposals accepted in this pass. The MID comparison ignores case under
    ''' Option Compare Text.
    ''' </summary>
    Private Function CheckDuplicateProposal(strMessageID As String) As Boolean
        For Each prop As Globals.Proposal In lstInboundProposalsAccept
            If prop.msgID = strMessageID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Feeds one received byte to the inbound message and acts on the result. Success means a whole
    ''' message has arrived: its compressed size must match the proposal, and it is then
    ''' decompressed, decoded, checked against the storage quota and saved. After that, either the
    ''' next accepted proposal is prepared or, after the last one, this side proposes its outbound
    ''' messages. ReadFlush writes a partial block, ReadInject splices stored partial data in, a
    ''' negative result is a protocol error, and any other result waits for more bytes.
    ''' </summary>
    Private Sub B2MessageInbound(ByVal bytSingle As Byte)
        Dim intResult As Integer
        Try
            intResult = objMessageInbound.BinaryInput(bytSingle)

        Catch ex As Exception
            Globals.Exception("[LocalConnection.B2MessageInbound A] Result from BinaryInput: " & intResult.ToString, False)
            Globals.Exception("[LocalConnection.B2MessageInbound A] " & Err.Description, False)
            Globals.Exception("[LocalConnection.B2MessageInbound A] " & sbdLog.ToString, False)
            ErrorDisconnect("[106] RMS Relay B2 message inbound error: " & objMessageInbound.MessageIdRMS, 5000)
            Exit Sub

        End Try

        If intResult = CompressionResult.Success Then

            Dim objProposal As Globals.Proposal = CType(cllInboundMessageIDs(intInboundProposalIndex), Globals.Proposal)

            ' A size that differs from the FC line ends the session before anything is stored.
            If objMessageInbound.CompressedSize <> objProposal.compressedSize Then
                ErrorDisconnect("[130] RMS Relay received B2 message size does not match proposal")
                Exit Sub
            End If

            intTotalMessagesReceived += 1

            ' Any stored partial copy is removed once the complete message has arrived.
            Globals.DeletePartialMessage(objMessageInbound.MessageIdRMS)

            ' Success!  One Message has been received

            Try

                Dim blnResult As Boolean
                ' blnIncomingCompression is false only when the SID advertised C1.
                If blnIncomingCompression Then
                    blnResult = objMessageInbound.Decompress(True, "LocalConnection")
                Else
                    blnResult = objMessageInbound.DecompressNoCompression(True, "LocalConnection")
                End If

                If blnResult Then
                    If blnUsedPartial Then
                        Globals.RoutingLog("[LocalConnection] Successfully decompressed message with partial file injected", False)
                    End If
                Else
                    If blnUsedPartial Then
                        Globals.RoutingLog("Error decompressing message with partial file injected in LocalConnection " & objMessageInbound.MessageIdRMS, False)
                    Else
                        Globals.RoutingLog("Error decompressing message in LocalConnection " & objMessageInbound.MessageIdRMS, False)
                    End If

                    Globals.objMessageTrace.TraceEvent(objMessageInbound.MessageIdRMS, "DecompError", "Error decompressing message", "", "", "", "", "", 0, 0)
                    Globals.ReportEvent("DecompError", objMessageInbound.MessageIdRMS, "", "", "", "Error decompressing message", "", "", strTelemetryConnectionAttemptID, "")
                    ErrorDisconnect("[107] RMS Relay Unable to decompress received binary compressed message: " & objMessageInbound.MessageIdRMS, 5000)
                    Exit Sub
                End If

                If Not objMessageInbound.DecodeB2Message Then
                    If blnUsedPartial Then
                        Globals.RoutingLog("Error decoding message with partial file injected in LocalConnection " & objMessageInbound.MessageIdRMS, False)
                    Else
                        Globals.RoutingLog("Error decoding message in LocalConnection " & objMessageInbound.MessageIdRMS, False)
                    End If
                    Globals.ReportEvent("DecodeError", objMessageInbound.MessageIdRMS, "", "", "", "Error decoding message", "", "", strTelemetryConnectionAttemptID, "")
                    Globals.objMessageTrace.TraceEvent(objMessageInbound.MessageIdRMS, "DecodeError", "Error decoding message", "", "", "", "", "", 0, 0)
                    ErrorDisconnect("[108] RMS Relay Unable to decode received binary compressed message: " & objMessageInbound.MessageIdRMS, 5000)
                    Exit Sub
                End If

            Catch ex As Exception
                Globals.Exception("[LocalConnection.B2MessageInbound B] " & Err.Description, False)
                Globals.Exception("[LocalConnection.B2MessageInbound B] " & sbdLog.ToString, False)
                ErrorDisconnect("[109] Error receiving B2 binary compressed message: " & objMessageInbound.MessageIdRMS, 5000)
                Exit Sub
            End Try

            ' The message's own routing flag can force radio-only even when the session was not a
            ' radio-only request. This value is used only in the trace and telemetry text.
            Dim msgRadioOnly As Boolean = blnRadioOnlyRequest
            If objMessageInbound.RoutingFlag = Globals.strHFOnlyFlag Then
                msgRadioOnly = True
            End If

            Globals.objMessageTrace.TraceEvent(objMessageInbound.MessageIdRMS, "ReceiveMessage", "Receive message from " & strRemoteBaseCallsign & " RadioRequest=" & blnRadioNetworkRequest.ToString & ", RadioOnly=" & msgRadioOnly.ToString,
                                       objMessageInbound.RMSOriginator, Globals.GetMidRMS(objMessageInbound.MessageIdRMS), "", objMessageInbound.Subject, objMessageInbound.Sender.RadioAddress,
                                       objMessageInbound.UncompressedSize, objMessageInbound.CompressedSize)
            Globals.ReportEvent("MessageReceived", objMessageInbound.MessageIdRMS, strRemoteBaseCallsign, objMessageInbound.RMSPath, Globals.GetMidRMS(objMessageInbound.MessageIdRMS), "Receive from=" & strRemoteBaseCallsign & " Sender=" &
                                objMessageInbound.Sender.RadioAddress & " RadioRequest=" & blnRadioNetworkRequest.ToString & ", RadioOnly=" & msgRadioOnly.ToString & " Subject=" & objMessageInbound.Subject, "", "", strTelemetryConnectionAttemptID, "")

            Dim quotaRejection As String = ""
            ' The quota is checked again with the decoded size, because the earlier check used the
            ' size stated in the FC line.
            If Not Globals.CanAcceptRelayStorage(objMessageInbound.UncompressedSize, quotaRejection) Then
                ErrorDisconnect("[134] " & quotaRejection)
                Exit Sub
            End If

            ' A non-empty result is treated as an error text and passed to ErrorDisconnect.
            Dim strResponse As String = objMessageInbound.SaveNewMessage(True, blnRadioNetworkRequest, blnRadioOnlyRequest, blnLocalUserHold, False, blnLocalUserHold, False)

            If strResponse <> "" Then
                ErrorDisconnect(strResponse)
            End If

            ' Moves to the next accepted proposal. intInboundMessageCount reaching zero ends the
            ' batch.
            intInboundProposalIndex += 1
            intInboundMessageCount -= 1

            IncrementReceivedByteCount(objMessageInbound.CompressedSize)
            intInboundMessagesPosted += 1
            ' A new object is used for each message.
            objMessageInbound = New LocalMessage

            If intInboundMessageCount = 0 Then
                ' All the messages in the proposal have been received.
                intInboundMessagesPosted = 0
                ' The inbound batch is finished, so this side now proposes its outbound messages.
                NewState(States.SendingB2Proposal)
                B2OutboundProposal()    ' Proposal must be for outbound messages
                Exit Sub
            ElseIf intInboundProposalIndex > 0 Then
                ' Start the next inbound message
                Dim objNextProposal As Globals.Proposal = CType(cllInboundMessageIDs(intInboundProposalIndex), Globals.Proposal)
                objMessageInbound.MessageIdRMS = objNextProposal.msgID
                objMessageInbound.intUncompressedSize = objNextProposal.uncompressedSize
                objMessageInbound.SetInputPartialMessage("B2MessageInbound", objNextProposal.compressedSize)

            End If

        ElseIf intResult = CompressionResult.ReadFlush Then
            ' The return value of FlushDataBlock decides whether later blocks are still written as
            ' partial data.
            If objMessageInbound.blnWritePartial Then
                objMessageInbound.blnWritePartial = objMessageInbound.FlushDataBlock(objMessageInbound.MessageIdRMS)
            End If
        ElseIf intResult = CompressionResult.ReadInject Then

            blnUsedPartial = True
            ' InjectPartialMessage returns the size of the injected stored data. Zero or less
            ' means the stored partial is unusable, so it is deleted and the session ends.
            Dim intPartialSize As Integer = objMessageInbound.InjectPartialMessage
            If intPartialSize > 0 Then
                Globals.objMessageTrace.TraceEvent(objMessageInbound.MessageIdRMS, "PartialMsgInject", "Injected partial message.  Size = " & intPartialSize.ToString, "", "", "", "", "", 0, 0)
                Globals.RoutingLog("[LocalConnection] Injected partial message for " & objMessageInbound.MessageIdRMS & "  Size = " & intPartialSize.ToString, False)
                Exit Sub
            Else
                Globals.RoutingLog("[LocalConnection] Error injecting partial message.  Deleting partial message file: " & objMessageInbound.MessageIdRMS, False)
                Globals.objMessageTrace.TraceEvent(objMessageInbound.MessageIdRMS, "PartialMsgInjectError", "Partial message injection error", "", "", "", "", "", 0, 0)
                Globals.DeletePartialMessage(objMessageInbound.MessageIdRMS)
                Dim strError As String = "Unexpected result from inserting partial recovery message" & vbCr
                ErrorDisconnect(strError)
                Exit Sub
            End If

        ElseIf intResult < 0 Then

            ErrorDisconnect("[111] RMS Relay Protocol error receiving B2 message: " & intResult.ToString)
            Globals.Exception("[LocalConnection:B2MessageInbound] Error receiving B2 message: " & intResult.ToString, False)

        End If

    End Sub

    ''' <summary>
    ''' Sends this side's turn: PM lines once, then up to intMaxMsgPerBatch FC proposals followed by
    ''' an F&gt; checksum, after which the state waits for the FS acceptance. With nothing to
    ''' propose, it answers FF, or it sends FQ and disconnects when the peer's last command was FF,
    ''' since then neither side has messages.
    ''' </summary>
    Private Sub B2OutboundProposal()

        Dim i As Char
        Dim strProposal As String
        Dim strExtendedProposal As String
        Dim intCount As Integer

        Dim strCurrent As String = "Starting"

        Try

            strCurrent = "Get message count"
            intCount = cllOutboundMessages.Count
            intCheckSum = 0

            If intCount <> 0 Then

                ''''' BEGIN BETA CODE ''''

                If blnSendPMlines And cllOutboundMessages IsNot Nothing And Not blnSentPMlines Then
                    ' PM lines are sent once per session, before the first proposal, when the SID
                    ' asked for them. A failure is logged and the proposals still go out.
                    strCurrent = "Generate PM list"
                    Try
                        Dim pmList As List(Of String) = Globals.GeneratePMList(cllOutboundMessages)
                        strCurrent = "Send each PM line"
                        If pmList IsNot Nothing Then
                            For Each strItem As String In pmList
                                Send(strItem, True)
                            Next
                        End If
                    Catch
                        Globals.Exception("[LocalConnection.B2OutboundProposal] exception sending PM lines " & Err.Description, False)
                    End Try
                    blnSentPMlines = True
                End If

                ''''' END BETA CODE ''''

                strCurrent = "Send FC for pending messages 1"
                If intCount > intMaxMsgPerBatch Then
                    intCount = intMaxMsgPerBatch
                End If

                For intN As Integer = 1 To intCount

                    strCurrent = "Send FC for pending messages 2"
                    ' Guards against removals inside the loop, since the bound intCount was fixed
                    ' before the loop started.
                    If intN > cllOutboundMessages.Count Then Exit For
                    Dim objMessage As LocalMessage = CType(cllOutboundMessages(intN), LocalMessage)
                    If objMessage Is Nothing Then
                        NewState(States.B2Commands)
                        Send("FF", True)

                    End If

                    ' Clears any hold set by an earlier H acceptance, so the message is proposed
                    ' again.
                    objMessage.blnHold = False

                    strCurrent = "Send FC for pending messages 3"
                    ' Radio-network sessions propose with the message's RMS destination and
                    ' routing flag; all other sessions get the extended-MID form.
                    If (Globals.enmLocalConnectionType = Globals.ConnectionType.RadioNetwork _
                            Or Globals.enmLocalConnectionType = Globals.ConnectionType.RadioNetworkAndInternet) _
                            And (Globals.RadioNetwork Or blnRadioNetworkRequest) Then
                        ' Send the proposal with the normal MID
                        strProposal = objMessage.B2Proposal(objMessage.RMSDestination, objMessage.RoutingFlag)
                    Else
                        ' Send the proposal with an extended MID
                        strProposal = objMessage.B2Proposal("", "")
                    End If

                    strCurrent = "Accumulate checksum"
                    If strProposal <> "" Then

                        For Each i In strProposal
                            intCheckSum += Asc(i)
                        Next
                        intCheckSum += 13       ' For the <CR>

                        Send(strProposal, True)

                    Else

                        ' An empty proposal means the message cannot be offered. It is marked
                        ' delivered for each handled user and removed, and intN steps back so the
                        ' item that now occupies this index is examined next.
                        strCurrent = "Mark message delivered"
                        For Each userMid As String In aryUsersHandled
                            Globals.objLocalDatabase.Delivered(objMessage.MessageId, userMid, strLoginCallsign, DeliveredVia, False, strTelemetryConnectionAttemptID, "")
                        Next
                        cllOutboundMessages.Remove(intN)
                        intN -= 1

                    End If

                Next

                ' Each proposal adds at least 13, so a non-zero sum means at least one FC went
                ' out. Example: a sum whose low byte is 0xF5 negates to 0x0B, Hex gives 'B', and
                ' Right('0B', 2) sends 'F> 0B'.
                If intCheckSum <> 0 Then
                    strCurrent = "Send checksum"
                    intCheckSum = -intCheckSum
                    strExtendedProposal = Right("0" & Hex(intCheckSum And &HFF), 2)
                    ' The state changes before F> is sent, so the FS reply is routed to
                    ' B2Acceptance.
                    NewState(States.ReceivingB2Acceptance)    ' Ready for the response

                    Send("F> " & strExtendedProposal, True)
                Else
                    ' Every proposal was dropped as empty, so the same FF/FQ rule as the
                    ' no-message branch applies.
                    If strLastCommand.StartsWith("FF") Then
                        strCurrent = "No messages to send. Send FQ"
                        NewState(States.B2Commands)  ' Ready for the next FF or FQ
                        Send("FQ", True)
                        blnCompleteConnection = True
                        Disconnect("Sent FQ 1")
                    Else
                        strCurrent = "No messages to send.  Send FF"
                        NewState(States.B2Commands)  ' Ready for the next FF or FQ
                        Send("FF", True)
                    End If

                End If


            Else

                If strLastCommand.StartsWith("FF") Then
                    strCurrent = "Received FF"
                    NewState(States.B2Commands)  ' Ready for the next FF or FQ 
                    Send("FQ", True)
                    blnCompleteConnection = True
                    Disconnect("Sent FQ 2")
                Else
                    strCurrent = "No messages to send last"
                    NewState(States.B2Commands)  ' Ready for the next FF or FQ 
                    Send("FF", True)
                End If

            End If

        Catch ex As Exception
            Globals.Exception("[LocalConnection.B2OutboundProposal] (" & strCurrent & ") " & Err.Description, False)
            Globals.Exception("[LocalConnection.B2OutboundProposal] " & sbdLog.ToString, False)
            ErrorDisconnect("[113] RMS Relay Error creating a message proposal (" & strCurrent & ") " & Err.Description, 5000)
        End Try


    End Sub

    ''' <summary>
    ''' Normalizes a login callsign and starts the session for it. A leading dot is removed, and
    ''' only then is the text uppercased and trimmed. An eight-character call without a dash that
    ''' ends in R, T or L gets a dash before that letter, so 'ABCD123L' becomes 'ABCD123-L'. The -R
    ''' and -T suffixes are stripped, while -L or Globals.HoldUserLocally keeps messages in the
    ''' local database. Fewer than three remaining characters, or an invalid callsign, rejects the
    ''' login and reports it.
    ''' </summary>
    Private Function CallsignLogin(ByVal strText As String) As Boolean

        If strText.StartsWith(".") Then strText = strText.Substring(1).ToUpper.Trim

        If strText.Length = 8 And strText.Contains("-") = False Then
            Select Case strText.Chars(7)
                Case "R", "T", "L"
                    strText = strText.Substring(0, 7) & "-" & strText.Chars(7)
            End Select
        End If

        Dim intPosition As Integer = strText.IndexOf("-R")
        If intPosition <> -1 Then
            Globals.RoutingLog("Received incoming radio-only call from " & strText, False)
            strText = strText.Substring(0, intPosition)
        End If

        ' Starts from the constructor's hold flag; an -L suffix or a per-user hold turns it on.
        blnLocalDatabase = blnLocalUserHold
        intPosition = strText.IndexOf("-L")
        If intPosition <> -1 Then
            blnLocalDatabase = True ' Keep messages with this callsign in the local database
            strText = strText.Substring(0, intPosition)
        Else ' 3.2.26
            If Globals.HoldUserLocally(strText) Then
                blnLocalDatabase = True
            End If
        End If

        If blnLocalDatabase Then
            Globals.RoutingLog("Received incoming local-database call from " & strText, False) ' 3.2.5
        End If

        intPosition = strText.IndexOf("-T")
        If intPosition <> -1 Then
            Globals.RoutingLog("Received incoming radio-only call from " & strText, False)
            strText = strText.Substring(0, intPosition)
        End If

        If strText.Length < 3 Then
            ErrorDisconnect("RMS Relay Callsign required", 5000, True)
            Return False
        Else

            strLoginCallsign = strText
            strRemoteBaseCallsign = Globals.GetBaseCallsign(strLoginCallsign)

            ' The handled list restarts with only this callsign. UpdateLocalUsersTable returns
            ' true for any call of three or more characters, which the check above has already
            ' ensured.
            aryUsersHandled.Clear()
            If UpdateLocalUsersTable(strLoginCallsign) And Not aryUsersHandled.Contains(strLoginCallsign) Then
                aryUsersHandled.Add(strLoginCallsign)
            End If

            If Globals.IsValidCallsign(strLoginCallsign) Then

                ' Decides whether the banner sends a ;PQ: challenge and whether the SID leads to
                ' SecureLogin.
                blnSecureLoginRequired = Globals.objLocalDatabase.IsSecureLogin(strLoginCallsign)

                ' The display update is queued as the connection id and the callsign separated by
                ' '|'.
                Globals.queUpdateConnectionsDisplay.Enqueue(strConnectionId & "|" & strLoginCallsign)

                Return True
            Else
                ErrorDisconnect("RMS Relay Unable to complete login. Invalid callsign: " & strLoginCallsign, 5000, True)
                Return False
            End If

        End If

    End Function

    ''' <summary>
    ''' Entry point for received bytes, serialized by _protocolLock. In Callsign state the whole
    ''' chunk is treated as one login line, with CRs turned into spaces. Otherwise bytes are handled
    ''' one at a time: while B2 messages are arriving they go to B2MessageInbound, and because that
    ''' can change the state partway through a chunk, the remaining bytes of the same chunk are then
    ''' parsed as text. Text bytes build a line that CR ends, and NUL and LF bytes are dropped.
    ''' </summary>
    Public Sub ChannelInput(ByVal bytInputArray() As Byte)


        ' A Static local in an instance method belongs to the instance, so a partial line carries
        ' over between calls for this connection only.
        Static sbdInputBuffer As New Text.StringBuilder

        SyncLock _protocolLock 'without synclock protocol can break

            dttLastIO = Now

            If enmState = States.Callsign Then

                ' Caps the login chunk at one MiB before it is converted to a string.
                If bytInputArray.Length > 1048576 Then
                    ErrorDisconnect("[132] RMS Relay login record exceeds one MiB")
                    Exit Sub
                End If

                Dim strText As String = Globals.GetString(bytInputArray, 0, -1)
                strText = strText.Replace(vbCr, " ").Trim
                ProtocolCommands(strText)

            Else

                For Each byt As Byte In bytInputArray

                    If enmState = States.ReceivingB2Messages Then

                        Try
                            If Not blnSuspend Then
                                B2MessageInbound(byt)
                            End If
                            Continue For

                        Catch ex As Exception
                            Globals.Exception("[ChannelInput A] " & Err.Description, False)
                            Globals.Exception("[ChannelInput A] " & sbdLog.ToString, False)
                            ErrorDisconnect("[114] RMS Relay Protocol error receiving inbound message")
                            Continue For

                        End Try

                    End If

                    If byt = 0 Then Continue For

                    Select Case byt
                        Case 10
                            Continue For

                        Case 13

                            ' A line completed after suspension is discarded, but the buffer is
                            ' still cleared.
                            If Not blnSuspend Then
                                ProtocolCommands(sbdInputBuffer.ToString)
                            End If

                            sbdInputBuffer.Length = 0

                        Case Else
                            ' Each byte becomes one character of the line.
                            sbdInputBuffer.Append(Chr(byt))

                            ' A line over one MiB ends the session. The buffer is cleared first so
                            ' the Static builder does not keep the oversized text.
                            If sbdInputBuffer.Length > 1048576 Then
                                sbdInputBuffer.Length = 0
                                ErrorDisconnect("[128] RMS Relay input record exceeds one MiB")
                                Exit Sub
                            End If

                    End Select

                Next

            End If

        End SyncLock

    End Sub

    ''' <summary>
    ''' Tears the session down. It stops the timer, suspends input and writes the transcript to the
    ''' user session log. When relay forwarding was enabled and the session ended through FQ, it
    ''' reports a good connection and the history once. It then disposes the timer and undoes the HF
    ''' count taken in the constructor.
    ''' </summary>
    Public Sub Close(ByVal strCloseCaller As String)

        Globals.UserSessionLog("Session closed by " & strCloseCaller)
        Globals.RoutingLog("Closing incoming connection to " & strLoginCallsign, False)
        Globals.EventLog("", "LogOff", "Closing incoming connection to " & strLoginCallsign, "", strLoginCallsign, "", "", "", 0, 0)

        If tmrProtocol IsNot Nothing Then
            Try
                tmrProtocol.Stop()
            Catch
            End Try
        End If

        blnSuspend = True

        SessionLog("*** Disconnected from RMS Relay")
        Globals.UserSessionLog(sbdLog.ToString)

        ' CompareExchange runs only when both flags are true, and it swaps 0 to 1 just once, so a
        ' second Close skips the reports.
        If blnRelayForwarding And blnCompleteConnection AndAlso Threading.Interlocked.CompareExchange(intHistoryOutcomeReported, 1, 0) = 0 Then
            Globals.objRouting.NoteGoodConnection(Globals.strSiteCallsign, strLoginCallsign, True)
            Globals.ReportRmsHistory(strLoginCallsign)
            ReportIncomingRmsConnectionResult()
        End If

        sbdLog.Length = 0

        CloseProtocolTimer()


        ' Only calls counted in the constructor are uncounted here. The flags are cleared so a
        ' second Close does not decrement again.
        If blnHFcall Then
            Globals.DecrementHFconnections()
            blnHF = False
            blnHFcall = False
        End If

    End Sub

    ''' <summary>
    ''' Builds the telemetry line for a completed incoming session. Elapsed minutes are clamped at
    ''' zero and shown with one decimal place. The frequency is divided by 1000 and shown with two
    ''' decimal places, so 14105000 becomes '14105.00'; it is left empty when no frequency was
    ''' given. MessagesTransferStarted repeats the sent count.
    ''' </summary>
    Private Sub ReportIncomingRmsConnectionResult()

        Dim strOtherGrid As String = Globals.objRouting.RMSGridSquare(strLoginCallsign)
        Dim dblMinutes As Double = Math.Max(0.0, (Now - dttStartTime).TotalMinutes)
        Dim strFrequency As String = ""
        If intChannelFrequency > 0 Then
            strFrequency = (intChannelFrequency / 1000).ToString("F2", Globalization.CultureInfo.InvariantCulture)
        End If

        Dim strText As String = "Result=Success, Direction=Incoming, OtherGrid=" & strOtherGrid &
            ", RouteMetricsAvailable=False, ActualConnectionMinutes=" & dblMinutes.ToString("F1", Globalization.CultureInfo.InvariantCulture) &
            ", MessagesSent=" & intTotalMessagesSent.ToString &
            ", MessagesTransferStarted=" & intTotalMessagesSent.ToString &
            ", MessagesConfirmedDelivered=" & intTotalMessagesConfirmedDelivered.ToString &
            ", MessagesReceived=" & intTotalMessagesReceived.ToString &
            ", BytesSent=" & intSentByteCount.ToString &
            ", BytesReceived=" & intReceivedByteCount.ToString

        Globals.ReportEvent("RMSConnectionResult", "", strLoginCallsign, Globals.strSiteCallsign & "|" & strLoginCallsign, "", strText, strFrequency, enmLinkType.ToString, strTelemetryConnectionAttemptID, "")

    End Sub

    ''' <summary>
    ''' Stops, unhooks and disposes the timer, guarding each step so that a failure in one does not
    ''' skip the others, then clears the field. OnSendTimer treats a Nothing or replaced field as
    ''' the signal to stop re-arming.
    ''' </summary>
    Private Sub CloseProtocolTimer()

        If tmrProtocol IsNot Nothing Then
            Try
                tmrProtocol.Stop()
            Catch
            End Try
            Try
                RemoveHandler tmrProtocol.Elapsed, AddressOf Me.OnSendTimer
            Catch
            End Try
            Try
                tmrProtocol.Dispose()
            Catch
            End Try
            tmrProtocol = Nothing

        End If

    End Sub

    ''' <summary>
    ''' The prompt ends with '&gt;', the same ending that the B2Commands branch treats as a peer's
    ''' prompt.
    ''' </summary>
    Private Sub CommandPrompt()

        Send(Globals.strSiteCallsign & " RMS Relay >", True)

    End Sub

    ''' <summary>
    ''' KM command, reached only on non-HF sessions. It marks every loaded outbound message
    ''' delivered for the login callsign and reports each one, then clears the collection and
    ''' reports the count taken before clearing.
    ''' </summary>
    Private Sub DeleteMyMessages()

        Dim intCount As Integer = 0

        intCount = cllOutboundMessages.Count

        For Each objMessage As LocalMessage In cllOutboundMessages
            Globals.objLocalDatabase.Delivered(objMessage.MessageId, strLoginCallsign, strLoginCallsign, DeliveredVia, False, strTelemetryConnectionAttemptID, "")
            Send(objMessage.MessageId & " completed...", True)
            CommandPrompt()
        Next

        cllOutboundMessages.Clear()

        Select Case intCount

            Case 0
                Send("No message was found...", True)

            Case 1
                Send(intCount.ToString & " Message has been deleted...", True)

            Case Else
                Send(intCount.ToString & " Messages have been deleted...", True)


        End Select


    End Sub

    ''' <summary>
    ''' Sets blnDisconnect, which stops the login-timeout checks, and asks the parent connection to
    ''' drop the user, passing the interval (5000 by default) along.
    ''' </summary>
    Public Sub Disconnect(strReason As String, Optional ByVal intDisconnectInterval As Integer = 5000)
        blnDisconnect = True
        objTCPConnection.DisconnectFromUser(intDisconnectInterval)
    End Sub

    ''' <summary>
    ''' Common failure path. It logs the reason, stops the timer and suspends input so no further
    ''' lines or bytes are processed, sends the message to the user followed by a CR, and
    ''' disconnects. Login-stage callers pass blnReportIncomingRejection so the rejection is also
    ''' reported.
    ''' </summary>
    Public Sub ErrorDisconnect(ByVal strErrorMessage As String, Optional ByVal intDisconnectInterval As Integer = 5000, Optional ByVal blnReportIncomingRejection As Boolean = False)

        Dim strData As String

        Globals.UserSessionLog("Error disconnect: " & strErrorMessage)
        Globals.RoutingLog("Error disconnect of incoming call: " & strErrorMessage, False)

        If tmrProtocol IsNot Nothing Then
            Try
                tmrProtocol.Stop()
            Catch
            End Try
        End If

        blnSuspend = True
        strData = "*** " & strErrorMessage & " - Disconnecting (" & strRemoteHost & ")"
        Globals.UserSessionLog(strData)
        SessionLog(strData)

        Send(strData, False)
        Disconnect("Error: " & strErrorMessage, intDisconnectInterval)
        If blnReportIncomingRejection Then
            ReportIncomingRejection(strErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Reports at most one rejection per session. The remote callsign is given as Unknown when none
    ''' has been received.
    ''' </summary>
    Private Sub ReportIncomingRejection(strReason As String)
        If blnIncomingRejectionReported Then
            Exit Sub
        End If
        blnIncomingRejectionReported = True

        Dim strRemote As String = strLoginCallsign
        If strRemote = "" Then
            strRemote = "Unknown"
        End If

        Dim strText As String = "Remote=" & strRemote & ", Client=" & enmClientType.ToString & ", State=" & enmState.ToString & ", Reason=" & strReason

        Globals.RoutingLog("Incoming connection rejected. RemoteHost=" & strRemoteHost & ", " & strText, True)
        Globals.ReportEvent("IncomingRejected", "", "", "", "", strText, "", "", strTelemetryConnectionAttemptID, "")
    End Sub


    ''' <summary>
    ''' Handles a login line with several space-separated tokens. The callsign is normalized as in
    ''' CallsignLogin, and its -R, -T and -L suffixes are stripped before CallsignLogin runs, so
    ''' that routine sees no suffix and decides local holding from Globals.HoldUserLocally. Four
    ''' tokens (call, password, TELPAC, server) log in directly after the password check. Two tokens
    ''' (call, server) start a secure server login by sending a ;SQ: challenge. MARS callsigns may
    ''' use either the MARS or the ham password.
    ''' </summary>
    Private Sub ExtendedLogin(ByVal strLoginTokens() As String)

        Try

            Dim strCall As String = strLoginTokens(0)

            If strCall.Length = 8 And strCall.Contains("-") = False Then

                Select Case strCall.Chars(7)

                    Case "R", "T", "L"

                        strCall = strCall.Substring(0, 7) & "-" & strCall.Chars(7)

                End Select
            End If

            Dim intPosition As Integer = strCall.IndexOf("-R")

            ' The test is > 0 rather than <> -1, so a suffix at the very start of the text is left
            ' alone.
            If intPosition > 0 Then
                strCall = strCall.Substring(0, intPosition)
            End If

            intPosition = strCall.IndexOf("-T")

            If intPosition > 0 Then
                strCall = strCall.Substring(0, intPosition)
            End If

            intPosition = strCall.IndexOf("-L")

            If intPosition > 0 Then
                strCall = strCall.Substring(0, intPosition)
            End If

            If CallsignLogin(strCall) = False Then Exit Sub ' Ignore the SSid

            blnMARS = Globals.objWL2KInterop.IsValidMARSCallsign(strLoginCallsign)

            If blnMARS Then

                If strLoginTokens.Length = 4 Then

                    If strLoginTokens(1).ToUpper = Globals.strMARSPassword Or strLoginTokens(1).ToUpper = Globals.strHamPassword Then

                        If strLoginTokens(2).ToUpper = "TELPAC" Then
                            blnTelpac = True
                            strServerCallsign = strLoginTokens(3)
                            NewState(States.ASCIICommands)
                        Else
                            ErrorDisconnect("[116] RMS Relay Invalid server indicator", 5000, True)
                            Exit Sub
                        End If

                    Else

                        ErrorDisconnect("[117] RMS Relay Password does not match", 5000, True)
                        Exit Sub

                    End If

                ElseIf strLoginTokens.Length = 2 Then

                    strServerCallsign = strLoginTokens(1)

                    ' Send challenge phrase for mod FFF
                    Dim intSecure As Integer = Globals.objWL2KInterop.RandomInt32(100000000)
                    ' RandomInt32 keeps the value below 100000000. Formatting it to ten digits and
                    ' dropping the first two gives eight digits with leading zeros; for example,
                    ' 1234567 gives '0001234567' and then '01234567'.
                    strChallengePhrase = Format(intSecure, "0000000000").Substring(2)
                    Dim strSecure As String = ";SQ: " & strChallengePhrase
                    Send(strSecure, True)
                    Globals.UserSessionLog("Secure Server Login for " & strServerCallsign & " Challenge: " & strSecure)
                    NewState(States.SecureServerLogin)

                Else

                    ErrorDisconnect("[118] RMS Relay Invalid extended login", 5000, True)
                    Exit Sub

                End If

            Else


                If strLoginTokens.Length = 4 Then

                    If strLoginTokens(1).ToUpper = Globals.strHamPassword Then

                        If strLoginTokens(2).ToUpper = "TELPAC" Then
                            blnTelpac = True
                            strServerCallsign = strLoginTokens(3)
                            NewState(States.ASCIICommands)
                        Else
                            ErrorDisconnect("[119] RMS Relay Invalid server indicator", 5000, True)
                            Exit Sub
                        End If

                    Else

                        ErrorDisconnect("RMS Relay Password does not match", 5000, True)
                        Exit Sub

                    End If

                ElseIf strLoginTokens.Length = 2 Then

                    strServerCallsign = strLoginTokens(1)

                    Dim intSecure As Integer = Globals.objWL2KInterop.RandomInt32(100000000)
                    strChallengePhrase = Format(intSecure, "0000000000").Substring(2)
                    Dim strSecure As String = ";SQ: " & strChallengePhrase
                    Send(strSecure, True)
                    NewState(States.SecureServerLogin)

                Else

                    ErrorDisconnect("[120] RMS Relay Invalid extended login", 5000, True)

                End If

            End If

        Catch
            Globals.Exception("[LocalConnection.ExtendedLogin] " & Err.Description, False)
            ErrorDisconnect("[121] RMS Relay Error processing the login string", 5000, True)
        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds cllOutboundMessages. A radio-network node serving a radio-network session that
    ''' accepts radio-network messages uses the routed variant. Otherwise it fetches pending MIDs
    ''' for every handled callsign, passing blnClientConnection to the query. Each MID that loads is
    ''' added under its MID, and each that fails to load is removed from the database.
    ''' </summary>
    Private Sub GetPendingOutboundMessages()

        If Globals.RadioNetworkNode And blnRadioNetworkRequest And blnSendRadioNetworkMessages Then
            GetPendingOutboundMessagesRadioNetwork()
            Exit Sub
        End If

        cllOutboundMessages.Clear()

        Dim objList As SortedList = Globals.objLocalDatabase.GetPendingMessageIdList(aryUsersHandled, blnClientConnection)
        ' SortedList values come back in key order, and that order decides which messages fill
        ' each batch.
        For Each strMid As String In objList.Values
            If cllOutboundMessages.Contains(strMid) = False Then
                Dim objMessage As New LocalMessage
                If objMessage.GetMessage(strMid) Then
                    cllOutboundMessages.Add(objMessage, strMid)
                Else
                    Globals.objLocalDatabase.RemoveMessage(strMid, False)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Routed variant. It loads every pending radio-network message, then keeps only those whose
    ''' Globals.GetMidRMS destination is non-empty and not this site, and for which the routing
    ''' object agrees to use the connected station. Each decision runs under
    ''' Globals.objPropagationLock and its reason is logged.
    ''' </summary>
    Private Sub GetPendingOutboundMessagesRadioNetwork() ' 3.2.21

        Dim cllTempOutboundMessages As New Collection ' 3.2.14 reorg
        Dim strMid As String
        Dim strDestination As String
        Dim blnAutoForward As Boolean = False ' 3.2.14a

        Globals.RecordRechableRMS(strLoginCallsign, True, "Received incoming connection") ' 3.2.20

        Dim objList As SortedList = Globals.objLocalDatabase.GetPendingMessageIdListRadioNetwork() ' 3.2.14a
        For Each strMid In objList.Values
            If cllTempOutboundMessages.Contains(strMid) = False Then
                Dim objMessage As New LocalMessage
                If objMessage.GetMessage(strMid) Then
                    cllTempOutboundMessages.Add(objMessage, strMid)
                Else
                    Globals.objLocalDatabase.RemoveMessage(strMid, False)
                End If
            End If
        Next

        cllOutboundMessages.Clear()

        For i As Integer = 1 To cllTempOutboundMessages.Count
            Dim objMessage As LocalMessage = CType(cllTempOutboundMessages(i), LocalMessage)
            strMid = objMessage.MessageIdRMS
            strDestination = Globals.GetMidRMS(strMid)
            If strDestination <> "" And strDestination <> Globals.strSiteCallsign Then ' Message is radio-only and not for this station
                Dim lstOgn As List(Of RoutingLib.BlockClass) = Globals.RMSPathToList(objMessage.RMSPath) ' 3.2.20
                blnAutoForward = objMessage.AutoForward ' 3.2.14a
                Dim lstUnreachableRMS As List(Of RoutingLib.BlockClass) = Globals.UnreachableRMSList(True, True, strRemoteBaseCallsign)
                Dim strReason As String = ""
                Dim blnSendMessage As Boolean
                SyncLock Globals.objPropagationLock
                    blnSendMessage = Globals.objRouting.UseConnectedRMS(strLoginCallsign, Globals.strSiteCallsign, strDestination, blnAutoForward, strReason, objMessage.CompressedSize, -1, lstOgn, lstUnreachableRMS)
                End SyncLock
                Globals.RoutingLog("Established connection decision for " & strMid & " through " & strLoginCallsign & ": " & strReason, False)
                If blnSendMessage Then
                    cllOutboundMessages.Add(objMessage, strMid)
                    Globals.RoutingLog("Send message " & strMid & " for " & strDestination & " through connected RMS " & strLoginCallsign, False)
                End If
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Builds an SQL query text. Each handled callsign adds a Callsign= clause escaped through
    ''' Globals.StringToSQL and joined with OR. The final four characters (the trailing ' OR ') are
    ''' then cut off, and the Forwarded filter and the ordering by Precedence descending, then CSize
    ''' ascending, are appended.
    ''' </summary>
    Private Function GetRequestedAddresses() As String

        Dim sbdSearch As New Text.StringBuilder
        sbdSearch.Append("SELECT MessageId FROM Outbound WHERE ")
        For Each strCallsign As String In aryUsersHandled
            sbdSearch.Append("Callsign='" & Globals.StringToSQL(strCallsign) & "' OR ")
        Next
        Dim strSearch As String = sbdSearch.ToString
        strSearch = strSearch.Substring(0, strSearch.Length - 4) & " AND Forwarded='' ORDER BY Precedence DESC, CSize ASC"

        Return strSearch
    End Function

    ''' <summary>
    ''' LM command. It sends one CR-terminated line per loaded message with the MID, date, body
    ''' length, sender and subject. Messages whose MIME fails to decode are logged and left out.
    ''' </summary>
    Private Sub ListPendingMessages()

        Try

            Dim sbdOutput As New Text.StringBuilder

            If cllOutboundMessages.Count > 0 Then

                For Each objMessage As LocalMessage In cllOutboundMessages
                    If objMessage.DecodeMime = False Then
                        Globals.Exception("[LocalConnection.ListPendingMessages] Skipped a message whose MIME could not be decoded: " & objMessage.MessageIdRMS, False)
                    Else
                        sbdOutput.Append(objMessage.MessageId & " " & Globals.FormatDate(objMessage.MessageDate, False) & " " & objMessage.Body.Length.ToString & " " & objMessage.Sender.RadioAddress & " " & objMessage.Subject & vbCr)
                    End If
                Next

            Else

                sbdOutput.Append("No messages pending...")

            End If

            Send(sbdOutput.ToString, True)
            CommandPrompt()

        Catch ex As Exception
            Globals.Exception("[LocalConnection.ListPendingMessages] " & Err.Description, False)
            Globals.Exception("[LocalConnection.ListPendingMessages] " & sbdLog.ToString, False)
            ErrorDisconnect("[122] RMS Relay List pending message processing error", 5000)

        End Try

    End Sub

    ''' <summary>
    ''' Each call counts one message and adds its bytes; the byte totals go into the connection
    ''' result report.
    ''' </summary>
    Public Sub IncrementReceivedByteCount(ByVal intBytes As Integer)
        intReceivedMessageCount += 1
        intReceivedByteCount += intBytes
    End Sub

    Public Sub IncrementSentByteCount(ByVal intBytes As Integer)
        intSentMessageCount += 1
        intSentByteCount += intBytes
    End Sub

    ''' <summary>
    ''' K command, where the second token is the MID. The first loaded message with a matching MID
    ''' is marked delivered and removed, and the loop is left at once; if there is no match, 'not
    ''' found' is sent.
    ''' </summary>
    Private Sub MessageDelivered(ByVal strCommand As String)

        Dim strToken() As String = strCommand.Split(CType(" ", Char()))

        Try

            For Each objMessage As LocalMessage In cllOutboundMessages
                If objMessage.MessageId = strToken(1) Then
                    Globals.objLocalDatabase.Delivered(strToken(1), strLoginCallsign, strLoginCallsign, DeliveredVia, False, strTelemetryConnectionAttemptID, "")
                    cllOutboundMessages.Remove(strToken(1))
                    Send(strToken(1) & " completed...", True)
                    Globals.RoutingLog("Delivered through incoming connection msg " & objMessage.MessageId & " to " & strLoginCallsign, False)
                    Exit Sub
                End If
            Next

            Send(strToken(1) & " not found...", True)


        Catch
            Globals.Exception("[LocalConnection.MessageDelivered] " & Err.Description, False)
            Send(strToken(1) & " not found...", True)

        End Try

    End Sub

    ''' <summary>
    ''' Delivery method recorded with every Delivered call: radio for HF sessions and radio
    ''' requests, telnet otherwise.
    ''' </summary>
    Private Function DeliveredVia() As MessageDeliveryMethod
        ' Tell SetDelivered() the original method of delivery
        If blnHF Or blnRadioOnlyRequest Or blnRadioNetworkRequest Then
            Return MessageDeliveryMethod.Radio
        Else
            Return MessageDeliveryMethod.Telnet
        End If

    End Function

    ''' <summary>
    ''' Changes the state and runs its entry actions; setting the current state again does nothing.
    ''' Entering Callsign sets the login deadline, Subject clears the subject and Body starts a new
    ''' body. The first entry into ASCIICommands sends the banner, the operating mode comment, the
    ''' SID, the optional ;PQ: challenge and the prompt.
    ''' </summary>
    Private Sub NewState(ByVal enmNewState As States)

        If enmState = enmNewState Then Exit Sub

        enmState = enmNewState

        If Globals.intLoggingLevel = 2 Then
            SessionLog("New state: " & enmState.ToString)
        End If

        Select Case enmState

            Case States.Password, States.SecureServerLogin, States.SecureLogin
                ' This code doesn't do anything but avoids the default action

            Case States.Callsign

                dttLoginTimer = Now.AddSeconds(60)

            Case States.ASCIICommands

                ' This is to cover the interval between connection and delivery of the first message

                Static blnFlag As Boolean

                ' A Static local in an instance method is per instance, so the banner is sent once
                ' per session even when the state returns to ASCIICommands after an SP message.
                If blnFlag Then Exit Sub
                blnFlag = True

                If blnTelpac Then
                    Send("Winlink 2000 Telnet Logon OK", True)
                End If

                If Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Then

                    Send("Network post office.  Messages will be stored locally for pickup by the recipient.", True)

                ElseIf blnRadioNetworkRequest Then

                    If blnRadioOnlyRequest Then
                        Send("This is a radio network hub. Messages will be forwarded to the recipient via HF radio.", True)
                    Else
                        Send("Message will be sent to a CMS through the Internet and also forwarded to the recipient via HF radio.", True)
                    End If

                Else

                    If Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Or blnLocalDatabase Then
                        Send("This is an RMS Post Office. Messages will be stored in the local database.  Messages are not sent to the Winlink network.", True)
                    ElseIf Globals.enmOperatingMode = Globals.OperatingMode.RadioOnlyIfNoInternet And Globals.InternetAvailable(15) = False Then
                        ' In this operating mode, a session that finds no Internet is refused
                        ' through ErrorDisconnect and the refusal is traced.
                        ErrorDisconnect("RMS Relay No CMS connection is currently available. Please connect to some other RMS.", 1000, True)
                        Globals.objMessageTrace.TraceEvent("", "NoCMS", "Rejecting connection from " & strLoginCallsign & ", because there is no Internet connection available.", strLoginCallsign, "", "", "", "", 0, 0)
                    ElseIf Globals.RadioNetwork Then
                        Send("This is a radio network hub. Messages will be forwarded to the recipient via HF radio.", True)
                    ElseIf Globals.RadioNetworkNode Then
                        Send("This is a radio/Internet network hub. Messages will be forwarded to the recipient via HF radio and through the Internet.", True)
                    ElseIf Globals.enmOperatingMode = Globals.OperatingMode.LocalStore Then
                        Send("This is a radio-only hub. Messages will not be sent through Internet.  Using the local " & Globals.strSiteCallsign & " database.", True)
                    ElseIf Globals.InternetAvailable(15) = False Then
                        If Globals.ForwardToCMS Then
                            Send("No CMS connection is currently available.  Messages will be forwarded via HF through another RMS.", True)
                        Else
                            Send("No CMS connection is currently available.  Messages will be held until the Internet connection is available and then forwarded.", True)
                        End If
                    Else
                        Send("Message will be sent to a CMS through the Internet and also forwarded to the recipient via HF radio.", True)
                    End If

                End If

                ' Comment
                Send(Globals.MakeOperatingModeComment, True)

                ' Send SID 
                Send(Globals.MakeIncomingSID, True)

                Globals.queStatusDisplay.Enqueue("---")


                ' Challenge Phrase
                strChallengePhrase = Globals.strCurrentChallenge
                If blnSecureLoginRequired Then
                    Send(";PQ: " & strChallengePhrase, True)
                End If

                If strMinutesUsed <> "" Then
                    Send(strMinutesUsed, True)

                End If

                CommandPrompt()

            Case States.Subject

                strSubject = ""

            Case States.Body

                If Not IsNothing(sbdBody) Then sbdBody = Nothing
                sbdBody = New Text.StringBuilder
                sbdBody.Append(vbCrLf)

        End Select

    End Sub

    ''' <summary>
    ''' Runs once a second on a timer thread. While no disconnect has started and the state is still
    ''' Callsign or Password, it ends the session once the deadline has passed, telling the user and
    ''' reporting the rejection. It then re-arms only if tmrProtocol is still the timer read at the
    ''' start, and it ignores the exception from a timer disposed in the meantime.
    ''' </summary>
    Private Sub OnSendTimer(ByVal source As System.Object, ByVal e As System.Timers.ElapsedEventArgs)

        Dim objTimer As Timers.Timer
        objTimer = tmrProtocol

        If objTimer Is Nothing Then Exit Sub

        If blnDisconnect = False Then

            If enmState = States.Callsign Or enmState = States.Password Then ' Login timeout
                If dttLoginTimer < Now Then
                    If strLoginCallsign = "" Then
                        Send("Login timeout...", True)
                        Disconnect("Login timeout 1")
                        ReportIncomingRejection("Login timeout before a callsign was received")
                    Else
                        Send("Login timeout " & strLoginCallsign & "...", True)
                        Disconnect("Login timeout 2")
                        ReportIncomingRejection("Login timeout after receiving callsign " & strLoginCallsign)
                    End If
                End If
            End If

        End If

        If tmrProtocol Is objTimer Then
            Try
                objTimer.Start()
            Catch ex As ObjectDisposedException
                ' We don't need to do anything
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Flushes the digits gathered by ParseAcceptance. An empty buffer adds nothing and succeeds.
    ''' Otherwise the digits must parse to a value from 0 to 52428800, or the whole reply is
    ''' rejected. Example: the buffer '1200' adds 1200 and is then cleared.
    ''' </summary>
    Private Function AddAcceptanceOffset(ByVal cllResponse As Collection, ByVal sbdResponse As Text.StringBuilder) As Boolean
        If sbdResponse.Length = 0 Then
            Return True
        End If

        Dim intOffset As Integer = 0
        If Not Integer.TryParse(sbdResponse.ToString, intOffset) _
                OrElse intOffset < 0 _
                OrElse intOffset > 52428800 Then
            Return False
        End If

        cllResponse.Add(intOffset)
        sbdResponse.Length = 0
        Return True
    End Function

    ''' <summary>
    ''' Turns an FS reply into one value per proposal. Y or + gives 0; N, R or - gives -1; H gives
    ''' -3; L, = or E gives -2; and digits after ! give a resume offset. Every code letter first
    ''' flushes any pending digits as a separate entry. Other characters, including the FS prefix
    ''' and spaces, are skipped. It returns Nothing when an offset is bad.
    ''' </summary>
    Private Function ParseAcceptance(ByVal strText As String) As Collection

        Dim sbdOffsetString As New Text.StringBuilder
        Dim cllResponse As New Collection

        Try
            For Each ch As Char In strText

                Select Case ch
                    Case "Y"c, "+"c
                        If Not AddAcceptanceOffset(cllResponse, sbdOffsetString) Then
                            Return Nothing
                        End If

                        cllResponse.Add(0)
                    Case "N"c, "R"c, "-"c
                        ' Handle prior character as an offset
                        If Not AddAcceptanceOffset(cllResponse, sbdOffsetString) Then
                            Return Nothing
                        End If

                        ' Record no portion of message accepted
                        cllResponse.Add(conDupMessage)
                    Case "H"c
                        If Not AddAcceptanceOffset(cllResponse, sbdOffsetString) Then
                            Return Nothing
                        End If

                        ' Record that message was held
                        cllResponse.Add(conHoldMessage)
                    Case "L"c, "="c, "E"c
                        If Not AddAcceptanceOffset(cllResponse, sbdOffsetString) Then
                            Return Nothing
                        End If

                        ' Record message as already existing on this system (remembering this means we get to keep track of messages that have been forwarded.
                        cllResponse.Add(-2)
                    Case "!"c
                        ' Partial recovery offset.
                        If Not AddAcceptanceOffset(cllResponse, sbdOffsetString) Then
                            Return Nothing
                        End If

                        sbdOffsetString.Length = 0
                    ' Digits accumulate until the next code letter, or the end of the reply,
                    ' flushes them as one entry.
                    Case "0"c To "9"c
                        sbdOffsetString.Append(ch)
                    Case Else

                End Select

            Next
            If Not AddAcceptanceOffset(cllResponse, sbdOffsetString) Then
                Return Nothing
            End If

            Return cllResponse
        Catch
            Globals.Exception("[LocalConnection.ParseAcceptance] " & Err.Description, False)
            Globals.Exception("[LocalConnection.ParseAcceptance] " & sbdLog.ToString, False)
            ErrorDisconnect("[123] RMS Relay Error processing an proposal acceptance: '" & strText & "'", 5000)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Reads the bracketed SID. The first matching substring sets the client type, with the longer
    ''' RMS RELAY variants tested before plain RMS RELAY. The network variants also set the CMS and
    ''' radio-network sending flags and the global connection type. The protocol comes from the text
    ''' after the last '-': B2 with F, or C1 with F (no compression), selects B2; other B or F forms
    ''' are refused; no F means ASCII. Example: '[NAME-B2FHM$]' selects B2.
    ''' </summary>
    Private Function ParseInboundSID(ByVal strText As String) As Boolean

        Dim strToken() As String

        strText = strText.ToUpper

        Select Case True

            Case strText.Contains("AIRMAIL")

                enmClientType = Globals.ClientType.Airmail

            Case strText.Contains("PACLINK")

                enmClientType = Globals.ClientType.Paclink

            Case strText.Contains("FBB")

                enmClientType = Globals.ClientType.FBB

            Case strText.Contains("OUTPOST")

                enmClientType = Globals.ClientType.Outpost

            Case strText.Contains("RMS EXPRESS")

                enmClientType = Globals.ClientType.RMSExpress

            Case strText.Contains("RMS RELAY RADIO NETWORK") Or strText.Contains("WL2K-RADIO_NETWORK")

                enmClientType = Globals.ClientType.RadioNetwork
                blnSendCMSMessages = False
                blnSendRadioNetworkMessages = True
                blnClientConnection = False 'messaging BUG?
                Globals.enmLocalConnectionType = Globals.ConnectionType.RadioNetwork

            Case strText.Contains("RMS RELAY RADIO/INTERNET NETWORK") Or strText.Contains("WL2K-RADIO/INTERNET_NETWORK")

                enmClientType = Globals.ClientType.RadioNetworkAndInternet
                Globals.enmLocalConnectionType = Globals.ConnectionType.RadioNetworkAndInternet
                blnSendCMSMessages = True
                blnSendRadioNetworkMessages = True
                blnClientConnection = False 'messaging BUG?

            Case strText.Contains("RMS RELAY LOCAL STORE") Or strText.Contains("WL2K-LOCAL_STORE")

                enmClientType = Globals.ClientType.LocalStore
                Globals.enmLocalConnectionType = Globals.ConnectionType.LocalDatabase
                blnClientConnection = False ' messaging BUG?

            Case strText.Contains("RMS RELAY")

                enmClientType = Globals.ClientType.RMSRelay
                blnClientConnection = False

            Case Else

                enmClientType = Globals.ClientType.Unknown

        End Select

        ' The PM line preference is taken from the whole SID text.
        blnSendPMlines = Globals.WantPMLines(strText)

        ' Applied again because the client type above may have switched CMS sending back on.
        If Globals.UploadThroughInternet() Then
            blnSendCMSMessages = False
        End If

        strToken = strText.Split(CType("-", Char()))

        Select Case True

            Case strToken(UBound(strToken)).IndexOf("B2") <> -1 And strToken(UBound(strToken)).IndexOf("F") <> -1
                enmProtocol = Globals.Protocols.B2
                blnB2 = True

            Case strToken(UBound(strToken)).IndexOf("C1") >= 0 And strToken(UBound(strToken)).IndexOf("F") <> -1
                enmProtocol = Globals.Protocols.B2
                blnB2 = True
                blnIncomingCompression = False

            Case strToken(UBound(strToken)).IndexOf("B1") <> -1 And strToken(UBound(strToken)).IndexOf("F") <> -1
                ErrorDisconnect("Use B2 protocol", 5000, True)
                Return False

            Case strToken(UBound(strToken)).IndexOf("B") <> -1 And strToken(UBound(strToken)).IndexOf("F") <> -1
                ErrorDisconnect("Use B2 protocol", 5000, True)
                Return False

            Case strToken(UBound(strToken)).IndexOf("F") <> -1
                ErrorDisconnect("Use B2 protocol", 5000, True)
                Return False

            Case Else
                enmProtocol = Globals.Protocols.ASCII
                blnB2 = False

        End Select

        ' A station that is neither a user client nor radio-network capable is recorded as
        ' unreachable for radio-only traffic, with 14400 passed as the duration.
        If blnClientConnection = False AndAlso blnSendRadioNetworkMessages = False Then
            Globals.RecordUnreachableRMS(strLoginCallsign, 14400, "Station does not accept radio-only messages: " & strText, "LocalConnection", "IncomingCapabilityCheck", False)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Applies the same client-type mapping as ParseInboundSID to ; lines that begin with the relay
    ''' or network prefixes, and returns whether one of them matched.
    ''' </summary>
    Private Function ParseInboundOperatingMode(ByVal strText As String) As Boolean

        Dim blnResult As Boolean = False
        strText = strText.ToUpper

        If strText.StartsWith(";RMS RELAY RADIO NETWORK") Or strText.StartsWith(";WL2K-RADIO_NETWORK") Then

            blnResult = True
            enmClientType = Globals.ClientType.RadioNetwork
            blnSendCMSMessages = False
            blnSendRadioNetworkMessages = True
            blnClientConnection = False 'messaging BUG?
            Globals.enmLocalConnectionType = Globals.ConnectionType.RadioNetwork

        ElseIf strText.StartsWith(";RMS RELAY RADIO/INTERNET NETWORK") Or strText.StartsWith(";WL2K-RADIO/INTERNET_NETWORK") Then

            blnResult = True
            enmClientType = Globals.ClientType.RadioNetworkAndInternet
            Globals.enmLocalConnectionType = Globals.ConnectionType.RadioNetworkAndInternet
            blnSendCMSMessages = True
            blnSendRadioNetworkMessages = True
            blnClientConnection = False 'messaging BUG?

        ElseIf strText.StartsWith(";RMS RELAY LOCAL STORE") Or strText.StartsWith(";WL2K-LOCAL_STORE") Then

            blnResult = True
            enmClientType = Globals.ClientType.LocalStore
            Globals.enmLocalConnectionType = Globals.ConnectionType.LocalDatabase
            blnClientConnection = False ' messaging BUG?

        ElseIf strText.StartsWith(";RMS RELAY") Then

            blnResult = True
            enmClientType = Globals.ClientType.RMSRelay
            blnClientConnection = False

        End If

        Return blnResult

    End Function

    ''' <summary>
    ''' Handles the line that follows 'Password :'. The first token must match the ham password, or
    ''' for MARS callsigns either password. With four tokens the line also supplies a server
    ''' callsign, a numeric frequency and a mode indicator. A non-zero frequency of at most 30000000
    ''' marks HF and Pactor, and anything above marks packet. A matching password moves the session
    ''' to ASCIICommands; an exception is only logged, leaving the state at Password.
    ''' </summary>
    Private Sub PasswordLogin(ByVal strText As String)

        Try

            blnMARS = Globals.objWL2KInterop.IsValidMARSCallsign(strLoginCallsign)

            strText = strText.ToUpper.Trim
            If strText = "" Then
                ErrorDisconnect("RMS Relay No password seen", 5000, True)
                Exit Sub
            End If

            Dim strToken() As String = strText.Split(" ".ToCharArray)

            If blnMARS Then

                If strToken.Length > 0 AndAlso (strToken(0) <> Globals.strMARSPassword And strToken(0) <> Globals.strHamPassword) Then
                    ErrorDisconnect("RMS Relay Password does not match", 5000, True)
                    Exit Sub
                End If

            Else

                If strToken.Length > 0 AndAlso strToken(0) <> Globals.strHamPassword Then
                    ErrorDisconnect("RMS Relay Password does not match", 5000, True)
                    Exit Sub
                End If

            End If

            If strToken.Length = 4 Then

                strServerCallsign = strToken(1)

                If Not Globals.IsValidCallsign(strServerCallsign) Then
                    ErrorDisconnect("RMS Relay Invalid server callsign", 5000, True)
                    Exit Sub
                End If

                If Not IsNumeric(strToken(2)) Then
                    ErrorDisconnect("RMS Relay Valid channel frequency required", 5000, True)
                    Exit Sub
                End If

                intChannelFrequency = CInt(strToken(2))

                If intChannelFrequency <= 30000000 And intChannelFrequency <> 0 Then
                    blnHF = True
                    blnRMSPactor = True
                ElseIf intChannelFrequency > 30000000 Then
                    blnRMSPacket = True
                End If

                If Not IsNumeric(strToken(3)) Then
                    ErrorDisconnect("RMS Relay Valid mode indicator required", 5000, True)
                    Exit Sub
                End If

                intModeIndicator = CInt(strToken(3))

                ' Unlike the ;SR: path, indicators 51 and 52 map to Unknown here, and blnHF is not
                ' derived from the indicator.
                Select Case intModeIndicator

                    Case 0 To 10 '10 = HF Packet; 0-3 = VHF Packet; 4-7 = UHF Packet, 8-10 future
                        enmLinkType = Globals.LinkType.Packet

                    Case 11 'old (Pactor I) = Packet
                        enmLinkType = Globals.LinkType.Pactor_I

                    Case 12, 14   ' Pactor II
                        enmLinkType = Globals.LinkType.Pactor_II

                    Case 13, 15, 16
                        enmLinkType = Globals.LinkType.Pactor_III

                    Case 17, 18, 19, 20 ' 3.2.22 Pactor IV
                        enmLinkType = Globals.LinkType.Pactor_IV

                    Case 21
                        enmLinkType = Globals.LinkType.WINMOR_500

                    Case 22
                        enmLinkType = Globals.LinkType.WINMOR_1600

                    Case 30 ' Reserved for Naval Robust Packet (NRP)
                        enmLinkType = Globals.LinkType.RobustPacket

                    Case 40
                        enmLinkType = Globals.LinkType.Ardop_200

                    Case 41
                        enmLinkType = Globals.LinkType.Ardop_500

                    Case 42
                        enmLinkType = Globals.LinkType.Ardop_1000

                    Case 43
                        enmLinkType = Globals.LinkType.Ardop_2000

                    Case 50 ' to be assigned to VARA
                        enmLinkType = Globals.LinkType.Vara

                    Case 53, 54
                        enmLinkType = Globals.LinkType.Vara

                    Case Else
                        enmLinkType = Globals.LinkType.Unknown

                End Select

            End If

            NewState(States.ASCIICommands)


        Catch
            Globals.Exception("[LocalConnection.PasswordLogin] " & Err.Description, False)
        End Try

    End Sub

    ''' <summary>
    ''' Completes an ASCII SP message. Addresses come from the header after its first space, split
    ''' on ';' and trimmed, so 'SP A@X;B' gives 'A@X' and 'B'. The message gets a new random MID,
    ''' the login callsign as sender and source, the UTC time, and the collected subject and body.
    ''' It is then MIME-encoded, packed as B2 and saved. The user receives either the MID or the
    ''' save error text, and the state returns to ASCIICommands.
    ''' </summary>
    Private Sub PostMessage()

        Try

            Dim objMessage As New LocalMessage


            objMessage.MessageId = Globals.GetNewRandomMid

            Dim intPosition As Integer = strHeader.IndexOf(" ")
            Dim strToken() As String = strHeader.Substring(intPosition).Split(CType(";", Char()))

            For Each strDestination As String In strToken
                objMessage.AddAddress(strDestination.Trim, False)
            Next

            objMessage.Sender.RadioAddress = Globals.CleanEmailAddress(strLoginCallsign)
            objMessage.MessageDate = Date.UtcNow
            objMessage.Subject = strSubject.Trim
            objMessage.Body = sbdBody.ToString

            objMessage.Source = strLoginCallsign

            If objMessage.EncodeMime("", "") Then
                objMessage.PackB2Message("", "")
                Dim strResult As String = objMessage.SaveNewMessage(True, False, False, False, False, False, False)
                IncrementReceivedByteCount(objMessage.DisplayFormat.Length)
                If strResult = "" Then
                    Send("Your message " & objMessage.MessageId & " has been accepted...", True)
                Else
                    Send(strResult, True)
                End If

                CommandPrompt()
            Else
                Send("Error in processing message " & objMessage.MessageId & ". Message cancelled.", True)
                CommandPrompt()
            End If
            NewState(States.ASCIICommands)

        Catch
            Globals.Exception("[LocalConnection.PostMessage] " & Err.Description, False)
            Globals.Exception("[LocalConnection.PostMessage] " & sbdLog.ToString, False)
            ErrorDisconnect("[124] RMS Relay Unknown error posting message to the database", 5000)
        End Try


    End Sub

    ''' <summary>
    ''' Dispatches one text line according to the state. ;PM: lines are always ignored, and nothing
    ''' runs once the session is suspended. Lines are trimmed except in Body, so message text keeps
    ''' its leading spaces. Each line is logged and kept in strLastCommand before dispatch. Any
    ''' exception ends the session, with the previous state and the stage included in the message.
    ''' </summary>
    Private Sub ProtocolCommands(ByRef strCommand As String)

        Dim strCurrent As String = "Starting"
        Dim strPreviousState As String = ""

        If strCommand.ToUpper.StartsWith(";PM:") Then Exit Sub ' Ignore unrequested Personal Message line from CMS.
        If blnSuspend Then Exit Sub

        Try

            If enmState <> States.Body Then strCommand = strCommand.Trim
            strLastCommand = strCommand
            SessionLog(strCommand)
            strPreviousState = enmState.ToString
            Select Case enmState

                Case States.SecureServerLogin
                    ' The ;SR: line is response, frequency and mode. The response must equal
                    ' MakeChallengeResponse of the challenge with the ham password, or with the
                    ' MARS password for MARS calls, and it is compared in constant time.
                    If strCommand.StartsWith(";SR:") Then
                        strCurrent = "Getting frequency"
                        Dim strToken() As String = strCommand.Trim.Split(" ".ToCharArray)
                        ' The response is the challenge hashed with the password of the four-token login.
                        If strToken.Length = 4 AndAlso (Globals.ConstantTimeEquals(strToken(1), Globals.MakeChallengeResponse(strChallengePhrase, Globals.strHamPassword)) OrElse
                            (blnMARS AndAlso Globals.ConstantTimeEquals(strToken(1), Globals.MakeChallengeResponse(strChallengePhrase, Globals.strMARSPassword)))) Then  ' 3.2.21

                            Try
                                ' A bad frequency is logged and treated as zero, which sets
                                ' neither HF nor packet.
                                intChannelFrequency = CInt(strToken(2))
                            Catch
                                Globals.Exception("[ProtocolCommands] Invalid channel frequency: " & strToken(2), False)
                                intChannelFrequency = 0
                            End Try

                            If intChannelFrequency <= 30000000 And intChannelFrequency <> 0 Then
                                blnHF = True
                                blnRMSPactor = True
                            ElseIf intChannelFrequency > 30000000 Then
                                blnRMSPacket = True
                            End If

                            ' Parse the link type from the mode indicator
                            strCurrent = "Getting mode indicator"
                            ' Only a numeric mode indicator completes the login. Otherwise the
                            ' state stays SecureServerLogin and the next line is judged again.
                            If IsNumeric(strToken(3)) Then

                                intModeIndicator = CInt(strToken(3))

                                Select Case intModeIndicator
                                    Case 0 To 10
                                        enmLinkType = Globals.LinkType.Packet

                                    Case 11
                                        enmLinkType = Globals.LinkType.Pactor_I

                                    Case 12, 14
                                        enmLinkType = Globals.LinkType.Pactor_II

                                    Case 13, 15, 16
                                        enmLinkType = Globals.LinkType.Pactor_III

                                    Case 17, 18, 19, 20
                                        enmLinkType = Globals.LinkType.Pactor_IV

                                    Case 21
                                        enmLinkType = Globals.LinkType.WINMOR_500

                                    Case 22
                                        enmLinkType = Globals.LinkType.WINMOR_1600
                                    Case 30
                                        enmLinkType = Globals.LinkType.RobustPacket

                                    Case 40
                                        enmLinkType = Globals.LinkType.Ardop_200

                                    Case 41
                                        enmLinkType = Globals.LinkType.Ardop_500

                                    Case 42
                                        enmLinkType = Globals.LinkType.Ardop_1000

                                    Case 43
                                        enmLinkType = Globals.LinkType.Ardop_2000

                                    Case 50
                                        enmLinkType = Globals.LinkType.Vara

                                    Case 51
                                        enmLinkType = Globals.LinkType.VaraFM_1200

                                    Case 52
                                        enmLinkType = Globals.LinkType.VaraFM_9600

                                    Case 53, 54
                                        enmLinkType = Globals.LinkType.Vara
                                    Case Else
                                        enmLinkType = Globals.LinkType.Unknown

                                End Select

                                ' HF is recomputed from the mode: any indicator above 10 except 51
                                ' and 52. Example: 53 gives HF, while 51 and 5 do not.
                                blnHF = intModeIndicator > 10 And intModeIndicator <> 51 And intModeIndicator <> 52
                                Globals.UserSessionLog("Link type " & enmLinkType.ToString & " on freq " & intChannelFrequency.ToString)

                                NewState(States.ASCIICommands)

                            End If

                        Else
                            Globals.UserSessionLog("RMS Relay Improper Secure Server login response: " & strCommand)
                            ErrorDisconnect("RMS Relay Secure Server login failed", 5000, True)
                            Exit Sub
                        End If

                    Else
                        Globals.UserSessionLog("RMS Relay Improper Secure Server login response: " & strCommand)
                        ErrorDisconnect("RMS Relay Secure Server login failed", 5000, True)
                        Exit Sub
                    End If

                Case States.Callsign

                    strCurrent = "Checking callsign for login"

                    ' A single token is a plain callsign followed by a password prompt; more
                    ' tokens make an extended login.
                    Dim strToken() As String = strCommand.Split(CChar(" "))
                    If strToken.Length < 2 Then

                        If CallsignLogin(strCommand) Then

                            NewState(States.Password)
                            Send("Password :", True)

                        End If

                    Else

                        ExtendedLogin(strToken)

                    End If

                Case States.Password

                    strCurrent = "Checking password"
                    PasswordLogin(strCommand)

                Case States.SecureLogin

                    strCurrent = "Secure login"
                    If strCommand.StartsWith(";PR: ") Then
                        Dim strPasswordHashTelnet As String = strCommand.Substring(5).Replace(vbCr, "").Trim

                        ' In post office mode without post office passwords, any ;PR: value is
                        ' accepted. Otherwise the stored hash must exist and match in constant
                        ' time.
                        Dim objPassword As WinlinkInterop.Enumerations.PasswordEntry = Globals.objLocalDatabase.FindPasswordEntry(strLoginCallsign)

                        If Globals.enmOperatingMode = Globals.OperatingMode.PostOffice And Globals.blnPostOfficePasswords = False Then
                            blnSecureLoginRequired = False
                            blnLoggedIn = True
                            If blnB2 Then
                                NewState(States.B2Commands)
                            Else
                                NewState(States.ASCIICommands)
                            End If
                        ElseIf objPassword Is Nothing Then
                            Globals.UserSessionLog("RMS Relay Secure login failed. No password entry for " & strLoginCallsign & " in local database.")
                            ErrorDisconnect("RMS Relay Secure login failed. No password entry for " & strLoginCallsign & " in local database.", 5000, True)
                            Exit Sub
                        ElseIf Not Globals.ConstantTimeEquals(strPasswordHashTelnet, objPassword.strPasswordHash) Then
                            Globals.UserSessionLog("RMS Relay Secure login failed. Incorrect password for " & strLoginCallsign)
                            ErrorDisconnect("RMS Relay Secure login failed. Incorrect password for " & strLoginCallsign, 5000, True)
                            Exit Sub
                        Else
                            blnSecureLoginRequired = False
                            blnLoggedIn = True
                            If blnB2 Then
                                NewState(States.B2Commands)
                            Else
                                NewState(States.ASCIICommands)
                            End If
                        End If
                    Else
                        Globals.UserSessionLog("RMS Relay Secure login failed. Missing "";PR:"" line with password.")
                        ErrorDisconnect("RMS Relay Secure login failed. Missing "";PR:"" line with password.", 5000, True)
                        Exit Sub
                    End If

                Case States.ASCIICommands

                    strCurrent = "Ascii command: " & strCommand
                    ' If it's a simple CR, don't waste time parsing it

                    If strCommand.Trim = "" Then
                        Exit Sub
                    End If

                    ' See if it's a Telpac login

                    If strCommand.ToUpper.StartsWith("TELPAC ") Then

                        Dim strToken() As String = strCommand.ToUpper.Split(CType(" ", Char()))

                        If strToken.Length > 1 Then
                            blnTelpac = True
                            strServerCallsign = strToken(1)
                        End If

                        Exit Sub

                    End If

                    If strCommand.StartsWith(";FW: ") Then ' Format could include password entry

                        strCurrent = "Decode FW: " & strCommand

                        ' The first ;FW: line sets the login callsign to its first entry. Later
                        ' ;FW: lines only add their error-free callsigns to the handled list.
                        If blnFW = True Then

                            ' The first ;FW: line has already been processed, but more ;FW: lines may follow.
                            strCurrent = "Handle second or more FW"
                            Dim objList As List(Of Globals.FWentry) = Globals.ProcessFWlist(strCommand)

                            For Each objItem As Globals.FWentry In objList
                                If objItem.strStatus = "" Then
                                    If UpdateLocalUsersTable(objItem.strCallsign) And Not aryUsersHandled.Contains(objItem.strCallsign) Then
                                        aryUsersHandled.Add(objItem.strCallsign)
                                    End If
                                Else
                                    Globals.UserSessionLog(objItem.strStatus)
                                End If

                            Next

                            Exit Sub

                        End If

                        blnFW = True

                        strCurrent = "ProcessFWlist"
                        Dim objFirstList As List(Of Globals.FWentry) = Globals.ProcessFWlist(strCommand)
                        strLoginCallsign = objFirstList(0).strCallsign

                        strCurrent = "UpdateLocalUsersTable"
                        If UpdateLocalUsersTable(strLoginCallsign) Then
                            ' Replaces item 0, the login callsign that CallsignLogin put there.
                            aryUsersHandled(0) = strLoginCallsign
                        End If

                        strCurrent = "Check each FW"
                        For Each objItem As Globals.FWentry In objFirstList
                            If objItem.strStatus = "" Then
                                If UpdateLocalUsersTable(objItem.strCallsign) And Not aryUsersHandled.Contains(objItem.strCallsign) Then
                                    aryUsersHandled.Add(objItem.strCallsign)
                                End If
                            Else
                                Globals.UserSessionLog(objItem.strStatus)
                                Send("; *** Error: " & objItem.strStatus, False)
                            End If
                        Next

                        Exit Sub

                    Else

                        strCurrent = "ParseInboundOperatingMode"
                        ' Runs on every line that is not ;FW:, so ; lines can set the client type
                        ' before or after the SID.
                        ParseInboundOperatingMode(strCommand)

                    End If

                    strCurrent = "Look for SID"
                    If strCommand.StartsWith("[") And
                        strCommand.EndsWith("]") Then

                        strCommand = strCommand.ToUpper
                        Globals.UserSessionLog("Local parse incoming SID: " & strCommand)
                        strCurrent = "ParseInboundSID"
                        ' A parsed SID loads the pending messages and then moves to SecureLogin
                        ' when required, or to B2Commands for B2; ASCII clients stay in this
                        ' state.
                        If ParseInboundSID(strCommand) Then
                            strCurrent = "GetPendingOutboundMessages"
                            GetPendingOutboundMessages()
                            If blnSecureLoginRequired Then
                                NewState(States.SecureLogin)
                            ElseIf blnB2 Then
                                NewState(States.B2Commands)
                            End If
                            Exit Sub
                        Else
                            Globals.UserSessionLog("Local Unable to parse incoming SID: " & strCommand)
                            Exit Sub
                        End If

                    ElseIf strCommand.StartsWith(";") Then
                        strCurrent = "ParseInboundOperatingMode 2: " & strCommand
                        ParseInboundOperatingMode(strCommand)
                        Exit Sub
                    ElseIf strCommand.StartsWith(";") Or strCommand.StartsWith("***") Then

                        Exit Sub

                    ElseIf blnSecureLoginRequired Then

                        ErrorDisconnect("RMS Relay Secure login required: " & strLoginCallsign, 5000, True)
                        Exit Sub

                    Else

                        ' Any other line is an ASCII command, and reaching this point marks the
                        ' user as logged in.
                        blnLoggedIn = True

                        strCurrent = "Process ascii commands"

                        strCommand = strCommand.ToUpper

                        strCurrent = "Figure out operating mode"
                        ' Only respond to specific ASCII responses

                        If strCommand.StartsWith("THIS IS A RADIO-ONLY HUB") Then
                            Globals.enmLocalConnectionType = Globals.ConnectionType.LocalDatabase
                            enmClientType = Globals.ClientType.LocalStore
                            blnClientConnection = False ' messaging BUG?
                        ElseIf strCommand.StartsWith("THIS IS A RADIO NETWORK HUB") Then

                            Globals.enmLocalConnectionType = Globals.ConnectionType.RadioNetwork
                            enmClientType = Globals.ClientType.RadioNetwork
                            blnSendCMSMessages = False
                            blnSendRadioNetworkMessages = True
                            blnClientConnection = False ' messaging BUG?
                        ElseIf strCommand.StartsWith("THIS IS A RADIO/INTERNET NETWORK HUB") Then
                            Globals.enmLocalConnectionType = Globals.ConnectionType.RadioNetworkAndInternet
                            enmClientType = Globals.ClientType.RadioNetworkAndInternet
                            blnSendCMSMessages = True
                            blnSendRadioNetworkMessages = True
                            blnClientConnection = False ' messaging BUG?
                        ElseIf strCommand.Contains("MESSAGES WILL BE HELD UNTIL") Then

                            ' Move down in hierarchy if necessary
                            Globals.enmLocalConnectionType = Globals.ConnectionType.HoldingForInternet

                        ElseIf strCommand.StartsWith("MESSAGE WILL BE SENT TO A CMS THROUGH THE INTERNET AND ALSO FORWARDED") Then

                            ' Move up in hierarchy 
                            Globals.enmLocalConnectionType = Globals.ConnectionType.RadioNetworkAndInternet

                        End If

                        strCurrent = "Process misc ascii commands"
                        ' The delete, read and send commands below are refused on HF sessions and
                        ' fall through to 'not recognized'.
                        If strCommand.StartsWith("B") OrElse strCommand = "LOGOFF" OrElse strCommand = "LOGOUT" OrElse strCommand = "QRT" Then

                            Send("Disconnecting", False)
                            Disconnect("LOGOUT received")


                        ElseIf strCommand = "H" Or strCommand.StartsWith("HELP") Then

                            SendHelpFile()

                        ElseIf strCommand = "KM" And blnHF = False Then

                            DeleteMyMessages()
                            CommandPrompt()

                        ElseIf strCommand.StartsWith("K ") Then

                            MessageDelivered(strCommand)
                            CommandPrompt()

                        ElseIf strCommand.StartsWith("LM") Then

                            ' LM and RM reload the pending messages first, so the output reflects
                            ' the database at that moment.
                            GetPendingOutboundMessages()
                            ListPendingMessages()

                        ElseIf strCommand = "RM" And blnHF = False Then

                            GetPendingOutboundMessages()
                            ReadMyMessages()

                        ElseIf strCommand.StartsWith("R ") And blnHF = False Then

                            ReadMessage(strCommand)

                        ElseIf strCommand.StartsWith("SP ") And blnHF = False Then

                            SendMessage(strCommand)

                        Else

                            Send("*** RMS Relay Command not recognized: " & strCommand, True)
                            CommandPrompt()

                        End If

                    End If

                Case States.Subject

                    strSubject = strCommand
                    NewState(States.Body)
                    Send("Enter the message body ending with /EX on a separate line:", True)

                Case States.Body

                    ' /EX in any letter case ends the message. Other lines are kept untrimmed, and
                    ' the body is capped at 52428800 characters.
                    If strCommand.ToUpper = "/EX" Then
                        PostMessage()
                    Else
                        sbdBody.Append(strCommand & vbCrLf)
                        If sbdBody.Length > 52428800 Then
                            ErrorDisconnect("[134] RMS Relay ASCII message exceeds 50 MiB")
                            Exit Sub
                        End If
                    End If

                Case States.B2Commands

                    strCurrent = "B2 command: " & strCommand

                    If strCommand.StartsWith(";") Or strCommand.StartsWith("***") Then

                        ' Ignore

                    ElseIf strCommand.StartsWith("FC") Then

                        ' Any FC, FF, FQ or prompt from the peer first confirms the previous
                        ' outbound batch if it is awaiting acknowledgement.
                        If blnNeedAcknowledgement Then
                            B2ConfirmSentMessages()
                        End If

                        NewState(States.ReceivingB2Proposal)
                        ' The first FC resets the inbound proposal state; the FC lines and the F>
                        ' line that follow arrive in ReceivingB2Proposal.
                        B2InboundProposal(strCommand, True)


                    ElseIf strCommand.StartsWith("FF") Then

                        If blnNeedAcknowledgement Then B2ConfirmSentMessages()
                        B2OutboundProposal()

                    ElseIf strCommand.StartsWith("FQ") Then

                        ' Confirm that the message got delivered properly
                        If blnNeedAcknowledgement Then
                            B2ConfirmSentMessages()
                        End If

                        blnCompleteConnection = True
                        Disconnect("FQ received")

                    ElseIf strCommand.EndsWith(">") Then

                        ' A line ending in '>' is the peer's prompt. After a batch, this side
                        ' confirms and proposes again; otherwise it answers FF.
                        If blnNeedAcknowledgement Then
                            B2ConfirmSentMessages()
                            B2OutboundProposal()
                        Else
                            Send("FF", True)
                        End If

                    Else
                        ErrorDisconnect("[125] RMS Relay B2 Command '" & strCommand & "' not recognized")


                    End If

                Case States.ReceivingB2Acceptance

                    B2Acceptance(strCommand)

                Case States.ReceivingB2Proposal

                    B2InboundProposal(strCommand, False)

                Case States.ReceivingB2Messages

                    Globals.Exception("[LocalConnection.ProtocolCommands] " & strCommand, False)
                    ErrorDisconnect("[126] RMS Relay Protocol error receiving B2 message")

                Case States.SendingB2Messages

            End Select


        Catch ex As Exception
            Globals.Exception("[LocalConnection.ProtocolCommands] Exception: " & Err.Description & ", State=" & strPreviousState & ", Stage=" & strCurrent, False)
            ErrorDisconnect("[127] RMS Relay Protocol error executing '" & strCommand & "', State=" & strPreviousState & ", Stage=" & strCurrent, 5000)
        End Try

    End Sub

    ''' <summary>
    ''' R command. It loads the pending messages if none are loaded, then looks the MID up by key; a
    ''' missing key throws and is reported as not found. The displayed length is added to the sent
    ''' counts.
    ''' </summary>
    Private Sub ReadMessage(ByVal strCommand As String)

        Dim strToken() As String = strCommand.ToUpper.Split(CType(" ", Char()))

        If strToken.Length > 1 Then

            If cllOutboundMessages.Count = 0 Then
                GetPendingOutboundMessages()
            End If

            Try
                Dim objMessage As LocalMessage = CType(cllOutboundMessages(strToken(1)), LocalMessage)

                Send(objMessage.DisplayFormat, True)

                CommandPrompt()
                IncrementSentByteCount(objMessage.DisplayFormat.Length)

            Catch
                Send("Message not found...", True)
                CommandPrompt()
            End Try

        Else

            Send("Message not found...", True)
            CommandPrompt()

        End If

    End Sub

    ''' <summary>
    ''' RM command. It sends every loaded message in display form and counts each one as sent.
    ''' </summary>
    Private Sub ReadMyMessages()

        If cllOutboundMessages.Count = 0 Then
            Send("No messages found...", True)
            CommandPrompt()
            Exit Sub
        End If

        For Each objMessage As LocalMessage In cllOutboundMessages
            Send(objMessage.DisplayFormat & vbCr, True)
            IncrementSentByteCount(objMessage.DisplayFormat.Length)
        Next

        CommandPrompt()

    End Sub

    ''' <summary>
    ''' Raw send used for binary B2 data, with no logging and no CR.
    ''' </summary>
    Public Sub Send(ByVal bytOutput() As Byte)

        objTCPConnection.SendDataToUser(bytOutput)
        dttLastIO = Now

    End Sub

    ''' <summary>
    ''' Text send. It logs with a three-space indent when blnLog is set and appends a CR unless
    ''' blnCR is false. Errors are logged rather than raised, so callers carry on.
    ''' </summary>
    Public Sub Send(ByVal strOutput As String, Optional ByVal blnLog As Boolean = False, Optional blnCR As Boolean = True)

        Try
            If blnLog Then
                SessionLog("   " & strOutput)
            End If
            If blnCR Then
                objTCPConnection.SendDataToUser(Globals.GetBytes(strOutput & vbCr))
            Else
                objTCPConnection.SendDataToUser(Globals.GetBytes(strOutput))
            End If
            dttLastIO = Now

        Catch
            Globals.Exception("[LocalConnection.Send (String)] " & Err.Description, False)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the HF or telnet help text from the Data folder. An empty file or a read error
    ''' produces 'Help file not found'. The Length test treats any non-zero length as True.
    ''' </summary>
    Private Sub SendHelpFile()

        Dim strFileText As String

        Try

            If blnHF Then
                strFileText = Globals.ReadFileText(Globals.strExecutionDirectory & "\Data\HF Telnet Help.txt")
            Else
                strFileText = Globals.ReadFileText(Globals.strExecutionDirectory & "\Data\Telnet Help.txt")
            End If

            If strFileText.Length Then
                Send(strFileText & vbCrLf, False)
                CommandPrompt()
            Else
                Send("Help file not found...", True)
                CommandPrompt()
            End If

        Catch
            Send("Help file not found...", True)
            CommandPrompt()

        End Try

    End Sub

    ''' <summary>
    ''' SP command. It stores the header line for PostMessage and asks for the subject; the Subject
    ''' and Body states collect the rest.
    ''' </summary>
    Private Sub SendMessage(ByVal strCommand As String)

        strHeader = strCommand
        Send("Enter subject line for new message:", True)
        NewState(States.Subject)

    End Sub

    ''' <summary>
    ''' Appends to the transcript, splitting on CR so each line gets its own UTC timestamp and CRLF.
    ''' </summary>
    Public Sub SessionLog(ByVal strText As String)

        Dim strToken() As String = strText.Split(CChar(vbCr))

        For Each strItem In strToken
            sbdLog.Append(Format(Date.UtcNow, "yyyy/MM/dd HH:mm:ss ") & strItem & vbCrLf)
        Next

    End Sub

    ''' <summary>
    ''' Returns false only for callsigns shorter than three characters. Otherwise it updates the
    ''' local users table unless the session is HF, and returns true in both cases. Callers use the
    ''' result to decide whether to add the callsign to aryUsersHandled.
    ''' </summary>
    Private Function UpdateLocalUsersTable(ByVal strCallsign As String, Optional ByVal blnAddLocal As Boolean = False) As Boolean
        ' blnAddLocal indicates the user should be added to the local database.

        If strCallsign.Length < 3 Then
            Return False
        Else
            ' Note: Inbound HF connections do not need to be added to the local database.
            ' They are only in the local database if the call is "wasted" by being sent to another RMS
            ' and marked as "added to local database."
            If Not blnHF Then
                Globals.objLocalDatabase.UpdateLocalUser(strCallsign, Globals.blnAutoAddLocalUsers)
            End If
            Return True
        End If

    End Function

    ''' <summary>
    ''' Protocol states. Initializing is the default value, so the first NewState call is never
    ''' skipped.
    ''' </summary>
    Private Enum States
        Initializing
        Callsign
        Password
        SecureServerLogin
        SecureLogin
        ASCIICommands
        Subject
        Body
        B2Commands
        ReceivingB2Proposal
        ReceivingB2Messages
        SendingB2Proposal
        ReceivingB2Acceptance
        SendingB2Messages
    End Enum
End Class
