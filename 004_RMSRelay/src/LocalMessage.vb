Option Compare Text

Imports System.Text
Imports WinlinkInterop.Enumerations


''' <summary>
''' Holds one mail message in three forms at once: its fields (addresses, subject, body,
''' attachments, routing data), a MIME text in Mime, and the B2 byte images bytUncompressed and
''' bytCompressed. A radio receive goes BinaryInput, then Decompress, then DecodeB2Message. A stored
''' message goes GetMessage, DecodeMime, then PackB2Message. An outgoing transfer goes B2Proposal,
''' then B2Output. The Save methods then queue the message through objLocalDatabase. Replies are
''' built as new instances of this class. Receive state is kept per instance and is never reset
''' after the checksum, so each received transfer needs a fresh instance.
''' </summary>
Public Class LocalMessage

    Public MessageId As String
    Public Source As String
    ''' <summary>
    ''' An explicit location text. GetLocation prefers it over Gridsquare, and an empty value falls
    ''' back to the grid square.
    ''' </summary>
    Public Location As String = ""
    Public Gridsquare As String = ""
    ''' <summary>
    ''' Set only by an X-CMS header in DecodeHeader; DisplayFormat shows it.
    ''' </summary>
    Public RMSSite As String
    ''' <summary>
    ''' Originating RMS callsign. The constructor defaults it to this site. DecodeB2Message clears
    ''' it, refills it from X-RMS-Originator and falls back to this site.
    ''' </summary>
    Public RMSOriginator As String
    ''' <summary>
    ''' The MPS the message is routed to. When it is empty, EncodeHeader and PackB2Message write no
    ''' X-RMS-Destination, X-RMS-Routing or X-RMS-Forwarding header.
    ''' </summary>
    Public RMSDestination As String
    ''' <summary>
    ''' Hop trace text. Control characters are removed from it both when it is read and when it is
    ''' written.
    ''' </summary>
    Public RMSPath As String
    ''' <summary>
    ''' Forwarding suffix such as strHFOnlyFlag. Any non-empty value makes SaveRoutedMessageTo treat
    ''' the message as radio-only.
    ''' </summary>
    Public RoutingFlag As String
    ''' <summary>
    ''' Set by "/AUTO/" in the subject or by an "X-RMS-Forwarding: Auto" header. It is passed to the
    ''' route lookups and echoed as " /auto/" in reply subjects.
    ''' </summary>
    Public AutoForward As Boolean
    Public Subject As String
    Public Header As String
    Public Body As String
    Public Mime As String
    ''' <summary>
    ''' Starts as an empty address, so Sender.RadioAddress can be read before SetSender or a decode
    ''' fills it.
    ''' </summary>
    Public Sender As LocalAddress = New LocalAddress("")
    Public Attachments As New List(Of Globals.Attachment)
    ''' <summary>
    ''' SaveNewMessage recomputes this from subject markers through SetMessagePrecedence, and every
    ''' queue priority number is derived from it.
    ''' </summary>
    Public Precedence As LocalDatabase.MessagePrecedence = LocalDatabase.MessagePrecedence.enmRoutine
    '
    'these two parameters support partial messages
    'intPartialMessage start is the size of the partial message in bytes
    'blnWritePartial is true if the data block is saved, only true for first data block
    '
    Public intPartialMessageStart As Integer
    Public blnWritePartial As Boolean

    ''' <summary>
    ''' Declared uncompressed size, set from outside this class. Decompress proceeds only when this
    ''' value matches the four-byte size embedded in bytCompressed and lies in 1 to 52428800.
    ''' </summary>
    Public intUncompressedSize As Integer

    ''' <summary>
    ''' States of BinaryInput's byte-at-a-time parser, in wire order: SOH, header byte count, a
    ''' NUL-ended subject, NUL-ended offset digits, then repeated STX+count+data blocks, then EOT
    ''' and a checksum byte. When a transfer resumes, the first block is a six-byte resume header.
    ''' </summary>
    Private Enum DecodeState
        GetStartOfHeader
        GetHeaderCount
        GetSubject
        GetOffset
        GetStartOfBlock
        GetBlockCount
        GetPartialHeaderBlock
        GetDataBlock
        GetChecksum
    End Enum

    ''' <summary>
    ''' Holds the B2 text header, a blank line, the body and the attachments. PackB2Message or
    ''' decompression fills it.
    ''' </summary>
    Private bytUncompressed(0) As Byte
    ''' <summary>
    ''' The compressed B2 image. BinaryInput grows it while receiving and trims it to the received
    ''' length when the checksum arrives.
    ''' </summary>
    Private bytCompressed(0) As Byte
    ''' <summary>
    ''' The framed wire image that FormatForBinaryTransmission builds and B2Output returns.
    ''' </summary>
    Private bytFormatted() As Byte
    ''' <summary>
    ''' Received data bytes gathered for the partial-message file. It starts at 250 bytes and grows
    ''' by 250 as needed.
    ''' </summary>
    Private bytDataBlock(249) As Byte
    ''' <summary>
    ''' Bytes read from an earlier partial file. InjectPartialMessage splices them into
    ''' bytCompressed.
    ''' </summary>
    Private bytPartialMessage() As Byte
    ''' <summary>
    ''' The six bytes of the resume header block received by BinaryInput. They count toward the
    ''' checksum but are not stored in bytCompressed.
    ''' </summary>
    Private bytFirst6(5) As Byte

    Private Const NUL As Byte = &H0
    Private Const SOH As Byte = &H1
    Private Const STX As Byte = &H2
    Private Const EOT As Byte = &H4
    ''' <summary>
    ''' Receive limits that DecodeB2Message enforces: total header bytes (1 MiB), header lines, the
    ''' length of one line, the combined To and Cc count, and the number of File headers. An
    ''' oversized header is rejected before it can grow without bound.
    ''' </summary>
    Private Const intMaxReceivedB2HeaderBytes As Integer = 1024 * 1024
    Private Const intMaxReceivedB2HeaderLines As Integer = 8192
    Private Const intMaxReceivedB2HeaderLineLength As Integer = 4096
    Private Const intMaxReceivedB2Addresses As Integer = 4096
    Private Const intMaxReceivedB2Attachments As Integer = 100

    Private objCompression As New Compression

    ''' <summary>
    ''' One-based Collection of LocalAddress. SaveLocalUserMessage, CheckPostOfficeSMTP and
    ''' SaveRoutedMessageTo replace it with a new Collection, so do not keep a reference to it
    ''' across those calls.
    ''' </summary>
    Public cllToAddresses As New Collection
    Public cllCcAddresses As New Collection

    ''' <summary>
    ''' Both dates default to midnight of the default date. EncodeHeader writes X-Cancel only when
    ''' the expiration is later than the message date, so the two defaults produce no X-Cancel
    ''' header.
    ''' </summary>
    Private dttMessageDate As Date = CDate("00:00")
    Private dttExpirationDate As Date = CDate("00:00")

    ''' <summary>
    ''' Current BinaryInput state. It stays at GetChecksum after a complete message, or at the
    ''' failing state after an error, and nothing here sets it back to GetStartOfHeader.
    ''' </summary>
    Private enmState As DecodeState = DecodeState.GetStartOfHeader
    ''' <summary>
    ''' Number of compressed bytes received so far; it is also the next write index into
    ''' bytCompressed.
    ''' </summary>
    Private intProgress As Integer
    ''' <summary>
    ''' Bytes waiting in bytDataBlock since the last FlushDataBlock.
    ''' </summary>
    Private intDataBlockBytes As Integer
    ''' <summary>
    ''' Length of the loaded partial file, or 0 when no partial file is used.
    ''' </summary>
    Private intInputOffset As Integer
    Private intCheckSum As Integer
    ''' <summary>
    ''' Write index into bytFirst6. It is reset each time a resume header block begins.
    ''' </summary>
    Private intFirst6Index As Integer = 0
    '
    'state variables
    '
    Private blnLocal As Boolean = True
    ''' <summary>
    ''' True after SetInputPartialMessage loads a partial file. It makes the first block be read as
    ''' the six-byte resume header, then it is cleared.
    ''' </summary>
    Private blnPartialHeader As Boolean

    ''' <summary>
    ''' When True, the message is treated as coming from the local user. OkToReply then allows
    ''' replies to a callsign sender, SaveNewMessage sends the message through SaveLocalUserMessage,
    ''' and routing uses this site as the MPS.
    ''' </summary>
    Public blnLocalMessage As Boolean = False
    Public blnHold As Boolean = False

    ''' <summary>
    ''' The defaults suit a message created here: this site as originator, the current UTC time as
    ''' message date, and no partial offset.
    ''' </summary>
    Public Sub New()

        RMSOriginator = strSiteCallsign
        MessageDate = System.DateTime.UtcNow
        intDataBlockBytes = 0
        intPartialMessageStart = 0
        blnWritePartial = True

    End Sub

    ''' <summary>
    ''' Prepares to resume an interrupted receive. MessageIdRMS must already hold the proposal MID,
    ''' because it names the partial file. The file is kept only when it is non-empty and strictly
    ''' shorter than the expected compressed size; otherwise it is deleted. Example: expected 5000
    ''' with a 1750-byte file returns 1750; a 5000-byte file is deleted and 0 is returned. A read
    ''' error is logged and leaves the offset at 0.
    ''' </summary>
    Public Function SetInputPartialMessage(strCaller As String, intExpectedCompressedSize As Integer) As Integer

        Dim fi As System.IO.FileInfo

        intInputOffset = 0
        Try
            If System.IO.File.Exists(strPartialsDirectory & MessageIdRMS & ".bin") Then
                fi = New System.IO.FileInfo(strPartialsDirectory & MessageIdRMS & ".bin")
                If intExpectedCompressedSize <= 0 OrElse fi.Length <= 0 OrElse fi.Length >= intExpectedCompressedSize Then
                    RoutingLog(strCaller & ": SetInputPartialMessage: Removing invalid partial file for " & MessageIdRMS & ". Partial bytes=" & fi.Length.ToString & ", compressed bytes=" & intExpectedCompressedSize.ToString, False)
                    DeletePartialMessage(MessageIdRMS)
                Else
                    bytPartialMessage = System.IO.File.ReadAllBytes(strPartialsDirectory & MessageIdRMS & ".bin")
                    intInputOffset = bytPartialMessage.Length
                End If
            End If
        Catch ex As Exception
            RoutingLog(strCaller & ": SetInputPartialMessage: Error reading partial file: " & ex.Message, False)
        End Try

        ' An offset of zero means a fresh receive, so the first block BinaryInput sees is ordinary
        ' data.
        If intInputOffset = 0 Then
            blnPartialHeader = False
            intPartialMessageStart = 0
        Else
            blnPartialHeader = True
            intPartialMessageStart = intInputOffset
            RoutingLog(strCaller & ": Setup to use partial file for " & MessageIdRMS & " Start=" & intPartialMessageStart.ToString, False)
        End If

        Return intInputOffset

    End Function

    ''' <summary>
    ''' Builds a new message from this station to the sender of this message and queues it through
    ''' SaveNewMessage, passing blnForceRouting as both the local flag and the force-routing flag.
    ''' The returned text reports only on the optional attachment: its size, a not-found note, or ""
    ''' when none was asked for. The queuing result itself is not returned.
    ''' </summary>
    Public Function GenerateMessageReply(strSubject As String, strBody As String, blnForceRouting As Boolean, blnRadioOnly As Boolean, Optional strFileName As String = "") As String

        Dim strReply As String = ""
        Dim thisReply As New LocalMessage()
        Dim strNewMID As String
        Dim trace As String
        Dim reply As Attachment

        thisReply.AddAddress(Sender.RadioAddress)
        thisReply.SetSender(strSiteCallsign)
        thisReply.SetGridsquare(strGridSquare)
        ' " /auto/" is added only to radio-only replies to auto-forwarded messages.
        ' SaveRoutedMessageTo and DecodeB2Message turn that subject marker back into AutoForward.
        If blnRadioOnly And AutoForward Then
            thisReply.SetSubject(strSubject & " /auto/")
        Else
            thisReply.SetSubject(strSubject)
        End If
        thisReply.SetSource("RMS_Relay")
        thisReply.SetRMSOriginator(strSiteCallsign)
        ' Only callsign senders get HF-only routing. A non-callsign sender is treated as an SMTP
        ' address by IsSMTPAddress.
        If blnRadioOnly And Sender.IsCallsign Then
            thisReply.SetRoutingFlag(strHFOnlyFlag)
        End If
        thisReply.SetAutoForward(AutoForward)
        strNewMID = GetNewRandomMid()
        thisReply.SetMessageID(strNewMID)
        thisReply.SetBody(strBody)
        If strFileName <> "" Then
            If System.IO.File.Exists(strFileName) Then
                Try
                    Dim strAttachmentFileName As String = strFileName
                    ' The attachment name is the text after the last backslash. A path with no
                    ' backslash, or with one only at position 0, keeps the whole string. Example:
                    ' "C:\data\log.txt" becomes "log.txt".
                    Dim intSlash As Integer = strFileName.LastIndexOf("\"c)
                    If intSlash > 0 Then
                        strAttachmentFileName = strFileName.Substring(intSlash + 1)
                    End If
                    'read the attachment file and add it
                    reply = New Attachment() With {.Image = Globals.ReadFileBytes(strFileName), .FileName = strAttachmentFileName}
                    strReply = "Uncompressed size of " & strAttachmentFileName & " = " & reply.Image.Length.ToString
                    thisReply.Attachments.Add(reply)
                Catch
                    strReply = "Unable to find file for reply: " & strFileName
                    RoutingLog("Unable to find file for reply: " & strFileName, False)
                End Try
            Else
                strReply = "Unable to find file for reply: " & strFileName
                RoutingLog("Unable to find file for reply: " & strFileName, False)
            End If
        End If
        Globals.objMessageTrace.TraceEvent(MessageId, "GenerateReply", "Generate reply message: " & thisReply.MessageId & " (ForceRouting=" & blnForceRouting.ToString & ", RadioOnly=" & blnRadioOnly.ToString & ")", RMSOriginator, RMSDestination, "", "", "", 0, 0)
        Globals.objMessageTrace.TraceEvent(thisReply.MessageId, "QueueReply", "Post reply for " & MessageIdRMS, thisReply.RMSOriginator, "", "", thisReply.Subject, thisReply.Sender.RadioAddress, 0, 0)
        RoutingLog("Queue internally generated reply to " & Sender.RadioAddress & " for " & MessageId & " ForceRouting=" & blnForceRouting.ToString & ", RadioOnly=" & blnRadioOnly.ToString, False)
        trace = thisReply.SaveNewMessage(blnForceRouting, blnForceRouting, blnRadioOnly)
        Return strReply
    End Function

    ''' <summary>
    ''' Sends a report about this traceroute message back to its sender by the Internet path,
    ''' calling SaveNewMessage with no local, forced or radio-only flag. The destination RMS shown
    ''' is the first To address, or empty when there is none. A non-empty strMessage replaces the
    ''' default "received by" line; callers pass route errors or next-hop text in it.
    ''' </summary>
    Private Sub GenerateTracerouteReport(strMessage As String)

        Dim thisReply As New LocalMessage()
        Dim strRMS As String = ""
        Dim strNewMID As String
        Dim strBody As String
        Dim trace As String

        If cllToAddresses.Count > 0 Then
            strRMS = CType(cllToAddresses.Item(1), LocalAddress).RadioAddress
        End If
        thisReply.AddAddress(Sender.RadioAddress)
        thisReply.SetSender(strSiteCallsign)
        thisReply.SetGridsquare(strGridSquare)
        thisReply.SetSubject("Traceroute report from " & strSiteCallsign & " for " & MessageId & " to " & strRMS)
        thisReply.SetSource("RMS_Relay")
        thisReply.SetRMSOriginator(strSiteCallsign)
        strNewMID = GetNewRandomMid()
        thisReply.SetMessageID(strNewMID)
        strBody = "---  Traceroute report from " & strSiteCallsign & " for " & MessageId & "  ---" & vbCr & vbCr
        strBody = strBody & "Report from: " & strSiteCallsign & vbCr
        strBody = strBody & "Destination RMS: " & strRMS & vbCr
        strBody = strBody & "Message path: " & MakeRMSPath(RMSPath) & vbCr & vbCr
        If strMessage <> "" Then
            strBody = strBody & strMessage & vbCr & vbCr
        Else
            strBody = strBody & "Traceroute message received by " & strSiteCallsign & " RMS at " & Format(Date.UtcNow, "yyyy/MM/dd HH:mm:ss UTC") & vbCr & vbCr
        End If
        thisReply.SetBody(strBody)
        Globals.objMessageTrace.TraceEvent(MessageId, "GenerateReply", "Generate traceroute report message: " & thisReply.MessageId & " Send via Internet", RMSOriginator, "", "", "", "", 0, 0)
        Globals.objMessageTrace.TraceEvent(thisReply.MessageId, "QueueReply", "Post traceroute report for " & MessageId & " Send via Internet", thisReply.RMSOriginator, "", "", thisReply.Subject, thisReply.Sender.RadioAddress, 0, 0)
        RoutingLog("Queue traceroute report " & thisReply.MessageId & " via Internet for " & MessageId, False)
        trace = thisReply.SaveNewMessage(False, False, False)
        ' Records a "Received" event with the path and the destination RMS.
        ReportEvent("Received", MessageId, "", MakeRMSPath(RMSPath), strRMS, "", "", "", "", "")

    End Sub

    ''' <summary>
    ''' Answers a ping or traceroute addressed to this station with a status report. A traceroute
    ''' subject gets a "/TRACEROUTE/ Reply..." subject and anything else gets "Echo from...".
    ''' blnRadioMessage picks the route: True queues the reply straight to the sender as radio-only
    ''' through SaveRoutedMessageToGroup, False queues it through SaveNewMessage. The returned
    ''' string is that save's error text, "" on success; SaveRoutedMessageTo uses it to decide
    ''' whether to keep its duplicate claim.
    ''' </summary>
    Public Function GeneratePingReply(blnRadioMessage As Boolean) As String

        Dim thisReply As New LocalMessage()
        Dim strNewMID As String
        Dim strBody As String
        Dim strSubject As String
        Dim strMsgType As String
        Dim tstrFileName As String = strDataDirectory & "PropagationMatrix.dat"
        Dim tstrMpsFileName As String = strDataDirectory & "MPS.txt"
        Dim strMatrixDateTime As String
        Dim strNetDateTime As String
        Dim strMPS As String

        If My.Computer.FileSystem.FileExists(tstrFileName) Then
            ' File times are read in local time and converted to UTC to match the other UTC times
            ' in the report.
            strMatrixDateTime = TimeZoneInfo.ConvertTimeToUtc(System.IO.File.GetLastWriteTime(tstrFileName)).ToString("yyyy-MM-dd-HH:mm UTC")
        Else
            strMatrixDateTime = "(file is missing)"
        End If
        If My.Computer.FileSystem.FileExists(tstrMpsFileName) Then
            strMPS = TimeZoneInfo.ConvertTimeToUtc(System.IO.File.GetLastWriteTime(tstrMpsFileName)).ToString("yyyy-MM-dd-HH:mm UTC")
        Else
            strMPS = "(file is missing)"
        End If
        ' A default Date (midnight) or an empty source means no update has happened, and "(never)"
        ' is shown. A source of "Internet" adds no "via radio" text.
        If dttLastNetworkUpdate = #12:00:00 AM# Or strLastNetworkUpdateFrom = "" Then
            strNetDateTime = "(never)"
        Else
            strNetDateTime = dttLastNetworkUpdate.ToString("yyyy-MM-dd-HH:mm UTC")
            If strLastNetworkUpdateFrom <> "" And strLastNetworkUpdateFrom <> "Internet" Then
                strNetDateTime = strNetDateTime & " via radio from " & strLastNetworkUpdateFrom
            End If
        End If

        thisReply.AddAddress(Sender.RadioAddress)
        thisReply.SetSender(strSiteCallsign)
        thisReply.SetGridsquare(strGridSquare)
        '
        'The subject should be "TraceRoute (X) Reply from <call sign> for MID" or "Echo from <call sign for MID"
        '
        If IsTraceRoute(Subject) Then
            ' The subject test runs on this message's subject, so the reply type mirrors the
            ' request.
            strMsgType = "TraceRoute"  ' The type of message being traced = text in Subject prior to "/"
            If (blnRadioMessage And AutoForward) Then
                strSubject = "/TRACEROUTE/ Reply for " & Sender.RadioAddress & " from " & strSiteCallsign & " for " & GetBaseMid(MessageId) & " /auto/"
            Else
                strSubject = "/TRACEROUTE/ Reply for " & Sender.RadioAddress & " from " & strSiteCallsign & " for " & GetBaseMid(MessageId)
            End If
        Else
            strMsgType = "Ping"
            If blnRadioMessage And AutoForward Then
                strSubject = "Echo from " & strSiteCallsign & " for " & GetBaseMid(MessageId) & " /auto/"
            Else
                strSubject = "Echo from " & strSiteCallsign & " for " & GetBaseMid(MessageId)
            End If
        End If
        thisReply.SetSubject(strSubject)
        thisReply.SetSource("RMS_Relay")
        thisReply.SetRMSOriginator(strSiteCallsign)
        ' As in GenerateMessageReply, only callsign senders get the HF-only routing flag.
        If Sender.IsCallsign Then
            thisReply.SetRoutingFlag(strHFOnlyFlag)
        End If
        thisReply.SetAutoForward(AutoForward)
        strNewMID = GetNewRandomMid()
        thisReply.SetMessageID(strNewMID)

        '
        'Generate reply
        '

        strBody = "---  " & strMsgType & " reply from " & strSiteCallsign & " for " & GetBaseMid(MessageId) & "  ---" & vbCr & vbCr
        strBody = strBody & strMsgType & " message path: " & MakeRMSPath(RMSPath) & vbCr & vbCr
        strBody = strBody & "---  Information about " & strSiteCallsign & "  ---" & vbCr
        strBody = strBody & "  Status at " & Format(Date.UtcNow, "yyyy/MM/dd HH:mm:ss UTC") & vbCr
        strBody = strBody & "  Uptime = " & GetUptime() & vbCr
        strBody = strBody & "  Connections passed to a CMS = " & intCMSConnectionCount.ToString & vbCr
        strBody = strBody & "  Radio-forwarding connections = " & intRadioForwardingConnectionCount.ToString & vbCr
        ' The two counts come from the database: pending uploads (honouring the local-user hold
        ' setting) and pending radio relays.
        strBody = strBody & "  Pending messages for CMS upload = " & objLocalDatabase.CountPendingMessages(True, False, False, blnHoldLocalUserMail).ToString & vbCr
        strBody = strBody & "  Pending messages for radio relay = " & objLocalDatabase.CountPendingMessages(False, True, False, False).ToString & vbCr
        strBody = strBody & "  SFI = " & intSFI.ToString & vbCr
        strBody = strBody & "  Last network update = " & strNetDateTime & vbCr
        strBody = strBody & "  Propagation matrix creation time = " & strMatrixDateTime & vbCr
        strBody = strBody & "  MPS file creation time = " & strMPS & vbCr
        strBody = strBody & "  Internet connectivity = " & UploadThroughInternet().ToString & vbCr
        strBody = strBody & "  Reach CMS via HF through another RMS = " & ForwardToCMS() & vbCr
        strBody = strBody & "  RMS Relay version " & Application.ProductVersion & vbCr & vbCr
        thisReply.SetBody(strBody)

        '
        'Determine routing.  If message was from Radio Network or if the local node is part of the network (i.e., a local traceroute) then reply by radio. 
        '
        Dim strReply As String = ""
        If blnRadioMessage Then
            objMessageTrace.TraceEvent(MessageId, "GenerateReply", "Generate " & strMsgType & " reply message: " & thisReply.MessageId, RMSOriginator, RMSDestination, "", "", "", 0, 0)
            objMessageTrace.TraceEvent(thisReply.MessageId, "QueueReply", "Post " & strMsgType & " reply for " & MessageId & " Send via radio", thisReply.RMSOriginator, "", "", thisReply.Subject, thisReply.Sender.RadioAddress, 0, 0)
            RoutingLog("Queue " & strMsgType & " radio-only reply " & thisReply.MessageId & " to " & Sender.RadioAddress & " for " & MessageId & " Send via radio", False)
            ' Radio replies skip SaveNewMessage's classification and go directly into routed
            ' queuing for the sender.
            strReply = thisReply.SaveRoutedMessageToGroup(Sender, True)
        Else
            objMessageTrace.TraceEvent(MessageId, "GenerateReply", "Generate " & strMsgType & " reply message: " & thisReply.MessageId & " Send via Internet", RMSOriginator, "", "", "", "", 0, 0)
            objMessageTrace.TraceEvent(thisReply.MessageId, "QueueReply", "Post " & strMsgType & " reply for " & MessageId & " Send via Internet", thisReply.RMSOriginator, "", "", thisReply.Subject, thisReply.Sender.RadioAddress, 0, 0)
            RoutingLog("Queue " & strMsgType & " reply " & thisReply.MessageId & " via Internet for " & MessageId, False)
            strReply = thisReply.SaveNewMessage(False, False, False)
        End If
        '
        'Note: the "traceroute requested" report is generated elsewhere
        '
        If IsTraceRoute(Subject) Then
            ' After a traceroute reply is queued, a second report tells the traceroute sender the
            ' reply's new MID. This message (Me) is passed as the source.
            GenerateTracerouteReplyReport(Me, thisReply.MessageId)
        End If

        Return strReply

    End Function

    ''' <summary>
    ''' Reports to the traceroute sender that a reply with strReplyID was queued. The report goes by
    ''' the Internet path through SaveNewMessage, then a "Traceroute" event with the base MID is
    ''' recorded.
    ''' </summary>
    Private Sub GenerateTracerouteReplyReport(objMessage As LocalMessage, strReplyID As String)

        Dim thisReply As New LocalMessage()
        Dim strCaller As String = objMessage.Sender.RadioAddress
        Dim strRMS As String = ""
        Dim strNewMID As String
        Dim strBody As String
        Dim trace As String

        If objMessage.cllToAddresses.Count > 0 Then
            strRMS = CType(objMessage.cllToAddresses.Item(1), LocalAddress).RadioAddress
        End If
        thisReply.AddAddress(strCaller)
        thisReply.SetSender(strSiteCallsign)
        thisReply.SetGridsquare(strGridSquare)
        thisReply.SetSubject("Traceroute reply report to " & strCaller & " from " & strSiteCallsign & " for " & GetBaseMid(objMessage.MessageId))
        thisReply.SetSource("RMS_Relay")
        thisReply.SetRMSOriginator(strSiteCallsign)
        strNewMID = GetNewRandomMid()
        thisReply.SetMessageID(strNewMID)

        strBody = "---  Traceroute reply report from " & strSiteCallsign & " to " & strCaller & " for " & GetBaseMid(objMessage.MessageId) & "  ---" & vbCr & vbCr
        strBody = strBody & "Report from: " & strSiteCallsign & vbCr
        strBody = strBody & "Sending TraceRoute reply with message ID: " & strReplyID & " in response to " & GetBaseMid(objMessage.MessageId) & vbCr
        strBody = strBody & "Traceroute reply by " & strSiteCallsign & " queued with message ID " & strReplyID & " at " & Format(Date.UtcNow, "yyyy/MM/dd HH:mm:ss UTC") & vbCr & vbCr
        thisReply.SetBody(strBody)

        objMessageTrace.TraceEvent(objMessage.MessageId, "GenerateReply", "Generate traceroute reply report message: " & thisReply.MessageId & " Send via Internet", objMessage.RMSOriginator, "", "", "", "", 0, 0)
        objMessageTrace.TraceEvent(thisReply.MessageId, "QueueReply", "Post traceroute reply report for " & objMessage.MessageId & " Send via Internet", thisReply.RMSOriginator, "", "", thisReply.Subject, thisReply.Sender.RadioAddress, 0, 0)
        RoutingLog("Queue traceroute reply report to " & strCaller & " Reply ID " & thisReply.MessageId & " via Internet in response to " & GetBaseMid(objMessage.MessageId), False)
        trace = thisReply.SaveNewMessage(False, False, False)
        '
        'This report is the final process in the proper tracerouting exchange = "TraceRoute complete"
        '
        ReportEvent("Traceroute", GetBaseMid(objMessage.MessageId), "", "", "", "", "", "", "", "")

    End Sub

    ''' <summary>
    ''' Decides whether an automatic error or status reply may go back to the sender. Messages whose
    ''' Source is "RMS_Relay", which every reply built in this class carries, get none, and neither
    ''' do HYBRID or MASTER, so replies are not answered. For another station's callsign, local
    ''' messages and locally held users always qualify. Otherwise a reply is allowed only when some
    ''' MPS of the sender is reachable from this site with this message's AutoForward setting.
    ''' Non-callsign senders and this site itself fall through to True. Under Option Compare Text
    ''' these string tests ignore case.
    ''' </summary>
    Public Function OkToReply() As Boolean

        Dim strMPS As List(Of String)
        Dim blnOkReply As Boolean = True

        If Source = "RMS_Relay" Then
            Return False
        End If
        '
        'check for local delivery errors
        '
        If Sender.RadioAddress = "HYBRID" Or Sender.RadioAddress = "MASTER" Then
            Return False
        End If
        '
        'if the original message was sent by a callsign, check if an error reply should be sent
        '
        If Sender.IsCallsign And Not (Sender.RadioAddress = strSiteCallsign) Then
            If blnLocalMessage Or HoldUserLocally(Sender.RadioAddress) Then
                Return True
            End If
            SyncLock objPropagationLock
                strMPS = objRouting.GetMPS(Sender.RadioAddress)
            End SyncLock
            ' No known MPS for the sender means there is no radio route back, so no reply is sent.
            If strMPS.Count = 0 Then
                Return False
            End If
            ' The MPS list and the reach checks use two separate holds of objPropagationLock, so
            ' the routing data can change between them.
            SyncLock objPropagationLock
                blnOkReply = False
                For Each strThisMPS As String In strMPS
                    If objRouting.CanReachRMS(strSiteCallsign, strThisMPS, AutoForward) Then blnOkReply = True
                Next
            End SyncLock
        End If
        Return blnOkReply
    End Function

    ''' <summary>
    ''' The address is cleaned before it is stored. Duplicates are not filtered, so an address added
    ''' twice becomes two recipients.
    ''' </summary>
    Public Sub AddAddress(strAddress As String, Optional blnCc As Boolean = False)

        '
        'add address
        '
        strAddress = CleanEmailAddress(strAddress)
        If blnCc = False Then
            cllToAddresses.Add(New LocalAddress(strAddress))
        Else
            cllCcAddresses.Add(New LocalAddress(strAddress))
        End If
    End Sub

    ''' <summary>
    ''' Replaces the Sender object instead of editing it, so an address object taken earlier keeps
    ''' its old value.
    ''' </summary>
    Public Sub SetSender(strSender As String)

        Sender = New LocalAddress(CleanEmailAddress(strSender))

    End Sub

    Public Sub SetGridsquare(strGridsquare As String)
        Gridsquare = strGridsquare
    End Sub

    Public Sub SetSubject(strSubject As String)
        Subject = strSubject
    End Sub

    Public Sub SetMessageID(strMessageID As String)
        MessageId = strMessageID
    End Sub

    Public Sub SetPrecedence(enmPrecedence As LocalDatabase.MessagePrecedence)
        Precedence = enmPrecedence
    End Sub

    Public Sub SetRMSDestination(strRMSDestination As String)

        RMSDestination = strRMSDestination

    End Sub

    Public Sub SetRMSOriginator(strRMSOriginator As String)

        RMSOriginator = strRMSOriginator

    End Sub

    Public Sub SetRoutingFlag(strRoutingFlag As String)
        RoutingFlag = strRoutingFlag
    End Sub

    Public Sub SetAutoForward(blnAutoForwardOnly As Boolean)
        AutoForward = blnAutoForwardOnly
    End Sub

    Public Sub SetSource(strSource As String)

        Source = strSource

    End Sub

    Public Sub SetBody(strBody As String)

        Body = strBody

    End Sub

    ''' <summary>
    ''' An explicit Location wins, and otherwise the grid square is converted. An invalid grid
    ''' square gives "", so EncodeHeader and PackB2Message write no X-Location header.
    ''' </summary>
    Public Function GetLocation() As String

        If Location <> "" Then Return Location
        If Gridsquare <> "" Then Return FormatGridsquareLocation(Gridsquare)

        Return ""

    End Function

    ''' <summary>
    ''' Turns a grid square into "lat N/S, lon E/W (Grid square)" using absolute values with six
    ''' decimals. Example: a square resolving to -33.5 and 151.25 gives "33.500000S, 151.250000E
    ''' (Grid square)". An invalid square returns "".
    ''' </summary>
    Public Function FormatGridsquareLocation(strGridsquare As String) As String
        Dim ll As WinlinkInterop.Enumerations.LatitudeLongitude
        Dim dblLatitude As Double
        Dim dblLongitude As Double

        ll = GridSquareToLatitudeLongitude(strGridsquare)
        If ll.blnValid = False Then Return ""
        dblLatitude = ll.dblLatitude
        dblLongitude = ll.dblLongitude
        Dim strNorthSouth As String = "N"
        If dblLatitude < 0 Then
            dblLatitude = -dblLatitude
            strNorthSouth = "S"
        End If
        Dim strEastWest As String = "E"
        If dblLongitude < 0 Then
            strEastWest = "W"
            dblLongitude = -dblLongitude
        End If
        Return ConvertDoubleToString(dblLatitude, "0.000000") & strNorthSouth & ", " & ConvertDoubleToString(dblLongitude, "0.000000") & strEastWest & " (Grid square)"
    End Function

    ''' <summary>
    ''' Returns the framed transfer image starting at byte intOffset of bytCompressed. On a framing
    ''' failure it returns a one-element array holding a zero byte, not Nothing. bytCompressed must
    ''' already be filled, for example by B2Proposal or PackB2Message.
    ''' </summary>
    Public Function B2Output(intOffset As Integer) As Byte()

        If FormatForBinaryTransmission(intOffset) Then
            B2Output = bytFormatted
            Exit Function
        End If
        B2Output = New Byte(0) {}

    End Function

    Public Function B2Proposal(Optional strDestinationRMS As String = "", Optional strForwarding As String = "") As String

        'If B2 message is currently compressed, leave it compressed
        'If B2 message is currently uncompressed, leave it uncompressed
        'Zero padding is done elsewhere
        If MessageId.Length = 0 Then Return ""
        ' Packing here refreshes both byte images, so the sizes in the proposal match what
        ' B2Output frames later.
        If PackB2Message() = False Then Return ""

        Dim strProposalMid As String = MessageId

        If strDestinationRMS <> "" Then
            strProposalMid = strProposalMid & "@" & strDestinationRMS
            If strForwarding <> "" And GetMidForwarding(strProposalMid) = "" Then strProposalMid = strProposalMid & "@" & strForwarding
        End If

        Return "FC EM " & strProposalMid & " " & bytUncompressed.Length.ToString & " " & bytCompressed.Length.ToString & " 0"

    End Function

    ''' <summary>
    ''' Feeds one received byte to the transfer parser and reports the result. The codes are: 0 more
    ''' data needed, 2 header or data block complete, 3 resume header block complete, 1 message
    ''' complete with a good checksum, -1 framing error, -2 checksum mismatch, -3 over the 50 MiB
    ''' limit. Cases that reach End Select without a Return yield the default 0. The Static locals
    ''' persist between calls on this instance, and the checksum summed here is the Static
    ''' intCheckSum, not the class field.
    ''' </summary>
    Public Function BinaryInput(bytSingle As Byte) As Integer

        Static strSubject As New Text.StringBuilder
        Static strOffset As String
        Static intCheckSum As Integer
        Static intCounter As Integer
        Static intHeaderCount As Integer
        Static intBlockSize As Integer
        ' Upper bound of the receive buffer. It grows by 10000 on each overflow and, being Static,
        ' the grown size carries over to any later SOH on this instance.
        Static intBufferSize As Integer = 130000

        ' Bytes arriving before an SOH are ignored, because only SOH leaves the first state.
        Select Case enmState
        Case DecodeState.GetStartOfHeader
            If bytSingle = SOH Then

                ' SOH resets the header accumulators and allocates a fresh buffer, discarding any
                ' earlier received data.
                strSubject.Length = 0
                strOffset = ""
                intCheckSum = 0
                intProgress = 0
                ' intProgress restarts at 0 here, so the new buffer is filled from its first
                ' element.
                ReDim bytCompressed(intBufferSize)
                enmState = DecodeState.GetHeaderCount

            End If
        Case DecodeState.GetHeaderCount
            ' The count byte is the number of bytes in the subject plus the offset, including both
            ' NUL terminators. FormatForBinaryTransmission writes it the same way.
            intCounter = bytSingle
            intHeaderCount = intCounter
            enmState = DecodeState.GetSubject

        Case DecodeState.GetSubject
            ' Every subject and offset byte uses up one count. Running out before both NULs is a
            ' framing error.
            If intHeaderCount <= 0 Then
                Return -1
            End If
            intHeaderCount -= 1
            ' A subject NUL that leaves no count for the offset field is also an error, because
            ' the offset needs at least its own NUL.
            If bytSingle <> 0 Then
                strSubject.Append(Chr(bytSingle))
            ElseIf intHeaderCount = 0 Then
                Return -1
            Else
                ' Control characters in the subject become spaces, an empty subject becomes "(No
                ' subject)", and "/AUTO/" in any case sets AutoForward.
                Subject = NormalizeReceivedB2HeaderValue(strSubject.ToString)
                If Subject = "" Then Subject = "(No subject)"
                If Subject.ToUpper.Contains("/AUTO/") Then
                    AutoForward = True
                End If
                enmState = DecodeState.GetOffset
            End If

        Case DecodeState.GetOffset
            If intHeaderCount <= 0 Then
                Return -1
            End If
            intHeaderCount -= 1
            ' The offset's terminating NUL must use exactly the last counted byte; any count left
            ' over is an error.
            If bytSingle <> 0 Then
                strOffset = strOffset & Chr(bytSingle)
            ElseIf intHeaderCount <> 0 Then
                Return -1
            Else
                enmState = DecodeState.GetStartOfBlock
                ' Returning 2 lets the caller act on the header before any data arrives.
                Return 2   'header complete
            End If

        Case DecodeState.GetStartOfBlock
            ' Between blocks only STX (another block) or EOT (checksum follows) is valid.
            If bytSingle = STX Then
                enmState = DecodeState.GetBlockCount
            ElseIf bytSingle = EOT Then
                enmState = DecodeState.GetChecksum
            Else
                Return -1
            End If

        Case DecodeState.GetBlockCount
            intBlockSize = bytSingle
            ' A count byte of 0 stands for 256 data bytes.
            If intBlockSize = 0 Then intBlockSize = 256
            ' After SetInputPartialMessage found a partial file, the first block is the resume
            ' header. The flag is cleared here, so every later block is data.
            If blnPartialHeader Then
                enmState = DecodeState.GetPartialHeaderBlock
                blnPartialHeader = False
                intFirst6Index = 0
            Else
                enmState = DecodeState.GetDataBlock
            End If

        Case DecodeState.GetPartialHeaderBlock
            ' Resume header bytes count toward the checksum, matching FormatForBinaryTransmission,
            ' which adds the same six bytes to its sum.
            intCheckSum = (intCheckSum + bytSingle) And 255
            intBlockSize -= 1
            If intFirst6Index < 6 Then
                bytFirst6(intFirst6Index) = bytSingle
                intFirst6Index += 1
            End If
            If intBlockSize = 0 Then
                enmState = DecodeState.GetStartOfBlock
                ' 3 marks the end of the resume header. InjectPartialMessage can then place the
                ' saved partial bytes ahead of the new data and return the parser to
                ' GetStartOfBlock.
                Return 3
            Else
                Return 0
            End If

        Case DecodeState.GetDataBlock
            ' 52428800 bytes (50 MiB) is the most a transfer may bring in.
            If intProgress >= 52428800 Then Return -3
            bytCompressed(intProgress) = bytSingle
            intCheckSum = (intCheckSum + bytSingle) And 255
            intProgress += 1
            ' Each data byte is also copied into the partial-file buffer when partial storage is
            ' on.
            StoreDataByte(bytSingle)
            ' The buffer grows when the next write index passes its upper bound. Growth stops at
            ' index 52428799, and the limit test above keeps every write inside the array.
            If intProgress > UBound(bytCompressed) Then
                intBufferSize = Math.Min(52428799, Math.Max(intBufferSize, UBound(bytCompressed)) + 10000)
                ReDim Preserve bytCompressed(intBufferSize)
            End If
            intBlockSize -= 1
            If intBlockSize <> 0 Then
                Return 0
            End If
            enmState = DecodeState.GetStartOfBlock
            ' A data block ended. Each 2 here is a point where FlushDataBlock can write a whole
            ' block to the partial file.
            Return 2

        Case DecodeState.GetChecksum
            'The byte which we have been parsing gets tossed...
            ReDim Preserve bytCompressed(intProgress - 1)
            ' The sender transmits the two's-complement negation of the byte sum, so the byte sum
            ' plus the checksum is 0 mod 256. Example: data bytes summing to 300 leave 44 after
            ' And 255, and (-44) And 255 = 212 is the expected checksum byte.
            intCheckSum = ((intCheckSum And 255) * -1) And 255
            ' A mismatch returns -2; the bytes stay in bytCompressed, already trimmed to the
            ' received length.
            If bytSingle <> intCheckSum Then
                Return -2
            End If

            Return 1
        End Select
    End Function

    Private Shared Function NormalizeReceivedB2HeaderValue(strInput As String) As String
        '
        ' Build one display/storage form for every received B2 text field. Control octets and line
        ' terminations in subject or address fields would change parser behavior, while line breaks in
        ' user text fields would make the quoted-printable MIME header reject the reconstructed message.
        '
        If strInput Is Nothing OrElse strInput = "" Then Return ""
        ' CRLF pairs are replaced before the per-character pass, so a line break becomes one space
        ' rather than two. Example: "A" + CRLF + "B" + Tab + "C" gives "A B C".
        strInput = strInput.Replace(vbCrLf, " ")

        Dim b As New StringBuilder
        For Each c As Char In strInput
            Select Case AscW(c)
                ' Code points 0 to 31 and 127 become spaces. Characters above 127 are kept
                ' unchanged.
                Case 0 To 31, 127
                    b.Append(" "c)
                Case Else
                    b.Append(c)
            End Select
        Next
        Return b.ToString
    End Function

    ''' <summary>
    ''' Appends one received data byte to bytDataBlock when partial storage is enabled, growing the
    ''' buffer by 250 when it is full. FlushDataBlock later writes or drops the collected bytes.
    ''' </summary>
    Private Sub StoreDataByte(bytSingle As Byte)

        If blnStorePartialMessages = False Then Return

        If bytDataBlock Is Nothing OrElse intDataBlockBytes > UBound(bytDataBlock) Then
            ReDim Preserve bytDataBlock(intDataBlockBytes + 250)
        End If

        bytDataBlock(intDataBlockBytes) = bytSingle
        intDataBlockBytes += 1

    End Sub

    ''' <summary>
    ''' Writes the collected block to the partial file "&lt;MID&gt;.bin" and resets the byte count.
    ''' Only a block of exactly intB2BlockSize bytes, in a buffer of that same length, is written,
    ''' so the file grows by whole blocks and anything else is dropped. It returns True when nothing
    ''' was pending or the write succeeded. It returns False when a non-empty block was dropped or
    ''' the write failed.
    ''' </summary>
    Public Function FlushDataBlock(strMID As String) As Boolean

        FlushDataBlock = False
        If intDataBlockBytes = 0 Then
            Return True
        End If

        If strMID IsNot Nothing AndAlso (strMID <> "" And blnStorePartialMessages And intDataBlockBytes = intB2BlockSize And bytDataBlock.Length = intB2BlockSize) Then
            Try
                ' WriteAllBytes with append set to True adds this block after the blocks already
                ' in the file.
                My.Computer.FileSystem.WriteAllBytes(strPartialsDirectory & strMID & ".bin", bytDataBlock, True)
                FlushDataBlock = True
            Catch
                Exception("[FlushDataBlock] Error writing partial block for " & strMID & " " & Err.Description, False)
            End Try
        End If
        intDataBlockBytes = 0

    End Function

    ''' <summary>
    ''' Copies the bytes loaded by SetInputPartialMessage into bytCompressed at the current receive
    ''' position and advances intProgress by that count. It then sets the parser to expect the next
    ''' block. It returns the number of bytes copied, or 0 when no partial is loaded or the total
    ''' would pass 50 MiB.
    ''' </summary>
    Public Function InjectPartialMessage() As Integer

        If intInputOffset = 0 Then Return 0

        ' Long arithmetic keeps the sum from overflowing Integer before the limit test.
        If CLng(intProgress) + CLng(intInputOffset) > 52428800L Then Return 0
        ' The buffer grows with 10000 spare bytes, capped at the same index limit BinaryInput
        ' uses.
        If intProgress + intInputOffset >= UBound(bytCompressed) Then
            Dim intNewSize As Integer = Math.Min(52428799, intProgress + intInputOffset + 10000)
            ReDim Preserve bytCompressed(intNewSize)
        End If

        For intVal As Integer = 0 To intInputOffset - 1
            bytCompressed(intProgress) = bytPartialMessage(intVal)
            intProgress += 1
        Next

        Dim intReturn As Integer = intInputOffset
        enmState = DecodeState.GetStartOfBlock
        Return intReturn

    End Function

    ''' <summary>
    ''' Copies the one-based Collection into a zero-based array of radio addresses. With no Cc
    ''' recipients it returns an empty array, not Nothing.
    ''' </summary>
    Public ReadOnly Property CcAddresses() As String()
        Get
            Dim i As Integer
            If cllCcAddresses.Count > 0 Then
                ReDim CcAddresses(cllCcAddresses.Count - 1)
                For i = 1 To cllCcAddresses.Count
                    CcAddresses(i - 1) = CType(cllCcAddresses.Item(i), LocalAddress).RadioAddress
                Next
            Else
                ReDim CcAddresses(-1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Releases the collections, the sender and the attachments. The object cannot be used
    ''' afterwards, because nearly every method reads these members.
    ''' </summary>
    Public Sub Close()

        objCompression = Nothing

        cllToAddresses.Clear()
        cllToAddresses = Nothing

        cllCcAddresses.Clear()
        cllCcAddresses = Nothing

        Sender = Nothing

        Attachments.Clear()
        Attachments = Nothing
    End Sub

    ''' <summary>
    ''' Encodes bytUncompressed into bytCompressed. Real compression is used only when
    ''' blnDoCompression is set, and blnCRC is passed on to the encoder. Success means the encoder
    ''' returned a positive length; an exception gives False.
    ''' </summary>
    Public Function Compress(blnCRC As Boolean) As Boolean
        Dim blnReturn As Boolean = False
        Try
            If blnDoCompression Then
                blnReturn = Compression.Encode(bytUncompressed, bytCompressed, blnCRC) > 0
            Else
                blnReturn = Compression.EncodeNoCompression(bytUncompressed, bytCompressed, blnCRC) > 0
            End If
        Catch
            Return False
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Trims and parses a decimal size. Nothing, non-numeric, overflowing or negative text gives
    ''' False and a size of 0. Example: " 1500 " gives 1500, and "-1" gives False.
    ''' </summary>
    Private Shared Function TryParseNonNegativeB2Size(strValue As String, ByRef intSize As Integer) As Boolean

        intSize = 0
        If strValue Is Nothing Then Return False

        Dim intWork As Integer = 0
        If Not Integer.TryParse(strValue.Trim, intWork) Then Return False
        If intWork < 0 Then Return False

        intSize = intWork
        Return True
    End Function

    Private Shared Function ValidateB2ContentLayout(bytMessage() As Byte, intBodyStart As Integer, intBodySize As Integer, cllAttachmentSizes As Collection) As Boolean
        '
        ' A compression checksum protects the compressed byte stream, but it cannot prove that an extracted
        ' message body and the attachment separators/payloads match sizes carried in the B2 headers.
        ' Require the complete body and every declared attachment to fit before their lengths are consumed.
        '
        If bytMessage Is Nothing OrElse intBodyStart < 0 OrElse intBodySize < 0 Then Return False

        ' Walks the layout: the body, then for each attachment a CR LF pair followed by its bytes.
        ' Long positions keep large declared sizes from overflowing. Example: 1000 bytes, body
        ' start 200, size 300 reaches position 500. An attachment of 400 needs CR LF at 500 and
        ' 501 and fits in the 498 bytes left, reaching 902. A second of 100 finds its CR LF at 902
        ' and 903 but only 96 bytes remain, so the result is False.
        Dim lngAvailableBytes As Long = bytMessage.Length
        Dim lngPosition As Long = CLng(intBodyStart) + CLng(intBodySize)
        If lngPosition > lngAvailableBytes Then Return False

        For Each intAttachmentSize As Integer In cllAttachmentSizes
            If intAttachmentSize < 0 Then Return False
            If lngPosition + 2L > lngAvailableBytes Then Return False
            If bytMessage(CInt(lngPosition)) <> 13 OrElse bytMessage(CInt(lngPosition + 1L)) <> 10 Then
                Return False
            End If
            lngPosition += 2L
            If intAttachmentSize > lngAvailableBytes - lngPosition Then Return False
            lngPosition += CLng(intAttachmentSize)
        Next

        ' A CR LF after the last attachment is not required for the layout to pass.
        Return True
    End Function

    ''' <summary>
    ''' Parses bytUncompressed into this object's fields: header lines up to the first empty line,
    ''' then a body of the "Body:" size, then each attachment sized by its "File:" header.
    ''' MessageIdRMS must already hold the accepted proposal MID, because the MID header has to
    ''' match it. Any limit breach, absent MID or Body header, MID mismatch, unsafe storage ID or
    ''' bad layout is logged and returns False, leaving the fields partly filled.
    ''' </summary>
    Public Function DecodeB2Message() As Boolean
        '
        'parse B2 message from bytUncompressed bytes
        'return true if successful
        '
        If UBound(bytCompressed) < 10 Then
            ' This guard checks bytCompressed, not the text being parsed: a compressed image
            ' shorter than 11 bytes is refused before parsing.
            Return False
        End If
        Try
            '
            'use a state machine to parse the uncompressed message header
            '
            Dim intCharCount As Integer = 0
            Dim intBodySize As Integer = 0
            Dim intHeaderLineCount As Integer = 0
            Dim blnMidFound As Boolean
            Dim blnBodyFound As Boolean
            Dim intBodyStart As Integer
            Dim intBind As Integer

            Dim strLastLine As New Text.StringBuilder
            Dim bytSingle As Byte
            Dim cllFrom As New Collection
            Dim cllSize As New Collection

            ' Addresses and routing fields are cleared, so values from the constructor or an
            ' earlier decode cannot survive. RMSOriginator is refilled at the end.
            cllToAddresses.Clear()
            cllCcAddresses.Clear()
            RMSDestination = ""
            RMSOriginator = ""
            RMSPath = ""
            RoutingFlag = ""
            AutoForward = False

            For Each bytSingle In bytUncompressed
                intCharCount += 1
                ' intCharCount counts every byte, CR and LF included. It caps the whole header at
                ' intMaxReceivedB2HeaderBytes, and after the loop it marks where the header ended.
                If intCharCount > intMaxReceivedB2HeaderBytes Then
                    Exception("[LocalMessage.DecodeB2Message] Rejected message with an oversized B2 header.", False)
                    Return False
                End If
                ' Lines end at CR. LF is skipped wherever it appears, so a bare LF does not end a
                ' line.
                If bytSingle = 10 Then
                    '
                    'skip line feed, which is is the second byte in line terminator CRLF
                    '
                ElseIf bytSingle = 13 Then
                    '
                    'when carriage return encountered, parse each complete header line
                    '
                    intHeaderLineCount += 1
                    ' The empty ending line also counts toward the line limit.
                    If intHeaderLineCount > intMaxReceivedB2HeaderLines Then
                        Exception("[LocalMessage.DecodeB2Message] Rejected message with too many B2 header lines.", False)
                        Return False
                    End If
                    ' Header names are matched on an upper-cased copy. From, To, Cc and the X-RMS
                    ' values are read from strLastLine, keeping their case, while X-Source,
                    ' X-Location, MBO and File values come from the upper-cased copy.
                    Dim strLine As String = strLastLine.ToString.ToUpper
                    ' The empty line after the last header ends the loop with intCharCount at that
                    ' line's CR.
                    If strLine = "" Then
                        'an empty line ends the header
                        Exit For
                    ElseIf strLine.IndexOf("DATE:") = 0 Then
                        'get the message date from the "date:" line
                        Dim strDate As String
                        ' Dots and dashes become slashes before ReformatDate. If ParseGeneralDate
                        ' throws, the current UTC time is used.
                        strDate = strLine.Substring(5)
                        strDate = Replace(strDate, ".", "/")
                        strDate = Replace(strDate, "-", "/")
                        strDate = ReformatDate(strDate)
                        Try
                            MessageDate = objWL2KInterop.ParseGeneralDate(strDate, Date.MinValue)
                        Catch
                            MessageDate = System.DateTime.UtcNow
                        End Try
                    ElseIf strLine.IndexOf("MID:") = 0 Then
                        'get MID from "MID:" line
                        Dim strBaseMid As String = Trim(strLine.Substring(4))
                        ' The MID must appear only once, be valid and equal the base of
                        ' MessageIdRMS, ignoring case. A message whose MID differs from the
                        ' proposal it arrived under is refused.
                        If blnMidFound OrElse Not IsValidMessageId(strBaseMid) OrElse String.IsNullOrEmpty(MessageIdRMS) OrElse Not String.Equals(strBaseMid, GetBaseMid(MessageIdRMS), StringComparison.OrdinalIgnoreCase) Then
                            Exception("[LocalMessage.DecodeB2Message] Rejected message whose MID header does not match its accepted proposal.", False)
                            Return False
                        End If
                        MessageId = strBaseMid
                        blnMidFound = True
                    ElseIf strLine.IndexOf("FROM:") = 0 Then
                        ' Substring(5) skips "From:". The value is normalized and then cleaned as
                        ' an address.
                        Sender.RadioAddress = CleanEmailAddress(NormalizeReceivedB2HeaderValue(strLastLine.ToString.Substring(5)))
                    ElseIf strLine.IndexOf("TO:") = 0 Then
                        ' To and Cc share one address limit, checked before each add.
                        If cllToAddresses.Count + cllCcAddresses.Count >= intMaxReceivedB2Addresses Then
                            Exception("[LocalMessage.DecodeB2Message] Rejected message with too many destination addresses.", False)
                            Return False
                        End If
                        cllToAddresses.Add(New LocalAddress(Trim(NormalizeReceivedB2HeaderValue(strLastLine.ToString.Substring(3)))))
                    ElseIf strLine.IndexOf("CC:") = 0 Then
                        If cllToAddresses.Count + cllCcAddresses.Count >= intMaxReceivedB2Addresses Then
                            Exception("[LocalMessage.DecodeB2Message] Rejected message with too many destination addresses.", False)
                            Return False
                        End If
                        cllCcAddresses.Add(New LocalAddress(Trim(NormalizeReceivedB2HeaderValue(strLastLine.ToString.Substring(3)))))
                    ElseIf strLine.IndexOf("X-RMS-ORIGINATOR:") = 0 Then
                        RMSOriginator = NormalizeReceivedB2HeaderValue(strLastLine.ToString.Substring(17)).Trim
                    ElseIf strLine.IndexOf("X-RMS-DESTINATION:") = 0 Then
                        RMSDestination = StripFolderInfo(NormalizeReceivedB2HeaderValue(strLastLine.ToString.Substring(18)).Trim)
                    ElseIf strLine.IndexOf("X-RMS-PATH:") = 0 Then
                        ' The path has control characters removed by RemoveControl rather than by
                        ' NormalizeReceivedB2HeaderValue.
                        RMSPath = RemoveControl(strLastLine.ToString.Substring(11)).Trim
                    ElseIf strLine.IndexOf("X-RMS-ROUTING:") = 0 Then
                        RoutingFlag = StripFolderInfo(NormalizeReceivedB2HeaderValue(strLastLine.ToString.Substring(14)).Trim)
                    ElseIf strLine.IndexOf("X-RMS-FORWARDING: AUTO") = 0 Then
                        ' Only "X-RMS-FORWARDING: AUTO" with exactly one space matches, in any
                        ' case, because the line was upper-cased.
                        AutoForward = True
                    ElseIf strLine.StartsWith("X-SOURCE:") Then
                        Source = Trim(NormalizeReceivedB2HeaderValue(strLine.Substring(9)).Trim)
                    ElseIf strLine.StartsWith("X-LOCATION:") Then
                        Location = Trim(NormalizeReceivedB2HeaderValue(strLine.Substring(11)).Trim)
                    ElseIf strLine.IndexOf("BODY:") = 0 Then
                        ' A second Body header, or a size that is not a non-negative integer,
                        ' rejects the message.
                        If blnBodyFound OrElse Not TryParseNonNegativeB2Size(strLine.Substring(5), intBodySize) Then
                            Exception("[LocalMessage.DecodeB2Message] Rejected message with an invalid Body size.", False)
                            Return False
                        End If
                        blnBodyFound = True
                    ElseIf strLine.IndexOf("MBO:") = 0 Then    'MBO and X-Source are equivalent, assume X-Source takes precedence
                        ' MBO and X-Source both write Source, so whichever appears later in the
                        ' header wins.
                        Source = Trim(NormalizeReceivedB2HeaderValue(strLine.Substring(4)))
                    ElseIf strLine.IndexOf("FILE:") = 0 Then
                        ' The attachment limit is checked before the File line is parsed.
                        If cllFrom.Count >= intMaxReceivedB2Attachments Then
                            Exception("[LocalMessage.DecodeB2Message] Rejected message with too many attachments.", False)
                            Return False
                        End If
                        ' The line is split on single spaces, so strParts(1) must be the size.
                        ' Extra spaces after "File:" leave an empty part that fails parsing, and
                        ' fewer than three parts means there is no name.
                        Dim strParts() As String = strLine.Split(" "c)
                        If strParts.Length < 3 Then
                            Exception("[LocalMessage.DecodeB2Message] Rejected malformed File header.", False)
                            Return False
                        End If
                        Dim intAttachmentSize As Integer = 0
                        If Not TryParseNonNegativeB2Size(strParts(1), intAttachmentSize) Then
                            Exception("[LocalMessage.DecodeB2Message] Rejected message with an invalid File size.", False)
                            Return False
                        End If
                        ' The name starts after "File: " (6 characters), the size digits and one
                        ' space. Example: "File: 1234 report.txt" gives 7 + 4 = 11, so the name is
                        ' "report.txt", taken from the line in its received case.
                        Dim strOriginalFileName As String = Trim(strLastLine.ToString.Substring(7 + strParts(1).Length))
                        ' A changed name is kept in its sanitized form; the change is only logged.
                        Dim strFileName As String = SanitizeReceivedAttachmentFileName(strOriginalFileName)
                        If strFileName <> strOriginalFileName Then
                            Exception("[LocalMessage.DecodeB2Message] Sanitized an unsafe received attachment file name.", False)
                        End If
                        cllFrom.Add(strFileName)
                        cllSize.Add(intAttachmentSize)

                    Else
                        'no action for other headers
                    End If
                    ' strLastLine is reused for the next line, so it must be cleared after every
                    ' CR.
                    strLastLine.Length = 0
                Else
                    ' A line that reaches intMaxReceivedB2HeaderLineLength characters before its
                    ' CR is rejected.
                    If strLastLine.Length >= intMaxReceivedB2HeaderLineLength Then
                        Exception("[LocalMessage.DecodeB2Message] Rejected message with an oversized B2 header line.", False)
                        Return False
                    End If
                    strLastLine.Append(Chr(bytSingle))
                End If
            Next
            ' A header with no MID or no Body line is refused here.
            If Not blnMidFound OrElse Not blnBodyFound Then
                Exception("[LocalMessage.DecodeB2Message] Rejected message missing a required MID or Body header.", False)
                Return False
            End If
            '
            'if message contains an RMS Destination, append it to MID, otherwise set RMSDestination to the specified destination
            '
            If RMSDestination <> "" And GetMidRMS(MessageId) = "" Then
                ' A MID without an RMS part gets "@RMSDestination" and, if set, "@RoutingFlag",
                ' the same storage form MessageIdRMS composes. Example: "M1" with "R1" and "F"
                ' becomes "M1@R1@F".
                MessageId = MessageId & "@" & RMSDestination
                If RoutingFlag <> "" Then
                    MessageId = MessageId & "@" & RoutingFlag
                End If
            End If
            ' The suffixed MID is checked here, because it becomes the storage name.
            If Not IsValidRoutedMessageStorageId(MessageId) Then
                Exception("[LocalMessage.DecodeB2Message] Rejected message with an unsafe final storage ID.", False)
                Return False
            End If
            ' An empty or absent originator header falls back to this site.
            If RMSOriginator = "" Then RMSOriginator = strSiteCallsign
            '
            'parse body and attachment(s)
            '
            intBodyStart = intCharCount + 1
            ' intCharCount is one past the index of the ending CR, so adding one skips its LF.
            ' Example: an ending CR at index 99 leaves intCharCount at 100, and the body starts at
            ' index 101.
            If Not ValidateB2ContentLayout(bytUncompressed, intBodyStart, intBodySize, cllSize) Then
                Exception("[LocalMessage.DecodeB2Message] Rejected message with invalid body or attachment boundaries.", False)
                Return False
            End If

            strLastLine.Length = 0
            ' One character is made per byte, and the body is rebuilt with no text decoding.
            For intBind = intBodyStart To intBodyStart + intBodySize - 1
                strLastLine.Append(Chr(bytUncompressed(intBind)))
            Next
            Body = strLastLine.ToString
            ' Without attachments the method is done. The extra clean-up of cllFrom and cllSize
            ' below is only reached when attachments exist.
            If cllFrom.Count = 0 Then Return True
            '
            'parse attachments if any are present
            'attachment format is <CR><LF>filename<CR><LF>data
            '
            For i As Integer = 1 To cllFrom.Count
                Dim newAttachment As Attachment
                newAttachment.FileName = CType(cllFrom(i), String)
                ' The image is sized exactly from the File header; a size of 0 gives an empty
                ' array.
                ReDim newAttachment.Image(CInt(cllSize(i)) - 1)
                ' The loops leave intBind one past the body or the previous attachment (at
                ' intBodyStart for an empty body), so adding 2 skips the CR LF that
                ' ValidateB2ContentLayout already checked.
                intBind += 2    'skip over CR/LF
                For intSize As Integer = 0 To CInt(cllSize(i)) - 1
                    newAttachment.Image(intSize) = bytUncompressed(intBind)
                    intBind += 1
                Next
                Attachments.Add(newAttachment)
            Next
            cllFrom.Clear()
            cllFrom = Nothing
            cllSize.Clear()
            cllSize = Nothing
        Catch
            Exception("[RMSMessage.DecodeB2Message] " & Err.Description, False)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Reads the four-byte little-endian length at the start of bytCompressed, after two CRC bytes
    ''' when blnCRC is set. It requires that value to equal intUncompressedSize, with both in 1 to
    ''' 52428800. Example: bytes 10 27 00 00 give 10 + 39 × 256 = 9994. Long arithmetic keeps a high
    ''' byte above 127 from overflowing.
    ''' </summary>
    Private Function HasValidEmbeddedUncompressedSize(blnCRC As Boolean) As Boolean

        If intUncompressedSize <= 0 Then Return False
        If intUncompressedSize > 52428800 Then Return False
        If bytCompressed Is Nothing Then Return False

        Dim intSizeOffset As Integer = 0
        If blnCRC Then intSizeOffset = 2
        If bytCompressed.Length < intSizeOffset + 4 Then Return False

        Dim lngEmbeddedUncompressedSize As Long
        lngEmbeddedUncompressedSize = CLng(bytCompressed(intSizeOffset))
        lngEmbeddedUncompressedSize += CLng(bytCompressed(intSizeOffset + 1)) * 256&
        lngEmbeddedUncompressedSize += CLng(bytCompressed(intSizeOffset + 2)) * 65536&
        lngEmbeddedUncompressedSize += CLng(bytCompressed(intSizeOffset + 3)) * 16777216

        If lngEmbeddedUncompressedSize <= 0 Then Return False
        If lngEmbeddedUncompressedSize > 52428800L Then Return False

        Return lngEmbeddedUncompressedSize = intUncompressedSize

    End Function

    ''' <summary>
    ''' Twin of Decompress for images written by EncodeNoCompression. The size check and
    ''' partial-file handling are the same, so change both together.
    ''' </summary>
    Public Function DecompressNoCompression(blnCRC As Boolean, strCaller As String) As Boolean
        '
        'decompress byte() and return the original bytes
        '
        Dim blnReturn As Boolean
        Try
            If Not HasValidEmbeddedUncompressedSize(blnCRC) Then
                RoutingLog(strCaller & ": Invalid embedded uncompressed size for " & MessageIdRMS, False)
                Return False
            End If
            blnReturn = Compression.DecodeNoCompression(bytCompressed, bytUncompressed, blnCRC, intUncompressedSize) > 0
            If intPartialMessageStart > 0 Then
                If blnReturn Then
                    RoutingLog(strCaller & ": Partial message decompression successful. MID = " & MessageIdRMS & ", Start = " & intPartialMessageStart.ToString, False)
                    objMessageTrace.TraceEvent(MessageIdRMS, "PartialMsgSuccess", "Partial successfully used.  Partial size = " & intPartialMessageStart.ToString, "", "", "", "", "", 0, 0)
                Else
                    RoutingLog(strCaller & ": Partial message decompression error. MID = " & MessageIdRMS & ", Start = " & intPartialMessageStart.ToString, False)
                    Exception(strCaller & ": Partial message decompression error. MID = " & MessageIdRMS & ", Start = " & intPartialMessageStart.ToString, False)
                    objMessageTrace.TraceEvent(MessageIdRMS, "PartialMsgDecompError", "Partial message decompression error. Start = " & intPartialMessageStart.ToString, "", "", "", "", "", 0, 0)
                    If System.IO.File.Exists(strPartialsDirectory & MessageIdRMS & ".bin") Then
                        DeletePartialMessage(MessageIdRMS)
                    End If
                End If
            End If
        Catch
            Return False
        End Try
        Return blnReturn

    End Function

    ''' <summary>
    ''' Decodes bytCompressed into bytUncompressed after the embedded size check. When the receive
    ''' resumed from a partial file, the outcome is logged and traced. On failure the partial file
    ''' is deleted, so the next attempt starts from byte zero instead of reusing the bad bytes. An
    ''' exception gives False.
    ''' </summary>
    Public Function Decompress(blnCRC As Boolean, strCaller As String) As Boolean
        '
        'decompress byte() and return the original bytes
        '
        Dim blnReturn As Boolean
        Try
            If Not HasValidEmbeddedUncompressedSize(blnCRC) Then
                RoutingLog(strCaller & ": Invalid embedded uncompressed size for " & MessageIdRMS, False)
                Return False
            End If
            blnReturn = Compression.Decode(bytCompressed, bytUncompressed, blnCRC, intUncompressedSize) > 0
            If intPartialMessageStart > 0 Then
                If blnReturn Then
                    RoutingLog(strCaller & ": Partial message decompression successful. MID = " & MessageIdRMS & ", Start = " & intPartialMessageStart.ToString, False)
                    objMessageTrace.TraceEvent(MessageIdRMS, "PartialMsgSuccess", "Partial successfully used.  Partial size = " & intPartialMessageStart.ToString, "", "", "", "", "", 0, 0)
                Else
                    RoutingLog(strCaller & ": Partial message decompression error. MID = " & MessageIdRMS & ", Start = " & intPartialMessageStart.ToString, False)
                    Exception(strCaller & ": Partial message decompression error. MID = " & MessageIdRMS & ", Start = " & intPartialMessageStart.ToString, False)
                    objMessageTrace.TraceEvent(MessageIdRMS, "PartialMsgDecompError", "Partial message decompression error. Start = " & intPartialMessageStart.ToString, "", "", "", "", "", 0, 0)
                    If System.IO.File.Exists(strPartialsDirectory & MessageIdRMS & ".bin") Then
                        DeletePartialMessage(MessageIdRMS)
                    End If
                End If
            End If
        Catch
            Return False
        End Try
        Return blnReturn

    End Function

    ''' <summary>
    ''' Reads fields from the MIME Header text. Folded lines are unfolded first: a comma, CRLF and
    ''' space become ";", which is the form EncodeHeader writes for address lists, and other
    ''' CRLF+space or CRLF+tab continuations become a space. Example: "To: A," CRLF " B" becomes
    ''' "To: A;B", giving two To addresses. Header names are matched with case-sensitive StartsWith.
    ''' blnLocal is reset to True, and an X-CMS header clears it.
    ''' </summary>
    Private Sub DecodeHeader()

        Dim strLine As String
        Dim strLines() As String
        Dim strAddresses() As String
        Dim strAddr As String

        blnLocal = True

        'determine addresses
        cllToAddresses.Clear()
        cllCcAddresses.Clear()

        strLines = System.Text.RegularExpressions.Regex.Split(Header.Replace("," & vbCrLf & " ", ";").Replace(vbCrLf & " ", " ").Replace( _
            vbCrLf & vbTab, " "), vbCrLf)

        For Each strLine In strLines
            If strLine.StartsWith("From:") Then
                ' From and Sender both set the sender, so whichever line comes later wins.
                Sender.RadioAddress = CleanEmailAddress(strLine.Substring(5))
            ElseIf strLine.StartsWith("Sender:") Then
                Sender.RadioAddress = CleanEmailAddress(strLine.Substring(7))
            ElseIf strLine.StartsWith("To:") Then
                strLine = Trim(strLine.Substring(3))
                strAddresses = strLine.Split(";"c)
                For Each strAddr In strAddresses
                    cllToAddresses.Add(New LocalAddress(CleanEmailAddress(strAddr)))
                Next
            ElseIf strLine.StartsWith("Cc:") Then
                strLine = Trim(strLine.Substring(3))
                strAddresses = strLine.Split(";"c)
                For Each strAddr In strAddresses
                    cllCcAddresses.Add(New LocalAddress(CleanEmailAddress(strAddr)))
                Next
            ElseIf strLine.StartsWith("Subject:") Then
                Subject = Trim(strLine.Substring(8))
                ' An empty subject becomes "---" here, while DecodeB2Message uses "(No subject)".
                If Subject = "" Then Subject = "---"
                If Subject.ToUpper.Contains("/AUTO/") Then AutoForward = True
            ElseIf strLine.StartsWith("Date:") Then
                MessageDate = RFC822DateToDate(Trim(strLine.Substring(5)))
            ElseIf strLine.StartsWith("Message-ID:") Then
                ' The MID is upper-cased, and any suffixes in it are kept.
                MessageId = Trim(strLine.Substring(11)).ToUpper
            ElseIf strLine.StartsWith("X-Cancel:") Then
                Dim strCancel As String = Trim(strLine.Substring(9))
                ' An X-Cancel value that comes back as the default date is logged as invalid.
                ' EncodeHeader later writes no X-Cancel unless the expiration is after the message
                ' date.
                ExpirationDate = objWL2KInterop.ParseGeneralDate(strCancel, Date.MinValue)
                If ExpirationDate = #12:00:00 AM# Then
                    Exception("[LocalMessage.DecodeHeader] Ignored an invalid X-Cancel value.", False)
                End If
            ElseIf strLine.StartsWith("X-Source:") Then
                Source = Trim(strLine.Substring(9).Trim)
            ElseIf strLine.StartsWith("X-Location:") Then
                Location = Trim(strLine.Substring(11).Trim)
            ElseIf strLine.StartsWith("X-CMS:") Then
                RMSSite = Trim(strLine.Substring(6))
                blnLocal = False
            ElseIf strLine.StartsWith("X-RMS-Originator:") Then
                RMSOriginator = Trim(strLine.Substring(17))
            ElseIf strLine.StartsWith("X-RMS-Destination:") Then
                RMSDestination = StripFolderInfo(Trim(strLine.Substring(18)))
            ElseIf strLine.StartsWith("X-RMS-Path:") Then
                RMSPath = Trim(RemoveControl(strLine.Substring(11)))
            ElseIf strLine.StartsWith("X-RMS-Routing:") Then
                RoutingFlag = StripFolderInfo(Trim(strLine.Substring(14)))
            ElseIf strLine.StartsWith("X-RMS-Forwarding: Auto") Then
                AutoForward = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Splits Mime into header, body and attachments, replacing the attachment list, then runs
    ''' DecodeHeader to fill the fields. An empty Mime returns False without touching anything. The
    ''' decoder is closed on success, on failure and on an exception.
    ''' </summary>
    Public Function DecodeMime() As Boolean

        Dim objDecoder As MimeDecoder
        Dim blnReturn As Boolean

        If Mime Is Nothing OrElse Mime = "" Then Return False
        objDecoder = New MimeDecoder
        Try
            blnReturn = objDecoder.DecodeMime(Mime)
            If blnReturn Then
                Header = objDecoder.Header

                Body = objDecoder.Body
                Attachments.Clear()
                For Each attachment As Attachment In objDecoder.AttachmentCollection
                    Attachments.Add(attachment)
                Next
                DecodeHeader()

            End If
            objDecoder.Close()
            objDecoder = Nothing
            Return blnReturn
        Catch
            Exception("[DecodeMime] " & Err.Description, False)
            objDecoder.Close()
            objDecoder = Nothing
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Builds a plain-text view of the message. Each address list is written with "; " separators,
    ''' and Remove(len - 2, 1) deletes only the final ";", so the line ends with a space before
    ''' CRLF. The routing lines come after the blank line that follows Subject.
    ''' </summary>
    Public Function DisplayFormat() As String

        Dim strReturn As New StringBuilder

        strReturn.Append("Message ID: " & MessageId & vbCrLf)
        strReturn.Append("Date: " & FormatDate(dttMessageDate, False) & vbCrLf)
        strReturn.Append("From: " & Sender.RadioAddress & vbCrLf)

        Dim thisAddress As LocalAddress

        strReturn.Append("To: ")
        If cllToAddresses.Count > 0 Then
            For Each thisAddress In cllToAddresses
                strReturn.Append(thisAddress.RadioAddress & "; ")
            Next
            strReturn.Remove(strReturn.Length - 2, 1)
        End If
        strReturn.Append(vbCrLf)
        If cllCcAddresses.Count > 0 Then
            strReturn.Append("Cc: ")
            For Each thisAddress In cllCcAddresses
                strReturn.Append(thisAddress.RadioAddress & "; ")
            Next
            strReturn.Remove(strReturn.Length - 2, 1)
            strReturn.Append(vbCrLf)
        End If

        strReturn.Append("Source: " & Source & vbCrLf)
        strReturn.Append("RMS Site: " & RMSSite & vbCrLf)
        If Location <> "" Then strReturn.Append("Location: " & Location & vbCrLf)
        strReturn.Append("Subject: " & Subject & vbCrLf & vbCrLf)

        If RMSOriginator <> "" Then strReturn.Append("RMS Originator: " & RMSOriginator & vbCrLf)
        If RMSDestination <> "" Then strReturn.Append("RMS Destination: " & RMSDestination & vbCrLf)
        If RoutingFlag <> "" Then strReturn.Append("RMS Routing: " & RoutingFlag & vbCrLf)
        If AutoForward Then strReturn.Append("RMS Forwarding: Auto" & vbCrLf)
        If RMSPath <> "" Then strReturn.Append("RMS Path: " & RMSPath & vbCrLf)

        strReturn.Append(Body)

        Return strReturn.ToString

    End Function

    ''' <summary>
    ''' Replaces every control character with a space, CR, LF and tab included, so no value can end
    ''' its header line early or start a new header.
    ''' </summary>
    Private Shared Function NormalizeGeneratedMimeHeaderValue(strValue As String) As String

        If String.IsNullOrEmpty(strValue) Then Return ""

        Dim b As New System.Text.StringBuilder(strValue.Length)
        For Each c As Char In strValue
            If Char.IsControl(c) Then
                b.Append(" "c)
            Else
                b.Append(c)
            End If
        Next
        Return b.ToString

    End Function

    ''' <summary>
    ''' Builds the MIME Header text from the fields. A list of several addresses is folded as "To:
    ''' a," followed by " b," lines, the form DecodeHeader unfolds. The routing headers are written
    ''' only when a destination is known, taken from strRMSDestination or else from the
    ''' RMSDestination field. The RoutingFlag field takes precedence over strRoutingFlag, and
    ''' X-Relay always names this site.
    ''' </summary>
    Private Sub EncodeHeader(strRMSDestination As String, strRoutingFlag As String)

        Dim strHead As New System.Text.StringBuilder
        If IsDate(MessageDate) Then
            strHead = strHead.Append("Date: " & DateToRFC822Date(MessageDate) & vbCrLf)
        Else
            strHead = strHead.Append("Date: " & DateToRFC822Date(Date.UtcNow) & vbCrLf)
        End If

        If Sender.RadioAddress <> "" Then
            strHead = strHead.Append("From: " & NormalizeGeneratedMimeHeaderValue(Sender.RadioAddress) & vbCrLf)
        End If

        If Subject <> "" Then
            strHead = strHead.Append("Subject: " & NormalizeGeneratedMimeHeaderValue(Subject) & vbCrLf)
        End If

        Dim tx As Integer

        If Not cllToAddresses.Count = 0 Then
            If cllToAddresses.Count = 1 Then
                strHead = strHead.Append("To: " & NormalizeGeneratedMimeHeaderValue(CType(cllToAddresses(1), LocalAddress).RadioAddress) & vbCrLf)
            Else
                For tx = 1 To cllToAddresses.Count
                    If tx = 1 Then
                        strHead.Append("To: " & NormalizeGeneratedMimeHeaderValue(CType(cllToAddresses(1), LocalAddress).RadioAddress) & "," & vbCrLf)
                    ElseIf tx = cllToAddresses.Count Then
                        strHead.Append(" " & NormalizeGeneratedMimeHeaderValue(CType(cllToAddresses(tx), LocalAddress).RadioAddress) & vbCrLf)
                    Else
                        strHead.Append(" " & NormalizeGeneratedMimeHeaderValue(CType(cllToAddresses(tx), LocalAddress).RadioAddress) & "," & vbCrLf)
                    End If
                Next
            End If
        End If

        If Not cllCcAddresses.Count = 0 Then
            If cllCcAddresses.Count = 1 Then
                strHead.Append("Cc: " & NormalizeGeneratedMimeHeaderValue(CType(cllCcAddresses(1), LocalAddress).RadioAddress) & vbCrLf)
            Else
                For tx = 1 To cllCcAddresses.Count
                    If tx = 1 Then
                        strHead.Append("Cc: " & NormalizeGeneratedMimeHeaderValue(CType(cllCcAddresses(1), LocalAddress).RadioAddress) & "," & vbCrLf)
                    ElseIf tx = cllCcAddresses.Count Then
                        strHead.Append(" " & NormalizeGeneratedMimeHeaderValue(CType(cllCcAddresses(tx), LocalAddress).RadioAddress) & vbCrLf)
                    Else
                        strHead.Append(" " & NormalizeGeneratedMimeHeaderValue(CType(cllCcAddresses(tx), LocalAddress).RadioAddress) & "," & vbCrLf)
                    End If
                Next
            End If
        End If

        ' This assigns MessageId itself, so EncodeMime's encoder and any later save see the new
        ' MID. Message-ID carries only the base MID.
        If MessageId = "" Then MessageId = GetNewRandomMid()
        strHead.Append("Message-ID: " & NormalizeGeneratedMimeHeaderValue(GetBaseMid(MessageId)) & vbCrLf)

        If dttExpirationDate > dttMessageDate Then
            strHead.Append("X-Cancel: " & FormatDate(dttExpirationDate, False) & vbCrLf)
        End If

        If Source <> "" Then
            strHead.Append("X-Source: " & NormalizeGeneratedMimeHeaderValue(Source) & vbCrLf)
        End If
        Dim strLoc As String
        strLoc = GetLocation()
        If strLoc <> "" Then
            strHead.Append("X-Location: " & NormalizeGeneratedMimeHeaderValue(strLoc) & vbCrLf)
        End If

        If strRMSDestination = "" Then
            strRMSDestination = RMSDestination
        End If
        If Not RMSOriginator Is Nothing AndAlso RMSOriginator <> "" Then
            strHead.Append("X-RMS-Originator: " & NormalizeGeneratedMimeHeaderValue(RMSOriginator) & vbCrLf)
        End If
        ' X-RMS-Path is always written, even when the path is empty.
        strHead.Append("X-RMS-Path: " & NormalizeGeneratedMimeHeaderValue(RemoveControl(MakeRMSPath(RMSPath))) & vbCrLf)
        '
        'if there is no RMS Destination, the message is 100% processed and should not be relayed
        '
        If Not strRMSDestination Is Nothing AndAlso strRMSDestination <> "" Then
            If strRMSDestination <> "" Then
                strHead.Append("X-RMS-Destination: " & NormalizeGeneratedMimeHeaderValue(strRMSDestination) & vbCrLf)
            End If

            If RoutingFlag <> "" Then
                strHead.Append("X-RMS-Routing: " & NormalizeGeneratedMimeHeaderValue(RoutingFlag) & vbCrLf)
            ElseIf strRoutingFlag <> "" Then
                strHead.Append("X-RMS-Routing: " & NormalizeGeneratedMimeHeaderValue(strRoutingFlag) & vbCrLf)
            End If
            If AutoForward Then
                strHead.Append("X-RMS-Forwarding: Auto" & vbCrLf)
            End If
        End If
        strHead.Append("X-Relay: " & NormalizeGeneratedMimeHeaderValue(strSiteCallsign) & vbCrLf)

        Header = strHead.ToString
        strHead = Nothing

    End Sub

    ''' <summary>
    ''' Builds the header through EncodeHeader, then encodes the body and a copy of the attachment
    ''' list. Mime is replaced only on success, and the encoder is closed either way. The optional
    ''' arguments affect only the routing headers.
    ''' </summary>
    Public Function EncodeMime(Optional strRMSDestination As String = "", Optional strRoutingFlag As String = "") As Boolean

        EncodeHeader(strRMSDestination, strRoutingFlag)
        Dim objEncoder As New MimeEncoder

        objEncoder.MessageId = MessageId
        objEncoder.AddMessageBody(Body)
        objEncoder.Header = Header
        objEncoder.Attachments = New List(Of Attachment)
        For Each attachment As Attachment In Attachments
            objEncoder.Attachments.Add(attachment)
        Next
        If objEncoder.EncodeMime Then
            Mime = String.Copy(objEncoder.Mime)
            objEncoder.Close()
            objEncoder = Nothing
            Return True
        End If
        objEncoder.Close()
        objEncoder = Nothing
        Return False

    End Function

    Public Property ExpirationDate() As Date
        Get
            ExpirationDate = dttExpirationDate
        End Get
        Set(ByVal dttValue As Date)
            dttExpirationDate = dttValue
        End Set
    End Property

    ''' <summary>
    ''' Frames bytCompressed from intOffset into bytFormatted. The frame is SOH, a header count
    ''' byte, the subject and NUL, the offset digits and NUL, an optional six-byte resume block, the
    ''' STX-count-data blocks, EOT, and the negated byte-sum checksum. It returns True only when the
    ''' last written index equals the array's upper bound, so a miscounted size shows up as False.
    ''' </summary>
    Private Function FormatForBinaryTransmission(intOffset As Integer) As Boolean
        Dim intProgress As Integer
        Dim intSourceIndex As Integer
        Dim intCheckSum As Integer
        Dim intBlocks As Integer
        Dim intLastBlockBytes As Integer
        Dim strOffset As String
        Dim intTotalSize As Integer
        '
        'determine number of blocks from bytCompressed array upper boundary and offset
        '
        intBlocks = ((UBound(bytCompressed) + 1 - intOffset) \ 250) + 1
        intLastBlockBytes = (UBound(bytCompressed) + 1 - intOffset) Mod 250
        '
        'boiler plate calculations of message size based on input parameters
        'add special blocks to first block to provide for partial message
        'first block will always have 6 bytes which is the block size byte, 4 byte offset and checksum
        '
        strOffset = intOffset.ToString
        intSourceIndex = intOffset
        If intLastBlockBytes <> 0 Then
            ' intTotalSize is the upper bound, one less than the byte count. Example: 600 bytes,
            ' offset 0, subject length S give 6 + S + 6 + 1 + 599 = 612 + S. The frame holds S + 5
            ' header bytes, 606 block bytes and 2 trailer bytes, 613 + S in all. The
            ' exact-multiple branch takes off the two framing bytes of the block that is not sent.
            intTotalSize = 6 + Subject.Length + (intBlocks * 2) + strOffset.Length + UBound(bytCompressed) - intOffset
        Else
            intTotalSize = 4 + Subject.Length + (intBlocks * 2) + strOffset.Length + UBound(bytCompressed) - intOffset
        End If
        If intOffset > 0 Then
            ' The resume block adds STX, its count 6 and six data bytes: 8 more.
            intTotalSize = intTotalSize + 8
        End If

        ReDim bytFormatted(intTotalSize)
        '
        'Start of Header
        '
        bytFormatted(intProgress) = SOH
        intProgress += 1
        '
        'length of header (+2 for Nul at end of subject and offset)
        '
        If Subject.Length + strOffset.Length + 2 > 255 Then Return False
        bytFormatted(intProgress) = CByte(Subject.Length + strOffset.Length + 2)
        ' This is the count BinaryInput spends: the subject and offset lengths plus the two NULs.
        ' A subject and offset longer than 253 characters together do not fit in this byte, so
        ' the frame is refused before it is written.
        intProgress += 1
        '
        'put the subject into the output array, one byte per subject letter
        '
        For Each ch As Char In Subject
            bytFormatted(intProgress) = CByte(Asc(ch))
            intProgress += 1
        Next
        '
        'put a NUL at the end of the subject
        '
        bytFormatted(intProgress) = NUL
        intProgress += 1

        '
        'put the offset into the output array, one byte per letter
        'offset specifies the number of bytes in the partial message which follow the header
        'blank for the first message
        '
        For Each ch As Char In strOffset
            bytFormatted(intProgress) = CByte(Asc(ch))
            intProgress += 1
        Next
        '
        'put a NUL at the end of the offset
        '
        bytFormatted(intProgress) = NUL
        intProgress += 1
        '
        'add the 6 bytes at the start of the partial message
        '
        If intOffset > 0 Then
            ' The resume block repeats the first six bytes of the whole image, not of the offset
            ' range, and adds them to the checksum, which BinaryInput's resume state mirrors.
            bytFormatted(intProgress) = STX
            intProgress += 1
            bytFormatted(intProgress) = 6
            intProgress += 1
            For i As Integer = 0 To 5
                bytFormatted(intProgress) = bytCompressed(i)
                intProgress += 1
                intCheckSum = (intCheckSum + bytCompressed(i)) And 255
            Next
        End If
        '
        'at this point header is complete, the original message follows
        'send the blocks in this "while" loop
        '
        Try
            Do
                ' The extra pass that comes from an exact multiple of 250 ends here without
                ' sending anything.
                If Not (intBlocks = 1 And intLastBlockBytes = 0) Then

                    'start of block
                    bytFormatted(intProgress) = STX
                    intProgress += 1

                    'determine number of bytes in this block
                    Dim intBlockBytesToSend As Integer
                    If intBlocks > 1 Then
                        ' Full blocks use intB2BlockSize as both the count byte and the length;
                        ' the final block uses the remainder.
                        bytFormatted(intProgress) = CByte(intB2BlockSize)
                        ' The For loop below is inclusive, so intBlockBytesToSend holds the block
                        ' size minus one.
                        intBlockBytesToSend = intB2BlockSize - 1
                    Else
                        bytFormatted(intProgress) = CByte(intLastBlockBytes)
                        intBlockBytesToSend = intLastBlockBytes - 1
                    End If
                    intBlocks -= 1
                    'put the number of bytes in the output header
                    intProgress += 1

                    'put the intBlockBytesToSend block byte(s) in the output array
                    For intCount As Integer = 0 To intBlockBytesToSend
                        bytFormatted(intProgress) = bytCompressed(intSourceIndex)
                        intCheckSum = (intCheckSum + bytCompressed(intSourceIndex)) And 255
                        intProgress += 1
                        intSourceIndex += 1
                    Next
                Else
                    intBlocks -= 1
                End If
            Loop Until intBlocks = 0
            ' EOT is followed by the checksum, using the same negation BinaryInput checks.
            bytFormatted(intProgress) = EOT
            intProgress += 1

            'put the checksum in the output array
            bytFormatted(intProgress) = CByte(((intCheckSum And 255) * -1) And 255)

            'message is complete, compare the progress counter to the output array upper boundary
            If intProgress = UBound(bytFormatted) Then
                Return True
            End If
            Return False
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Loads Messages\&lt;id&gt;.mime from the execution directory, decodes it and repacks the B2
    ''' images. It returns False on a read, decode or pack failure. MessageId is set before
    ''' decoding, so a Message-ID header in the file can replace it.
    ''' </summary>
    Public Function GetMessage(strMessageId As String) As Boolean
        '
        'read specified message into the class
        'return false on error
        '
        If strMessageId Is Nothing OrElse strMessageId = "" Then Return False
        Try
            Mime = System.IO.File.ReadAllText(strExecutionDirectory & "Messages\" & strMessageId & ".mime")
        Catch
            Exception("[RMSMessage.GetMessage] " & Err.Description, False)
            Return False
        End Try
        MessageId = strMessageId
        If Not DecodeMime() Then Return False
        Return PackB2Message()

    End Function

    Public Property MessageDate() As Date
        Get
            MessageDate = dttMessageDate
        End Get
        Set(ByVal dttValue As Date)
            dttMessageDate = dttValue
        End Set
    End Property

    ''' <summary>
    ''' Packs on demand when the compressed array is empty, so reading this size can rebuild both
    ''' images from the current fields.
    ''' </summary>
    Public ReadOnly Property CompressedSize() As Integer
        Get
            If bytCompressed.Length <= 1 Then PackB2Message()
            Return bytCompressed.Length
        End Get
    End Property

    ''' <summary>
    ''' Rebuilds bytUncompressed from the fields as a B2 text header, a blank line and the body,
    ''' then the attachments, and compresses it with a CRC into bytCompressed. The MID line is
    ''' MessageId as stored, suffixes included, and the "Body:" size is Body.Length. The routing
    ''' headers follow the same rules as EncodeHeader: written only with a destination, with the
    ''' RoutingFlag field ahead of strRoutingFlag. An exception is logged and gives False.
    ''' </summary>
    Public Function PackB2Message(Optional strDestinationRMS As String = "", Optional strRoutingFlag As String = "") As Boolean
        '
        'This routine packs the original bytUncompressed into bytCompressed
        '
        Try
            Dim intBind As Integer
            Dim strBody As New Text.StringBuilder

            strBody.Append("MID: " & MessageId & vbCrLf)
            strBody.Append("Date: " & FormatDate(dttMessageDate, False) & vbCrLf)
            strBody.Append("Type: Private" & vbCrLf)
            strBody.Append("From: " & Sender.RadioAddress & vbCrLf)
            Dim thisAddress As LocalAddress
            For Each thisAddress In cllToAddresses
                strBody.Append("To: " & thisAddress.RadioAddress & vbCrLf)
            Next
            For Each thisAddress In cllCcAddresses
                strBody.Append("Cc: " & thisAddress.RadioAddress & vbCrLf)
            Next
            strBody.Append("Subject: " & Subject & vbCrLf)
            strBody.Append("Mbo: " & Source & vbCrLf)
            strBody.Append("X-Source: " & Source & vbCrLf)
            Dim strLoc As String
            strLoc = GetLocation()
            If strLoc <> "" Then strBody.Append("X-Location: " & strLoc & vbCrLf)
            strBody.Append("Body: " & Body.Length.ToString & vbCrLf)
            For Each attachment As Attachment In Attachments
                strBody.Append("File: " & attachment.Image.Length.ToString & " " & attachment.FileName & vbCrLf)
            Next
            If Not RMSOriginator Is Nothing AndAlso RMSOriginator <> "" Then
                strBody.Append("X-RMS-Originator: " & RMSOriginator & vbCrLf)
            End If
            strBody.Append("X-RMS-Path: " & RemoveControl(MakeRMSPath(RMSPath)) & vbCrLf)
            ' When no destination is passed, the RMSDestination field is used, so a message with
            ' neither carries no routing headers.
            If strDestinationRMS Is Nothing OrElse strDestinationRMS = "" Then strDestinationRMS = RMSDestination
            '
            'if there is no RMS Destination, the message is 100% processed and should not be relayed or queued
            '
            If Not strDestinationRMS Is Nothing AndAlso strDestinationRMS <> "" Then
                strBody.Append("X-RMS-Destination: " & strDestinationRMS & vbCrLf)
                If RoutingFlag <> "" Then
                    strBody.Append("X-RMS-Routing: " & RoutingFlag & vbCrLf)
                ElseIf strRoutingFlag <> "" Then
                    strBody.Append("X-RMS-Routing: " & strRoutingFlag & vbCrLf)
                End If
                If AutoForward Then
                    strBody.Append("X-RMS-Forwarding: Auto" & vbCrLf)
                End If
            End If
            strBody.Append(vbCrLf & Body)
            ReDim bytUncompressed(0)
            bytUncompressed = Globals.GetBytes(strBody.ToString)
            '
            'add attachments to bytUncompressed
            'assume that message body is not compressed
            '
            If Attachments.Count > 0 Then
                ' After the body come CR LF and the first attachment, then CR LF and the next
                ' attachment, and so on, then a closing CR LF. DecodeB2Message and
                ' ValidateB2ContentLayout read the same order.
                intBind = bytUncompressed.Length
                Dim intSize As Integer = bytUncompressed.Length
                intSize += 2    '2 bytes for CR/LF separator
                For Each attachment As Attachment In Attachments
                    intSize += 2 + attachment.Image.Length
                Next
                ReDim Preserve bytUncompressed(intSize - 1)

                For Each attachment As Attachment In Attachments
                    '
                    'insert CR-LF between body and attachment and between two attachments
                    'insert CR-LF at end of last attachment
                    '
                    bytUncompressed(intBind) = 13 'CR
                    intBind += 1
                    bytUncompressed(intBind) = 10 'LF
                    intBind += 1
                    'insert the attachment bytes at the new end of the array
                    For Each bytB As Byte In attachment.Image
                        bytUncompressed(intBind) = bytB
                        intBind += 1
                    Next
                Next
                bytUncompressed(intBind) = 13 'CR
                intBind += 1
                bytUncompressed(intBind) = 10 'LF
            End If
            '
            'create the compressed bytes
            '
            If Compress(True) Then
                Return True
            End If
            Return False
        Catch
            Exception("[RMSMessage.PackB2Message] " & Err.Description, False)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Normalizes line ends and collapses runs of blank lines. Trim runs first, then LF characters
    ''' are dropped and each CR becomes CRLF, then three CRLFs in a row are folded to two until none
    ''' remain. Example: "a" + CRLF×4 + "b" becomes "a" + CR×4 + "b", then "a" + CRLF×4 + "b", then
    ''' "a" + CRLF×2 + "b".
    ''' </summary>
    Private Sub ReformatMessageBody()

        Body = Body.Trim.Replace(vbLf, "")
        Body = Body.Replace(vbCr, vbCrLf)

        Do While Body.IndexOf(vbCrLf & vbCrLf & vbCrLf) <> -1
            Body = Body.Replace(vbCrLf & vbCrLf & vbCrLf, vbCrLf & vbCrLf)
        Loop

    End Sub

    ''' <summary>
    ''' Entry point for queuing a new message. A non-empty Mime is decoded first and overwrites the
    ''' fields. Then one saver is chosen: SaveLocalUserMessage for held or local-user mail,
    ''' SaveUnRoutedMessage for Internet handling, or SaveRoutedMessage for radio routing. It
    ''' returns that saver's error text, "" on success. The parameter blnLocal hides the class field
    ''' of the same name, so assignments to it here do not reach SaveUnRoutedMessage, which stores
    ''' the field.
    ''' </summary>
    Public Function SaveNewMessage(blnLocal As Boolean, blnForceRouting As Boolean, blnRadioOnly As Boolean, Optional blnLocalOnly As Boolean = False, Optional blnAssignNewMID As Boolean = False, Optional blnLocalUserHold As Boolean = False, Optional blnFromCMS As Boolean = False) As String
        '
        'save this new message
        'determine if all of the recipients are local
        '   for local user, queue new message for each non-holding radio-only recipient
        '       for non-local messages, queue for CMS for each, queue for HF for first local holding recipient only
        Dim strResult As String = ""

        '
        'handle a new message from MIME only
        '
        If Not Mime Is Nothing AndAlso Mime <> "" Then
            If Not DecodeMime() Then
                RoutingLog("Unable to decode MIME message. Message was not saved.", False)
                Return "Unable to decode MIME message. Message was not saved."
            End If
        End If

        ' The MessageIdRMS setter also overwrites RMSDestination and RoutingFlag from whatever the
        ' new MID carries.
        If blnAssignNewMID Then
            MessageId = GetNewRandomMid()
            MessageIdRMS = MessageId
        End If
        ' Precedence must be set before any saver computes a queue priority number.
        SetMessagePrecedence()

        '
        'save Radio Relay messages locally so that they can be rerouted if necessary
        '
        'save any message sent from a local node to the RMS as a local message
        '
        If GetMidRMS(MessageIdRMS) <> "" And (GetMidForwarding(MessageIdRMS) = strHFOnlyFlag Or RoutingFlag = strHFOnlyFlag) Then
            ' A MID naming an RMS with the HF-only flag, or an HF-only routing flag, forces radio
            ' routing.
            blnLocal = True
            blnForceRouting = True
        End If
        RoutingLog("Saving new message " & MessageIdRMS & ", ForceRouting=" & blnForceRouting.ToString & ", RadioOnly=" & blnRadioOnly.ToString & ", Local=" & blnLocal.ToString & ", LocalOnly=" & blnLocalOnly.ToString & ", LocalUserHold=" & blnLocalUserHold.ToString & ", From CMS=" & blnFromCMS.ToString & ", RadioNetworkNode=" & RadioNetworkNode().ToString & ", UploadThroughInternet=" & UploadThroughInternet().ToString & ", Subject=" & Subject, False)

        ' In post office or local store mode without PO sync, SMTP recipients are removed and
        ' answered with an error reply. Nothing is saved when no recipient remains.
        If Not PoSyncEnabled() And (enmOperatingMode = OperatingMode.PostOffice Or enmOperatingMode = OperatingMode.LocalStore) Then
            If Not CheckPostOfficeSMTP() Then
                RoutingLog("There are no recipients remaining after removing SMTP messages from " & MessageIdRMS, False)
                Return ""
            End If
        End If

        ' Held-mail mode with any locally held recipient takes precedence over every test below.
        If blnHoldLocalUserMail AndAlso IsAnyAddressLocal() Then
            strResult = SaveLocalUserMessage(blnLocalOnly, blnRadioOnly, blnFromCMS)
        ElseIf blnLocalMessage Or blnLocalUserHold Then
            '
            'this message is from the local user, separate the recipients into those who hold their mail and those who get it routed
            '
            strResult = SaveLocalUserMessage(blnLocalOnly, blnRadioOnly, blnFromCMS)
        ElseIf blnLocal = False Or RadioNetworkNode() = False Then
            strResult = SaveUnRoutedMessage(blnLocalOnly, blnFromCMS)
        ElseIf blnRadioOnly = False And GetMidForwarding(MessageId) = "" And RoutingFlag = "" Then
            '
            'queue for Internet if the node is an HF node and not a Radio-only message 
            'and sent from an HF node and not already queued for HF
            'if the Internet is available, HF-only messages should never be sent to local nodes and never be queued for HF forwarding
            'one set of these messages are queued for upload, the second set is not, then replace the destination with the radio-only specification
            '
            strResult = SaveUnRoutedMessage(blnLocalOnly, blnFromCMS)
            ' These two assignments come after the save and do not change what it queued; they
            ' only change this object's state afterwards.
            If UploadThroughInternet() Then
                RoutingFlag = strHFOnlyFlag
                blnRadioOnly = True
            End If
        Else
            strResult = SaveRoutedMessage(blnRadioOnly, False)
        End If
        Return strResult

    End Function

    ''' <summary>
    ''' Splits To and Cc into SMTP (non-callsign) addresses and the rest. With no SMTP recipients it
    ''' returns True and changes nothing. Otherwise it sends one reply naming them, comma-separated
    ''' and without "SMTP:" prefixes, replaces both collections with the remaining addresses, and
    ''' returns whether any remain. Example: To "A1" and "SMTP:x@y" produce a reply naming x@y,
    ''' leave To as A1 and return True.
    ''' </summary>
    Private Function CheckPostOfficeSMTP() As Boolean

        Dim cllInternet As New Collection()
        Dim cllTo As New Collection()
        Dim cllCc As New Collection()
        Dim objAddress As LocalAddress
        Dim strAddress As String

        For Each objAddress In cllToAddresses
            If IsSMTPAddress(objAddress) Then
                cllInternet.Add(objAddress)
            Else
                cllTo.Add(objAddress)
            End If
        Next

        For Each objAddress In cllCcAddresses
            If IsSMTPAddress(objAddress) Then
                cllInternet.Add(objAddress)
            Else
                cllCc.Add(objAddress)
            End If
        Next
        If cllInternet.Count = 0 Then
            Return True
        End If
        strAddress = ""

        For Each objAddress In cllInternet
            If strAddress <> "" Then strAddress = strAddress & ","
            strAddress = strAddress & objAddress.SMTPAddress.Replace("SMTP:", "")
        Next

        GenerateMessageReply("Cannot send SMTP e-mail messages", "This RMS is configured to operate as a post office server or a local message hub." & vbCrLf & "It does not upload or forward to a CMS, so it cannot send the message for " & strAddress, False, False, "")
        cllToAddresses = cllTo
        cllCcAddresses = cllCc
        Return (cllToAddresses.Count > 0 Or cllCcAddresses.Count > 0)

    End Function

    ''' <summary>
    ''' Sorts every To and Cc recipient into four groups, tested in this order: SMTP, held locally
    ''' (only when blnHoldLocalUserMail is set), local on the radio network (only in RadioNetwork
    ''' forward mode), and remote. Each group is then saved in turn as the To list with Cc emptied:
    ''' held, SMTP and remote through SaveUnRoutedMessage, and local through SaveRoutedMessage. Only
    ''' the last save's result is returned. On return, cllToAddresses is whichever group was saved
    ''' last.
    ''' </summary>
    Public Function SaveLocalUserMessage(blnLocalOnly As Boolean, blnRadioOnly As Boolean, blnFromCMS As Boolean) As String
        '
        'save a message which originated with the local user
        'this message will generate a reply or a copy is expected
        'if the message has both local and remote recipients, do not generate a reply or copy until after both
        'local and remote have been saved
        '
        Dim strResult As String = ""
        Dim cllRemote As New Collection
        Dim cllLocal As New Collection
        Dim cllHold As New Collection
        Dim cllInternet As New Collection
        Dim thisAddress As LocalAddress
        Dim blnIsSecondTransfer As Boolean

        'place local addresses into the local collection and remote addresses into the remote collection
        For Each thisAddress In cllToAddresses
            If IsSMTPAddress(thisAddress) Then
                cllInternet.Add(thisAddress)
            ElseIf blnHoldLocalUserMail AndAlso IsLocalAddress(thisAddress) Then
                cllHold.Add(thisAddress)
            ElseIf enmHFForwardMode = HFForwardMode.RadioNetwork And IsLocalAddress(thisAddress) Then
                cllLocal.Add(thisAddress)
            Else
                cllRemote.Add(thisAddress)
            End If
        Next
        cllToAddresses.Clear()

        For Each thisAddress In cllCcAddresses
            If IsSMTPAddress(thisAddress) Then
                cllInternet.Add(thisAddress)
            ElseIf blnHoldLocalUserMail AndAlso IsLocalAddress(thisAddress) Then
                cllHold.Add(thisAddress)
            ElseIf enmHFForwardMode = HFForwardMode.RadioNetwork And IsLocalAddress(thisAddress) Then
                cllLocal.Add(thisAddress)
            Else
                cllRemote.Add(thisAddress)
            End If
        Next
        cllCcAddresses.Clear()
        blnIsSecondTransfer = False
        '
        'Save held local addresses first
        '
        cllCcAddresses.Clear()
        If cllHold.Count > 0 Then
            cllToAddresses = cllHold
            ' Held mail is saved local-only and keeps the current MID.
            strResult = SaveUnRoutedMessage(True, blnFromCMS, False)
            blnIsSecondTransfer = True
        End If

        '
        'The originating mailbox gets no copy of unrouted (Post Office style) messages
        'any message between the local user and the local CMS (name to CMS, CMS to NAME) generates neither a reply or copy
        '
        'the originating mailbox gets a copy of all routed messages to or from a remote user or CMS
        '
        cllCcAddresses.Clear()
        If cllInternet.Count > 0 Then
            cllToAddresses = cllInternet

            'a second transmission gets a new message ID
            strResult = SaveUnRoutedMessage(False, blnFromCMS, blnIsSecondTransfer)
            ' Once any group is saved, the SMTP and remote saves take a new MID, so each copy is
            ' stored under its own key.
            blnIsSecondTransfer = True

        End If

        cllCcAddresses.Clear()
        If cllRemote.Count > 0 Then
            cllToAddresses = cllRemote

            'a second transmission gets a new message ID
            strResult = SaveUnRoutedMessage(blnLocalOnly, blnFromCMS, blnIsSecondTransfer)
            blnIsSecondTransfer = True
        End If

        If cllLocal.Count > 0 Then
            cllToAddresses = cllLocal
            strResult = SaveRoutedMessage(blnRadioOnly, True)
        End If
        Return strResult

    End Function

    ''' <summary>
    ''' Stores the message once for all To and Cc recipients without radio routing. It encodes MIME
    ''' (a failure removes the message and returns a "110-" error), repacks, registers the base MID
    ''' with an empty RMS destination, and adds one destination entry per recipient. A recipient is
    ''' delivered locally when it is not SMTP and either blnLocalOnly is set or the user is held
    ''' locally. It returns "" after saving.
    ''' </summary>
    Public Function SaveUnRoutedMessage(blnLocalOnly As Boolean, blnFromCMS As Boolean, Optional blnNewMsgID As Boolean = False) As String
        '
        'stores the message in every destination mailbox
        '
        If MessageId Is Nothing OrElse (MessageId = "" Or blnNewMsgID) Then
            MessageId = GetNewRandomMid()
        End If

        Dim thisAddress As LocalAddress
        Dim thisReg As RegisterEntry
        Dim blnLocalDelivery As Boolean
        Dim dst() As DestinationEntry
        Dim intDst As Integer
        Dim strMid As String

        If Not EncodeMime() Then
            RemoveMessage()
            RoutingLog("110-Error encoding message " & MessageId & ". Message cancelled", False)
            Return "110-Error encoding message " & MessageId & ". Message cancelled"
        End If
        PackB2Message()
        '
        'enter the message into the queuing system
        '
        If blnLocalOnly Then
            RoutingLog("Saving local message: " & MessageId, False)
        Else
            RoutingLog("Saving local message to send to CMS: " & MessageId, False)
        End If
        ' The database key drops the routing suffixes.
        strMid = GetBaseMid(MessageId)
        thisReg = New RegisterEntry()
        thisReg.MessageId = strMid
        thisReg.Time = Timestamp(False)
        thisReg.Sender = Sender.RadioAddress
        thisReg.Source = Source
        thisReg.Location = Location
        thisReg.LocalOnly = blnLocalOnly
        thisReg.FromCMS = blnFromCMS
        With thisReg
            .Precedence = CStr(Precedence)
            .Attachment = CStr(Attachments.Count > 0)
            .CSize = CStr(bytCompressed.Count)
            .Subject = Subject
            .RMSOriginator = RMSOriginator
            .RMSDestination = ""
        End With

        ' With no recipients the destination array is empty.
        ReDim dst(cllToAddresses.Count + cllCcAddresses.Count - 1)
        Dim intBind As Integer = 0
        For Each thisAddress In cllToAddresses
            Dim objDst As New DestinationEntry()
            blnLocalDelivery = Not IsSMTPAddress(thisAddress) And (blnLocalOnly Or HoldUserLocally(thisAddress.RadioAddress))
            ' The queue priority number is (5 − Precedence) × 150000 plus the compressed length.
            ' Example: a precedence value of 2 with 1200 compressed bytes gives 3 × 150000 + 1200
            ' = 451200. Messages of the same precedence differ only by size.
            intDst = ((5 - Precedence) * 150000) + bytCompressed.Length
            objDst.MessageId = strMid
            objDst.Priority = intDst.ToString
            objDst.Destination = thisAddress.RadioAddress
            objDst.ForwardedTo = ""
            objDst.DeliveredVia = MessageDeliveryMethod.None
            objDst.blnLocalOnly = blnLocalDelivery
            dst(intBind) = objDst
            intBind += 1
        Next

        For Each thisAddress In cllCcAddresses
            blnLocalDelivery = Not IsSMTPAddress(thisAddress) And (blnLocalOnly Or HoldUserLocally(thisAddress.RadioAddress))
            Dim objDst As New DestinationEntry()
            intDst = ((5 - Precedence) * 150000) + bytCompressed.Length
            objDst.MessageId = strMid
            objDst.Priority = intDst.ToString
            objDst.Destination = thisAddress.RadioAddress
            objDst.ForwardedTo = ""
            objDst.DeliveredVia = MessageDeliveryMethod.None
            objDst.blnLocalOnly = blnLocalDelivery
            dst(intBind) = objDst
            intBind += 1
        Next
        ' The class field blnLocal is passed here, not any caller flag.
        objLocalDatabase.AddMessage(thisReg, dst, blnLocal, blnLocalOnly, Mime, False)
        If blnLocalOnly Then
            RoutingLog("Save new local message from " & Sender.RadioAddress & ". ID = " & MessageId & ", Originator RMS = " & RMSOriginator & ", Destination RMS = " & RMSDestination & ", Path = " & RMSPath & ", Subject = """ & Subject & """", False)
        Else
            RoutingLog("Save new Internet message from " & Sender.RadioAddress & ". ID = " & MessageId & ", Originator RMS = " & RMSOriginator & ", Destination RMS = " & RMSDestination & ", Path = " & RMSPath & ", Subject = """ & Subject & """", False)
            blnNewSMTPMessage = True
        End If
        ' Only saves that are not local-only, on a radio network node with routing, record the
        ' sender against its originating RMS.
        If RMSOriginator <> "" And blnLocalOnly = False And RadioNetworkNode() = True And Not objRouting Is Nothing Then
            QueueAddSupplementalMPS(thisReg.Sender, RMSOriginator, False)
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Stores a copy for one recipient without choosing an MPS. It keeps the full MessageId and
    ''' records the destination RMS together with any routing flag as "RMS@flag". HYBRID and MASTER
    ''' are skipped, returning "". It returns "" on success or the "110-" encode error.
    ''' </summary>
    Public Function SaveUnRoutedMessageTo(objToAddress As LocalAddress) As String
        '
        'save a message which is going to a callsign on the HF radio network
        '
        Dim thisReg As RegisterEntry
        Dim dst() As DestinationEntry

        If objToAddress.RadioAddress = "HYBRID" Or objToAddress.RadioAddress = "MASTER" Then
            Return ""
        End If
        '
        'enter the queuing system
        '
        If Not EncodeMime() Then
            RemoveMessage()
            RoutingLog("110-Error encoding message " & MessageId & ". Message cancelled", False)
            Return "110-Error encoding message " & MessageId & ". Message cancelled"
        End If
        PackB2Message()
        thisReg = New RegisterEntry()
        '
        'RMSOriginator is set when entering this new message.  It represents the RMS that fwds the message TO this RMS
        '
        With thisReg
            .MessageId = MessageId
            .Time = Timestamp(False)
            .Sender = Sender.RadioAddress
            .Source = Source
            .Location = Location
            .Precedence = CStr(Precedence)
            .Attachment = CStr(Attachments.Count > 0)
            .CSize = CStr(bytCompressed.Count)
            .Subject = Subject
            '
            'message is originated here and destined for callsign via radio or CMS
            '
            .RMSOriginator = RMSOriginator
            .RMSDestination = RMSDestination
            If RoutingFlag <> "" Then
                .RMSDestination = .RMSDestination & "@" & RoutingFlag
            End If
        End With
        '
        'the single recipient of this message
        '
        ReDim dst(0)
        Dim objDst As New DestinationEntry()
        Dim intPriority As Integer
        intPriority = ((5 - Precedence) * 150000) + bytCompressed.Length
        objDst.MessageId = MessageId
        objDst.Priority = intPriority.ToString
        objDst.Destination = objToAddress.RadioAddress
        objDst.ForwardedTo = ""
        objDst.DeliveredVia = MessageDeliveryMethod.None
        objDst.blnLocalOnly = False
        dst(0) = objDst
        objLocalDatabase.AddMessage(thisReg, dst, blnLocal, False, Mime, False)
        ' Only the log wording depends on the address kind; on a radio network the supplemental
        ' MPS entry is queued for every address.
        If RadioNetwork() Then
            If objToAddress.RadioAddress.ToUpper.StartsWith("SMTP:") Then
                RoutingLog("Save message " & MessageId & " for CMS from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress, False)
            Else
                If blnLocal Then
                    RoutingLog("Save message " & MessageId & " with no MPS from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress, False)
                Else
                    RoutingLog("Save HF message " & MessageId & " with no MPS from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress, False)
                End If
            End If
            QueueAddSupplementalMPS(thisReg.Sender, RMSOriginator, False)
        Else
            RoutingLog("SaveUnroutedMessageTo: Not RadioNetwork, Save message " & MessageId & " from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress, False)
        End If

        Return ""

    End Function

    ''' <summary>
    ''' Routes each To and Cc recipient separately. The recipients are copied into cllCombined
    ''' first, because SaveRoutedMessageTo replaces cllToAddresses and cllCcAddresses on every call.
    ''' The running index gives every recipient after the first its own MID. Errors do not stop the
    ''' loop; the last non-empty error is returned.
    ''' </summary>
    Public Function SaveRoutedMessage(blnRadioOnly As Boolean, blnHoldForLocal As Boolean) As String
        '
        'save message for routing
        '
        objUsageStats.CountIncomingRadio()
        ' The sender is recorded against its originating RMS unless this save is holding mail for
        ' local users.
        If Sender.RadioAddress <> "" And RMSOriginator <> "" And RadioNetworkNode() And blnHoldForLocal = False And objRouting Is Nothing = False Then
            QueueAddSupplementalMPS(Sender.RadioAddress, RMSOriginator, False)
        End If

        Dim strResult As String
        Dim thisAddress As LocalAddress
        Dim cllCombined As New Collection
        Dim tx As Integer = 0
        Dim strError As String

        For Each thisAddress In cllToAddresses
            cllCombined.Add(thisAddress)
        Next
        For Each thisAddress In cllCcAddresses
            cllCombined.Add(thisAddress)
        Next

        strError = ""
        For Each thisAddress In cllCombined
            strResult = SaveRoutedMessageToGroup(thisAddress, blnRadioOnly, tx, blnHoldForLocal)
            If strResult <> "" Then strError = strResult
            tx += 1
        Next
        Return strError

    End Function

    ''' <summary>
    ''' A callsign may name a group, which FindGroupAddress looks up using the subject too. Each
    ''' group member is then routed as its own recipient, with indices continuing from
    ''' intRecipientIndex, so members after index 0 get new MIDs. Any other address is routed
    ''' directly, and the last error is returned.
    ''' </summary>
    Private Function SaveRoutedMessageToGroup(objToAddress As LocalAddress, blnRadioOnly As Boolean, Optional intRecipientIndex As Integer = 0, Optional blnHoldForLocal As Boolean = False) As String

        Dim cllGroup As List(Of String) = Nothing
        Dim strResult As String = ""

        If objToAddress.IsCallsign Then cllGroup = objLocalDatabase.FindGroupAddress(objToAddress.RadioAddress, Subject)
        Dim intIndex As Integer
        If Not cllGroup Is Nothing Then
            intIndex = intRecipientIndex
            For Each strMember As String In cllGroup
                Dim objMember As New LocalAddress(strMember)
                Dim strError As String = SaveRoutedMessageTo(objMember, blnRadioOnly, intIndex, blnHoldForLocal)
                If strError <> "" Then strResult = strError
                intIndex += 1
            Next
        Else
            strResult = SaveRoutedMessageTo(objToAddress, blnRadioOnly, intRecipientIndex, blnHoldForLocal)
        End If
        Return strResult

    End Function

    ''' <summary>
    ''' Handles one recipient. It first intercepts control subjects, which are never relayed: pings
    ''' and traceroute requests, CONTROL and SYSTEM messages to callsigns, INQUIRY web-service and
    ''' CHANNELS requests, and parameter or transaction updates. Otherwise it picks a path. A
    ''' callsign with no MPS that is not radio-only takes the CMS path. A callsign with, or needing,
    ''' an MPS goes to SaveRoutedMessageToRMS once per MPS. Other addresses take the CMS path. It
    ''' returns the first error, or "".
    ''' </summary>
    Private Function SaveRoutedMessageTo(objToAddress As LocalAddress, blnRadioOnly As Boolean, Optional intRecipientIndex As Integer = 0, Optional blnHoldForLocal As Boolean = False) As String
        '
        'This is a radio relay message of some sort
        'obtain its MPS, which may be the delivery RMS, determine if any is available
        'If message is forwarded via radio, no copy will be sent
        '
        Dim strReply As String
        Dim strThisMps As List(Of String)
        Dim strMidRms As String 'Used to determine if message is from this RMS
        Dim strSubject As String
        Dim strMPS As String
        Dim blnHoldForLocalDelivery As Boolean
        Dim strMsg As String
        Dim strId() As String

        If MessageId Is Nothing OrElse MessageId = "" Then
            MessageId = GetNewRandomMid()
        Else
            If intRecipientIndex > 0 Then
                'give each additional recipient a new message ID that keeps the routing suffixes
                strId = MessageId.Split("@"c)
                ' Every "@" suffix of the old MID is kept. Example: "OLD@R1@F" becomes "NEW@R1@F".
                MessageId = GetNewRandomMid()
                For intTx As Integer = 1 To strId.Length - 1
                    MessageId &= "@" & strId(intTx)
                Next
            End If
        End If

        ' The object now holds only this recipient, so the encode and save below carry one
        ' address.
        cllToAddresses = New Collection()
        cllToAddresses.Add(objToAddress)
        cllCcAddresses = New Collection()
        strMidRms = GetMidRMS(MessageIdRMS)

        If Subject.ToUpper.Contains("/AUTO/") Then AutoForward = True
        'queue radio forwarding if flag is set
        If RadioOnlyMID(MessageIdRMS) = True Or RoutingFlag <> "" Then
            ' A radio-only MID or any routing flag forces radio-only routing.
            blnRadioOnly = True
        End If

        If RMSPath IsNot Nothing AndAlso RMSPath <> "" Then
            RoutingLog("Save routed message " & MessageIdRMS & " to " & objToAddress.RadioAddress & " from " & Sender.RadioAddress _
                    & ", Originator RMS = " & RMSOriginator & ", Path = " & RMSPath & ", Subject = """ & Subject & """, To = " & objToAddress.RadioAddress, False)
        Else
            RoutingLog("Save routed message " & MessageIdRMS & " to " & objToAddress.RadioAddress & " from " & Sender.RadioAddress _
                  & ", Originator RMS = " & RMSOriginator & ", Subject = """ & Subject & """, To = " & objToAddress.RadioAddress, False)
        End If

        '
        'handle control messages that are addressed to the local RMS here: they are not processed further
        '
        strSubject = Subject.Trim.ToUpper
        'The PING test message processor
        If (strSubject.Contains("/PING/") Or strSubject.Contains("/IPING/") Or IsTraceRoute(strSubject) And IsTraceRouteReply(strSubject) = "") And objToAddress.IsCallsign Then
            '
            'process first echo or traceroute received here and do nothing with it
            'just generate reply
            '
            If strMidRms = "" Then
                'message generated locally
                SavePingOrControlMessage(objToAddress, False, blnRadioOnly)
                Return ""
            ElseIf strMidRms = strSiteCallsign Then
                'The traceroute test message processor
                Dim strCheckMessageID As String = MessageIdRMS
                If String.IsNullOrWhiteSpace(strCheckMessageID) Then
                    strCheckMessageID = MessageId
                End If
                Dim blnSeenMessageAlready As Boolean = False
                ' TryClaimMidSeen returns whether the seen table could be used and reports through
                ' its argument whether the MID was already seen. A seen MID was answered earlier,
                ' so this copy is dropped.
                Dim blnSeenLookupAvailable As Boolean = objLocalDatabase.TryClaimMidSeen(strCheckMessageID, blnSeenMessageAlready)
                If blnSeenMessageAlready Then
                    '
                    'Do not return the message
                    'it has already been seen
                    'And no need to send another reply
                    '
                    RoutingLog("Suppress duplicate destination ping " & strCheckMessageID, False)
                    Return ""
                ElseIf Not blnSeenLookupAvailable Then
                    ' When the table cannot be used, the reply is still sent, just without
                    ' duplicate protection.
                    RoutingLog("Unable to record destination ping " & strCheckMessageID & " in the seen-message table; duplicate suppression is unavailable.", False)
                End If
                '
                'This is the final destination, the message was not generated locally
                'generate reply here
                'Traceroute messages are never sent via radio because they may have only routed via Internet
                '
                Dim strReplyMessage As String = ""
                Dim blnClearSeenMessage As Boolean = False
                Try
                    ' IPING and traceroute replies always go by the Internet path; plain pings
                    ' follow blnRadioOnly.
                    If strSubject.Contains("/IPING/") Or IsTraceRoute(strSubject) Then
                        strReplyMessage = GeneratePingReply(False)
                    Else
                        strReplyMessage = GeneratePingReply(blnRadioOnly)
                    End If
                    ' The claim is kept only when the reply was queued without error. An error
                    ' text or an exception releases it in Finally, so a later copy can be
                    ' answered.
                    blnClearSeenMessage = (strReplyMessage = "")
                Finally
                    If blnSeenLookupAvailable AndAlso Not blnClearSeenMessage Then
                        objLocalDatabase.ReleaseMidSeenClaim(strCheckMessageID)
                    End If
                End Try
                If strReplyMessage <> "" Then
                    Return strReplyMessage
                End If
                Return ""
            End If
            'prevent control messages from relaying to any address other than the local callsign
        ElseIf (strSubject.Contains("/CONTROL/") Or strSubject.Contains("/SYSTEM/")) And objToAddress.IsCallsign Then
            ' CONTROL and SYSTEM messages to a callsign are dropped without a reply.
            Return ""
            '
            'message is addressed to INQUIRY and is a CMS service request, send a reply
            '
        ElseIf objToAddress.RadioAddress = "INQUIRY" And (strSubject.Contains("CMSWEBSVC") Or strSubject.Contains("WLWWEBSVC")) Then
            ' INQUIRY web-service requests are answered with a fixed notice and not relayed.
            ProcessWebServiceRequest(blnRadioOnly)
            Return ""
        ElseIf objToAddress.IsCallsign And objToAddress.RadioAddress = "CHANNELS" Then
            QueueProcessLocalChannelsRequest(blnRadioOnly)
            Return ""
        ElseIf strSubject.Contains("/RMS_PARAMETERS/") Then
            ' Parameter and transaction subjects are dropped for any address.
            Return ""
        ElseIf strSubject.Contains("/NET_PARAMETERS_REQUEST/") Then
            Return ""
        ElseIf strSubject.Contains("/NET_PARAMETERS_UPDATE/") Then
            Return ""
        ElseIf strSubject.Contains("/TRANSACTION_UPDATE/") Then
            Return ""
        End If
        '
        'determine the MPS
        '
        strMPS = GetMidRMS(MessageId)
        ' strMPS is the RMS part of this recipient's MID.
        blnHoldForLocalDelivery = False
        ' A locally held user getting mail from the local user is routed to this site instead of
        ' being stored unrouted.
        If blnHoldLocalUserMail And blnHoldForLocal And strMidRms = "" AndAlso IsLocalAddress(objToAddress) Then
            '
            'local user mailboxes hold mail, but this is a local mailbox,
            'don't run SaveUnroutedMessageTo() just to hold the mail, also send a copy of routed messages
            '
            blnHoldForLocalDelivery = True
        End If
        ' A callsign that is not a system name, with no MPS in the MID, not radio-only and not
        ' held locally, gets Internet delivery when a CMS is reachable. Otherwise it gets an error
        ' reply and nothing is saved.
        If objToAddress.IsCallsign And Not SystemCallsign(objToAddress.RadioAddress) And strMPS = "" And blnRadioOnly = False And blnHoldForLocalDelivery = False Then
            'If the local node is an internet gateway, queue it for internet delivery
            If CanSendToCMS() Then
                'Forward to CMS or EMail
                strReply = SaveUnRoutedMessageTo(objToAddress)
                If strReply = "" Then
                    Return ""
                End If
                Return strReply
            Else
                'reply that message cannot be sent
                strMsg = objToAddress.RadioAddress.Replace("SMTP:", "").Replace("smtp:", "")
                RoutingLog("Unable to send message to " & strMsg & " via CMS for message " & MessageId, False)
                If OkToReply() Then
                    strReply = "Your message to " & strMsg & " could not be sent by the " & strSiteCallsign & " RMS, because" & vbCr & _
                    "this RMS is configured to handle only messages sent exclusively via radio-forwarding." & vbCr & vbCr & _
                    "The subject of your message was """ & Subject & """" & vbCr & _
                    "The ID of your message was " & GetBaseMid(MessageId) & vbCr
                    GenerateMessageReply("Unable to send message to " & strMsg, strReply, True, blnRadioOnly, "")
                End If
            End If
        ElseIf objToAddress.IsCallsign And Not SystemCallsign(objToAddress.RadioAddress) Then
            '
            'obtain list of MPS
            'if there are zero MPS then run SaveUnRoutedMessageTo() and send error reply
            '
            If strMPS <> "" Then
                ' An MPS named in the MID is used alone.
                strThisMps = New List(Of String)
                strThisMps.Add(strMPS)
            ElseIf blnHoldLocalUserMail And blnHoldForLocal And strMidRms = "" AndAlso IsLocalAddress(objToAddress) Then
                '
                'local user mailboxes hold mail, but this is a local mailbox,
                'don't run SaveUnroutedMessageTo() just to hold the mail, also send a copy of routed messages
                '
                strThisMps = New List(Of String)
                strThisMps.Add(strSiteCallsign)
            ElseIf blnLocalMessage Then
                strThisMps = New List(Of String)
                strThisMps.Add(strSiteCallsign)
            Else
                ' The routing result is copied while the lock is held, so the loop below works on
                ' a list that cannot change under it.
                SyncLock objPropagationLock
                    Dim cllThisMPS As List(Of String)
                    cllThisMPS = objRouting.GetMPS(objToAddress.RadioAddress)
                    strThisMps = New List(Of String)(cllThisMPS)
                End SyncLock
            End If
            ' A message to this site's own callsign is delivered here when routing knows no MPS
            ' for it.
            If strThisMps.Count = 0 And objToAddress.RadioAddress = strSiteCallsign Then strThisMps.Add(strSiteCallsign)

            If strThisMps.Count > 0 Then
                'save the message for each MPS
                Dim strLog As String = "Message " & MessageId & " MPS for " & objToAddress.RadioAddress & " are"
                For Each strThisRMS As String In strThisMps
                    'get the returned error
                    strReply = SaveRoutedMessageToRMS(objToAddress, strThisRMS, blnRadioOnly)
                    ' The first failing MPS returns at once; later MPS are not tried and the MPS
                    ' log line is not written.
                    If strReply <> "" Then Return strReply
                    strLog = strLog & " " & strThisRMS
                Next
                RoutingLog(strLog, False)
            Else
                ' With no MPS the message is traced, reported and logged, an error reply is sent
                ' when allowed, and the message is still stored unrouted.
                objMessageTrace.TraceEvent(MessageId, "NoMPS", "There are no MPS for " & objToAddress.RadioAddress, RMSOriginator, "", "", Subject, Sender.RadioAddress, 0, 0)
                ReportEvent("NoMPS", MessageId, "", "", "", "No MPS for message to " & objToAddress.RadioAddress, "", "", "", "")
                RoutingLog("There is no registered MPS for " & objToAddress.RadioAddress & " for message " & MessageId & " sent by " & Sender.RadioAddress, False)
                'generate a reply indicating that the error was returned
                If OkToReply() Then
                    strReply = "The message from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress & " could not be routed via radio by the " & strSiteCallsign & " RMS," & vbCr & _
                    "because there are no available MPS for " & objToAddress.RadioAddress & "." & vbCr & vbCr & _
                    "The subject of your message was """ & Subject & """" & vbCr & _
                    "The ID of your message was " & GetBaseMid(MessageId) & vbCr & _
                    "The message was sent by " & Sender.RadioAddress & " to " & objToAddress.RadioAddress & " at " & FormatDate(MessageDate, True) & " UTC" & vbCr
                    If UploadThroughInternet() Then
                        strReply = strReply & vbCr & "Your message will be uploaded to a CMS for delivery." & vbCr
                    End If
                    GenerateMessageReply("Unable to route message from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress, strReply, True, blnRadioOnly, "")
                End If
                ' The message is stored unrouted whether or not a reply was allowed.
                SaveUnRoutedMessageTo(objToAddress)
            End If
        Else
            '
            'MPS is reached via internet gateway or its reached via EMail
            'run SaveUnrouted message
            '
            'forward to Telnet CMS if possible, other wise, forward to EMAIL CMS
            'If EMail CMS is not enabled, simply generate a negative acknowledgement and do not queue the message for delivery to SMTP
            '
            If CanSendToCMS() Then
                '
                'Forward to CMS or EMail
                strReply = SaveUnRoutedMessageTo(objToAddress)
                If strReply = "" Then
                    Return ""
                End If
                Return strReply
            Else
                ' Without CMS access, web-service requests to INQUIRY are still relayed: to MASTER
                ' as radio-only on a secondary RMS, otherwise to HYBRID.
                If objToAddress.RadioAddress = "INQUIRY" And (Subject.ToUpper.Contains("CMSWEBSVC") Or Subject.ToUpper.Contains("WLWWEBSVC")) Then
                    '
                    'replies to web service requests are routed to the hybrid or master station
                    '
                    RoutingLog("Message " & MessageId & " MPS for " & objToAddress.RadioAddress, False)
                    If blnIsSecondaryRMS Then
                        strReply = SaveRoutedMessageToRMS(objToAddress, "MASTER", True)
                    Else
                        strReply = SaveRoutedMessageToRMS(objToAddress, "HYBRID", blnRadioOnly)
                    End If
                    If strReply = "" Then
                        Return ""
                    End If
                    Return strReply
                End If
                'Neither telnet nor EMail upload is permitted, so reply error message and abort message
                strMsg = objToAddress.RadioAddress.Replace("SMTP:", "").Replace("smtp:", "")
                RoutingLog("Unable to send message to " & strMsg & " via CMS for message " & MessageId, False)
                If OkToReply() Then
                    strReply = "Your message to " & strMsg & " could not be sent by the " & strSiteCallsign & " RMS, because" & vbCr & _
                    "this RMS is configured to handle only messages sent exclusively via radio-forwarding." & vbCr & vbCr & _
                    "The subject of your message was """ & Subject & """" & vbCr & _
                    "The ID of your message was " & GetBaseMid(MessageId) & vbCr
                    GenerateMessageReply("Unable to send message to " & strMsg, strReply, True, blnRadioOnly, "")
                End If
            End If
        End If
        Return ""
    End Function

    Public Sub ProcessTransactionUpdateMessage()

    End Sub

    Public Sub ProcessRMSParametersMessage()

    End Sub

    Public Sub ProcessNetRequestMessage()

    End Sub

    Public Sub ProcessNetParametersMessage()


    End Sub

    ''' <summary>
    ''' Answers an INQUIRY web-service request with a fixed notice that such requests are
    ''' unsupported. The reply goes radio-only when the caller, the MID or a routing flag asks for
    ''' it.
    ''' </summary>
    Public Sub ProcessWebServiceRequest(blnRadioOnly As Boolean)

        Dim objParam As New WebServiceUpdateParam

        'populate parameter class with correct data
        objParam.MessageID = MessageId
        objParam.Sender = Sender.RadioAddress
        objParam.Subject = Subject
        objParam.RMSOriginator = RMSOriginator
        objParam.RMSDestination = RMSDestination
        objParam.Body = Body.Trim
        If blnRadioOnly Or RadioOnlyMID(MessageIdRMS) Or RoutingFlag <> "" Then
            objParam.RadioOnly = True
        Else
            objParam.RadioOnly = False
        End If
        objParam.AutoForward = AutoForward

        GenerateWebServiceReply(objParam, "Error: CMSWEBSVC and WLWWEBSVC requests are no longer supported.")

    End Sub

    Public Sub ProcessWebServiceRequestThread(ByVal objArgument As Object)

        thrChannelRequest = Nothing

    End Sub

    Private Function ProcessCMSWebServiceRequest(objParam As WebServiceUpdateParam) As String
        Return "Error: CMSWEBSVC and WLWWEBSVC requests are no longer supported."
    End Function

    Private Function ProcessLocalWebServiceRequest(objParam As WebServiceUpdateParam) As String
        Return "Error: CMSWEBSVC and WLWWEBSVC requests are no longer supported."
    End Function

    ''' <summary>
    ''' Parses the query part after the first "?" into a Dictionary with lower-cased keys. Pieces
    ''' without exactly one "=" are skipped, and a repeated key makes Dictionary.Add throw. Example:
    ''' "x?A=1&amp;b=2&amp;c" gives {a: 1, b: 2}. A line with no "?" returns Nothing.
    ''' </summary>
    Private Function SetupWebArgs(strLine As String) As Dictionary(Of String, String)

        Dim intStart As Integer
        Dim strArgString() As String
        Dim strArg() As String
        Dim thisDict As Dictionary(Of String, String)
        Dim strWork As String

        'skip over the URL?script
        intStart = strLine.IndexOf("?"c)
        If intStart < 0 Then Return Nothing
        strArgString = strLine.Substring(intStart + 1).Split("&"c)
        If strArgString.Count = 0 Then Return Nothing

        thisDict = New Dictionary(Of String, String)
        For Each strWork In strArgString
            strArg = strWork.Split("="c)
            If strArg.Count = 2 Then
                thisDict.Add(strArg(0).ToLower, strArg(1))
            End If
        Next

        Return thisDict

    End Function

    ''' <summary>
    ''' Sends strBody back to the request's sender, always flagged HF-only, adding " /auto/" for
    ''' radio-only auto-forwarded requests. Radio-only replies go straight to routed queuing for the
    ''' sender; others go through SaveNewMessage.
    ''' </summary>
    Public Sub GenerateWebServiceReply(objParam As WebServiceUpdateParam, strBody As String)

        Dim thisReply As New LocalMessage()
        Dim strNewMID As String
        Dim trace As String
        Dim thisAddress As New LocalAddress(objParam.Sender)

        thisReply.AddAddress(objParam.Sender)
        thisReply.SetSender(strSiteCallsign)
        thisReply.SetGridsquare(strGridSquare)
        If objParam.RadioOnly And objParam.AutoForward Then
            thisReply.SetSubject("Reply from " & strSiteCallsign & " for " & GetBaseMid(MessageId) & " /auto/")
        Else
            thisReply.SetSubject("Reply from " & strSiteCallsign & " for " & GetBaseMid(MessageId))
        End If
        thisReply.SetSource("RMS_Relay")
        thisReply.SetRMSOriginator(strSiteCallsign)
        thisReply.SetRoutingFlag(strHFOnlyFlag)
        thisReply.SetAutoForward(objParam.AutoForward)
        strNewMID = GetNewRandomMid()
        thisReply.SetMessageID(strNewMID)
        thisReply.SetBody(strBody)
        If objParam.RadioOnly Then
            objMessageTrace.TraceEvent(objParam.MessageID, "GenerateReply", "Generate web service reply message: " & thisReply.MessageId, objParam.RMSOriginator, objParam.RMSDestination, "", "", "", 0, 0)
            objMessageTrace.TraceEvent(thisReply.MessageId, "QueueReply", "Post web service reply for " & MessageId & " Send via radio", thisReply.RMSOriginator, "", "", thisReply.Subject, thisReply.Sender.RadioAddress, 0, 0)
            RoutingLog("Queue web service reply " & thisReply.MessageId & " to " & objParam.Sender & " for " & objParam.MessageID & " Send via radio", False)
            trace = thisReply.SaveRoutedMessageToGroup(thisAddress, True)
        Else
            objMessageTrace.TraceEvent(objParam.MessageID, "GenerateReply", "Generate web service reply message: " & thisReply.MessageId & " Send via Internet", objParam.RMSOriginator, "", "", "", "", 0, 0)
            objMessageTrace.TraceEvent(thisReply.MessageId, "QueueReply", "Post web service reply for " & objParam.MessageID & " Send via Internet", thisReply.RMSOriginator, "", "", thisReply.Subject, thisReply.Sender.RadioAddress, 0, 0)
            RoutingLog("Queue web service reply " & thisReply.MessageId & " via Internet for " & objParam.MessageID, False)
            trace = thisReply.SaveNewMessage(False, False, False)
        End If

    End Sub

    ''' <summary>
    ''' Packs the request fields the same way as ProcessWebServiceRequest and answers a CHANNELS
    ''' request with its own unsupported notice.
    ''' </summary>
    Public Sub QueueProcessLocalChannelsRequest(blnRadioOnly As Boolean)

        Dim objParam As New WebServiceUpdateParam

        objParam.MessageID = MessageId
        objParam.Sender = Sender.RadioAddress
        objParam.Subject = Subject
        objParam.RMSOriginator = RMSOriginator
        objParam.RMSDestination = RMSDestination
        objParam.Body = Body.Trim
        If blnRadioOnly Or RadioOnlyMID(MessageIdRMS) Or RoutingFlag <> "" Then
            objParam.RadioOnly = True
        Else
            objParam.RadioOnly = False
        End If
        objParam.AutoForward = AutoForward

        GenerateWebServiceReply(objParam, "Error: CHANNELS requests are no longer supported.")

    End Sub

    Public Sub ProcessChannelRequestThread(ByVal objArgument As Object)

        thrChannelRequest = Nothing

    End Sub

    Public Sub ProcessChannelRequest(ByVal objParam As Object)


    End Sub

    ''' <summary>
    ''' Queues the message for radio relay to one MPS. It encodes MIME with the MPS and routing
    ''' flag, and checks that a first hop exists toward RMSDestination unless that destination is
    ''' this site. It then sends any traceroute report, repacks the B2 image, builds the storage
    ''' MID, registers one destination and forces a queue scan. If there is no route and a reply is
    ''' allowed, it sends an error reply, stores the message unrouted and returns "". An encode
    ''' failure removes the message and returns a "110-" error.
    ''' </summary>
    Private Function SaveRoutedMessageToRMS(objToAddress As LocalAddress, strMPS As String, blnRadioOnly As Boolean) As String
        '
        'message is addressed to a callsign and has a known delivery RMS
        'assume MPS is a known RMS call sign because it was selected from the list of MPS above
        'Radio relayed messages are stored without a CMS copy.
        'The CMS does the copying job for the mailbox of the message originator.
        '
        Dim thisReg As New RegisterEntry()
        Dim intDst As Integer
        Dim thisDst(0) As DestinationEntry
        Dim strMID As String
        Dim strSubject As String
        Dim strRoutingFlag As String = ""
        Dim strTraceReply As String

        '
        'generate a new MID if one was not set by CMS relay (or manual posting)
        '
        If MessageId Is Nothing OrElse MessageId = "" Then
            MessageId = GetNewRandomMid()
        End If
        '
        'update the original RMS destination
        '
        If RMSDestination Is Nothing OrElse RMSDestination = "" Then RMSDestination = strMPS
        '
        'save this new MID so that the original destination RMS does not process the message further
        '
        If blnRadioOnly Then strRoutingFlag = strHFOnlyFlag
        ' EncodeMime writes the MPS into X-RMS-Destination, so the stored MIME names the chosen
        ' MPS.
        If Not EncodeMime(strMPS, strRoutingFlag) Then
            RemoveMessage()
            RoutingLog("SaveRoutedMessagetoRMS: 110-Error encoding message " & MessageId & ". Message cancelled", False)
            Return "110-Error encoding message " & MessageId & ". Message cancelled"
        End If
        ' Traceroute subjects and /IPING/ both trigger trace reports, and strMsgType names them in
        ' the report text.
        Dim blnTrace As Boolean = IsTraceRoute(Subject)
        Dim strMsgType As String = "TraceRoute"  ' The type of message being traced
        If Subject.ToUpper.Contains("/IPING/") Then
            blnTrace = True
            strMsgType = "IPING"
        End If
        '----------
        Dim blnIsLocalRMS As Boolean = True   ' assume local if we can't find RMS
        ' blnIsLocalRMS starts True, so a message whose destination is this site counts as
        ' routable and skips the lookup.
        Dim strNextRMS As String = ""         ' Next hop on a message path (first hop after sender)
        Dim dttTimestamp As Date = Date.UtcNow ' When this node (strSiteCallsign) forwarded the message

        If RMSDestination <> strSiteCallsign Then
            '
            '--- Get the next hop on the path and the time it is expected to arrive
            '
            Dim intNextConnBias As Integer
            Dim dblTimeDifferential As Double = -1
            Dim lstPath As List(Of RoutingLib.BlockClass) = RMSPathToList(RMSPath)
            SyncLock objPropagationLock
                ' BestFirstHop is asked for the next station from this site toward RMSDestination,
                ' passing AutoForward, the compressed size, the path so far and
                ' GetAllowedRadioOnlyRMS(). A node with an empty callsign counts as no route.
                Dim thisNode As RoutingLib.RMSnode = objRouting.BestFirstHop(strSiteCallsign, RMSDestination, AutoForward, dblTimeDifferential, CompressedSize, -1, lstPath, Nothing, Nothing, GetAllowedRadioOnlyRMS(), -1)
                blnIsLocalRMS = ((thisNode Is Nothing = False) AndAlso (thisNode.m_strCallsign <> ""))
                If blnIsLocalRMS Then
                    strNextRMS = thisNode.m_strCallsign
                    intNextConnBias = objRouting.ConnectionBias(strSiteCallsign, strNextRMS, True)
                    ReportEvent("BestHop", MessageId, thisNode.m_strCallsign, RMSPath, RMSDestination, "Transit time=" & FormatDouble(thisNode.m_dblDelay, 0, 1, False) _
                    & ", Prop. quality=" & thisNode.m_intPathQuality.ToString & ", Bias=" & intNextConnBias.ToString("+0;-0;0"), "", "", "", "")
                End If
            End SyncLock

            ' With no first hop, a known RMS callsign is logged as NoRoute and an unknown one as
            ' UnknownMPS.
            If blnIsLocalRMS = False Then
                If objRouting.VerifyRMSCallsign(RMSDestination) Then
                    '
                    'destination MPS is known
                    'but no link from sender to destination
                    '
                    objMessageTrace.TraceEvent(MessageIdRMS, "NoRoute", "No route to " & RMSDestination & ", AutoForward = " & AutoForward.ToString & ", Path = " & RMSPath, RMSOriginator, RMSDestination, "", Subject, Sender.RadioAddress, 0, 0)
                    RoutingLog("There is no route to the destination RMS: " & RMSDestination & " for " & MessageIdRMS, False)
                    ReportEvent("NoRoute", MessageIdRMS, RMSDestination, "", "No route to " & RMSDestination, "", "", "", "", "")
                Else
                    '
                    'destination MPS is unknown
                    '
                    objMessageTrace.TraceEvent(MessageIdRMS, "UnknownMPS", "MPS is unknown " & RMSDestination & ", AutoForward = " & AutoForward.ToString & ", Path = " & RMSPath, RMSOriginator, RMSDestination, "", Subject, Sender.RadioAddress, 0, 0)
                    ReportEvent("UnknownMPS", MessageIdRMS, "", "", RMSDestination, "", "", "", "", "")
                    RoutingLog("The MPS RMS is not known: " & RMSDestination & " for " & MessageId, False)
                End If
                ' When no reply is allowed, execution continues and the message is still queued
                ' for the MPS below.
                If OkToReply() Then
                    Dim strData As String
                    strData = "The message from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress & " could not be routed by the " & strSiteCallsign & " RMS," & vbCr
                    If Not objRouting.VerifyRMSCallsign(RMSDestination) And Not Subject.ToLower.Contains("/ping/") Then
                        strData = strData & "because the MPS, " & RMSDestination & ", is not known by the " & strSiteCallsign & " RMS." & vbCr & vbCr
                    Else
                        strData = strData & "because there is no radio path from " & strSiteCallsign & " to " & RMSDestination & vbCr & vbCr
                    End If

                    strData = strData & "The subject of your message was """ & Subject & """" & vbCr & _
                        "The ID of your message was " & GetBaseMid(MessageId) & vbCr & _
                        "The message was sent by " & Sender.RadioAddress & " at " & FormatDate(MessageDate, True) & " UTC" & vbCr

                    GenerateMessageReply("Unable to route message from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress, strData, True, blnRadioOnly, "")
                    ' After the reply, the message is stored unrouted for this recipient, and a
                    ' traceroute message also gets a report to its sender.
                    SaveUnRoutedMessageTo(objToAddress)
                    If blnTrace Then
                        GenerateTracerouteReport(strData)
                    End If
                    Return ""
                End If
            End If
        End If

        'should pack B2 message with the correct RMSDestination
        PackB2Message(strMPS, strRoutingFlag)

        RoutingLog("Route message " & MessageId & " from " & Sender.RadioAddress & " for " & objToAddress.RadioAddress & " to MPS " & strMPS, False)

        '
        '--- Generate the MessageId for the entry in the delivery table  
        '
        If GetMidRMS(MessageId) <> "" Then
            'message arrived with MPS specified, so use it as-is
            strMID = MessageId
            ' A MID that already names an RMS is kept, and its RMS replaces strMPS for the rest of
            ' the method. The HF-only flag is added when the MID has no forwarding part and the
            ' message is radio-only or this node uploads through the Internet. Otherwise the MID
            ' gains the MPS: "M1" with MPS "R1", radio-only, gives "M1@R1@" plus the HF-only flag.
            strMPS = GetMidRMS(MessageId)
            'Radio-only messages arriving from the Internet
            If GetMidForwarding(MessageId) = "" And (blnRadioOnly Or UploadThroughInternet()) Then
                strMID = strMID & "@" & strHFOnlyFlag
            End If
        ElseIf strMPS <> "" Then
            'this is an original message, queued at this RMS, copy MID and add MPS to it
            strMID = MessageId & "@" & strMPS
            'Radio-only messages arriving from the Internet
            If blnRadioOnly Or UploadThroughInternet() Then strMID = strMID & "@" & strHFOnlyFlag
        Else
            ' Reached only when neither the MID nor strMPS names an RMS, so the MID is stored
            ' unchanged.
            strMID = MessageId
        End If
        objMessageTrace.TraceEvent(strMID, "RouteMessage", "Route message for " & objToAddress.RadioAddress & " to MPS " & strMPS, RMSOriginator, strMPS, "", Subject, Sender.RadioAddress, UncompressedSize, CompressedSize)
        '
        '	Here to report TraceRoute_Complete, or other parameters depending on orientation within path
        '   Then do nothing else - because TraceRoute Reply will be generated from receiving end of path (TraceRoute_Step_Reached)
        '
        If blnTrace And blnIsLocalRMS Then
            strTraceReply = strMsgType & " message received by " & strSiteCallsign & " RMS at " & Format(Date.UtcNow, "yyyy/MM/dd HH:mm:ss UTC") & vbCr
            If RMSDestination = strSiteCallsign Then
                strTraceReply = strTraceReply & "The " & strMsgType & " message has reached its destination, " & strSiteCallsign & vbCr
            ElseIf strNextRMS <> "" Then
                strTraceReply = strTraceReply & "The next hop on the path to " & RMSDestination & " is expected to be " & strNextRMS & " at " & dttTimestamp.ToString("yyyy-MM-dd HH:mm:ss") & vbCr
            End If
            GenerateTracerouteReport(strTraceReply)
        End If

        '
        'add the recipient to the supplemental MPS file
        'except for ping, iping, traceroute, and control messages
        '
        strSubject = Subject.Trim.ToUpper
        ' Ping, IPING, traceroute and control messages add no supplemental MPS entry, and only
        ' radio network nodes with routing add any.
        If strSubject.Contains("/PING/") = False And strSubject.Contains("/IPING/") = False And IsTraceRoute(strSubject) = False _
                    And strSubject.Contains("/CONTROL/") = False AndAlso (RadioNetworkNode() And objRouting Is Nothing = False) Then
            QueueAddSupplementalMPS(objToAddress.RadioAddress, strMPS, False)
        End If
        RoutingLog("Saving new routed message " & strMID & " to be sent via radio to " & strMPS, False)
        '
        'Save this message with this MID in the queue
        'copy addresses as they were computed here for delivery.
        '
        With thisReg
            .MessageId = strMID
            .Time = Timestamp(False)
            .Sender = Sender.RadioAddress
            .Source = Source
            .Location = Location
            .Precedence = CStr(Precedence)
            .Attachment = CStr(Attachments.Count > 0)
            .CSize = CStr(bytCompressed.Count)
            .Subject = Subject
            ' These lines fill the object's own RMSOriginator and RMSDestination when empty, not
            ' just the register entry.
            If RMSOriginator Is Nothing OrElse RMSOriginator = "" Then RMSOriginator = strSiteCallsign
            If RMSDestination Is Nothing OrElse RMSDestination = "" Then RMSDestination = strMPS
            .RMSOriginator = RMSOriginator
            .RMSDestination = RMSDestination
            ' A destination without "@" gets the HF-only flag for radio-only messages, or else the
            ' routing flag.
            If .RMSDestination.Contains("@") = False Then
                If blnRadioOnly Then
                    .RMSDestination = .RMSDestination & "@" & strHFOnlyFlag
                ElseIf RoutingFlag <> "" Then
                    .RMSDestination = .RMSDestination & "@" & RoutingFlag

                End If
            End If
        End With
        '
        'the only recipient is the RMS destination
        '
        thisDst(0) = New DestinationEntry()
        ' This uses the same priority formula as SaveUnRoutedMessage.
        intDst = ((5 - Precedence) * 150000) + bytCompressed.Length
        thisDst(0).MessageId = strMID
        thisDst(0).Priority = intDst.ToString
        thisDst(0).Destination = objToAddress.RadioAddress
        thisDst(0).ForwardedTo = ""
        thisDst(0).DeliveredVia = MessageDeliveryMethod.None
        thisDst(0).blnLocalOnly = False
        If RMSPath IsNot Nothing AndAlso RMSPath <> "" Then
            RoutingLog("Save routed message " & strMID & " from " & Sender.RadioAddress _
                    & ", Originator RMS = " & RMSOriginator & ", Destination RMS = " & strMPS & ", Path = " & RMSPath & ", Subject = """ & Subject & _
                 """, To = " & objToAddress.RadioAddress, False)
        Else
            RoutingLog("Save routed message " & strMID & " from " & Sender.RadioAddress _
                    & ", Originator RMS = " & RMSOriginator & ", Destination RMS = " & strMPS & ", Subject = """ & Subject & _
                    """, To = " & objToAddress.RadioAddress, False)
        End If
        ' The entry is stored as local under the routed MID, then a queue scan is forced.
        objLocalDatabase.AddMessage(thisReg, thisDst, True, False, Mime, False)
        ForceMessageQueueScan()
        Return ""

    End Function

    ''' <summary>
    ''' Handles pings and control messages created at this site. Addressed to this site, it replies
    ''' at once, with IPING and traceroute replies going by the Internet path. Addressed to another
    ''' callsign, that callsign becomes the MPS: it is checked for reachability and the message is
    ''' queued radio-only to it. No routing object, or no route, returns an error text; with no
    ''' route a reply, and for a traceroute a traceroute report, also go out when OkToReply allows.
    ''' </summary>
    Private Function SavePingOrControlMessage(objToAddress As LocalAddress, blnControl As Boolean, blnRadioOnly As Boolean) As String
        '
        'process control and ping messages
        '
        Dim strType As String = "ping"
        If blnControl Then strType = "control"
        Dim strSubject As String
        Dim blnSendReply As Boolean = True

        strSubject = Subject.Trim.ToUpper
        If objToAddress.RadioAddress = strSiteCallsign Then
            If blnControl Then
                ProcessControlMessage(objToAddress, blnRadioOnly)
            ElseIf strSubject.Contains("/IPING/") Or IsTraceRoute(strSubject) Then
                blnSendReply = False
                GeneratePingReply(False)
            Else
                GeneratePingReply(blnRadioOnly)
            End If
            Return ""
        Else
            If objRouting Is Nothing Then
                Exception("[SavePingMessage] Trying to save " & strType & " message but no routing object", False)
                RoutingLog("Trying to store " & strType & " message but no routing object", False)
                Return "Trying to store " & strType & " message but no routing object"
            End If
            Dim strDestinationMPS As String = objToAddress.RadioAddress
            ' Reachability uses this message's AutoForward setting.
            If objRouting.CanReachRMS(strSiteCallsign, strDestinationMPS, AutoForward) = False Then
                RoutingLog("There is no route to the destination RMS: " & strDestinationMPS, False)
                ReportEvent("NoRoute", MessageId, strDestinationMPS, "", strDestinationMPS, "There is no route to the destination RMS: " & strDestinationMPS, "", "", "", "")
                If OkToReply() Then
                    Dim strData As String = "Your " & strType & " message to " & strDestinationMPS & " could not be routed by the " & strSiteCallsign & " RMS," & vbCr & _
                    "because there is no available route from " & strSiteCallsign & " to " & strDestinationMPS & "." & vbCr & vbCr & _
                    "The ID of your message was " & GetBaseMid(MessageId) & vbCr & _
                    "The message was sent by " & Sender.RadioAddress & " to " & strDestinationMPS & " at " & FormatDate(dttMessageDate, True) & " UTC" & vbCr
                    ' blnSendReply is still True in this branch, so the error reply is both
                    ' force-routed and radio-only.
                    GenerateMessageReply("Unable to route " & strType & " message to " & strDestinationMPS, strData, blnSendReply, blnSendReply, "")
                    If IsTraceRoute(strSubject) Then GenerateTracerouteReport(strData)
                End If
                Return "There is no route to the destination RMS: " & strDestinationMPS
            End If
            ' The callsign serves as its own MPS, and the routing flag is forced to HF-only.
            RMSDestination = strDestinationMPS
            RoutingFlag = strHFOnlyFlag
            RoutingLog("Save " & strType & " request sent by " & Sender.RadioAddress & " to " & strDestinationMPS, False)
            Dim strReturn As String
            strReturn = SaveRoutedMessageToRMS(objToAddress, strDestinationMPS, True)
            ' RMSDestination is cleared after queuing, so later recipients or saves on this object
            ' do not inherit it; RoutingFlag stays HF-only.
            RMSDestination = ""
            Return strReturn
        End If

    End Function

    Public Sub ProcessControlMessage(objToAddress As LocalAddress, blnMsgRadioOnly As Boolean)

    End Sub


    Private Function ProcessControlCommand(strSender As String, strArg As String) As String
        Return "CONTROL and SYSTEM messages are no longer supported."
    End Function

    ''' <summary>
    ''' Deletes the queue entry and the MIME file for the current MessageId. Callers use it after an
    ''' encode failure.
    ''' </summary>
    Public Sub RemoveMessage()

        objLocalDatabase.RemoveMessage(MessageId, False)
        RoutingLog("Remove message " & MessageId, False)
        DeleteMimeFile(MessageId)

    End Sub

    ''' <summary>
    ''' Starts at routine and lets subject markers change it. A marker counts at the start of the
    ''' cleaned, upper-cased subject or after a space, tested in the order R, P, M, O, Z, and the
    ''' first match wins. Example: "Supply P/ request" becomes priority, while "R/ then Z/" stays
    ''' routine because R is tested first.
    ''' </summary>
    Private Sub SetMessagePrecedence()

        Dim strSubject As String = CleanSpaces(Subject).ToUpper
        Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        If Sender.RadioAddress.ToUpper = "SERVICE" Then
            Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        End If
        If Sender.RadioAddress.ToUpper = "SYSTEM" Then
            Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        End If
        ' With no To address, strTo is empty, because ToAddresses returns an empty array when
        ' there is none.
        Dim strTo As String = If(cllToAddresses.Count > 0, ToAddresses(0).ToUpper, "")
        ' And binds tighter than Or, so the OPTIONS subject test applies only to SYSTEM.
        If strTo = "INQUIRY" Or strTo = "OPTIONS" Or strTo = "QTH" Or strTo = "SYSTEM" And Subject.ToUpper = "OPTIONS" Then
            Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        End If
        If strSubject.StartsWith("USER STATS AT") Then
            Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        End If
        If strSubject.Contains(" R/") Or strSubject.StartsWith("R/") Then
            Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        ElseIf strSubject.Contains(" P/") Or strSubject.StartsWith("P/") Then
            Precedence = LocalDatabase.MessagePrecedence.enmPriority
        ElseIf strSubject.Contains(" M/") Or strSubject.StartsWith("M/") Then
            Precedence = LocalDatabase.MessagePrecedence.enmMarsGram
        ElseIf strSubject.Contains(" O/") Or strSubject.StartsWith("O/") Then
            Precedence = LocalDatabase.MessagePrecedence.enmImmediate
        ElseIf strSubject.Contains(" Z/") Or strSubject.StartsWith("Z/") Then
            Precedence = LocalDatabase.MessagePrecedence.enmFlash
        End If

    End Sub

    ''' <summary>
    ''' Zero-based array of the To radio addresses, or an empty array when there are none.
    ''' </summary>
    Public ReadOnly Property ToAddresses() As String()
        Get
            If cllToAddresses.Count > 0 Then
                Dim strAddresses(cllToAddresses.Count - 1) As String
                For i As Integer = 1 To cllToAddresses.Count
                    strAddresses(i - 1) = CType(cllToAddresses.Item(i), LocalAddress).RadioAddress
                Next
                Return strAddresses
            Else
                ReDim ToAddresses(-1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Like CompressedSize, this packs on demand when the array is empty.
    ''' </summary>
    Public ReadOnly Property UncompressedSize() As Integer
        Get
            If bytUncompressed.Length <= 1 Then PackB2Message()
            Return bytUncompressed.Length
        End Get
    End Property

    Public Property MessageIdRMS() As String
        Get
            If MessageId Is Nothing OrElse MessageId = "" Then Return ""
            If GetMidRMS(MessageId) <> "" Then
                Return MessageId
            ElseIf RMSDestination <> "" Then
                'message originated at this RMS, BaseMid is set elsewhere
                MessageIdRMS = MessageId & "@" & RMSDestination
                If RoutingFlag <> "" Then
                    MessageIdRMS = MessageIdRMS & "@" & RoutingFlag
                End If
                Return MessageIdRMS
            End If
            Return MessageId
        End Get
        Set(ByVal strMID As String)
            ' The setter ignores Nothing and "". Otherwise it splits the value into
            ' RMSDestination, RoutingFlag and the base MessageId, overwriting all three.
            If strMID Is Nothing OrElse strMID = "" Then Return
            RMSDestination = GetMidRMS(strMID)
            RoutingFlag = GetMidForwarding(strMID)
            MessageId = GetBaseMid(strMID)
        End Set
    End Property

    ''' <summary>
    ''' Rewrites the X-RMS-Path header of a stored MIME file in place. The text up to the header
    ''' name and its space is kept, the old value up to the next CR is replaced with MakeRMStrace(),
    ''' and the rest is kept. Example: "X-RMS-Path: A,B" CRLF becomes "X-RMS-Path: " + new trace +
    ''' CRLF. A file without the header returns True unchanged, and read or write errors return
    ''' False.
    ''' </summary>
    Public Shared Function ResetPath(strMessageID As String) As Boolean
        '
        'take the existing message
        'replace the RMSPath
        'message uses the same CRID
        '
        Dim strMime As String
        Dim strFileName As String
        Dim i1, i2 As Integer
        Dim strSave As String

        If strMessageID Is Nothing OrElse strMessageID = "" Then Return False
        strFileName = strExecutionDirectory & "Messages\" & strMessageID & ".mime"
        Try
            strMime = System.IO.File.ReadAllText(strFileName)
        Catch
            Exception("[ResetPath] " & Err.Description, False)
            Return False
        End Try
        i1 = strMime.IndexOf("X-RMS-Path:")
        If i1 < 0 Then Return True
        i2 = strMime.IndexOf(vbCr, i1)
        ' A header with no CR after it is refused.
        If i2 <= i1 Then Return False
        ' i1 + 12 covers the 11-character header name and one space.
        strSave = strMime.Substring(0, i1 + 12)
        strSave = strSave & MakeRMStrace()
        strSave = strSave & strMime.Substring(i2)
        Try
            System.IO.File.Delete(strFileName)
            System.IO.File.WriteAllText(strFileName, strSave)
        Catch ex As Exception
            Return False
        End Try
        ' A queue scan follows only a successful rewrite.
        ForceMessageQueueScan()

        Return True

    End Function

    ''' <summary>
    ''' True when any To or Cc recipient is a callsign held locally.
    ''' </summary>
    Private Function IsAnyAddressLocal() As Boolean

        For Each objAddress As LocalAddress In cllToAddresses
            If IsLocalAddress(objAddress) Then Return True
        Next
        For Each objAddress As LocalAddress In cllCcAddresses
            If IsLocalAddress(objAddress) Then Return True
        Next
        Return False

    End Function

    Private Function IsLocalAddress(objAddress As LocalAddress) As Boolean

        If objAddress.IsCallsign AndAlso HoldUserLocally(objAddress.RadioAddress) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Any address that is not a callsign counts as SMTP; there is no check for an "SMTP:" prefix.
    ''' </summary>
    Private Function IsSMTPAddress(objAddress As LocalAddress) As Boolean

        If objAddress.IsCallsign = False Then
            Return True
        Else
            Return False
        End If

    End Function

End Class
