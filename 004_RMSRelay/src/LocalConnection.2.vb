Option Compare Text
Option Explicit On
Imports System.Text
Imports Microsoft.VisualBasic.Devices
Imports RMSDatabaseLib
Imports System.Timers
Imports System.IO
Imports System.ComponentModel
Imports System.Data.SqlClient

''' <summary>
''' Option Compare Text makes =, &lt;&gt; and string Select Case comparisons in this class ignore
''' letter case, so tests such as strLastChar = "R" or the password checks also match lowercase
''' input. .NET methods such as StartsWith, Contains and IndexOf are not affected and stay
''' case-sensitive, which is why many paths call ToUpper before using them.
''' </summary>
Public Class LocalConnection

    ''' <summary>
    ''' The states order the session phases. ProtocolCommands dispatches each text line on the
    ''' current value, ChannelInput switches to byte-by-byte binary handling only for
    ''' ReceivingB2Messages and treats Callsign specially, and NewState runs entry actions whenever
    ''' the value changes.
    ''' </summary>
    Private Enum States As Integer
        Initializing = 0                ' Entry state
        Callsign = 1                    ' Waiting for callsign 
        Password = 2                    ' Waiting for password
        SecureServerLogin = 3           ' Waiting for secure service login
        SecureLogin = 4                 ' Waiting for secure login confirmation 
        ''' <summary>
        ''' Besides plain command lines, this is the state in which ;FW lines, operating-mode lines
        ''' and the bracketed SID are read; a B2 SID moves the session on from here to SecureLogin
        ''' or B2Commands.
        ''' </summary>
        ASCIICommands = 5               ' Waiting for email data
        Subject = 6                     ' Waiting for message subject
        Body = 7                        ' Waiting or reception of a message body
        ''' <summary>
        ''' Idle point of a B2 exchange: the peer's FC, FF, FQ or a line ending in &gt; decides
        ''' whether the next step is receiving proposals, sending proposals or ending the session.
        ''' </summary>
        B2Commands = 8                  ' Start of a B2 protocol response
        ReceivingB2Proposal = 9        ' Receiving B2 proposals
        ReceivingB2Messages = 10        ' Receiving B2 messages
        SendingB2Proposal = 11          ' Sending B2 proposals
        ReceivingB2Acceptance = 12      ' Receiving acceptance of sent B2 proposals
        SendingB2Messages = 13          ' Sending messages
    End Enum

    Private enmLinkType As Globals.LinkType = Globals.LinkType.TCP_IP                 ' Protocol of this connection
    ''' <summary>
    ''' Reset to Simple in the constructor and replaced when ParseInboundSID,
    ''' ParseInboundOperatingMode or a hub banner line identifies the peer.
    ''' </summary>
    Private enmClientType As Globals.ClientType = Globals.ClientType.Simple
    ''' <summary>
    ''' Stays ASCII until ParseInboundSID finds B2 or C1 together with F in the SID's protocol
    ''' field.
    ''' </summary>
    Private enmProtocol As Globals.Protocols                                          ' Send protocol
    Private enmState As States                                                        ' Current state of the message exchange
    Private intChannelFrequency As Integer                                            ' Channel frequency
    ''' <summary>
    ''' Stays -1 unless a four-token password line or a ;SR: secure-server response supplies a
    ''' numeric mode indicator.
    ''' </summary>
    Private intModeIndicator As Integer = -1                                          ' Winlink mode radio multi-mode number
    Private intSentMessageCount As Integer                                            ' Messages this session
    Private intSentByteCount As Integer                                               ' Bytes this session
    Private intReceivedMessageCount As Integer                                        ' Messages this session
    Private intReceivedByteCount As Integer                                           ' Bytes this session
    ''' <summary>
    ''' One running sum serves both directions. B2InboundProposal zeroes it when a new FC batch
    ''' starts and adds each FC line, and B2OutboundProposal zeroes it before summing its own FC
    ''' lines. A value of zero after proposing therefore means no proposal line was sent.
    ''' </summary>
    Private intCheckSum As Integer                                                    ' Computed value during a proposal exchange
    ''' <summary>
    ''' Set to the number of proposals answered with Y or !offset. B2MessageInbound counts it down,
    ''' and at zero it turns the session around to outbound proposals.
    ''' </summary>
    Private intInboundMessageCount As Integer                                         ' Number of inbound messages in a B2 session
    ''' <summary>
    ''' 1-based position in cllInboundMessageIDs of the proposal whose data is currently arriving.
    ''' </summary>
    Private intInboundProposalIndex As Integer                                        ' Index to the next message to be received from an inbound proposal in cllInboundProposals
    Private intInboundMessagesPosted As Integer                                       ' Number of inbound messages posted
    Private intTotalMessagesSent As Integer = 0                                       ' Number of messages sent during this session
    Private intTotalMessagesReceived As Integer = 0                                   ' Number of messages received during this session
    Private strConnectionId As String                                                 ' Id for the connection
    Private strLoginCallsign As String = ""                     ' Callsign entered
    Private strRemoteBaseCallsign As String                                           ' Remote callsign minus SSID
    Private strServerCallsign As String = ""                    ' Remote server
    Private strHeader As String                                                       ' Current message header pending getting a secure login
    Private strSubject As String                                                      ' Current message subject pending getting a secure login
    Private strChallengePhrase As String = ""                   ' Secure login
    ''' <summary>
    ''' Holds the most recent trimmed line seen by ProtocolCommands. B2OutboundProposal checks
    ''' whether it starts with FF to tell that the peer has nothing more to send, which turns an
    ''' empty outbound batch into FQ instead of FF.
    ''' </summary>
    Private strLastCommand As String = ""                       ' Next to last command
    Private strMinutesUsed As String = ""                       ' Current monthly minutes used
    Private strRemoteHost As String                                                   ' Calling host and port
    Private sbdLog As New StringBuilder                                               ' Session log
    Private sbdBody As New StringBuilder                                              ' Message body being posted
    ''' <summary>
    ''' Set only by Disconnect. Once True, OnSendTimer stops checking the login deadline and just
    ''' re-arms itself.
    ''' </summary>
    Private blnDisconnect As Boolean                                                  ' True to disconnect from modCP
    Private blnSecureLoginRequired As Boolean                                         ' True if secure login requested
    Private blnLoggedIn As Boolean = False                                            ' True after a successful login
    ''' <summary>
    ''' Can turn True after construction when a login line reports a frequency or mode indicator
    ''' that counts as HF. It then blocks KM, RM, R and SP, selects the HF help file, and makes
    ''' UpdateLocalUsersTable skip the database.
    ''' </summary>
    Private blnHF As Boolean = False                                                  ' TRUE if HF emulation 
    ''' <summary>
    ''' Fixed at the constructor's value. It alone decides whether Close calls
    ''' DecrementHFconnections, matching the increment made when the connection was created.
    ''' </summary>
    Private blnHFcall As Boolean = False                                              ' True if an HF call requested the connection
    Private blnTelpac As Boolean                                                      ' True if a Telpac indication
    Private blnRMSPacket As Boolean = False                                           ' True if a RMS Packet connection
    Private blnRMSPactor As Boolean = False                                           ' True if a RMS Pactor connection
    Private blnMARS As Boolean                                                        ' True if a MARS login
    ''' <summary>
    ''' Separates the first ;FW line, which may replace the login callsign as the primary address,
    ''' from later ;FW lines that only add addresses.
    ''' </summary>
    Private blnFW As Boolean                                                          ' A FW has already been seen
    Private blnB2 As Boolean                                                          ' B2 protocol
    ''' <summary>
    ''' Raised when an acceptance has been processed. The next FC, FF, FQ or prompt line in
    ''' B2Commands first calls B2ConfirmSentMessages, which marks the proposed messages delivered
    ''' and clears this flag.
    ''' </summary>
    Private blnNeedAcknowledgement As Boolean                                         ' True if received proposals are awaiting acknowledgement
    ''' <summary>
    ''' Set by ErrorDisconnect and Close. ChannelInput and ProtocolCommands then drop further input,
    ''' so no more commands run while the link is being torn down.
    ''' </summary>
    Private blnSuspend As Boolean                                                     ' True to suspend inbound data reception
    Private blnPMBOTestCalled As Boolean                                              ' True if CP1100SB.DLL has been loaded
    Private blnRadioNetworkRequest As Boolean = False                                 ' True if a radio network message transfer is requested
    Private blnRadioOnlyRequest As Boolean = False                                    ' True if a radio only request is to be honored
    Private blnClientConnection As Boolean = True                                     ' True if a normal client connection
    Private blnSendCMSMessages As Boolean                                             ' True if we are to send CMS messages to the connection
    Private blnSendRadioNetworkMessages As Boolean                                    ' True if we are to send radio network messages to the connection
    Private blnUsedPartial As Boolean = False                                         ' True if a partial file has been used
    ''' <summary>
    ''' Replaced by WantPMLines in ParseInboundSID. B2OutboundProposal sends the PM list at most
    ''' once per session, tracked by blnSentPMlines.
    ''' </summary>
    Private blnSendPMlines As Boolean = True                                          ' True if we are to send PM lines to the connection
    Private blnSentPMlines As Boolean = False                                         ' True if PM lines have been sent
    ''' <summary>
    ''' Cleared when the SID asks for C1 instead of B2, so completed messages go through
    ''' DecompressNoCompression.
    ''' </summary>
    Private blnIncomingCompression As Boolean = True                                  ' True if compressed inbound data
    Private blnLocalUserHold As Boolean                                               ' True if local user hold requested
    Private blnRelayForwarding As Boolean                                             ' True if the connection is requested by a RMS Relay
    ''' <summary>
    ''' Set only when an FQ is sent or received. Close reports a good connection to routing only
    ''' when this flag and blnRelayForwarding are both True.
    ''' </summary>
    Private blnCompleteConnection As Boolean = False                                  ' True if a clean disconnection 
    ''' <summary>
    ''' Holds a deadline, not a start time: NewState sets it 60 seconds ahead on entering Callsign,
    ''' and OnSendTimer compares it with Now.
    ''' </summary>
    Private dttLoginTimer As Date                                                     ' Current date/time - used to determined if modCP has completed logging in
    Private dttStartTime As Date                                                      ' Start time of the connection
    Private dttLastIO As Date                                                         ' Time of last input/output
    ''' <summary>
    ''' One-shot timer re-armed by OnSendTimer and ErrorDisconnect; its handler enforces the login
    ''' deadline.
    ''' </summary>
    Private tmrProtocol As New Timers.Timer                                           ' Exchange timer
    Private objTCPConnection As TCPConnection                                         ' TCPConnection that spawned this LocalConnection
    Private objMessageInbound As LocalMessage                                         ' Message being received
    ''' <summary>
    ''' VB Collection keyed by the MID, which is the third token of each FC line. A repeated MID in
    ''' the same batch is stored under MID_Duplicate so the key stays unique.
    ''' </summary>
    Private cllInboundProposals As New Collection                                     ' Inbound proposals
    ''' <summary>
    ''' LocalMessage objects keyed by MID and indexed from 1. Each B2 batch proposes at most the
    ''' first five, and B2ConfirmSentMessages always removes from the front.
    ''' </summary>
    Private cllOutboundMessages As New Collection                                     ' Messages pending for the connection
    ''' <summary>
    ''' Callsigns whose pending mail this session collects and whose deliveries are recorded.
    ''' CallsignLogin seeds it with the login callsign, and the first ;FW line can overwrite index
    ''' 0.
    ''' </summary>
    Private aryUsersHandled As New ArrayList                                          ' Callsigns handled by this connection
    ''' <summary>
    ''' Proposals accepted while building the current FS reply. It is cleared at the start of each
    ''' new FC batch and searched by CheckDuplicateProposal.
    ''' </summary>
    Private lstInboundProposalsAccept As New List(Of Proposal)                        ' Inbound proposals accepted
    ''' <summary>
    ''' Accepted Proposal objects in FS order. B2InboundProposal and B2MessageInbound read it from
    ''' index 1 to prime each LocalMessage with the expected MID and uncompressed size.
    ''' </summary>
    Private cllInboundMessageIDs As New Collection                                    ' Proposals of messages to be received
    ''' <summary>
    ''' Number of proposed messages still at the front of cllOutboundMessages after held ones are
    ''' removed; it caps how many B2ConfirmSentMessages removes.
    ''' </summary>
    Private intProposedCount As Integer                                               ' Number of proposed messages awaiting confirmation
    ''' <summary>
    ''' Starts a session for one accepted link. It records the parent TCPConnection that carries all
    ''' I/O, the request flags and the remote host, and sets defaults for a normal client
    ''' connection. It then counts HF calls, arms the one-second timer, and enters Callsign, which
    ''' also starts the 60-second login deadline.
    ''' </summary>
    Public Sub New(ByVal objParent As TCPConnection, ByVal strNewConnectionId As String,
                   ByVal strNewRemoteHost As String, ByVal blnRadioMessage As Boolean, ByVal blnRadioOnlyMessage As Boolean,
                   ByVal blnHFconnection As Boolean, ByVal blnLocalUserHoldArg As Boolean, ByVal blnRelayForwardingArg As Boolean)

        objTCPConnection = objParent                                                  ' Save a pointer to the TCPConnection that spawned this LocalConnection
        blnLocalUserHold = blnLocalUserHoldArg                                        ' Save the local user hold indicator

        ' Straighten out user types

        blnRMSPacket = False
        blnRMSPactor = False
        blnLoggedIn = False
        blnHF = blnHFconnection
        blnHFcall = blnHFconnection
        blnRelayForwarding = blnRelayForwardingArg
        enmLocalConnectionType = Globals.ConnectionType.Normal
        blnSendCMSMessages = True
        blnSendRadioNetworkMessages = False
        blnClientConnection = True                                                    ' Make the default a normal local client connection.
        strRemoteHost = strNewRemoteHost
        dttStartTime = Now                                                            ' Start the session
        dttLastIO = Now                                                               ' Note the time
        blnRadioNetworkRequest = blnRadioMessage
        blnRadioOnlyRequest = blnRadioOnlyMessage
        ' UploadThroughInternet decides the CMS flag here. ParseInboundSID can later raise the
        ' flag for some peer types and then applies the same override.
        If UploadThroughInternet() Then
            blnSendCMSMessages = False
        Else
            blnSendCMSMessages = True
        End If
        blnSendRadioNetworkMessages = False

        ' Increment HF connections

        If blnHF Or blnHFcall Then IncrementHFconnections()

        ' Set up the send timer

        AddHandler tmrProtocol.Elapsed, New ElapsedEventHandler(AddressOf OnSendTimer)     ' Call OnSend when the timer expires

        ' With AutoReset off the timer fires once per Start. OnSendTimer restarts it, so the login
        ' check repeats about every second.
        tmrProtocol.AutoReset = False                                                 ' We will manually set the timer when we are done with our tasks
        tmrProtocol.Interval = 1000                                                   ' Short interval to get the connection started
        tmrProtocol.Enabled = True                                                    ' Start the timer

        strConnectionId = strNewConnectionId
        enmClientType = Globals.ClientType.Simple                                     ' Assume a simple client  
        enmProtocol = Globals.Protocols.ASCII                                         ' Initially, it will be an ASCII connection
        ' enmState still holds its default, Initializing, here, so this is a real change and
        ' NewState sets dttLoginTimer.
        NewState(LocalConnection.States.Callsign)                                    ' The first state will be waiting for the caller callsign
        SessionLog("*** Connected to RMS Relay")                                      ' Log the connections
        Globals.RoutingLog("Starting new local session for " & strNewRemoteHost & " RadioMessage = " & blnRadioMessage.ToString & "  RadioOnlyMessage = " & blnRadioOnlyMessage.ToString, False)

    End Sub

    ''' <summary>
    ''' Counts messages whose data was queued in B2Acceptance (offset 0 or more), not messages later
    ''' confirmed by the peer.
    ''' </summary>
    Public Function TotalMessagesSent() As Integer

        Return intTotalMessagesSent

    End Function

    ''' <summary>
    ''' Counts B2 messages whose last byte arrived; the count is taken before decompression and
    ''' saving succeed.
    ''' </summary>
    Public Function TotalMessagesReceived() As Integer

        Return intTotalMessagesReceived

    End Function

    ''' <summary>
    ''' Handles the peer's FS answer to the last outbound batch. ParseAcceptance turns it into one
    ''' offset per proposal, and each accepted message is sent from its offset in B2 form. Rejected
    ''' duplicates are marked delivered at once, held messages are dropped from the outbound list,
    ''' and the state returns to B2Commands. Sent messages stay in cllOutboundMessages until
    ''' B2ConfirmSentMessages runs on the peer's next command.
    ''' </summary>
    Private Sub B2Acceptance(ByVal strText As String)

        'Process the cs command and send any data
        Dim intOffset As Integer                                                  ' Response Offset value
        Dim intCount As Integer
        Dim intResponse As Integer                                                ' Response from a message input
        Dim bytBuffer() As Byte                                                   ' Output data to send 
        Dim lmsMessage As LocalMessage
        Dim lstOffsets As Collection
        Dim strStage As String = "starting"

        Try

            strStage = "Get message count"
            intCount = cllOutboundMessages.Count                                      ' Get the number of messages that were proposed 
            ' Uses the same cap as B2OutboundProposal, so entry n of the answer lines up with
            ' message n of cllOutboundMessages.
            If intCount > 5 Then intCount = 5
            strStage = "Parse acceptance"
            ' Example: FS Y!1200N gives 0 for the Y. After the !, the digits 1200 are flushed when
            ' the N arrives, and the N itself adds -1, giving three entries: 0, 1200 and -1. If
            ' ParseAcceptance fails it returns Nothing, and the Count below throws into the Catch.
            lstOffsets = ParseAcceptance(strText)                                 ' Parse the aceptance

            ' A count mismatch means the answer cannot be matched to the proposals, so the link is
            ' dropped. With five or more pending messages, the answer must have exactly five
            ' entries.
            If lstOffsets.Count = intCount Then                                       ' Make sure we got the right number of responses

                ' Send the messages

                strStage = "Loop through messages"
                intResponse = 0
                For intIndex As Integer = 1 To intCount
                    strStage = "Get offset"
                    intOffset = CInt(lstOffsets(intIndex))
                    strStage = "Get message"
                    lmsMessage = cllOutboundMessages(intIndex)          ' Get the message corresponding to this entry
                    ' Offset 0 sends the whole message and a positive offset resumes a partial
                    ' transfer at that byte; both count as sent.
                    If intOffset >= 0 Then                                        ' If we want the message when
                        intTotalMessagesSent += 1
                        blnSuppressEcho = False
                        If intOffset > 0 Then
                            strStage = "Offset > 0"
                            objMessageTrace.WriteTraceRecord(lmsMessage.MessageIdRMS, "PartialMsgLocalSend",
                                                             "Partial message delivered via radio to " & strLoginCallsign & " Offset = " & intOffset.ToString &
                            ", Size = " & lmsMessage.CompressedSize.ToString, "", "", "", "", "", 0, 0)
                            RoutingLog("Partial message " & lmsMessage.MessageIdRMS & " delivered via radio to " & strLoginCallsign & " Offset = " & intOffset.ToString &
                            ", Size = " & lmsMessage.CompressedSize.ToString, False)
                        End If
                        strStage = "Get byte"
                        bytBuffer = lmsMessage.B2Output(intOffset)                ' Send the message starting at the desired point
                        ' An empty buffer ends the session through Disconnect and skips the
                        ' remaining entries, the state change and the FF.
                        If bytBuffer.Length < 1 Then
                            Disconnect("bytBuffer.Length < 1")
                            Exit Sub
                        End If
                        strStage = "Generate log entries"
                        SessionLog("MID " & lmsMessage.MessageIdRMS & " queued - size: " & bytBuffer.Length.ToString)
                        RoutingLog("Sending " & lmsMessage.MessageIdRMS & " to " & strLoginCallsign, False)
                        ' blnSuppressEcho is raised only around the binary Send and cleared right
                        ' after it, so it covers exactly the binary write.
                        blnSuppressEcho = True
                        UserSessionLog("(Binary data logging suppressed)")
                        strStage = "Send response"
                        Send(bytBuffer)
                        blnSuppressEcho = False
                        strStage = "Increment byte count"
                        ' Counts the message's compressed size, not bytBuffer.Length, so a resumed
                        ' partial send still adds the full compressed size.
                        IncrementSentByteCount(lmsMessage.CompressedSize)
                        ' Any entry, accepted or rejected, leaves messages awaiting the
                        ' confirmation that B2ConfirmSentMessages performs.
                        blnNeedAcknowledgement = True
                        intResponse += 1
                    ElseIf intOffset < 0 Then                                 ' Reject this message
                        strStage = "Offset < 0"
                        blnNeedAcknowledgement = True
                        ' An offset of -1 (from N, R or -) is treated as a message the peer
                        ' already holds and is marked delivered now. An offset of -2 (from L, = or
                        ' E) only sets the flag above and is left for B2ConfirmSentMessages.
                        If intOffset = -1 Then
                            RoutingLog("Message " & lmsMessage.MessageIdRMS & " rejected as duplicate by " & strLoginCallsign, False)
                            objLocalDatabase.Delivered(lmsMessage.MessageIdRMS, strLoginCallsign, strLoginCallsign, DeliveredVia, False)
                        End If
                    End If
                Next

                ' Remove all messages being held.

                strStage = "Remove messages being held"
                ' Runs backwards so that removing entry n does not shift entries still to be
                ' checked; -3 comes from an H answer. Example: answers Y, H, Y remove message 2,
                ' leaving intCount at 2 for the two sent messages now at positions 1 and 2.
                For intIndex As Integer = intCount To 1 Step -1
                    intOffset = CInt(lstOffsets(intIndex))
                    lmsMessage = cllOutboundMessages(intIndex)          ' Get the message corresponding to this entry
                    If intOffset = -3 Then
                        cllOutboundMessages.Remove(intIndex)
                        intCount -= 1
                    End If
                Next
                ' B2ConfirmSentMessages later removes no more than this many messages from the
                ' front.
                intProposedCount = intCount

                ' Send an FF if we didn't send anything

                strStage = "new state B2Commands"
                NewState(LocalConnection.States.B2Commands)             ' State is B2Commands-waiting for a call for proposals or acceptances
                ' intResponse counts messages actually sent. When every entry was a rejection or a
                ' hold, FF hands the turn to the peer immediately.
                If intResponse = 0 Then
                    Send("FF", True)                                    ' Send an FF if we didn't send any data
                End If

            Else
                Disconnect("cllResponse.Count <> intCount")                               ' The received count differed from the sent count

            End If

        Catch ex As Exception
            ' Logs the stage reached and the last offset read, then drops the link.
            Exception("[LocalConnection.B2Acceptance] (" & strStage & ") & Offset: " & intOffset.ToString & " " & strText, False)
            ErrorDisconnect("[101] RMS Relay Error processing a message acceptance response: '" & strText & "' - " & strStage)

        End Try

    End Sub
    ''' <summary>
    ''' Called when the peer's next B2 command shows it received the previous batch. It removes up
    ''' to the smallest of the list count, 5 and intProposedCount messages from the front of
    ''' cllOutboundMessages. Each removed message is marked delivered once per handled callsign, or
    ''' for the login callsign when none are recorded.
    ''' </summary>
    Private Sub B2ConfirmSentMessages()

        Dim intCount As Integer
        Dim lmsMesssage As LocalMessage

        Try

            intCount = cllOutboundMessages.Count
            If intCount > 5 Then intCount = 5
            ' Held messages were already removed in B2Acceptance, so this bound keeps later,
            ' unproposed messages in the list.
            If intCount > intProposedCount Then intCount = intProposedCount
            For intIndex As Integer = 1 To intCount
                lmsMesssage = cllOutboundMessages(1)                        ' Always remove the first
                ' Length is an Integer used as a condition: any non-empty MessageId counts as
                ' True, so messages without an ID are removed without being marked delivered.
                If lmsMesssage.MessageId.Length Then
                    If aryUsersHandled.Count > 0 Then
                        For Each strCallsign As String In aryUsersHandled
                            objLocalDatabase.Delivered(lmsMesssage.MessageIdRMS, strCallsign, strLoginCallsign, DeliveredVia, False)
                        Next
                    Else
                        objLocalDatabase.Delivered(lmsMesssage.MessageIdRMS, strLoginCallsign, strLoginCallsign, DeliveredVia, False)
                    End If
                End If
                ' A failed removal is logged and the loop goes on, so one bad entry does not end
                ' the session.
                Try
                    cllOutboundMessages.Remove(1)
                Catch
                    Exception("[LocalConnection.B2ConfirmSentMessages] " & Err.Description, False)
                End Try
            Next

            blnNeedAcknowledgement = False                                          ' At this point, we are not holding messages

        Catch ex As Exception
            Exception("[LocalConnection.B2ConfirmSentMessages] " & Err.Description, False)
            Exception("[LocalConnection.B2ConfirmSentMessages] " & sbdLog.ToString, False)
            ErrorDisconnect("[102] RMS Relay Error confirming sent message")

        End Try

    End Sub
    ''' <summary>
    ''' Collects one batch of inbound FC proposals and answers it. Each FC line is stored and added
    ''' to the checksum, and the F&gt; line carries the peer's checksum. When the checksums match,
    ''' an FS reply is built with N for known or repeated MIDs, !offset for partially received
    ''' messages and Y otherwise. Accepted proposals then drive B2MessageInbound; with none
    ''' accepted, the turn passes to B2OutboundProposal.
    ''' </summary>
    Private Sub B2InboundProposal(ByVal strText As String, Optional ByVal blnNew As Boolean = False)

        Dim strReply As String                                                    ' Reply to send
        Dim objProposal As Proposal                                               ' Offset in the inbound proposal
        Dim intOffset As Integer
        Dim intDuplicateCount As Integer = 0
        UserSessionLog("Inbound proposal: " & strText)                            ' Log the entry

        Try

            ' blnNew is True only for the FC line that leaves B2Commands, so one batch never mixes
            ' with the previous one.
            If blnNew Then
                intCheckSum = 0
                cllInboundProposals = Nothing                                     ' These values will be filled by the proposals receive by B2InboundProposal
                cllInboundProposals = New Collection
                lstInboundProposalsAccept.Clear()
            End If
            If strText.StartsWith("FC") Then                                      ' We are accumulating inbound proposals
                Dim strParts() As String = strText.Split(" "c)
                ' strParts(2) is the MID. For example, two lines naming MID ABC are stored under
                ' ABC and ABC_Duplicate, and the second one is later answered with N.
                If cllInboundProposals.Contains(strParts(2)) Then
                    cllInboundProposals.Add(strText & " Duplicate", strParts(2) & "_Duplicate")
                Else
                    cllInboundProposals.Add(strText, strParts(2))                 ' Add to our list of inbound proposals 
                End If
                ' Adds Asc of each character of the line as received without its CR;
                ' ProtocolCommands has already trimmed the line.
                For Each strChar As Char In strText                               ' Get the checksum
                    intCheckSum += Asc(strChar)
                Next
                intCheckSum += 13                                                 ' Plus the ASCII value for the CR that terminates every line
            ElseIf strText.StartsWith("F>") Then                                  ' We are being called upon to verify our checksum
                Dim strParts() As String = strText.Split(" "c)
                ' Negating and masking keeps only the byte that makes the total a multiple of 256.
                ' Example: a sum of 4660 (hex 1234) gives 204 (hex CC), because 0x34 + 0xCC =
                ' 0x100, so the peer must have sent F> CC.
                intCheckSum = (-intCheckSum) And 255
                ' Val with the &H prefix reads the peer's token as hexadecimal, so CC becomes 204
                ' and a single digit such as A becomes 10.
                If Val("&H" & strParts(1)) <> intCheckSum Then                    ' If we don't computed the same checksum that we received
                    ErrorDisconnect("[103] RMS Relay Protocol error - inbound checksum does not match")
                    Exit Sub                                                      ' Exit if the checksum doesn't agree
                End If

                ' We received a valid checksum, so send a response

                intInboundMessageCount = 0
                cllInboundMessageIDs.Clear()
                Dim sbdMessage As New StringBuilder                                ' Start the response
                sbdMessage.Append("FS ")
                For Each strProposal As String In cllInboundProposals
                    strParts = strProposal.Split(" "c)                            ' Get the next proposal
                    ' A MID the database has already seen, or one marked as a duplicate in this
                    ' batch, is refused and removed from the collection.
                    If objLocalDatabase.IsMidSeen(strParts(2)) Or strProposal.Contains("Duplicate") Then
                        sbdMessage.Append("N")
                        cllInboundProposals.Remove(strParts(2))
                    Else
                        ' A MID already accepted earlier in this same FS reply is also refused and
                        ' counted in intDuplicateCount.
                        If CheckDuplicateProposal(strParts(2)) Then
                            sbdMessage.Append("N")                                ' No, so tell the other side to stop sending it to us
                            intDuplicateCount += 1
                        Else
                            Dim objProp As Proposal
                            objProp = New Proposal
                            objProp.propCode = strParts(0)
                            objProp.msgType = strParts(1)
                            objProp.msgID = strParts(2)
                            objProp.uncompressedSize = Convert.ToInt32(strParts(3))
                            objProp.compressedSize = Convert.ToInt32(strParts(4))
                            lstInboundProposalsAccept.Add(objProp)
                            ' strParts(3) is the uncompressed size. A positive return means part
                            ' of this message is already stored, and the peer is asked to resume
                            ' there. Example: three proposals where the first is known, the second
                            ' has 2000 bytes saved and the third is new give FS N!2000Y.
                            intOffset = IsPartialMessage(strParts(2), strParts(3))                     ' Get the offset of this partial message
                            If intOffset > 0 Then
                                sbdMessage.Append("!" & intOffset.ToString)
                                objMessageTrace.WriteTraceRecord(strParts(2), "PartialMsgLocalRequest",
                                                             "Partial message requested from " & strRemoteBaseCallsign & " Offset = " & intOffset.ToString,
                                                             "", "", "", "", "", 0, 0)
                                RoutingLog("Partial message " & strParts(2) & " requested from " & strRemoteBaseCallsign & " Offset = " & intOffset.ToString, False)
                            Else
                                sbdMessage.Append("Y")                            ' No, so ask for this new message
                            End If
                            ' Only proposals answered Y or !offset enter cllInboundMessageIDs, in
                            ' reply order, and their data is matched to this order as it arrives.
                            cllInboundMessageIDs.Add(objProp)                                          ' Put the proposal in the list
                            intInboundMessageCount += 1
                        End If
                    End If
                Next
                ' Whenever the checksum matches, this reply is sent, even if every entry is N.
                Send(sbdMessage.ToString, True)

                ' Start receiving the messages

                If intInboundMessageCount > 0 Then
                    ' Each incoming message gets a fresh LocalMessage primed with the MID and
                    ' uncompressed size from its proposal. SetInputPartialMessage is called on it
                    ' before any of its bytes arrive.
                    objMessageInbound = New LocalMessage
                    intInboundProposalIndex = 1                                   ' Get ready for receiving the first message
                    objProposal = cllInboundMessageIDs(intInboundProposalIndex)
                    objMessageInbound.MessageIdRMS = objProposal.msgID
                    objMessageInbound.intUncompressedSize = objProposal.uncompressedSize
                    objMessageInbound.SetInputPartialMessage("B2InboundProposal")
                    NewState(LocalConnection.States.ReceivingB2Messages)      ' Start accumulating the messages 
                Else
                    ' With nothing to receive, the session goes straight to proposing outbound
                    ' messages, which also handles the closing FF or FQ.
                    B2OutboundProposal()
                    Exit Sub
                End If

            Else
                ' Only FC and F> lines are valid while proposals are being received.
                ErrorDisconnect("[104] RMS Relay Error processing a B2 proposal: " & strText)              ' Looks like we got corrupted data

            End If

        Catch ex As Exception
            Exception("[LocalConnection.B2InboundProposal] " & Err.Description, False)
            Exception("[LocalConnection.B2InboundProposal] " & sbdLog.ToString, False)
            ErrorDisconnect("[105] RMS Relay Error processing a B2 proposal: " & strText)

        End Try

    End Sub
    ''' <summary>
    ''' Linear search of the accepted list by MID; True means the MID was already accepted in the
    ''' current reply.
    ''' </summary>
    Private Function CheckDuplicateProposal(strMessageID As String) As Boolean
        For Each objProp As Proposal In lstInboundProposalsAccept
            If objProp.msgID = strMessageID Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Feeds one byte of binary message data to the current LocalMessage and acts on the code
    ''' BinaryInput returns. The codes are 1 for a complete message, 2 to flush a block of partial
    ''' data, 3 to inject saved partial data, and a negative value for a protocol error; any other
    ''' value just waits for more bytes. A complete message is decompressed, decoded, traced and
    ''' saved, and the next accepted proposal is primed until none remain.
    ''' </summary>
    Private Sub B2MessageInbound(ByVal bytSingle As Byte)

        Dim intResponse As Integer                                                ' Response obtained from a message byte input
        Dim objProposal As Proposal                                               ' Proposal record
        Dim strResponse As String                                                 ' Error response
        Dim strSender As String                                                   ' Sender based on compressed data.
        Dim intOffset As Integer                                                  ' Offset value
        Dim blnRadioOnlyFlagRead As Boolean

        Try

            intResponse = objMessageInbound.BinaryInput(bytSingle)                ' Put out the next character to the 
        Catch ex As Exception
            Exception("[LocalConnection.B2MessageInbound A] Result from BinaryInput: " & intResponse.ToString, False)
            Exception("[LocalConnection.B2MessageInbound A] " & Err.Description, False)
            Exception("[LocalConnection.B2MessageInbound A] " & sbdLog.ToString, False)
            ErrorDisconnect("[106] RMS Relay B2 message inbound error: " & objMessageInbound.MessageIdRMS)
            Exit Sub
        End Try

        If intResponse = 1 Then                                                   ' 1 indicates that a new complete message was successfully received
            intTotalMessagesReceived += 1
            ' Once the message is complete, any partial file saved for this MID is no longer
            ' needed.
            DeletePartialMessage(objMessageInbound.MessageIdRMS)                      ' Delete any partial receive messages with this MID

            Try
                Dim blnResult As Boolean

                ' blnIncomingCompression is cleared by a C1 SID, which selects the no-compression
                ' path.
                If blnIncomingCompression Then                                          ' Do a normal decompress
                    blnResult = objMessageInbound.Decompress(True, "LocalConnection")
                Else
                    blnResult = objMessageInbound.DecompressNoCompression(True, "LocalConnection")
                End If
                If blnResult Then                                                       ' message is now uncompressed and the Block message value is filled with the subject
                    If blnUsedPartial Then
                        RoutingLog("[LocalConnection] Successfully decompressed message with partial file injected", False)
                    End If
                Else
                    If blnUsedPartial Then
                        RoutingLog("Error decompressing message with partial file injected in LocalConnection " & objMessageInbound.MessageIdRMS, False)
                    Else
                        RoutingLog("Error decompressing message in LocalConnection " & objMessageInbound.MessageIdRMS, False)
                    End If
                    objMessageTrace.WriteTraceRecord(objMessageInbound.MessageIdRMS, "DecompError", "Error decompressing message", "", "", "", "", "", 0, 0)
                    ReportEvent("DecompError", objMessageInbound.MessageIdRMS, "", "", "", "Error decompressing message")
                    ErrorDisconnect("[107] RMS Relay Unable to decompress received binary compressed message: " & objMessageInbound.MessageIdRMS)
                    Exit Sub
                End If
                ' Decoding runs only after a successful decompression; either failure traces the
                ' MID and ends the session.
                If Not objMessageInbound.DecodeB2Message Then
                    If blnUsedPartial Then
                        RoutingLog("Error decoding message with partial file injected in LocalConnection " & objMessageInbound.MessageIdRMS, False)
                    Else
                        RoutingLog("Error decoding message in LocalConnection " & objMessageInbound.MessageIdRMS, False)
                    End If
                    ReportEvent("DecodeError", objMessageInbound.MessageIdRMS, "", "", "", "Error decoding message")
                    objMessageTrace.WriteTraceRecord(objMessageInbound.MessageIdRMS, "DecodeError", "Error decoding message", "", "", "", "", "", 0, 0)
                    ErrorDisconnect("[108] RMS Relay Unable to decode received binary compressed message: " & objMessageInbound.MessageIdRMS)
                    Exit Sub
                End If
            Catch ex As Exception
                Exception("[LocalConnection.B2MessageInbound B] " & Err.Description, False)
                Exception("[LocalConnection.B2MessageInbound B] " & sbdLog.ToString, False)
                ErrorDisconnect("[109] Error receiving B2 binary compressed message: " & objMessageInbound.MessageIdRMS)
                Exit Sub
            End Try

            ' Log the receipt

            blnRadioOnlyFlagRead = blnRadioOnlyRequest
            ' The radio-only flag shown in the trace and event also becomes True when the
            ' message's own routing flag equals Globals.strHFOnlyFlag. SaveNewMessage below
            ' receives blnRadioOnlyRequest itself.
            If objMessageInbound.RoutingFlag = Globals.strHFOnlyFlag Then
                blnRadioOnlyFlagRead = True
            End If

            objMessageTrace.WriteTraceRecord(objMessageInbound.MessageIdRMS, "ReceiveMessage",
                                             "Receive message from " & strRemoteBaseCallsign &
                " RadioRequest=" & blnRadioNetworkRequest.ToString & ", RadioOnly=" & blnRadioOnlyFlagRead.ToString,
                                             objMessageInbound.RMSOriginator, GetMidRMS(objMessageInbound.MessageIdRMS), "",
                                              objMessageInbound.Subject, objMessageInbound.Sender.RadioAddress,
                                              objMessageInbound.UncompressedSize, objMessageInbound.CompressedSize)
            ReportEvent("MessageReceived", objMessageInbound.MessageIdRMS, strRemoteBaseCallsign, objMessageInbound.RMSPath,
                        GetMidRMS(objMessageInbound.MessageIdRMS), "Receive from=" & strRemoteBaseCallsign &
                        " Sender=" & objMessageInbound.Sender.RadioAddress & " RadioRequest=" & blnRadioNetworkRequest.ToString &
                        ", RadioOnly=" & blnRadioOnlyFlagRead.ToString & " Subject=" & objMessageInbound.Subject)


            ' Save the message in the database

            strResponse = objMessageInbound.SaveNewMessage(True, blnRadioNetworkRequest, blnRadioOnlyRequest, blnLocalUserHold, False, blnLocalUserHold)
            ' A non-empty string from SaveNewMessage is an error text and is sent to the peer as
            ' the disconnect reason.
            If strResponse <> "" Then
                ErrorDisconnect(strResponse)
                Exit Sub
            End If

            ' Get the next bytes 

            intInboundProposalIndex += 1                                              ' Increment to the next proposal
            intInboundMessageCount -= 1
            IncrementReceivedByteCount(objMessageInbound.CompressedSize)
            intInboundMessagesPosted += 1
            objMessageInbound = New LocalMessage                                      ' Create a new message object
            ' At zero the batch is done: the posted counter restarts and the session turns around
            ' to offer this station's pending messages.
            If intInboundMessageCount = 0 Then                                       ' Sending ends when the last message is sent
                intInboundMessagesPosted = 0
                NewState(LocalConnection.States.SendingB2Proposal)                        ' State becomes SendingB2Proposal
                B2OutboundProposal()                                                  ' Start sending proposals

            ElseIf intInboundProposalIndex > 0 Then
                ' The index now points at the next accepted proposal. For example, after the first
                ' of three messages the index is 2 and intInboundMessageCount is 2.
                objProposal = cllInboundMessageIDs(intInboundProposalIndex)               ' Get the proposal pointed to by intInboundProposalIndex
                objMessageInbound.MessageIdRMS = objProposal.msgID
                objMessageInbound.intUncompressedSize = objProposal.uncompressedSize
                objMessageInbound.SetInputPartialMessage("B2MessageInbound")

            End If

        ElseIf intResponse = 2 Then
            ' FlushDataBlock's result is stored back, so once it returns False no further blocks
            ' are written for this message.
            If objMessageInbound.blnWritePartial Then
                objMessageInbound.blnWritePartial = objMessageInbound.FlushDataBlock(objMessageInbound.MessageIdRMS)
            End If
        ElseIf intResponse = 3 Then                                               ' 3 indicates that a partial file should be injected
            ' Recorded so that the later decompression log lines say saved partial data was used.
            blnUsedPartial = True
            intOffset = objMessageInbound.InjectPartialMessage
            ' A positive return is the size injected; otherwise the saved partial file is deleted
            ' and the link dropped.
            If intOffset > 0 Then
                objMessageTrace.WriteTraceRecord(objMessageInbound.MessageIdRMS, "PartialMsgInject",
                                                   "Injected partial message.  Size = " & intOffset.ToString, "", "", "", "", "", 0, 0)
                RoutingLog("[LocalConnection] Injected partial message for " & objMessageInbound.MessageIdRMS & "  Size = " & intOffset.ToString, False)
            Else
                RoutingLog("[LocalConnection] Error injecting partial message.  Deleting partial message file: " & objMessageInbound.MessageIdRMS, False)
                objMessageTrace.WriteTraceRecord(objMessageInbound.MessageIdRMS, "PartialMsgInjectError", "Partial message injection error", "", "", "", "", "", 0, 0)
                DeletePartialMessage(objMessageInbound.MessageIdRMS)
                Dim strMsg As String = "Unexpected result from inserting partial recovery message" & vbCr
                ErrorDisconnect(strMsg)
            End If
        ElseIf intResponse < 0 Then                                               ' Otherwise, we have a fatal error 
            ErrorDisconnect("[111] RMS Relay Protocol error receiving B2 message: " & intResponse.ToString)
            Exception("[LocalConnection:B2MessageInbound] Error receiving B2 message: " & intResponse.ToString, False)
        End If

    End Sub
    ''' <summary>
    ''' Offers up to five pending outbound messages as FC lines, then sends F&gt; with their
    ''' checksum and waits for the FS answer in ReceivingB2Acceptance. PM lines go out once, before
    ''' the first proposals, when the SID asked for them. With nothing to propose it sends FF to
    ''' hand over the turn. If the peer's last line was itself FF, it sends FQ and disconnects
    ''' instead, so two idle sides end the session.
    ''' </summary>
    Private Sub B2OutboundProposal()

        Dim strProposal As String
        Dim intCount As Integer  ' Number of messages to propose

        Dim strStage As String = "Starting"

        Try

            strStage = "Get message count"
            intCount = cllOutboundMessages.Count                                      ' Get the number of messages to send 
            intCheckSum = 0
            ' Integer used as a condition: any non-zero count is True.
            If intCount Then

                ' Start with unsent message lines

                If blnSendPMlines And Not cllOutboundMessages Is Nothing And Not blnSentPMlines Then
                    ' Errors while building or sending the PM list are only logged. blnSentPMlines
                    ' is set either way, so the attempt is not repeated.
                    strStage = "Generate PM list"
                    Try
                        Dim lstList As List(Of String) = GeneratePMList(cllOutboundMessages)
                        strStage = "Send each PM line"
                        If Not lstList Is Nothing Then
                            For Each strLine As String In lstList
                                Send(strLine, True)
                            Next
                        End If
                    Catch
                        Exception("[LocalConnection.B2OutboundProposal] exception sending PM lines " & Err.Description, False)
                    End Try
                    blnSentPMlines = True
                End If

                strStage = "Send FC for pending messages 1"
                ' The cap of five is shared with B2Acceptance and B2ConfirmSentMessages, which
                ' assume that proposal n is message n.
                If intCount > 5 Then intCount = 5
                For intIndex As Integer = 1 To intCount
                    strStage = "Send FC for pending messages 2"
                    ' Removing an unproposable message below shortens the collection, so the bound
                    ' is rechecked against the live count on each pass.
                    If intIndex > cllOutboundMessages.Count Then Exit For
                    Dim lmsMessage As LocalMessage = cllOutboundMessages(intIndex)
                    If lmsMessage Is Nothing Then
                        NewState(LocalConnection.States.B2Commands)
                        Send("FF", True)
                    End If
                    strStage = "Send FC for pending messages 3"
                    ' Radio-network peers get proposals carrying the message's RMS destination and
                    ' routing flag, when this station is a radio network or the caller requested
                    ' one. All other peers get plain proposals.
                    If (enmLocalConnectionType = ConnectionType.RadioNetwork Or enmLocalConnectionType = ConnectionType.RadioNetworkAndInternet) And
                    (RadioNetwork() Or blnRadioNetworkRequest) Then
                        strProposal = lmsMessage.B2Proposal(lmsMessage.RMSDestination, lmsMessage.RoutingFlag)
                    Else
                        strProposal = lmsMessage.B2Proposal("", "")
                    End If
                    strStage = "Accumulate checksum"
                    ' An empty proposal means the message cannot be offered. It is marked
                    ' delivered for every handled callsign and removed, and the index steps back
                    ' so the message that moves into this position is considered next.
                    If strProposal <> "" Then
                        For Each strChar As Char In strProposal              ' Get the checksum
                            intCheckSum += Asc(strChar)
                        Next
                        intCheckSum += 13                                       ' Plus the ASCII value for the CR that terminates every line
                        Send(strProposal, True)
                    Else
                        strStage = "Mark message delivered"
                        For Each strCallsign As String In aryUsersHandled
                            objLocalDatabase.Delivered(lmsMessage.MessageId, strCallsign, strLoginCallsign, DeliveredVia, False)
                        Next
                        cllOutboundMessages.Remove(intIndex)
                        intIndex -= 1
                    End If
                Next

                ' End the proposal with the checksum

                If intCheckSum <> 0 Then
                    strStage = "Send checksum"
                    ' Example: a running sum of 4660 becomes -4660, whose low byte is 204, sent as
                    ' CC. Right("0" & ..., 2) pads a one-digit value such as A to 0A.
                    intCheckSum = -intCheckSum                                        ' System requires negative values
                    Dim strCheckSum As String = Right("0" & Hex(intCheckSum And 255), 2)
                    ' The state changes before F> is sent so that the FS answer is routed to
                    ' B2Acceptance.
                    NewState(LocalConnection.States.ReceivingB2Acceptance)          ' Switch states
                    Send("F> " & strCheckSum, True)                               ' Send the checksum

                ElseIf strLastCommand.StartsWith("FF") Then
                    strStage = "No messages to send. Send FQ"
                    NewState(LocalConnection.States.B2Commands)         ' State is B2Commands-waiting for a call for proposals or acceptances
                    Send("FQ", True)                                      ' Send an FQ
                    ' Ending on FQ counts as a complete connection for Close's relay-forwarding
                    ' note; Disconnect uses its default 5000 ms interval.
                    blnCompleteConnection = True
                    Disconnect("Sent FQ 1")

                Else
                    strStage = "No messages to send.  Send FF"
                    NewState(LocalConnection.States.B2Commands)         ' State is B2Commands-waiting for a call for proposals or acceptances
                    Send("FF", True)                                      ' Send an FF if we didn't send any data

                End If

            Else  ' No messages to send

                ' Uses the same turn-taking as above when there were no messages at all: the
                ' peer's FF is answered with FQ and the session ends; otherwise FF is sent.
                If strLastCommand.StartsWith("FF") Then
                    strStage = "Received FF"
                    NewState(LocalConnection.States.B2Commands) ' State is B2Commands-waiting for a call for proposals or acceptances
                    Send("FQ", True)
                    blnCompleteConnection = True
                    Disconnect("Sent FQ 2")
                Else
                    strStage = "No messages to send last"
                    NewState(LocalConnection.States.B2Commands) ' State is B2Commands-waiting for a call for proposals or acceptances
                    Send("FF", True)
                End If

            End If

        Catch ex As Exception
            Exception("[LocalConnection.B2OutboundProposal] (" & strStage & ") " & Err.Description, False)
            Exception("[LocalConnection.B2OutboundProposal] " & sbdLog.ToString, False)
            ErrorDisconnect("[113] RMS Relay Error creating a message proposal (" & strStage & ") " & Err.Description)

        End Try

    End Sub
    ''' <summary>
    ''' Normalises a login callsign and, if it is usable, makes it this session's identity. A
    ''' leading dot is removed, and only in that case is the text uppercased and trimmed. An
    ''' eight-character call ending in R, T or L without a dash gains one, and any -R, -L or -T
    ''' suffix is cut off together with the text after it. Returns False after ErrorDisconnect when
    ''' the result is under three characters or fails IsValidCallsign. On success it seeds
    ''' aryUsersHandled and reads whether a secure login is required.
    ''' </summary>
    Private Function CallsignLogin(ByVal strText As String) As Boolean

        Dim intPosition As Integer
        Dim strLastChar As String

        If strText.StartsWith(".") Then                                           ' Filter out any leading dot
            strText = strText.Substring(1).ToUpper.Trim
        End If

        ' Example: XX9XXXXR becomes XX9XXXX-R, which the -R check below then cuts back to XX9XXXX.
        ' A dash already present leaves the text alone.
        If strText.Length = 8 And Not strText.Contains("-") Then
            strLastChar = strText(7)
            If strLastChar = "R" Or strLastChar = "T" Or strLastChar = "L" Then
                strText = strText.Substring(0, 7) & "-" & strLastChar
            End If
        End If

        ' Each search cuts at the first match, dropping the suffix and anything after it. -R and
        ' -T are logged as radio-only calls, -L as a local-database call.
        intPosition = strText.IndexOf("-R")
        If intPosition <> -1 Then
            RoutingLog("Received incoming radio-only call from " & strText, False)
            strText = strText.Substring(0, intPosition)
        End If

        intPosition = strText.IndexOf("-L")
        If intPosition <> -1 Then
            RoutingLog("Received incoming local-database call from " & strText, False)
            strText = strText.Substring(0, intPosition)
        End If

        intPosition = strText.IndexOf("-T")
        If intPosition <> -1 Then
            RoutingLog("Received incoming radio-only call from " & strText, False)
            strText = strText.Substring(0, intPosition)
        End If

        If strText.Length < 3 Then                                                'If the callsign is less than 3 characters, drop the connection
            ErrorDisconnect("RMS Relay Callsign required")
            Return False
        Else
            strLoginCallsign = strText
            strRemoteBaseCallsign = GetBaseCallsign(strLoginCallsign)
            ' The list is rebuilt on every callsign login. UpdateLocalUsersTable always returns
            ' True here, because the length was checked above.
            aryUsersHandled.Clear()           ' Clear the user load list.  Start with the login callsign
            If UpdateLocalUsersTable(strLoginCallsign, blnAutoAddLocalUsers) And Not aryUsersHandled.Contains(strLoginCallsign) Then
                aryUsersHandled.Add(strLoginCallsign)
            End If
        End If

        ' Validity is checked only after the users table and the handled list have already been
        ' updated with the callsign.
        If IsValidCallsign(strLoginCallsign) Then
            blnSecureLoginRequired = objLocalDatabase.IsSecureLogin(strLoginCallsign)
            ' Queues the connection id and callsign, joined by |, for the connections display.
            queUpdateConnectionsDisplay.Enqueue(strConnectionId & "|" & strLoginCallsign)
            Return True
        Else
            ErrorDisconnect("RMS Relay Unable to complete login. Invalid callsign: " & strLoginCallsign)
            Return False
        End If

    End Function
    ''' <summary>
    ''' Entry point for raw bytes from the TCPConnection: it updates dttLastIO and routes the data
    ''' by state. Text is assembled into CR-terminated lines in a buffer kept across calls, so a
    ''' line split over several reads is still handled as one command.
    ''' </summary>
    Public Sub ChannelInput(ByVal bytInputArray As Byte())    ' Data to process

        ' A Static local in an instance method lasts for the life of this object, which lets a
        ' partial line wait for the next chunk.
        Static sbdBuffer As New StringBuilder

        dttLastIO = Now                                                           ' Note the time
        ' In Callsign state the whole chunk is taken as one line and the line buffer is bypassed.
        ' CRs become spaces, so a chunk holding several CR-separated words reaches
        ' ProtocolCommands as one multi-token line and is treated as an extended login.
        If enmState = LocalConnection.States.Callsign Then                       ' In the first state, get the entire CR terminated callsign line
            Dim strCommand As String = GetString(bytInputArray, 0, -1)
            strCommand = strCommand.Replace(vbCr, " ").Trim
            ProtocolCommands(strCommand)

        Else
            For Each bytByte As Byte In bytInputArray                             ' Examine each byte from the stream

                ' The state is checked per byte, so when the last byte of the final message moves
                ' the state on, the rest of the same chunk is parsed as text lines.
                If enmState = LocalConnection.States.ReceivingB2Messages Then    ' In B2Message mode, handle things differently
                    If Not blnSuspend Then B2MessageInbound(bytByte)

                Else
                    Select Case bytByte
                        ' NUL and LF bytes are dropped, so CR/LF line endings still give one
                        ' command per line.
                        Case 0                                                    ' Sometimes we get a trailing block count.
                        Case 10                                                   ' Skip LFs.  Some users send CR/LF combination.
                        Case 13                                                   ' CRs terminate lines or commands
                            If Not blnSuspend Then
                                ProtocolCommands(sbdBuffer.ToString)
                            End If
                            ' The buffer is cleared even while input is suspended, so stale text
                            ' never joins the next line.
                            sbdBuffer.Length = 0                              ' Start accumulating the next line
                        Case Else
                            sbdBuffer.Append(Chr(bytByte))                       ' Accumulate the next byte
                    End Select
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Final teardown when the link closes. It logs the end, stops the timer, blocks further input
    ''' and writes the whole session log to the user session log. It then reports a good relay
    ''' connection when warranted, clears the log, and undoes the HF connection count taken in the
    ''' constructor.
    ''' </summary>
    Public Sub Close(ByVal strCloseCaller As String)

        UserSessionLog("Session closed by " & strCloseCaller)              ' Log it
        RoutingLog("Closing incoming connection to " & strLoginCallsign, False)
        EventLog("", "LogOff", "Closing incoming connection to " & strLoginCallsign, "", strLoginCallsign, "", "", "", 0, 0)
        tmrProtocol.Stop()
        blnSuspend = True                                                         ' Stop all additional end processing
        SessionLog("*** Disconnected from RMS Relay")
        UserSessionLog(sbdLog.ToString)                                        ' Log the session

        ' Note a good connection for relay forwarding
        If blnRelayForwarding And blnCompleteConnection Then
            objRouting.NoteGoodConnection(strLoginCallsign, True)
        End If

        sbdLog.Length = 0
        If blnHFcall Then DecrementHFconnections()

    End Sub
    ''' <summary>
    ''' The prompt is the site callsign followed by RMS Relay &gt;, ended with a CR and echoed into
    ''' the session log.
    ''' </summary>
    Private Sub CommandPrompt()

        Send(strSiteCallsign & " RMS Relay >", True)                      ' Send a prompt for the next command

    End Sub
    ''' <summary>
    ''' KM command: marks every pending message of this session delivered for the login callsign and
    ''' reports each one. It then empties cllOutboundMessages and sends a summary using the count
    ''' taken before the clear.
    ''' </summary>
    Private Sub DeleteMyMessages()

        Dim intCount As Integer = 0
        intCount = cllOutboundMessages.Count

        ' Delete the pending messages

        For Each objMessage As LocalMessage In cllOutboundMessages
            objLocalDatabase.Delivered(objMessage.MessageId, strLoginCallsign, strLoginCallsign, DeliveredVia, False)
            Send(objMessage.MessageId & " completed...", True)
            CommandPrompt()
        Next

        cllOutboundMessages.Clear()                                               ' Start with an empty collection

        ' Example: three messages produce 3 Messages have been deleted..., one produces the
        ' singular form, and none produces No message was found....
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
    ''' Sets blnDisconnect, which stops the login-timeout checks, and asks the parent TCPConnection
    ''' to drop the link, passing intDisconnectInterval (5000 by default) on to DisconnectFromUser.
    ''' </summary>
    Public Sub Disconnect(ByVal strReason As String, Optional intDisconnectInterval As Integer = 5000)

        blnDisconnect = True

        objTCPConnection.DisconnectFromUser(intDisconnectInterval)

    End Sub
    ''' <summary>
    ''' Ends the session after an error. It logs the reason to both logs, stops the timer, and
    ''' blocks input so no queued line runs. It sends the reason to the user, prefixed with *** and
    ''' followed by the remote host. It then disconnects and restarts the timer, whose ticks now
    ''' only re-arm because blnDisconnect is set.
    ''' </summary>
    Public Sub ErrorDisconnect(ByVal strErrorMessage As String, Optional intDisconnectInterval As Integer = 5000)

        UserSessionLog("Error disconnect: " & strErrorMessage)                           ' Log the error
        RoutingLog("Error disconnect of incoming call: " & strErrorMessage, False)
        tmrProtocol.Stop()
        blnSuspend = True                                                                ' Stop all additional end processing
        Dim strMsg As String = "*** " & strErrorMessage & " - Disconnecting (" & strRemoteHost & ")"
        UserSessionLog(strMsg)
        SessionLog(strMsg)
        ' Sent without blnLog, since the same text was already added to sbdLog just above.
        Send(strMsg)
        Disconnect("Error: " & strErrorMessage, intDisconnectInterval)
        tmrProtocol.Start()

    End Sub
    ''' <summary>
    ''' Handles a callsign line with extra tokens; the first token is normalised as in
    ''' CallsignLogin. Two tokens mean callsign and server callsign and start a secure-server
    ''' challenge. Four tokens mean callsign, password, TELPAC and server callsign, and log in
    ''' directly. MARS callsigns may use either the MARS or the ham password, others only the ham
    ''' password. Any other token count, a wrong password or a missing TELPAC keyword ends the
    ''' session.
    ''' </summary>
    Private Sub ExtendedLogin(ByVal strLoginTokens() As String)

        Dim intLocation As Integer
        Dim blnMARSCallsign As Boolean

        Try

            ' Get the callsign

            Dim strCallsign As String = strLoginTokens(0)

            ' Same eight-character suffix rule as CallsignLogin. The cuts below use > 0, so a
            ' suffix at position 0 is kept, and CallsignLogin then applies its own cuts again.
            If strCallsign.Length = 8 And Not strCallsign.Contains("-") Then
                Dim strLastChar As String = strCallsign(7)
                If strLastChar = "R" Or strLastChar = "T" Or strLastChar = "L" Then
                    strCallsign = strCallsign.Substring(0, 7) & "-" & strLastChar
                End If
            End If

            intLocation = strCallsign.IndexOf("-R")
            If intLocation > 0 Then strCallsign = strCallsign.Substring(0, intLocation)
            intLocation = strCallsign.IndexOf("-T")
            If intLocation > 0 Then strCallsign = strCallsign.Substring(0, intLocation)
            intLocation = strCallsign.IndexOf("-L")
            If intLocation > 0 Then strCallsign = strCallsign.Substring(0, intLocation)

            ' CallsignLogin has already called ErrorDisconnect when it returns False.
            If Not CallsignLogin(strCallsign) Then Exit Sub                                  ' Get the callsign or indicate an error

            ' OK, we have a valid callsign. Now check the password

            blnMARS = objWL2KInterop.IsValidMARSCallsign(strLoginCallsign)

            If blnMARS Then
                If strLoginTokens.Length = 4 Then
                    If strLoginTokens(1).ToUpper = strMARSPassword Or strLoginTokens(1).ToUpper = strHamPassword Then  ' This is a Telpac call
                        If strLoginTokens(2).ToUpper = "TELPAC" Then
                            blnTelpac = True
                            strServerCallsign = strLoginTokens(3)
                            ' A four-token login skips the password prompt and goes straight to
                            ' ASCIICommands.
                            NewState(LocalConnection.States.ASCIICommands)
                        Else
                            ErrorDisconnect("[116] RMS Relay Invalid server indicator")
                            Exit Sub
                        End If
                    Else
                        ErrorDisconnect("[117] RMS Relay Password does not match")
                        Exit Sub
                    End If
                ElseIf strLoginTokens.Length = 2 Then
                    strServerCallsign = strLoginTokens(1)
                    ' Format pads the number to ten digits and Substring(2) keeps the last eight.
                    ' Example: 1234567 gives 0001234567 and then 01234567.
                    Dim intHash As Integer = 100000000 * Rnd(1)             ' Get an eight digit challenge
                    strChallengePhrase = Format(intHash, "0000000000").Substring(2)
                    Dim strChallenge As String = ";SQ: " & strChallengePhrase
                    Send(strChallenge, True)
                    UserSessionLog("Secure Server Login for " & strServerCallsign & " Challenge: " & strChallenge)
                    ' SecureServerLogin then expects a ;SR: line answering this challenge.
                    NewState(LocalConnection.States.SecureServerLogin)
                Else
                    ErrorDisconnect("[118] RMS Relay Invalid extended login")
                    Exit Sub
                End If
            Else
                If strLoginTokens.Length = 4 Then
                    If strLoginTokens(1).ToUpper = strHamPassword Then  ' This is a Telpac call
                        If strLoginTokens(2).ToUpper = "TELPAC" Then
                            blnTelpac = True
                            strServerCallsign = strLoginTokens(3)
                            NewState(LocalConnection.States.ASCIICommands)
                        Else
                            ErrorDisconnect("[119] RMS Relay Invalid server indicator")
                            Exit Sub
                        End If
                    Else
                        ErrorDisconnect("RMS Relay Password does not match")
                        Exit Sub
                    End If
                ElseIf strLoginTokens.Length = 2 Then
                    strServerCallsign = strLoginTokens(1)
                    Dim intHash As Integer = 100000000 * Rnd(1)             ' Get an eight digit challenge
                    strChallengePhrase = Format(intHash, "0000000000").Substring(2)
                    Dim strChallenge As String = ";SQ: " & strChallengePhrase
                    Send(strChallenge, True)
                    NewState(LocalConnection.States.SecureServerLogin)
                Else
                    ErrorDisconnect("[120] RMS Relay Invalid extended login")
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            Exception("[LocalConnection.ExtendedLogin] " & Err.Description, False)
            ErrorDisconnect("[121] RMS Relay Error processing the login string")
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds cllOutboundMessages from the database for all callsigns in aryUsersHandled. The
    ''' exception is a radio-network node serving a radio-network request that wants radio-network
    ''' traffic, where the routed variant fills the list instead. MIDs that cannot be loaded are
    ''' removed from the database.
    ''' </summary>
    Private Sub GetPendingOutboundMessages()

        If RadioNetworkNode() And blnRadioNetworkRequest And blnSendRadioNetworkMessages Then
            GetPendingOutboundMessagesRadioNetwork()
            Return
        End If

        ' Load up messages for any address owned by this user

        Dim lmsMessage As LocalMessage
        cllOutboundMessages.Clear()                                               ' Start with an empty collection

        ' The SortedList's values are MIDs; the Contains check keeps one copy per MID.
        Dim srlMIdHandled As SortedList = objLocalDatabase.GetPendingMessageIdList(aryUsersHandled, blnClientConnection)                                               ' Get the MIDs for the messages that the user need to pick up

        ' Go through the list of message IDs.

        For Each strMid As String In srlMIdHandled.Values

            ' Load up each message

            If Not cllOutboundMessages.Contains(strMid) Then
                lmsMessage = New LocalMessage
                If lmsMessage.GetMessage(strMid) Then
                    cllOutboundMessages.Add(lmsMessage, strMid)
                Else
                    objLocalDatabase.RemoveMessage(strMid, False)
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Fills cllOutboundMessages for a radio-network peer. It records the caller as a reachable RMS
    ''' and loads every pending radio-network message. It then keeps only those whose MID names
    ''' another RMS and for which objRouting agrees that the connected caller should carry them.
    ''' </summary>
    Private Sub GetPendingOutboundMessagesRadioNetwork()

        Dim cllMessages As New Collection
        Dim strMid As String
        Dim strRMS As String
        Dim blnAutoForward As Boolean = False

        ' Load up messages for any address owned by this user

        Dim lmsMessage As LocalMessage
        RecordRechableRMS(strLoginCallsign, True, "Received incoming connection")

        Dim srlMidsHandled As SortedList = objLocalDatabase.GetPendingMessageIdListRadioNetwork()                                  ' Get the MIDs for the messages that the user need to pick up

        ' Go through the list of message IDs.

        For Each strMid In srlMidsHandled.Values

            ' Load up each message

            If Not cllMessages.Contains(strMid) Then
                lmsMessage = New LocalMessage
                If lmsMessage.GetMessage(strMid) Then
                    cllMessages.Add(lmsMessage, strMid)
                Else
                    objLocalDatabase.RemoveMessage(strMid, False)
                End If
            End If
        Next

        ' the messages have been loaded into cllMessages
        ' we need to remove the ones that shouldn't go to this forwarder

        ' Now clear the output messages before loading the ones that we want

        cllOutboundMessages.Clear()

        ' Populate the list

        For intIndex As Integer = 1 To cllMessages.Count
            lmsMessage = cllMessages(intIndex)
            strMid = lmsMessage.MessageIdRMS
            ' GetMidRMS yields the RMS part of the MID. An empty result, or this site's own
            ' callsign, keeps the message off this connection.
            strRMS = GetMidRMS(strMid)

            ' Don't send the message to a RMS if the message is addressed to a known RMS or this RMS
            ' If not send the message to the first RMS that it can be sent to.

            If strRMS <> "" And strRMS <> strSiteCallsign Then

                ' The message might be deliverable through this RMS

                Dim lstRoute As List(Of RoutingLib.BlockClass) = RMSPathToList(lmsMessage.RMSPath)
                blnAutoForward = lmsMessage.AutoForward
                Dim lstReject As List(Of RoutingLib.BlockClass) = UnreachableRMSList(True)

                ' Routing decisions are made under objPropagationLock, so they do not interleave
                ' with other code holding the same lock.
                SyncLock objPropagationLock
                    ' A True answer admits the message. The decision receives the message's RMS
                    ' path, auto-forward flag and compressed size, plus the unreachable list.
                    If objRouting.UseConnectedRMS(strLoginCallsign, strSiteCallsign, strRMS, blnAutoForward, lmsMessage.CompressedSize, -1, lstRoute, lstReject) Then
                        cllOutboundMessages.Add(lmsMessage, strMid)
                        RoutingLog("Send message " & strMid & " for " & strRMS & " through connected RMS " & strLoginCallsign, False)
                    End If
                End SyncLock

            End If

        Next intIndex

    End Sub
    ''' <summary>
    ''' Builds a SELECT of MessageId rows for the handled callsigns, each quoted through StringToSQL
    ''' and joined with OR. Example with one callsign XX9XX: the loop yields Callsign='XX9XX' OR,
    ''' the last four characters (the space, OR and space) are cut, and the Forwarded and ORDER BY
    ''' clauses are appended.
    ''' </summary>
    Private Function GetRequestedAddresses() As String

        Dim sbdCommand As New StringBuilder

        sbdCommand.Append("SELECT MessageId FROM Outbound WHERE ")
        For Each strCallsign As String In aryUsersHandled
            sbdCommand.Append("Callsign='" & StringToSQL(strCallsign) & "' OR ")
        Next
        Dim strSQLcomand As String = sbdCommand.ToString
        strSQLcomand = strSQLcomand.Substring(0, strSQLcomand.Length - 4) & " AND Forwarded='' ORDER BY Precedence DESC, CSize ASC"
        Return strSQLcomand

    End Function
    ''' <summary>
    ''' LM command: lists each message in cllOutboundMessages on one line with ID, formatted date,
    ''' body length, sender and subject. The caller refreshes the list from the database just
    ''' before.
    ''' </summary>
    Private Sub ListPendingMessages()

        Try

            ' Load up messages for any address owned by this user

            Dim sbdMessage As New StringBuilder()                                 ' Create the message for all pending 

            If cllOutboundMessages.Count > 0 Then
                For Each objMessage As LocalMessage In cllOutboundMessages
                    objMessage.DecodeMime()                                       ' Get the subject
                    sbdMessage.Append(objMessage.MessageId & " " & FormatDate(objMessage.MessageDate, False) & " " &
                                      objMessage.Body.Length.ToString & " " & objMessage.Sender.RadioAddress & " " & objMessage.Subject & vbCr)
                Next
            Else
                sbdMessage.Append("No messages pending...")
            End If

            Send(sbdMessage.ToString, True)                                             ' Send the list
            CommandPrompt()                                                             ' Prompt for the next command

        Catch ex As Exception
            Exception("[LocalConnection.ListPendingMessages] " & Err.Description, False)
            Exception("[LocalConnection.ListPendingMessages] " & sbdLog.ToString, False)
            ErrorDisconnect("[122] RMS Relay List pending message processing error")

        End Try

    End Sub
    ''' <summary>
    ''' Each call counts as one message plus its bytes. Callers pass the compressed size for B2
    ''' traffic and the DisplayFormat length for posted text.
    ''' </summary>
    Public Sub IncrementReceivedByteCount(ByVal intBytes As Integer)

        intReceivedMessageCount += 1                                              ' Add 1 to the count of inbound messages
        intReceivedByteCount += intBytes

    End Sub
    ''' <summary>
    ''' Called once per message sent, so each call adds one to the message count as well as adding
    ''' the bytes.
    ''' </summary>
    Public Sub IncrementSentByteCount(ByVal intBytes As Integer)

        intSentMessageCount += 1                                                  ' Add 1 to the count of sent messages
        intSentByteCount += intBytes

    End Sub
    ''' <summary>
    ''' K command: the second token is the MID. ProtocolCommands only passes trimmed lines starting
    ''' with K and a space, so that token exists. A matching pending message is marked delivered,
    ''' removed by key and acknowledged; otherwise not found is sent.
    ''' </summary>
    Private Sub MessageDelivered(ByVal strCommand As String)

        Dim strParts() As String
        strParts = strCommand.Split(" "c)

        Try

            For Each objMessage As LocalMessage In cllOutboundMessages
                If objMessage.MessageId = strParts(1) Then
                    objLocalDatabase.Delivered(strParts(1), strLoginCallsign, strLoginCallsign, DeliveredVia, False)
                    cllOutboundMessages.Remove(strParts(1))
                    Send(strParts(1) & " completed...", True)
                    RoutingLog("Delivered through incoming connection msg " & objMessage.MessageId & " to " & strLoginCallsign, False)
                    ' Leaving right after Remove keeps the For Each from continuing over the
                    ' changed collection.
                    Exit Sub
                End If
            Next
            Send(strParts(1) & " not found...", True)

        Catch
            Exception("[LocalConnection.MessageDelivered] " & Err.Description, False)
            Send(strParts(1) & " not found...", True)

        End Try

    End Sub
    ''' <summary>
    ''' Returns Radio when the link is HF or either radio request flag is set. Every delivery this
    ''' class records uses this value.
    ''' </summary>
    Private Overloads Function DeliveredVia() As MessageDeliveryMethod

        If blnHF Or blnRadioOnlyRequest Or blnRadioNetworkRequest Then
            Return MessageDeliveryMethod.Radio
        Else
            Return MessageDeliveryMethod.Telnet
        End If

    End Function
    ''' <summary>
    ''' Changes state and runs entry actions only when the state differs, so re-entering the current
    ''' state does nothing. Entering Callsign starts the login deadline, Subject clears the subject,
    ''' and Body starts a fresh body with a leading CRLF. The first entry into ASCIICommands sends
    ''' the banner, the SID and an optional challenge.
    ''' </summary>
    Private Sub NewState(ByVal enmNewState As States)

        If enmState <> enmNewState Then
            enmState = enmNewState
            If intLoggingLevel = 2 Then SessionLog("New state: " & enmState.ToString)
            Select Case enmState
                Case States.Callsign
                    dttLoginTimer = Now.AddSeconds(60)                               ' Login time limit
                Case LocalConnection.States.ASCIICommands
                    ' A Static local in an instance method is kept per object, so the banner goes
                    ' out only the first time. Returning here after PostMessage sends nothing
                    ' again.
                    Static blnMultiplePO As Boolean
                    If blnMultiplePO = True Then Exit Select
                    blnMultiplePO = True

                    If blnTelpac Then Send("Winlink 2000 Telnet Logon OK", True)     ' Send a normal TELPAC response
                    If enmOperatingMode = Globals.OperatingMode.PostOffice Then
                        Send("Network post office.  Messages will be stored locally for pickup by the recipient.", True)
                    ElseIf blnRadioNetworkRequest Then
                        If blnRadioOnlyRequest Then
                            Send("This is a radio network hub. Messages will be forwarded to the recipient via HF radio.", True)
                        Else
                            Send("Message will be sent to a CMS through the Internet and also forwarded to the recipient via HF radio.", True)
                        End If
                    ElseIf enmOperatingMode = Globals.OperatingMode.RadioOnlyIfNoInternet And Not InternetAvailable(15) Then  ' See if we can make a connection
                        ' In RadioOnlyIfNoInternet mode, when InternetAvailable(15) is False, the
                        ' caller is told to use another RMS and is disconnected with a 1000 ms
                        ' interval.
                        ErrorDisconnect("RMS Relay No CMS connection is currently available.  Please connect to some other RMS.", 1000) ' Generate a connection to another RMS
                        RoutingLog("Rejecting connection from " & strLoginCallsign & ", because there is no Internet connection available.", True)
                        objMessageTrace.WriteTraceRecord("", "NoCMS", "Rejecting connection from " & strLoginCallsign & ", because there is no Internet connection available.",
                                                         strLoginCallsign, "", "", "", "", 0, 0)
                        ReportEvent("RejectNoCMS", "", strLoginCallsign, "", "", "")
                    ElseIf RadioNetwork() Then
                        Send("This is a radio network hub. Messages will be forwarded to the recipient via HF radio.", True)
                    ElseIf RadioNetworkNode() Then
                        Send("This is a radio/Internet network hub. Messages will be forwarded to the recipient via HF radio and through the Internet.", True)
                    ElseIf enmOperatingMode = Globals.OperatingMode.LocalStore Then
                        Send("This is a radio-only hub. Messages will not be sent through Internet.  Using the local " & strSiteCallsign & " database.", True)
                    ElseIf enmOperatingMode = Globals.OperatingMode.PostOffice Then
                        Send("This is a network post office. Messages will be stored in the local database.  Messages are not sent to the Winlink network.", True)
                    ElseIf Not InternetAvailable(15) Then
                        If ForwardToCMS() Then
                            Send("No CMS connection is currently available.  Messages will be forwarded via HF through another RMS.", True)
                        Else
                            Send("No CMS connection is currently available.  Messages will be held until the Internet connection is available and then forwarded.", True)
                        End If
                    Else
                        Send("Message will be sent to a CMS through the Internet and also forwarded to the recipient via HF radio.", True)
                    End If

                    Send(MakeOperatingModeComment(), True)                                 ' Send the operating mode comment

                    ' MakeIncomingSID's line follows the banner; the peer's own SID is read later
                    ' in ASCIICommands.
                    Send(MakeIncomingSID(), True)                                               ' Send the SID
                    queStatusDisplay.Enqueue("---")  ' Cause a status change and indicate no traffic
                    ' The challenge is taken from strCurrentChallenge, replacing anything
                    ' ExtendedLogin stored. A ;PQ: line is sent only when the callsign's database
                    ' entry requires secure login.
                    strChallengePhrase = strCurrentChallenge
                    If blnSecureLoginRequired Then Send(";PQ: " & strChallengePhrase, True)    ' Do a secure login
                    If strMinutesUsed <> "" Then Send(strMinutesUsed, True)          ' Send minutes used
                    CommandPrompt()

                Case States.Subject
                    strSubject = ""
                Case States.Body
                    If Not IsNothing(sbdBody) Then sbdBody = Nothing
                    sbdBody = New StringBuilder
                    sbdBody.Append(vbCrLf)

            End Select
        End If

    End Sub
    ''' <summary>
    ''' Timer tick. While the session is not disconnecting and is still in Callsign or Password, an
    ''' expired dttLoginTimer sends a timeout notice and disconnects. Password does not reset the
    ''' deadline, so the 60 seconds cover callsign and password together.
    ''' </summary>
    Private Sub OnSendTimer(ByVal source As Object, ByVal e As ElapsedEventArgs)     ' Check for termination of a connection

        If Not blnDisconnect Then                                                 ' Once we have disconnected, we are done with sending
            If enmState = States.Callsign Or enmState = States.Password Then ' Login timeout
                If dttLoginTimer < Now Then                                           ' Disconnect after the login timer expires
                    If strLoginCallsign = "" Then
                        Send("Login timeout...", True)
                        Disconnect("Login timeout 1")
                    Else
                        Send("Login timeout " & strLoginCallsign & "...", True)
                        Disconnect("Login timeout 2")
                    End If
                End If
            End If
        End If
        ' Re-armed on every tick, including after disconnection, because AutoReset is off.
        tmrProtocol.Start()                                                       ' Restart the timer
    End Sub
    ''' <summary>
    ''' Turns an FS answer into one Integer per proposal. Y or + give 0; N, R or - give -1; L, = or
    ''' E give -2; H gives -3; and digits after ! give a resume offset. Other characters, including
    ''' F, S and spaces, are ignored. Pending digits become an entry when the next code letter,
    ''' another ! or the end of the text arrives.
    ''' </summary>
    Private Function ParseAcceptance(ByVal strText As String) As Collection

        Try

            Dim colOutput As New Collection
            Dim sbdOffset As New StringBuilder

            For Each strChar As Char In strText
                Select Case strChar
                    Case "Y"c, "+"c
                        If sbdOffset.Length > 0 Then
                            colOutput.Add(CInt(sbdOffset.ToString))
                            sbdOffset.Length = 0
                        End If
                        colOutput.Add(0)                                              ' Accept for whole data block
                    Case "N"c, "R"c, "-"c
                        If sbdOffset.Length > 0 Then
                            colOutput.Add(CInt(sbdOffset.ToString))
                            sbdOffset.Length = 0
                        End If
                        colOutput.Add(-1)                                             ' Reject entirely
                    Case "H"c
                        If sbdOffset.Length > 0 Then
                            colOutput.Add(CInt(sbdOffset.ToString))
                            sbdOffset.Length = 0
                        End If
                        colOutput.Add(-3)                                             ' Hold entirely
                    Case "L"c, "="c, "E"c
                        If sbdOffset.Length > 0 Then
                            colOutput.Add(CInt(sbdOffset.ToString))
                            sbdOffset.Length = 0
                        End If
                        colOutput.Add(-2)                                             ' Received somewhere else
                    ' ! only flushes pending digits; the offset that follows becomes its own
                    ' entry, with no separate 0.
                    Case "!"c
                        If sbdOffset.Length > 0 Then
                            colOutput.Add(CInt(sbdOffset.ToString))
                        End If
                        sbdOffset.Length = 0                                          ' We will set a specific offset value here
                    Case "0"c To "9"c
                        sbdOffset.Append(strChar)
                End Select
            Next
            If sbdOffset.Length > 0 Then                                              ' Put the file offset in if any
                colOutput.Add(CInt(sbdOffset.ToString))
            End If
            Return colOutput

        Catch ex As Exception
            Exception("[LocalConnection.ParseAcceptance] " & Err.Description, False)
            Exception("[LocalConnection.ParseAcceptance] " & sbdLog.ToString, False)
            ErrorDisconnect("[123] RMS Relay Error processing an proposal acceptance: '" & strText & "'")
            ' Nothing is returned after ErrorDisconnect; B2Acceptance then fails on Count and
            ' reaches its own Catch.
            Return Nothing

        End Try

    End Function
    ''' <summary>
    ''' Reads the bracketed SID. Substrings identify the peer software and set the client type, the
    ''' connection type and which message sets to send; the last dash-separated field then picks the
    ''' protocol. Returns True for B2, for B2 without compression (C1) and for ASCII. The other
    ''' B-protocol and F-only forms are refused with ErrorDisconnect and False.
    ''' </summary>
    Private Function ParseInboundSID(ByVal strText As String) As Boolean

        Dim strParts() As String

        strText = strText.ToUpper

        ' Try to figure out who we are talking to and what protocol

        If strText.Contains("AIRMAIL") Then                                       ' Unknown loggin
            enmClientType = Globals.ClientType.Airmail
        ElseIf strText.Contains("PACLINK") Then                                   ' Unknown loggin
            enmClientType = Globals.ClientType.Paclink

        ElseIf strText.Contains("FBB") Then                                       ' Unknown loggin
            enmClientType = Globals.ClientType.FBB

        ElseIf strText.Contains("OUTPOST") Then                                   ' Unknown loggin
            enmClientType = Globals.ClientType.Outpost

        ElseIf strText.Contains("RMS EXPRESS") Then                               ' RMS Express
            enmClientType = Globals.ClientType.RMSExpress

        ElseIf strText.Contains("RMS RELAY RADIO NETWORK") Or strText.Contains("WL2K-RADIO_NETWORK") Then                                     ' RMS Relay Radio Network
            ' Radio network peers receive radio-network traffic instead of CMS traffic and are not
            ' treated as ordinary clients.
            enmClientType = Globals.ClientType.RadioNetwork
            blnSendCMSMessages = False
            blnSendRadioNetworkMessages = True
            blnClientConnection = False
            enmLocalConnectionType = Globals.ConnectionType.RadioNetwork

        ElseIf strText.Contains("RMS RELAY RADIO/INTERNET NETWORK") Or strText.Contains("WL2K-RADIO/INTERNET_NETWORK") Then                ' RMS Relay Radio/Internet Network
            enmClientType = Globals.ClientType.RadioNetworkAndInternet
            enmLocalConnectionType = Globals.ConnectionType.RadioNetworkAndInternet
            blnSendCMSMessages = True
            blnSendRadioNetworkMessages = True
            blnClientConnection = False

        ElseIf strText.Contains("RMS RELAY LOCAL STORE") Or strText.Contains("WL2K-LOCAL_STORE") Then                                      ' Radio-Only Relay
            enmClientType = Globals.ClientType.LocalStore
            enmLocalConnectionType = Globals.ConnectionType.LocalDatabase
            blnClientConnection = False

        ElseIf strText.Contains("RMS RELAY") Then                                 ' Radio-Only Relay
            ' Plain RMS RELAY is tested last because it is a substring of the three more specific
            ' markers above.
            enmClientType = Globals.ClientType.RMSRelay
            blnClientConnection = False

        Else
            enmClientType = Globals.ClientType.Unknown                            ' Don't know who this connects with

        End If

        blnSendPMlines = WantPMLines(strText)                                                          ' Find out if we are to send PM lines


        ' Applied after the client type, so it overrides the True set for radio/internet peers.
        If UploadThroughInternet() Then
            blnSendCMSMessages = False
        End If

        ' Check the protocol

        strParts = strText.Split("-"c)
        ' Example: [ABC-1.0-B2FHM$] splits on dashes, and the last field, B2FHM$], contains both
        ' B2 and F, selecting B2 with compression.
        Dim strProtocol As String = strParts(UBound(strParts))
        If strProtocol.IndexOf("B2") <> -1 And strProtocol.IndexOf("F") <> -1 Then  ' Use B2 protocol
            enmProtocol = Globals.Protocols.B2
            blnB2 = True
            Return True
        ElseIf strProtocol.IndexOf("C1") >= 0 And strProtocol.IndexOf("F") <> -1 Then  ' Use B2 protocol
            ' C1 with F keeps the B2 exchange but marks incoming data as uncompressed.
            enmProtocol = Globals.Protocols.B2
            blnB2 = True
            blnIncomingCompression = False
            Return True
        ElseIf strProtocol.IndexOf("B1") <> -1 And strProtocol.IndexOf("F") <> -1 Then  ' Use B2 protocol
            ErrorDisconnect("Use B2 protocol")
            Return False
        ElseIf strProtocol.IndexOf("B") <> -1 And strProtocol.IndexOf("F") <> -1 Then  ' Use B2 protocol
            ErrorDisconnect("Use B2 protocol")
            Return False
        ElseIf strProtocol.IndexOf("F") <> -1 Then                           ' Switch to B2 protocol
            ErrorDisconnect("Use B2 protocol")
            Return False
        Else                                                                 ' First state is next line
            ' With no F in the field, the session stays line-based.
            enmProtocol = Globals.Protocols.ASCII
            blnB2 = False
            Return True
        End If

    End Function
    ''' <summary>
    ''' Recognises operating-mode comment lines beginning with ; and sets the same client and
    ''' connection fields as the matching SID markers. Returns True only when a marker matched,
    ''' leaving everything unchanged otherwise.
    ''' </summary>
    Private Function ParseInboundOperatingMode(ByVal strText As String) As Boolean

        Dim blnValidOperatingMode As Boolean = False
        Dim strParts() As String

        ' Try to figure out who we are talking to and what protocol

        strText = strText.ToUpper

        ' StartsWith is case-sensitive, so the text was uppercased first.
        If strText.StartsWith(";RMS RELAY RADIO NETWORK") Or strText.StartsWith(";WL2K-RADIO_NETWORK") Then                ' RMS Relay Radio Network
            blnValidOperatingMode = True
            enmClientType = Globals.ClientType.RadioNetwork
            blnSendCMSMessages = False
            blnSendRadioNetworkMessages = True
            blnClientConnection = False
            enmLocalConnectionType = Globals.ConnectionType.RadioNetwork

        ElseIf strText.StartsWith(";RMS RELAY RADIO/INTERNET NETWORK") Or strText.StartsWith(";WL2K-RADIO/INTERNET_NETWORK") Then      ' RMS Relay Radio/Internet Network
            blnValidOperatingMode = True
            enmClientType = Globals.ClientType.RadioNetworkAndInternet
            enmLocalConnectionType = Globals.ConnectionType.RadioNetworkAndInternet
            blnSendCMSMessages = True
            blnSendRadioNetworkMessages = True
            blnClientConnection = False

        ElseIf strText.StartsWith(";RMS RELAY LOCAL STORE") Or strText.StartsWith(";WL2K-LOCAL_STORE") Then                   ' Radio-Only Relay
            blnValidOperatingMode = True
            enmClientType = Globals.ClientType.LocalStore
            enmLocalConnectionType = Globals.ConnectionType.LocalDatabase
            blnClientConnection = False

        ElseIf strText.StartsWith(";RMS RELAY") Then                              ' Radio-Only Relay
            ' Plain ;RMS RELAY is checked last because it is a prefix of the longer markers above.
            blnValidOperatingMode = True
            enmClientType = Globals.ClientType.RMSRelay
            blnClientConnection = False

        End If

        Return blnValidOperatingMode

    End Function
    ''' <summary>
    ''' Handles the line after Password :. The first token must equal the ham password, or for MARS
    ''' callsigns the ham or MARS password; otherwise the session ends. A four-token line also gives
    ''' server callsign, channel frequency and mode indicator, which set the HF and link-type flags.
    ''' With fewer tokens only the password is checked, and the session then moves to ASCIICommands.
    ''' </summary>
    Private Sub PasswordLogin(ByVal strText As String)

        Dim strTokens() As String

        Try

            blnMARS = objWL2KInterop.IsValidMARSCallsign(strLoginCallsign)        ' Determine if this the valid MARS station callsign
            strText = strText.ToUpper.Trim

            If strText = "" Then
                ErrorDisconnect("RMS Relay No password seen")
                Exit Sub
            Else

                ' Make sure we have the correct password.

                strTokens = strText.Split(" "c)
                ' Under Option Compare Text these <> tests ignore case.
                If blnMARS Then
                    If strTokens.Length > 0 Then
                        If strTokens(0) <> strMARSPassword And strTokens(0) <> strHamPassword Then
                            ErrorDisconnect("RMS Relay Password does not match")
                            Exit Sub
                        End If
                    End If
                Else
                    If strTokens.Length > 0 Then
                        If strTokens(0) <> strHamPassword Then
                            ErrorDisconnect("RMS Relay Password does not match")
                            Exit Sub
                        End If
                    End If
                End If

                ' Now interpret the command line contents

                If strTokens.Length = 4 Then                                          ' Normal callsign <password> <server< <freq>

                    ' Get the PACTOR server callsign

                    strServerCallsign = strTokens(1)
                    If Not IsValidCallsign(strServerCallsign) Then
                        ErrorDisconnect("RMS Relay Invalid server callsign")
                        Exit Sub
                    End If

                    ' Get the PACTOR port

                    If Not IsNumeric(strTokens(2)) Then
                        ErrorDisconnect("RMS Relay Valid channel frequency required")
                        Exit Sub
                    Else
                        intChannelFrequency = CInt(strTokens(2))
                        ' Frequencies from 1 to 30000000 set blnHF and blnRMSPactor, frequencies
                        ' above 30000000 set blnRMSPacket, and 0 sets neither.
                        If intChannelFrequency <= 30000000 And intChannelFrequency <> 0 Then
                            blnHF = True
                            blnRMSPactor = True
                        ElseIf intChannelFrequency > 30000000 Then
                            blnRMSPacket = True
                        End If
                    End If

                    ' Get the port indicator

                    If Not IsNumeric(strTokens(3)) Then
                        ErrorDisconnect("RMS Relay Valid mode indicator required")
                        Exit Sub
                    Else
                        intModeIndicator = CInt(strTokens(3))

                        ' Each mode indicator maps to a Globals.LinkType; for example, 0 to 10 map
                        ' to Packet and 30 to RobustPacket, while unlisted numbers give Unknown.
                        Select Case intModeIndicator

                            Case 0 To 10
                                enmLinkType = Globals.LinkType.Packet                 ' Packet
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
                            Case 53
                                enmLinkType = Globals.LinkType.Vara
                            Case 54
                                enmLinkType = Globals.LinkType.Vara
                            Case Else
                                enmLinkType = Globals.LinkType.Unknown

                        End Select
                    End If

                End If

            End If

            ' Reached after a successful password check whatever the token count; the first entry
            ' into ASCIICommands sends the banner.
            NewState(LocalConnection.States.ASCIICommands)

        Catch
            ' Exceptions are only logged. The state stays Password, so the login deadline in
            ' OnSendTimer eventually ends the session.
            Exception("[LocalConnection.PasswordLogin] " & Err.Description, False)

        End Try

    End Sub
    ''' <summary>
    ''' Finishes an SP message by building a LocalMessage with a new random MID, the addressees from
    ''' the SP line, the caller as sender, a UTC date, the subject and the collected body. It
    ''' encodes, packs and saves the message, then tells the user whether it was accepted before
    ''' returning to ASCIICommands.
    ''' </summary>
    Private Sub PostMessage()

        Try

            Dim lmsMessage As New LocalMessage
            lmsMessage.MessageId = GetNewRandomMid()                                        ' Obtain a new random message ID
            ' Example: for SP A;B, Substring(2) gives " A;B", which splits into " A" and "B", each
            ' trimmed before AddAddress. SendMessage runs only for lines starting with SP and a
            ' space, so IndexOf always finds a space.
            Dim intSpace As Integer = strHeader.IndexOf(" ")
            Dim strAddressees() As String = strHeader.Substring(intSpace).Split(";"c)
            For Each strAddressee As String In strAddressees
                lmsMessage.AddAddress(strAddressee.Trim, False)
            Next
            lmsMessage.Sender.RadioAddress = CleanEmailAddress(strLoginCallsign)
            lmsMessage.MessageDate = Date.UtcNow
            lmsMessage.Subject = strSubject.Trim
            lmsMessage.Body = sbdBody.ToString
            lmsMessage.Source = strLoginCallsign

            ' Generate and save the message

            If lmsMessage.EncodeMime("", "") Then
                ' The message is packed only after MIME encoding succeeds; a failed encode is
                ' reported and the message dropped.
                lmsMessage.PackB2Message("", "")
                ' An empty response from SaveNewMessage means success; any other text is passed to
                ' the user unchanged.
                Dim strResponse As String = lmsMessage.SaveNewMessage(True, False, False, False, False, False)
                IncrementReceivedByteCount(lmsMessage.DisplayFormat.Length)
                If strResponse = "" Then
                    Send("Your message " & lmsMessage.MessageId & " has been accepted...", True)
                Else
                    Send(strResponse, True)
                End If
                CommandPrompt()
            Else
                Send("Error in processing message " & lmsMessage.MessageId & ". Message cancelled.", True)
                CommandPrompt()

            End If

            NewState(LocalConnection.States.ASCIICommands)

        Catch ex As Exception
            Exception("[LocalConnection.PostMessage] " & Err.Description, False)
            Exception("[LocalConnection.PostMessage] " & sbdLog.ToString, False)
            ErrorDisconnect("[124] RMS Relay Unknown error posting message to the database")

        End Try

    End Sub
    ''' <summary>
    ''' Dispatches one text line. It drops ;PM: lines and all input while suspended, trims the line
    ''' except in Body state, and records it in strLastCommand and sbdLog. It then acts according to
    ''' enmState. Any exception is logged with the state and the stage reached, and ends the
    ''' session.
    ''' </summary>
    Private Sub ProtocolCommands(ByRef strCommand As String)

        Dim strStage As String = "Starting"
        Dim strState As String = ""
        ' PM lines from the peer are skipped before logging or dispatch.
        If strCommand.ToUpper.StartsWith(";PM:") Then Exit Sub
        If blnSuspend Then Exit Sub

        Try

            ' Body lines keep their spacing; every other state works on trimmed text.
            If enmState <> States.Body Then
                strCommand = strCommand.Trim                                          ' We don't trim the body because of formatting
            End If
            strLastCommand = strCommand
            SessionLog(strCommand)                                                ' Log this connection
            strState = enmState.ToString

            Select Case enmState

                Case States.SecureServerLogin
                    ' The expected line is ;SR: followed by the response, frequency and mode
                    ' indicator, four tokens in all.
                    If strCommand.StartsWith(";SR:") Then
                        strStage = "Getting frequency"
                        Dim strTokens() As String = strCommand.Trim.Split(" "c)
                        ' The response is the challenge hashed with the password of the four-token login.
                        If strTokens.Length = 4 AndAlso (strTokens(1) = MakeChallengeResponse(strChallengePhrase, strHamPassword) OrElse
                            (blnMARS AndAlso strTokens(1) = MakeChallengeResponse(strChallengePhrase, strMARSPassword))) Then
                            Try
                                ' A frequency that cannot be converted becomes 0, which sets
                                ' neither HF nor packet.
                                intChannelFrequency = CInt(strTokens(2))
                            Catch
                                Exception("[ProtocolCommands] Invalid channel frequency: " & strTokens(2), False)
                                intChannelFrequency = 0
                            End Try
                            If intChannelFrequency <= 30000000 And intChannelFrequency <> 0 Then
                                blnHF = True
                                blnRMSPactor = True
                            ElseIf intChannelFrequency > 30000000 Then
                                blnRMSPacket = True
                            End If
                            strStage = "Getting mode indicator"
                            ' With a non-numeric mode indicator nothing further happens and the
                            ' state stays SecureServerLogin.
                            If IsNumeric(strTokens(3)) Then
                                intModeIndicator = CInt(strTokens(3))
                                Select Case intModeIndicator

                                    Case 0 To 10
                                        enmLinkType = Globals.LinkType.Packet                 ' Packet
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
                                    Case 53
                                        enmLinkType = Globals.LinkType.Vara
                                    Case 54
                                        enmLinkType = Globals.LinkType.Vara
                                    Case Else
                                        enmLinkType = Globals.LinkType.Unknown

                                End Select

                                ' Here blnHF is recomputed from the mode indicator, overriding the
                                ' frequency test: values above 10 count as HF except 51 and 52,
                                ' which map to the FM link types.
                                blnHF = (intModeIndicator > 10 And intModeIndicator <> 51 And intModeIndicator <> 52)

                                UserSessionLog("Link type " & enmLinkType.ToString & " on freq " & intChannelFrequency.ToString)
                                NewState(LocalConnection.States.ASCIICommands)
                            End If
                        Else
                            UserSessionLog("RMS Relay Improper Secure Server login response: " & strCommand)
                            ErrorDisconnect("RMS Relay Secure Server login failed ")
                            Exit Sub
                        End If
                    Else
                        UserSessionLog("RMS Relay Improper Secure Server login response: " & strCommand)
                        ErrorDisconnect("RMS Relay Secure Server login failed ")
                        Exit Sub
                    End If

                Case States.Callsign

                    ' Get the callsign

                    strStage = "Checking callsign for login"
                    Dim strCallsignTokens() As String = strCommand.Split(" "c)
                    ' A bare callsign goes through CallsignLogin and the password prompt; a line
                    ' with more tokens is an extended login.
                    If strCallsignTokens.Length < 2 Then                              ' If we have just a callsign.
                        If CallsignLogin(strCommand) Then
                            NewState(LocalConnection.States.Password)
                            Send("Password :", True)
                        End If
                    Else
                        ExtendedLogin(strCallsignTokens)
                    End If

                Case States.Password                                                  ' Waiting for a password
                    strStage = "Checking password"
                    PasswordLogin(strCommand)

                Case States.SecureLogin                                          ' Waiting for secure login response
                    strStage = "Secure login"
                    ' The ;PR: reply is compared directly with the stored password hash for the
                    ' login callsign.
                    If strCommand.StartsWith(";PR: ") Then
                        Dim strResponse As String = strCommand.Substring(5).Replace(vbCr, "").Trim
                        Dim objPE As WinlinkInterop.Enumerations.PasswordEntry = objLocalDatabase.FindPasswordEntry(strLoginCallsign)
                        ' A post office without post office passwords accepts any ;PR: reply.
                        If enmOperatingMode = Globals.OperatingMode.PostOffice And Not blnPostOfficePasswords Then
                            blnSecureLoginRequired = False
                            blnLoggedIn = True
                            If blnB2 Then NewState(LocalConnection.States.B2Commands)
                        ElseIf objPE Is Nothing Then
                            UserSessionLog("RMS Relay Secure login failed. No password entry for " & strLoginCallsign & " in local database.")
                            ErrorDisconnect("RMS Relay Secure login failed. No password entry for " & strLoginCallsign & " in local database.")
                            Exit Sub
                        ElseIf strResponse <> objPE.strPasswordHash Then
                            UserSessionLog("RMS Relay Secure login failed. Incorrect password for " & strLoginCallsign)
                            ErrorDisconnect("RMS Relay Secure login failed. Incorrect password for " & strLoginCallsign)
                            Exit Sub
                        Else
                            blnSecureLoginRequired = False
                            blnLoggedIn = True
                            If blnB2 Then NewState(LocalConnection.States.B2Commands)
                        End If
                    Else
                        UserSessionLog("RMS Relay Secure login failed. Missing "";PR:"" line with password.")
                        ErrorDisconnect("RMS Relay Secure login failed. Missing "";PR:"" line with password.")
                        Exit Sub
                    End If

                Case States.ASCIICommands

                    strStage = "Ascii command: " & strCommand

                    ' Handle ASCII commands.  First, look for time clearances

                    If strCommand.Trim = "" Then Exit Sub

                    ' TELPAC lines only record the server callsign and are not treated as
                    ' commands.
                    If strCommand.ToUpper.StartsWith("TELPAC ") Then
                        Dim strParts() As String = strCommand.ToUpper.Split(" "c)
                        If strParts.Length > 1 Then
                            blnTelpac = True
                            strServerCallsign = strParts(1)
                        End If
                        Exit Sub
                    ElseIf strCommand.StartsWith(";FW: ") Then
                        strStage = "Decode FW: " & strCommand
                        If Not blnFW Then                                 ' handle the first ;FW command (must come first if it comes)
                            blnFW = True
                            Dim blnAddLocal As Boolean
                            ' Entries are added to the local users table only for plain client
                            ' connections that are neither HF nor radio requests.
                            blnAddLocal = blnAutoAddLocalUsers And
                            Not blnRadioNetworkRequest And
                            Not blnRadioOnlyRequest And
                            Not blnHF And
                            Not blnHFcall And
                            blnClientConnection
                            strStage = "ProcessFWlist"
                            Dim colFWs As List(Of FWentry) = ProcessFWlist(strCommand)
                            ' The first ;FW callsign becomes the login callsign and replaces index
                            ' 0 of aryUsersHandled, which CallsignLogin filled.
                            strLoginCallsign = colFWs(0).strCallsign
                            strStage = "UpdateLocalUsersTable"
                            If UpdateLocalUsersTable(strLoginCallsign, blnAddLocal) Then aryUsersHandled(0) = strLoginCallsign ' Make the first forwarding address the primary address
                            strStage = "Check each FW"
                            For Each objItem As FWentry In colFWs
                                If objItem.strStatus = "" Then
                                    If UpdateLocalUsersTable(objItem.strCallsign, blnAddLocal) And Not aryUsersHandled.Contains(objItem.strCallsign) Then
                                        aryUsersHandled.Add(objItem.strCallsign)
                                    End If
                                Else
                                    UserSessionLog(objItem.strStatus)
                                    ' Entries with a status are logged; only the first ;FW line
                                    ' also echoes them to the user.
                                    Send("; *** Error: " & objItem.strStatus, False)
                                End If
                            Next

                        Else  ' handle the second or more ;FW command
                            strStage = "Handle second or more FW"
                            Dim blnAddLocal As Boolean = blnAutoAddLocalUsers And Not blnRadioNetworkRequest And Not blnRadioOnlyRequest And Not blnHF And Not blnHFcall And blnClientConnection
                            Dim colFWs As List(Of FWentry) = ProcessFWlist(strCommand)
                            For Each objItem As FWentry In colFWs
                                If objItem.strStatus = "" Then
                                    If UpdateLocalUsersTable(objItem.strCallsign, blnAddLocal) And Not aryUsersHandled.Contains(objItem.strCallsign) Then
                                        aryUsersHandled.Add(objItem.strCallsign)
                                    End If
                                Else
                                    UserSessionLog(objItem.strStatus)
                                End If
                            Next
                        End If
                        Exit Sub
                    End If

                    strStage = "ParseInboundOperatingMode"
                    ' Operating-mode markers are checked on every line that reaches this point,
                    ' including the SID.
                    ParseInboundOperatingMode(strCommand)
                    strStage = "Look for SID"
                    ' The bracketed SID fixes the protocol and triggers loading of pending mail,
                    ' so any ;FW lines must already have filled aryUsersHandled.
                    If strCommand.StartsWith("[") And strCommand.EndsWith("]") Then
                        strCommand = strCommand.ToUpper
                        UserSessionLog("Local parse incoming SID: " & strCommand)
                        strStage = "ParseInboundSID"
                        If ParseInboundSID(strCommand) Then
                            strStage = "GetPendingOutboundMessages"
                            GetPendingOutboundMessages()
                            If blnSecureLoginRequired Then  ' we need to do a secure login
                                NewState(LocalConnection.States.SecureLogin)
                            Else ' we are not doing a secure login
                                If blnB2 Then NewState(LocalConnection.States.B2Commands)
                            End If
                        Else
                            UserSessionLog("Local Unable to parse incoming SID: " & strCommand)
                        End If
                        Exit Sub

                    ElseIf strCommand.StartsWith(";") Then
                        strStage = "ParseInboundOperatingMode 2: " & strCommand
                        ' Other lines starting with ; are read only for operating-mode markers.
                        ParseInboundOperatingMode(strCommand)
                        Exit Sub
                    End If

                    ' See if any responses must wait till until after a secure login
                    If Not strCommand.StartsWith(";") And Not strCommand.StartsWith("***") Then
                        ' Plain lines are accepted only once no secure login is pending; the first
                        ' such line marks the user logged in.
                        If blnSecureLoginRequired Then
                            ErrorDisconnect("RMS Relay Secure login required: " & strLoginCallsign)
                            Exit Sub
                        Else ' secure login is not required for this user with this password
                            blnLoggedIn = True
                        End If

                        strStage = "Process ascii commands"
                        strCommand = strCommand.ToUpper
                        ' Follow-up logic on the part of the assumption that protocol switching is allowed
                        strStage = "Figure out operating mode"
                        ' Banner lines from another hub, like those NewState sends, identify the
                        ' peer's connection type. The same line then also passes through the
                        ' command checks below.
                        If strCommand.StartsWith("THIS IS A RADIO-ONLY HUB") Then
                            enmLocalConnectionType = ConnectionType.LocalDatabase
                            enmClientType = ClientType.LocalStore
                            blnClientConnection = False

                        ElseIf strCommand.StartsWith("THIS IS A RADIO NETWORK HUB") Then
                            enmLocalConnectionType = ConnectionType.RadioNetwork
                            enmClientType = ClientType.RadioNetwork
                            blnSendCMSMessages = False
                            blnSendRadioNetworkMessages = True
                            blnClientConnection = False
                        ElseIf strCommand.StartsWith("THIS IS A RADIO/INTERNET NETWORK HUB") Then
                            enmLocalConnectionType = ConnectionType.RadioNetworkAndInternet
                            enmClientType = ClientType.RadioNetworkAndInternet
                            blnSendCMSMessages = True
                            blnSendRadioNetworkMessages = True
                            blnClientConnection = False
                        ElseIf strCommand.Contains("MESSAGES WILL BE HELD UNTIL") Then
                            enmLocalConnectionType = ConnectionType.HoldingForInternet
                        ElseIf strCommand.StartsWith("MESSAGE WILL BE SENT TO A CMS THROUGH THE INTERNET AND ALSO FORWARDED") Then
                            enmLocalConnectionType = ConnectionType.RadioNetworkAndInternet
                        End If
                        strStage = "Process misc ascii commands"
                        ' Any command starting with B ends the session, as do LOGOFF, LOGOUT and
                        ' QRT. This check runs before the others, so a line such as BYE never
                        ' reaches them.
                        If strCommand.StartsWith("B") OrElse
                        strCommand = "LOGOFF" OrElse
                        strCommand = "LOGOUT" OrElse
                        strCommand = "QRT" Then  ' any command starting with B is logoff

                            Send("Disconnecting", False)

                            Disconnect("LOGOUT received")
                            Exit Sub
                        End If

                        If strCommand = "H" Or strCommand.StartsWith("HELP") Then
                            SendHelpFile()
                        ElseIf strCommand = "KM" And Not blnHF Then
                            DeleteMyMessages()
                            CommandPrompt()
                        ElseIf strCommand.StartsWith("K ") Then
                            MessageDelivered(strCommand)
                            CommandPrompt()
                        ElseIf strCommand.StartsWith("LM") Then
                            ' LM and RM reload the list from the database before showing it.
                            GetPendingOutboundMessages()
                            ListPendingMessages()
                        ElseIf strCommand = "RM" And Not blnHF Then
                            GetPendingOutboundMessages()
                            ReadMyMessages()
                        ElseIf strCommand.StartsWith("R ") And Not blnHF Then
                            ReadMessage(strCommand)
                        ElseIf strCommand.StartsWith("SP ") And Not blnHF Then
                            SendMessage(strCommand)
                        Else
                            Send("*** RMS Relay Command not recognized: " & strCommand, True)
                            CommandPrompt()

                        End If
                    End If

                Case States.Subject                                              ' Save the message subject
                    strSubject = strCommand
                    NewState(LocalConnection.States.Body)
                    Send("Enter the message body ending with /EX on a separate line:", True)

                Case States.Body                                                 ' Building the body
                    ' Only a line that reads /EX, in any case, ends the body; every other line is
                    ' added untrimmed with a CRLF.
                    If strCommand.ToUpper = "/EX" Then
                        PostMessage()     ' Insert the message into the database
                    Else
                        sbdBody.Append(strCommand & vbCrLf)    ' Add the next line to the body
                    End If

                Case States.B2Commands
                    strStage = "B2 command: " & strCommand
                    ' Comment lines and *** lines are ignored between B2 turns.
                    If strCommand.StartsWith(";") Or strCommand.StartsWith("***") Then Exit Sub
                    If strCommand.StartsWith("FC") Then                           ' Start a new inbound proposal
                        ' FC, FF, FQ and a prompt each first confirm the last sent batch, since
                        ' any of them means the peer has moved past it.
                        If blnNeedAcknowledgement Then
                            B2ConfirmSentMessages()
                        End If
                        NewState(LocalConnection.States.ReceivingB2Proposal)          ' State is ReceivingB2Proposal
                        B2InboundProposal(strCommand, True)
                    ElseIf strCommand.StartsWith("FF") Then                       ' Start a new batch of proposals for outbound
                        If blnNeedAcknowledgement Then
                            B2ConfirmSentMessages()
                        End If
                        B2OutboundProposal()

                    ElseIf strCommand.StartsWith("FQ") Then
                        If blnNeedAcknowledgement Then
                            B2ConfirmSentMessages()
                        End If
                        blnCompleteConnection = True
                        Disconnect("FQ received")
                    ElseIf strCommand.EndsWith(">") Then
                        If blnNeedAcknowledgement Then
                            B2ConfirmSentMessages()
                            B2OutboundProposal()
                        Else
                            Send("FF", True)
                        End If
                    Else                                    ' Flag an unknown command
                        ErrorDisconnect("[125] RMS Relay B2 Command '" & strCommand & "' not recognized")                  ' Signal a problem
                    End If

                Case States.ReceivingB2Acceptance
                    B2Acceptance(strCommand)                                                    ' Handles the response for an outbound proposal

                Case States.ReceivingB2Proposal
                    B2InboundProposal(strCommand, False)

                Case States.ReceivingB2Messages
                    ' Text lines are not expected while binary data is arriving; ChannelInput
                    ' normally routes those bytes to B2MessageInbound instead.
                    Exception("[LocalConnection.ProtocolCommands] " & strCommand, False)
                    ErrorDisconnect("[126] RMS Relay Protocol error receiving B2 message")

                Case States.SendingB2Messages
            End Select

        Catch ex As Exception
            Exception("[LocalConnection.ProtocolCommands] Exception: " & Err.Description & ", State=" & strState & ", Stage=" & strStage, False)
            ErrorDisconnect("[127] RMS Relay Protocol error executing '" & strCommand & "', State=" & strState & ", Stage=" & strStage)

        End Try

    End Sub
    ''' <summary>
    ''' R command: loads pending mail if the list is empty, then looks up the MID by key. A missing
    ''' key throws and is answered with Message not found.
    ''' </summary>
    Private Sub ReadMessage(ByVal strCommand As String)

        Dim lmsMessage As LocalMessage
        Dim strParts() As String

        strParts = strCommand.ToUpper.Split(" "c)
        If strParts.Length > 1 Then
            If cllOutboundMessages.Count = 0 Then GetPendingOutboundMessages()
            Try
                ' VB Collection keys are compared without regard to case.
                lmsMessage = cllOutboundMessages(strParts(1))
                Send(lmsMessage.DisplayFormat, True)
                CommandPrompt()
                IncrementSentByteCount(lmsMessage.DisplayFormat.Length)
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
    ''' RM command: sends each pending message's display text and counts its length as sent bytes;
    ''' the messages stay in the list.
    ''' </summary>
    Private Sub ReadMyMessages()

        Dim intCount As Integer

        If cllOutboundMessages.Count = 0 Then                                     ' If there are no messages
            Send("No messages found...", True)                               ' Send a message
            CommandPrompt()

        Else
            For Each objMessage As LocalMessage In cllOutboundMessages
                Send(objMessage.DisplayFormat & vbCr, True)
                IncrementSentByteCount(objMessage.DisplayFormat.Length)
            Next
            CommandPrompt()
        End If

    End Sub
    ''' <summary>
    ''' Binary path used for B2 message data: nothing is logged and no CR is added.
    ''' </summary>
    Public Sub Send(ByVal bytOutput As Byte())                                    ' Send the contents of a byte array 

        objTCPConnection.SendDataToUser(bytOutput)                                ' Send it to the user
        dttLastIO = Now                                                           ' Note the time

    End Sub
    ''' <summary>
    ''' Text path: optionally logs the line with three leading spaces and appends a CR unless blnCR
    ''' is False. Send exceptions are logged and swallowed, so a failed write does not stop the
    ''' caller.
    ''' </summary>
    Public Sub Send(ByVal strOutput As String,
                    Optional ByVal blnLog As Boolean = False,
                    Optional ByVal blnCR As Boolean = True)                   ' Send the contents of a string 

        Try

            If blnLog Then
                SessionLog("   " & strOutput)                                     ' Log this output
            End If
            If blnCR Then
                objTCPConnection.SendDataToUser(GetBytes(strOutput & vbCr))           ' Send it to the user
            Else
                objTCPConnection.SendDataToUser((GetBytes(strOutput)))                ' Send it to the user
            End If
            dttLastIO = Now                                                           ' Note the time

        Catch ex As Exception
            Exception("[LocalConnection.Send (String)] " & Err.Description, False)

        End Try

    End Sub
    ''' <summary>
    ''' H or HELP: sends the HF or Telnet help file from the Data folder under
    ''' strExecutionDirectory, chosen by blnHF. An empty or unreadable file gives Help file not
    ''' found.
    ''' </summary>
    Private Sub SendHelpFile()

        Dim strContents As String

        Try

            If blnHF Then                                                               ' Send out the HF files
                strContents = ReadFileText(strExecutionDirectory & "\Data\HF Telnet Help.txt")
            Else
                strContents = ReadFileText(strExecutionDirectory & "\Data\Telnet Help.txt")
            End If

            If strContents.Length <> 0 Then
                ' Sent without logging, so the help text does not fill the session log.
                Send(strContents & vbCrLf, False)
                CommandPrompt()
            Else
                Send("Help file not found...", True)                                    ' Handle a not found error
                CommandPrompt()
            End If

        Catch
            Send("Help file not found...", True)
            CommandPrompt()

        End Try

    End Sub
    ''' <summary>
    ''' SP command: keeps the whole line as strHeader for PostMessage and moves to Subject; Body
    ''' then collects lines until /EX.
    ''' </summary>
    Private Sub SendMessage(ByVal strCommand As String)

        strHeader = strCommand
        Send("Enter subject line for new message:", True)
        NewState(LocalConnection.States.Subject)

    End Sub
    ''' <summary>
    ''' Appends text to the in-memory session log as one UTC-timestamped line per CR-separated
    ''' piece, in yyyy/MM/dd HH:mm:ss form; Close writes the log out.
    ''' </summary>
    Public Sub SessionLog(ByVal strText As String)

        Dim strLogLines() As String = strText.Split(vbCr)

        ' Add the message to the sbdlog in one big 

        For Each strLine As String In strLogLines
            sbdLog.Append(Format(Date.UtcNow, "yyyy/MM/dd HH:mm:ss ") & strLine & vbCrLf)
        Next

    End Sub
    ''' <summary>
    ''' Returns False only for callsigns shorter than three characters. Otherwise it passes the
    ''' callsign and blnAddLocal to UpdateLocalUser and returns True. On HF links the database is
    ''' skipped, but True is still returned.
    ''' </summary>
    Private Function UpdateLocalUsersTable(ByVal strCallsign As String, Optional ByVal blnAddLocal As Boolean = False) As Boolean

        If strCallsign.Length < 3 Then Return False                               ' Ignore invalid or winlink callsigns
        If Not blnHF Then objLocalDatabase.UpdateLocalUser(strCallsign, blnAddLocal)
        Return True

    End Function

End Class
