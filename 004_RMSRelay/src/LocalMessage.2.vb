' Models one radio e-mail message and converts it between MIME text (DecodeMime, EncodeMime), the
' B2 byte layout in bytUncompressed (PackB2Message, DecodeB2Message), its compressed form in
' bytCompressed, and a framed stream that FormatForBinaryTransmission writes and BinaryInput
' parses byte by byte, with resume from saved partial files. SaveNewMessage picks a storage path,
' and the Save methods fan out per recipient, group member and MPS into the local database. Ping,
' traceroute, control, parameter and web-service subjects are answered with new LocalMessage
' instances that are saved the same way. Because the fields are shared, call order matters: pack
' before reading sizes, and decompress before DecodeB2Message. Option Compare Text makes string =
' and Select Case case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Each instance carries one message through decoding, routing and storage. The Static locals in
''' BinaryInput belong to the instance, so a reused instance keeps the grown buffer size from an
''' earlier transfer.
''' </summary>
Public Class LocalMessage
    Public MessageId As String
    Public Source As String
    Public Location As String = ""
    ''' <summary>
    ''' Used by GetLocation only when Location is empty.
    ''' </summary>
    Public Gridsquare As String = ""
    ''' <summary>
    ''' Filled only from an X-CMS header line in DecodeHeader. The same line clears blnLocal,
    ''' marking the message as having come through a CMS.
    ''' </summary>
    Public RMSSite As String
    Public RMSOriginator As String
    Public RMSDestination As String
    ''' <summary>
    ''' Path of RMS hops so far. It has control characters removed when decoded, goes through
    ''' MakeRMSPath when encoded, and is passed as a list of prior hops to BestFirstHop.
    ''' </summary>
    Public RMSPath As String
    ''' <summary>
    ''' Second @ suffix of a routed message ID, such as strHFOnlyFlag. When non-empty it wins over
    ''' any flag passed to EncodeHeader or PackB2Message, and it forces radio-only handling in
    ''' SaveRoutedMessageTo.
    ''' </summary>
    Public RoutingFlag As String
    ''' <summary>
    ''' Set by a /AUTO/ subject marker or an X-RMS-Forwarding: Auto header. DecodeHeader only ever
    ''' turns it on, while DecodeB2Message clears it first and then re-derives it from the B2
    ''' header.
    ''' </summary>
    Public AutoForward As Boolean
    Public Subject As String
    Public Header As String
    Public Body As String
    Public Mime As String
    Public Sender As LocalAddress
    ''' <summary>
    ''' Recomputed from the subject by SetMessagePrecedence inside SaveNewMessage; it sets the band
    ''' of the priority figure stored with each destination.
    ''' </summary>
    Public Precedence As LocalDatabase.MessagePrecedence
    ''' <summary>
    ''' Number of bytes taken from a saved partial file for the current reception. A value above
    ''' zero makes Decompress and DecompressNoCompression log and trace whether the resumed data
    ''' decoded.
    ''' </summary>
    Public intPartialMessageStart As Integer
    Public blnWritePartial As Boolean
    Public intUncompressedSize As Integer
    ''' <summary>
    ''' Filled by DecodeMime or DecodeB2Message and written out by EncodeMime and PackB2Message in
    ''' list order.
    ''' </summary>
    Public Attachments As List(Of Attachment)

    ''' <summary>
    ''' Frame markers shared by FormatForBinaryTransmission and BinaryInput. SOH opens the header,
    ''' NUL ends the subject and offset text, STX opens each data block, and EOT is followed by the
    ''' one-byte checksum.
    ''' </summary>
    Private Const NUL As Byte = &H0
    Private Const SOH As Byte = &H1
    Private Const STX As Byte = &H2
    Private Const EOT As Byte = &H4
    ''' <summary>
    ''' States of the BinaryInput parser in stream order: header count, subject, offset, then a
    ''' repeating cycle of start-of-block, block count and data until EOT leads to the checksum.
    ''' GetPartialHeaderBlock is visited once, for the first block of a resumed transfer.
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

    Private objCompression As Compression
    ''' <summary>
    ''' VB Collections of LocalAddress, indexed from 1. CheckPostOfficeSMTP, SaveLocalUserMessage
    ''' and SaveRoutedMessageTo replace these references outright, so code holding the old
    ''' collection will not see later changes.
    ''' </summary>
    Public cllToAddresses As Collection
    Public cllCcAddresses As Collection
    ''' <summary>
    ''' bytUncompressed holds the B2 text header, body and attachment bytes. bytCompressed holds the
    ''' encoded form, or during reception the bytes gathered by BinaryInput. The constructor gives
    ''' each array one element, which CompressedSize reads as not yet packed.
    ''' </summary>
    Private bytUncompressed() As Byte
    Private bytCompressed() As Byte
    Private bytFormatted() As Byte
    ''' <summary>
    ''' Buffer for one received block while partial storage is on. It starts at 250 bytes, is grown
    ''' by StoreDataByte, and is written out by FlushDataBlock only when it holds exactly
    ''' intB2BlockSize bytes.
    ''' </summary>
    Private bytDataBlock(249) As Byte
    ''' <summary>
    ''' Contents of the partial .bin file read by SetInputPartialMessage. InjectPartialMessage
    ''' copies them into bytCompressed ahead of the newly received blocks.
    ''' </summary>
    Private bytPartialMessage() As Byte
    ''' <summary>
    ''' Receives up to six bytes from the block that a resuming sender re-sends at the start of the
    ''' data; intFirst6Index counts them.
    ''' </summary>
    Private bytFirst6(5) As Byte
    ''' <summary>
    ''' The string converts to midnight of DateTime.MinValue. Until a date is set, ExpirationDate is
    ''' therefore never later than MessageDate, and EncodeHeader omits X-Cancel.
    ''' </summary>
    Private dttMessageDate As DateTime = "00:00"
    Private dttExpirationDate As DateTime = "00:00"
    Private enmState As DecodeState
    ''' <summary>
    ''' Write index into bytCompressed during reception. At the end it is the count of data bytes,
    ''' which the checksum state uses to trim that array.
    ''' </summary>
    Private intProgress As Integer
    ''' <summary>
    ''' Bytes waiting in bytDataBlock; FlushDataBlock resets it to zero whether or not it writes.
    ''' </summary>
    Private intDataBlockBytes As Integer
    ''' <summary>
    ''' Length of the loaded partial file, or 0 when there is none. It doubles as the offset
    ''' returned by SetInputPartialMessage and the byte count copied by InjectPartialMessage.
    ''' </summary>
    Private intInputOffset As Integer
    Private intCheckSum As Integer
    Private intFirst6Index As Integer = 0
    ''' <summary>
    ''' Passed to the database as the local flag by SaveUnRoutedMessage and SaveUnRoutedMessageTo.
    ''' The SaveNewMessage parameter of the same name hides this field inside that method, so
    ''' assignments there do not change it.
    ''' </summary>
    Private blnLocal As Boolean = True
    Private blnPartialHeader As Boolean
    ''' <summary>
    ''' When True, SaveNewMessage takes the local-user path, SaveRoutedMessageTo uses this site as
    ''' the MPS, and OkToReply answers True for callsign senders. It starts False here.
    ''' </summary>
    Private blnLocalMessage As Boolean = False

    Public Sub New()
        ' Starts the parser waiting for SOH, so a new instance can be fed to BinaryInput straight
        ' away.
        enmState = DecodeState.GetStartOfHeader
        ' One-element arrays rather than Nothing let Length and UBound be read before packing
        ' without a null check.
        ReDim bytUncompressed(0)
        ReDim bytCompressed(0)
        objCompression = New Compression
        cllToAddresses = New Collection
        cllCcAddresses = New Collection
        Sender = New LocalAddress("")
        Me.Attachments = New List(Of Attachment)
        Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        ' Defaults to this site. DecodeB2Message blanks it and restores this default only when the
        ' B2 header has no X-RMS-Originator line.
        RMSOriginator = strSiteCallsign
        ' New messages are stamped in UTC; decoders later replace this from the Date header.
        MessageDate = DateTime.UtcNow
        intDataBlockBytes = 0
        intPartialMessageStart = 0
        blnWritePartial = True
    End Sub

    ''' <summary>
    ''' Must run after MessageIdRMS can be formed, because the partial file is named from it.
    ''' Returns the byte offset the sender should resume from. For a 1500-byte .bin file it returns
    ''' 1500, sets intPartialMessageStart to 1500, and arms blnPartialHeader so BinaryInput treats
    ''' the first incoming block as the re-sent header block.
    ''' </summary>
    Public Function SetInputPartialMessage(strCaller As String) As Integer
        ' Try to read the partial message file and set the initial file offset
        intInputOffset = 0
        ' Any read failure leaves intInputOffset at 0, so the transfer simply restarts from the
        ' beginning.
        Try
            If File.Exists(strPartialsDirectory & MessageIdRMS & ".bin") Then
                bytPartialMessage = File.ReadAllBytes(strPartialsDirectory & MessageIdRMS & ".bin")
                ' The offset is the file's full length, so the sender resumes right after the last
                ' whole block that was saved.
                intInputOffset = bytPartialMessage.Length
            End If
        Catch
        End Try
        If intInputOffset = 0 Then
            blnPartialHeader = False
            intPartialMessageStart = 0
        Else
            ' BinaryInput checks this flag at the first block count and routes that block to
            ' GetPartialHeaderBlock instead of storing it.
            blnPartialHeader = True
            intPartialMessageStart = intInputOffset
            RoutingLog(strCaller & ": Setup to use partial file for " & MessageIdRMS & " Start=" & intPartialMessageStart.ToString, False)
        End If
        Return intInputOffset
    End Function

    ''' <summary>
    ''' Builds a new message addressed to this message's sender, signed by this site, and saves it
    ''' through SaveNewMessage. The returned text reports the attachment size or why the file could
    ''' not be attached. It is empty when no file was requested.
    ''' </summary>
    Public Function GenerateMessageReply(strSubject As String,
                                         strBody As String,
                                         blnForceRouting As Boolean,
                                         blnRadioOnly As Boolean,
                                         Optional strFileName As String = "") As String
        ' Create and add a file attachment to the message when strFileName specifies a file
        Dim strInfo As String = ""
        Dim objMessage As New LocalMessage
        objMessage.AddAddress(Sender.RadioAddress)
        objMessage.SetSender(strSiteCallsign)
        objMessage.SetGridsquare(strGridSquare)
        ' The /auto/ marker is carried into the reply only for radio-only replies to
        ' auto-forwarded messages. BinaryInput and DecodeHeader set AutoForward when they see it
        ' in a subject.
        If (blnRadioOnly And AutoForward) Then
            objMessage.SetSubject(strSubject & " /auto/")
        Else
            objMessage.SetSubject(strSubject)
        End If
        objMessage.SetSource("RMS_Relay")
        objMessage.SetRMSOriginator(strSiteCallsign)
        ' Only callsign senders get the HF-only routing flag. IsSMTPAddress treats every
        ' non-callsign address as SMTP, so those replies are left unflagged.
        If blnRadioOnly And Sender.IsCallsign Then objMessage.SetRoutingFlag(strHFOnlyFlag)
        objMessage.SetAutoForward(AutoForward)
        ' A fresh random MID keeps the reply from colliding with the incoming message in the
        ' database and the trace.
        Dim strMessageId As String = GetNewRandomMid()
        objMessage.SetMessageID(strMessageId)
        objMessage.SetBody(strBody)

        ' With no file requested, the attachment block is skipped entirely and strInfo stays
        ' empty.
        If (strFileName = "") Then GoTo SaveTheMessage
        If File.Exists(strFileName) Then
            Try
                ' Use only the file name, no path
                Dim strTruncatedName As String = strFileName
                ' Only backslash separators are recognised, and a position of 0 is excluded.
                ' C:\Logs\Routing.log becomes Routing.log, while a name with no backslash is kept
                ' whole.
                Dim intPathIndex As Integer = strFileName.LastIndexOf("\"c)
                If intPathIndex > 0 Then
                    strTruncatedName = strFileName.Substring(intPathIndex + 1)
                End If
                Dim objAttachment As New Attachment
                objAttachment.Image = ReadFileBytes(strFileName)
                objAttachment.FileName = strTruncatedName
                ' The reported size is that of the raw file bytes before any compression.
                strInfo = "Uncompressed size of " & strTruncatedName & " = " & objAttachment.Image.Length.ToString
                objMessage.Attachments.Add(objAttachment)
            Catch
                ' Read failures land here, so a missing or unreadable file still lets the reply go
                ' out without the attachment.
                strInfo = "Unable to find file for reply: " & strFileName
                RoutingLog("Unable to find file for reply: " & strFileName, False)
            End Try
        Else
            strInfo = "Unable to find file for reply: " & strFileName
            RoutingLog("Unable to find file for reply: " & strFileName, False)
        End If
SaveTheMessage:
        ' The reply is traced twice: against the incoming MID to record that a reply was made, and
        ' against the reply's own MID to record its queuing.
        objMessageTrace.Add(Me.MessageId, "GenerateReply", "Generate reply message: " & objMessage.MessageId & " (ForceRouting=" & blnForceRouting.ToString &
                             ", RadioOnly=" & blnRadioOnly.ToString & ")",
                             RMSOriginator, RMSDestination, "", "", "", 0, 0)

        objMessageTrace.Add(objMessage.MessageId, "QueueReply", "Post reply for " & MessageIdRMS,
                             objMessage.RMSOriginator, "", "", objMessage.Subject, objMessage.Sender.RadioAddress, 0, 0)
        RoutingLog("Queue internally generated reply to " & Sender.RadioAddress & " for " & MessageId & " ForceRouting=" & blnForceRouting.ToString &
                   ", RadioOnly=" & blnRadioOnly.ToString, False)
        ' The force-routing flag is passed as SaveNewMessage's local argument too. With it False,
        ' SaveNewMessage stores the reply unrouted unless a local-user branch claims it first.
        ' With it True, radio routing can be chosen.
        objMessage.SaveNewMessage(blnForceRouting, blnForceRouting, blnRadioOnly)
        Return strInfo
    End Function

    ''' <summary>
    ''' Sends the request's sender a report about this message's progress. strMessage supplies the
    ''' body text, and an empty string produces a plain received-at line. The report is saved with
    ''' every SaveNewMessage flag off, so it takes the unrouted path unless a local-user rule claims
    ''' it first.
    ''' </summary>
    Private Sub GenerateTracerouteReport(strMessage As String)
        ' Generate a response message to the original traceroute message
        ' Do not do anything about forwarding by copy.
        Dim strTo As String = ""
        ' Collections are 1-based, so item 1 is the first To address. An empty list leaves the
        ' destination blank in the report.
        If (cllToAddresses.Count > 0) Then strTo = DirectCast(cllToAddresses(1), LocalAddress).RadioAddress
        Dim objMessage As New LocalMessage
        objMessage.AddAddress(Sender.RadioAddress)
        objMessage.SetSender(strSiteCallsign)
        objMessage.SetGridsquare(strGridSquare)
        objMessage.SetSubject("Traceroute report from " & strSiteCallsign & " for " & MessageId & " to " & strTo)
        objMessage.SetSource("RMS_Relay")
        objMessage.SetRMSOriginator(strSiteCallsign)
        Dim strMessageId As String = GetNewRandomMid()
        objMessage.SetMessageID(strMessageId)
        ' The path line is formatted by MakeRMSPath from the hops recorded so far on this message.
        Dim strData As String = "---  Traceroute report from " & strSiteCallsign & " for " & MessageId & "  ---" & vbCr & vbCr &
            "Report from: " & strSiteCallsign & vbCr &
            "Destination RMS: " & strTo & vbCr &
            "Message path: " & MakeRMSPath(RMSPath) & vbCr & vbCr
        If (strMessage <> "") Then
            strData &= strMessage & vbCr & vbCr
        Else
            strData &= "Traceroute message received by " & strSiteCallsign & " RMS at " & Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss UTC") & vbCr & vbCr
        End If

        objMessage.SetBody(strData)
        objMessageTrace.Add(Me.MessageId, "GenerateReply", "Generate traceroute report message: " & objMessage.MessageId & " Send via Internet",
                             RMSOriginator, "", "", "", "", 0, 0)

        objMessageTrace.Add(objMessage.MessageId, "QueueReply", "Post traceroute report for " & MessageId & " Send via Internet",
                             objMessage.RMSOriginator, "", "", objMessage.Subject, objMessage.Sender.RadioAddress, 0, 0)
        RoutingLog("Queue traceroute report " & objMessage.MessageId & " via Internet for " & MessageId, False)
        objMessage.SaveNewMessage(False, False, False)
        ' Logs a Received event with the same formatted path placed in the report body.
        ReportEvent("Received", MessageId, "", MakeRMSPath(RMSPath), strTo, "")
    End Sub

    ''' <summary>
    ''' Builds the ping or traceroute reply with a snapshot of this RMS's status. blnRadioMessage
    ''' decides the route: True sends the reply back through SaveRoutedMessageToGroup with
    ''' radio-only set, and False saves it through SaveNewMessage. Traceroute requests also get a
    ''' separate reply report.
    ''' </summary>
    Public Sub GeneratePingReply(blnRadioMessage As Boolean)
        Dim strMatrixDate As String
        Dim strMPSdate As String
        Dim strNetTime As String
        Dim strFileName As String = strDataDirectory & "PropagationMatrix.dat"
        If My.Computer.FileSystem.FileExists(strFileName) Then
            ' File.GetLastWriteTime gives local time, so it is converted to UTC before formatting,
            ' to match the other UTC times in the reply.
            strMatrixDate = TimeZoneInfo.ConvertTimeToUtc(File.GetLastWriteTime(strFileName)).ToString("yyyy-MM-dd-HH:mm UTC")
        Else
            strMatrixDate = "(file is missing)"
        End If
        strFileName = strDataDirectory & "MPS.txt"
        If My.Computer.FileSystem.FileExists(strFileName) Then
            strMPSdate = TimeZoneInfo.ConvertTimeToUtc(File.GetLastWriteTime(strFileName)).ToString("yyyy-MM-dd-HH:mm UTC")
        Else
            strMPSdate = "(file is missing)"
        End If
        ' A default DateTime or an empty source both count as never updated. Any source other than
        ' Internet is appended as the radio station it came from.
        If (dttLastNetworkUpdate = Nothing) Or (strLastNetworkUpdateFrom = "") Then
            strNetTime = "(never)"
        Else
            strNetTime = dttLastNetworkUpdate.ToString("yyyy-MM-dd-HH:mm UTC")
            If (strLastNetworkUpdateFrom <> "") And (strLastNetworkUpdateFrom <> "Internet") Then
                strNetTime &= " via radio from " & strLastNetworkUpdateFrom
            End If
        End If

        Dim objMessage As New LocalMessage
        objMessage.AddAddress(Sender.RadioAddress)
        objMessage.SetSender(strSiteCallsign)
        objMessage.SetGridsquare(strGridSquare)
        Dim strType As String
        Dim strSubject As String
        ' The subject of the incoming request decides whether the reply is labelled as a
        ' traceroute or a ping. Both use the base MID, so routing suffixes do not appear in the
        ' subject.
        If IsTraceRoute(Me.Subject) Then
            strType = "TraceRoute"
            If blnRadioMessage And AutoForward Then
                strSubject = "/TRACEROUTE/ Reply for " & Sender.RadioAddress & " from " & strSiteCallsign & " for " & GetBaseMid(MessageId) & " /auto/"
            Else
                strSubject = "/TRACEROUTE/ Reply for " & Sender.RadioAddress & " from " & strSiteCallsign & " for " & GetBaseMid(MessageId)
            End If
        Else
            strType = "Ping"
            If blnRadioMessage And AutoForward Then
                strSubject = "Echo from " & strSiteCallsign & " for " & GetBaseMid(MessageId) & " /auto/"
            Else
                strSubject = "Echo from " & strSiteCallsign & " for " & GetBaseMid(MessageId)
            End If
        End If
        objMessage.SetSubject(strSubject)
        objMessage.SetSource("RMS_Relay")
        objMessage.SetRMSOriginator(strSiteCallsign)
        ' Callsign requesters get the HF-only flag on every ping reply, whatever blnRadioMessage
        ' says.
        If Sender.IsCallsign Then objMessage.SetRoutingFlag(strHFOnlyFlag)
        objMessage.SetAutoForward(AutoForward)
        Dim strMessageId As String = GetNewRandomMid()
        objMessage.SetMessageID(strMessageId)
        ' Each status value is read at the moment the reply is built. The two pending counts come
        ' from separate CountPendingMessages queries with different flag sets.
        Dim strData As String = "---  " & strType & " reply from " & strSiteCallsign & " for " & GetBaseMid(MessageId) & "  ---" & vbCr & vbCr &
            strType & " message path: " & MakeRMSPath(RMSPath) & vbCr & vbCr &
            "---  Information about " & strSiteCallsign & "  ---" & vbCr &
            "  Status at " & Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss UTC") & vbCr &
            "  Uptime = " & GetUptime() & vbCr &
            "  Connections passed to a CMS = " & intCMSConnectionCount.ToString & vbCr &
            "  Radio-forwarding connections = " & intRadioForwardingConnectionCount.ToString & vbCr &
            "  Pending messages for CMS upload = " & objLocalDatabase.CountPendingMessages(True, False, False, blnHoldLocalUserMail).ToString & vbCr &
            "  Pending messages for radio relay = " & objLocalDatabase.CountPendingMessages(False, True, False, False).ToString & vbCr &
            "  SFI = " & intSFI.ToString & vbCr &
            "  Last network update = " & strNetTime & vbCr &
            "  Propagation matrix creation time = " & strMatrixDate & vbCr &
            "  MPS file creation time = " & strMPSdate & vbCr &
            "  Internet connectivity = " & UploadThroughInternet().ToString & vbCr &
            "  Reach CMS via HF through another RMS = " & CStr(ForwardToCMS()) & vbCr &
            "  RMS Relay version " & Application.ProductVersion & vbCr & vbCr

        objMessage.SetBody(strData)
        If blnRadioMessage Then
            objMessageTrace.Add(Me.MessageId, "GenerateReply", "Generate " & strType & " reply message: " & objMessage.MessageId,
                             RMSOriginator, RMSDestination, "", "", "", 0, 0)

            objMessageTrace.Add(objMessage.MessageId, "QueueReply", "Post " & strType & " reply for " & MessageId & " Send via radio",
                                objMessage.RMSOriginator, "", "", objMessage.Subject, objMessage.Sender.RadioAddress, 0, 0)
            RoutingLog("Queue " & strType & " radio-only reply " & objMessage.MessageId & " to " & Sender.RadioAddress & " for " & MessageId &
                       " Send via radio", False)
            ' The reply is routed straight to the requester with radio-only set, bypassing
            ' SaveNewMessage's branch selection and any group expansion other than the requester's
            ' own.
            objMessage.SaveRoutedMessageToGroup(Sender, True)
        Else
            objMessageTrace.Add(Me.MessageId, "GenerateReply", "Generate " & strType & " reply message: " & objMessage.MessageId & " Send via Internet",
                             RMSOriginator, "", "", "", "", 0, 0)

            objMessageTrace.Add(objMessage.MessageId, "QueueReply", "Post " & strType & " reply for " & MessageId & " Send via Internet",
                                objMessage.RMSOriginator, "", "", objMessage.Subject, objMessage.Sender.RadioAddress, 0, 0)
            RoutingLog("Queue " & strType & " reply " & objMessage.MessageId & " via Internet for " & MessageId, False)
            objMessage.SaveNewMessage(False, False, False)
        End If
        ' For traceroute requests, a second report tells the requester which reply MID was queued.
        If IsTraceRoute(Me.Subject) Then
            GenerateTracerouteReplyReport(Me, objMessage.MessageId)
        End If
    End Sub

    ''' <summary>
    ''' Builds and saves, through the Internet path, a report to the traceroute sender naming the
    ''' reply MID strReplyID that this site queued in answer.
    ''' </summary>
    Private Sub GenerateTracerouteReplyReport(objMessage As LocalMessage, strReplyID As String)
        ' Generate a response message to the original traceroute message
        ' Do not do anything about forwarding by copy.
        Dim objReportMessage As New LocalMessage
        Dim strFrom As String = objMessage.Sender.RadioAddress
        Dim strTo As String = ""
        ' Only the first To address is named in the report; an empty list leaves it blank.
        If (objMessage.cllToAddresses.Count > 0) Then strTo = DirectCast(objMessage.cllToAddresses(1), LocalAddress).RadioAddress
        objReportMessage.AddAddress(strFrom)
        objReportMessage.SetSender(strSiteCallsign)
        objReportMessage.SetGridsquare(strGridSquare)
        objReportMessage.SetSubject("Traceroute reply report to " & strFrom & " from " & strSiteCallsign & " for " & GetBaseMid(objMessage.MessageId))
        objReportMessage.SetSource("RMS_Relay")
        objReportMessage.SetRMSOriginator(strSiteCallsign)
        Dim strMessageId As String = GetNewRandomMid()
        objReportMessage.SetMessageID(strMessageId)
        Dim strData As String = "---  Traceroute reply report from " & strSiteCallsign & " to " & strFrom & " for " & GetBaseMid(objMessage.MessageId) & "  ---" & vbCr & vbCr &
            "Report from: " & strSiteCallsign & vbCr &
            "Sending TraceRoute reply with message ID: " & strReplyID & " in response to " & GetBaseMid(objMessage.MessageId) & vbCr
        strData &= "Traceroute reply by " & strSiteCallsign & " queued with message ID " & strReplyID & " at " &
            Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss UTC") & vbCr & vbCr

        objReportMessage.SetBody(strData)
        objMessageTrace.Add(objMessage.MessageId, "GenerateReply", "Generate traceroute reply report message: " & objReportMessage.MessageId & " Send via Internet",
                             objMessage.RMSOriginator, "", "", "", "", 0, 0)

        objMessageTrace.Add(objReportMessage.MessageId, "QueueReply", "Post traceroute reply report for " & objMessage.MessageId & " Send via Internet",
                             objReportMessage.RMSOriginator, "", "", objReportMessage.Subject, objReportMessage.Sender.RadioAddress, 0, 0)
        RoutingLog("Queue traceroute reply report to " & strFrom & " Reply ID " & objReportMessage.MessageId & " via Internet in response to " & GetBaseMid(objMessage.MessageId), False)
        objReportMessage.SaveNewMessage(False, False, False)
        ReportEvent("Traceroute", GetBaseMid(objMessage.MessageId), "", "", "", "")
    End Sub

    ''' <summary>
    ''' Starts from True, and only callsign senders other than this site are tested further. Every
    ''' non-callsign sender that passes the first two checks gets True.
    ''' </summary>
    Public Function OkToReply() As Boolean
        ' Check if this RMS can be expected to have radio to the sender's main station
        OkToReply = True
        ' Every message this class generates sets Source to RMS_Relay, so no reply is ever built
        ' for a reply, report or notice produced here.
        If (Source = "RMS_Relay") Then Return False
        ' HYBRID and MASTER are system addresses and are never reply targets.
        If (Sender.RadioAddress = "HYBRID") Or (Sender.RadioAddress = "MASTER") Then Return False
        If Sender.IsCallsign And (Sender.RadioAddress <> strSiteCallsign) Then
            ' If the message comes from a local user live at this RMS, then send the reply here.
            ' For pings from home stations, this poses a risk, so this will not be allowed.
            If (blnLocalMessage) Or (HoldUserLocally(Sender.RadioAddress)) Then Return True

            Dim mpsList As List(Of String)
            ' The MPS list is fetched under objPropagationLock. The lock is dropped and taken
            ' again for the reachability loop, so the routing data may change between the two
            ' steps.
            SyncLock objPropagationLock
                mpsList = objRouting.GetMPS(Sender.RadioAddress)
            End SyncLock
            ' Verify that this RMS can reach the home RMS for the sender
            If mpsList.Count = 0 Then Return False
            SyncLock objPropagationLock
                OkToReply = False
                For Each strMPS As String In mpsList
                    ' The loop does not stop at the first hit. The result is True when any one MPS
                    ' is reachable under this message's AutoForward setting.
                    If objRouting.CanReachRMS(strSiteCallsign, strMPS, AutoForward) Then OkToReply = True
                Next
            End SyncLock
        End If
    End Function

    ''' <summary>
    ''' Addresses are cleaned before being wrapped; blnCc selects the Cc list, otherwise To.
    ''' </summary>
    Public Sub AddAddress(strAddress As String, Optional blnCc As Boolean = False)
        strAddress = CleanEmailAddress(strAddress)
        If Not blnCc Then
            cllToAddresses.Add(New LocalAddress(strAddress))
        Else
            cllCcAddresses.Add(New LocalAddress(strAddress))
        End If
    End Sub

    Public Sub SetSender(strSender As String)
        Sender = New LocalAddress(CleanEmailAddress(strSender))
    End Sub

    Public Sub SetGridsquare(strGridsquare As String)
        Me.Gridsquare = strGridsquare
    End Sub

    Public Sub SetSubject(strSubject As String)
        Me.Subject = strSubject
    End Sub

    Public Sub SetMessageID(strMessageID As String)
        MessageId = strMessageID
    End Sub

    Public Sub SetPrecedence(enmPrecedence As LocalDatabase.MessagePrecedence)
        Me.Precedence = enmPrecedence
    End Sub

    Public Sub SetRMSDestination(strRMSDestination As String)
        Me.RMSDestination = strRMSDestination
    End Sub

    Public Sub SetRMSOriginator(strRMSOriginator As String)
        Me.RMSOriginator = strRMSOriginator
    End Sub

    Public Sub SetRoutingFlag(strRoutingFlag As String)
        Me.RoutingFlag = strRoutingFlag
    End Sub

    Public Sub SetAutoForward(blnAutoForwardOnly As Boolean)
        AutoForward = blnAutoForwardOnly
    End Sub

    Public Sub SetSource(strSource As String)
        Me.Source = strSource
    End Sub

    Public Sub SetBody(strBody As String)
        Me.Body = strBody
    End Sub

    ''' <summary>
    ''' An explicit Location wins. Otherwise the grid square is converted, and an invalid or empty
    ''' grid square gives an empty string, which EncodeHeader and PackB2Message treat as no
    ''' X-Location line.
    ''' </summary>
    Public Function GetLocation() As String
        If (Location <> "") Then Return Location
        If Gridsquare <> "" Then
            Return FormatGridsquareLocation(Gridsquare)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Converts the grid square to signed latitude and longitude and expresses the signs as
    ''' hemisphere letters. A latitude of -33.5 becomes 33.500000S. An invalid square returns an
    ''' empty string.
    ''' </summary>
    Public Function FormatGridsquareLocation(strGridsquare As String) As String
        Dim objLatLong As WinlinkInterop.Enumerations.LatitudeLongitude = GridSquareToLatitudeLongitude(strGridsquare)
        If Not objLatLong.blnValid Then Return ""
        Dim dblLat As Double = objLatLong.dblLatitude
        Dim dblLong As Double = objLatLong.dblLongitude
        Dim strNorthSouth As String = "N"
        If dblLat < 0 Then
            dblLat = -dblLat
            strNorthSouth = "S"
        End If
        Dim strEastWest As String = "E"
        If dblLong < 0 Then
            strEastWest = "W"
            dblLong = -dblLong
        End If
        Return ConvertDoubleToString(dblLat, "0.000000") & strNorthSouth & ", " & ConvertDoubleToString(dblLong, "0.000000" & strEastWest) & " (Grid square)"
    End Function

    ''' <summary>
    ''' Builds the framed byte stream from intOffset into the compressed data. On any formatting
    ''' failure it returns a one-element zero array rather than Nothing, so callers always get an
    ''' array.
    ''' </summary>
    Public Function B2Output(intOffset As Integer) As Byte()
        ' Formatted is a byte array contains with the SOH, block count and message up to and including EOT + checksum.
        If Not FormatForBinaryTransmission(intOffset) Then
            Dim bytNone(0) As Byte
            Return bytNone
        End If
        Return bytFormatted
    End Function

    ''' <summary>
    ''' Packs the message first, so both byte arrays are rebuilt from the current fields before
    ''' their sizes are quoted. With MessageId ABC, destination RMS1, 1200 packed bytes and 700
    ''' compressed bytes, it returns FC EM ABC@RMS1 1200 700 0. An empty MID or a failed pack
    ''' returns an empty string.
    ''' </summary>
    Public Function B2Proposal(Optional strDestinationRMS As String = "", Optional strForwarding As String = "") As String
        ' Return the line to be sent as the proposal for this message
        If MessageId.Length = 0 Then Return ""
        If Not PackB2Message() Then Return ""
        Dim strMID As String = MessageId
        If (strDestinationRMS <> "") Then
            strMID = strMID & "@" & strDestinationRMS
            ' The forwarding suffix is added only when a destination was given and the MID built
            ' so far has no forwarding part of its own.
            If (strForwarding <> "") And (GetMidForwarding(strMID) = "") Then strMID &= "@" & strForwarding
        End If
        Return "FC EM " & strMID & " " & bytUncompressed.Length.ToString & " " & bytCompressed.Length.ToString & " 0"
    End Function

    ''' <summary>
    ''' Feeds one received byte at a time through the DecodeState machine. Header bytes are
    ''' collected but not checksummed; only block contents enter intCRC.
    ''' </summary>
    Public Function BinaryInput(bytSingle As Byte) As Integer
        ' return 0 = waiting for data 
        '        1 = end of message
        '        2 = request for data with offset in ".Input"
        '        3 = partial message header block received
        '       -1 = format error
        '       -2 = checksum error

        Static sbSubject As New StringBuilder
        ' strOffset gathers the offset digits sent in the header, but it is not parsed in this
        ' method.
        Static strOffset As String
        Static intCRC As Integer
        Static intCount As Integer
        Static intByteCount As Integer
        ' Initialised once per instance. It grows by 10000 each time the receive buffer fills and
        ' is not reset on a new SOH, so a later transfer on the same instance starts with the
        ' larger size.
        Static intArraysize As Integer = 130000

        Select Case enmState

            Case DecodeState.GetStartOfHeader
                ' Looking for SOH
                If bytSingle = SOH Then
                    ' Bytes before SOH are ignored. SOH itself resets the subject, offset,
                    ' checksum and write index for a new transfer.
                    sbSubject.Length = 0
                    strOffset = ""
                    intCRC = 0
                    intProgress = 0
                    ' Allocating here discards anything already in bytCompressed, so
                    ' InjectPartialMessage has to be called after the header has been parsed, not
                    ' before SOH arrives.
                    ReDim bytCompressed(intArraysize)
                    enmState = DecodeState.GetHeaderCount
                End If

            Case DecodeState.GetHeaderCount
                ' Get the byte count of the subject line and offset
                intCount = bytSingle
                enmState = DecodeState.GetSubject

            Case DecodeState.GetSubject
                ' Collecting the message subject
                If bytSingle = NUL Then
                    Subject = sbSubject.ToString
                    ' An empty subject becomes ---, matching DecodeHeader.
                    If Subject = "" Then Subject = "---"
                    If Subject.ToUpper.Contains("/AUTO/") Then AutoForward = True
                    enmState = DecodeState.GetOffset
                Else
                    ' Chr maps byte values above 127 through the system's ANSI code page, so
                    ' non-ASCII subject bytes depend on the machine's locale.
                    sbSubject.Append(Chr(bytSingle))
                End If

            Case DecodeState.GetOffset
                ' Getting the offset digits
                If bytSingle = NUL Then
                    enmState = DecodeState.GetStartOfBlock
                    ' Return 2 marks the end of the header. From here on the next byte must be STX
                    ' or EOT.
                    Return 2
                Else
                    strOffset &= Chr(bytSingle)
                End If

            Case DecodeState.GetStartOfBlock
                ' Getting the STX or EOT
                If bytSingle = STX Then
                    ' EOT right after the header is accepted, so a transfer with no data blocks
                    ' goes straight to the checksum.
                    enmState = DecodeState.GetBlockCount
                ElseIf bytSingle = EOT Then
                    enmState = DecodeState.GetChecksum
                Else
                    ' The state stays at GetStartOfBlock, so every later byte other than STX or
                    ' EOT, including a new SOH, also returns -1.
                    Return -1  ' format error
                End If

            Case DecodeState.GetBlockCount
                ' Get the block count for a file data block
                intByteCount = bytSingle
                ' A count byte of 0 stands for 256 data bytes; any other value is the exact block
                ' length.
                If intByteCount = 0 Then intByteCount = 256
                If blnPartialHeader Then
                    enmState = DecodeState.GetPartialHeaderBlock
                    ' Cleared at once, so only the first block after the header is treated as the
                    ' re-sent header block.
                    blnPartialHeader = False  ' Only do this for the first block
                    intFirst6Index = 0
                Else
                    enmState = DecodeState.GetDataBlock
                End If

            Case DecodeState.GetPartialHeaderBlock
                ' Reconstruct the header lost when a partial message is saved
                intCRC += bytSingle
                intByteCount -= 1
                If intFirst6Index < 6 Then
                    ' Only the first six bytes are kept; a longer re-sent block is still counted
                    ' and summed to its end.
                    bytFirst6(intFirst6Index) = bytSingle
                    intFirst6Index += 1
                End If
                If intByteCount = 0 Then
                    enmState = DecodeState.GetStartOfBlock
                    ' Return 3 marks the end of the re-sent block, with the parser ready for the
                    ' next STX. This is the point where the saved partial bytes can be injected
                    ' ahead of new data.
                    Return 3
                End If
                Return 0

            Case DecodeState.GetDataBlock
                ' Collecting bytes from the compressed message
                bytCompressed(intProgress) = bytSingle
                intCRC += bytSingle
                intProgress += 1
                StoreDataByte(bytSingle)
                ' Grows the buffer in 10000-byte steps once it is full. After 130001 bytes
                ' intProgress is 130001, beyond UBound 130000, so the array is resized to 140001
                ' elements with its contents kept.
                If intProgress > UBound(bytCompressed) Then
                    intArraysize += 10000
                    ReDim Preserve bytCompressed(intArraysize)
                End If
                intByteCount -= 1
                If intByteCount = 0 Then
                    enmState = DecodeState.GetStartOfBlock
                    ' Each completed data block also returns 2, then waits for the next STX or
                    ' EOT.
                    Return 2
                End If
                Return 0

            Case DecodeState.GetChecksum
                ' Get and verify the checksum
                ReDim Preserve bytCompressed(intProgress - 1)
                ' The expected byte is the two's complement of the low byte of the sum. A sum of
                ' 0x1234 has low byte 0x34 (52), and -52 And 0xFF gives 0xCC (204), so data plus
                ' checksum adds to a multiple of 256. Injected partial bytes are not summed, just
                ' as the sender sums only the six re-sent bytes and the bytes from the offset on.
                intCRC = (intCRC And &HFF) * -1 And &HFF
                If bytSingle = intCRC Then
                    Return 1   ' End of message signal
                Else
                    Return -2  ' checksum error
                End If

        End Select

        Return 0
    End Function

    ''' <summary>
    ''' Does nothing unless partial storage is enabled. Otherwise it appends the byte to
    ''' bytDataBlock, extending the array when the write index passes its end.
    ''' </summary>
    Private Sub StoreDataByte(bytSingle As Byte)
        If Not blnStorePartialMessages Then Return
        If bytDataBlock Is Nothing OrElse intDataBlockBytes > UBound(bytDataBlock) Then ReDim Preserve bytDataBlock(intDataBlockBytes + 250)
        bytDataBlock(intDataBlockBytes) = bytSingle
        intDataBlockBytes += 1
    End Sub

    ''' <summary>
    ''' Returns True when nothing was pending or the block was written. The pending count is reset
    ''' in every case, so an unwritten block is discarded.
    ''' </summary>
    Public Function FlushDataBlock(strMID As String) As Boolean
        ' Save the current data block in a partial file
        ' strMID is the message ID if the file will be saved or null/empty if the block is to be discarded
        FlushDataBlock = False
        If intDataBlockBytes = 0 Then Return True
        ' Appends only when a MID is given, storage is enabled, exactly intB2BlockSize bytes were
        ' gathered, and the buffer is exactly that long. A short final block is therefore dropped
        ' and the .bin file only grows by whole blocks; with a block size of 250, a 120-byte last
        ' block is not saved.
        If Not ((strMID Is Nothing) OrElse (strMID = "") Or
             Not blnStorePartialMessages Or
             Not (intDataBlockBytes = intB2BlockSize) Or
             Not (bytDataBlock.Length = intB2BlockSize)) Then
            Try
                ' WriteAllBytes with append set adds the block to the end of any existing partial
                ' file for this MID.
                My.Computer.FileSystem.WriteAllBytes(strPartialsDirectory & strMID & ".bin", bytDataBlock, True)
                FlushDataBlock = True
            Catch
                Exception("[FlushDataBlock] Error writing partial block for " & strMID & " " & Err.Description, False)
            End Try
        End If
        intDataBlockBytes = 0
    End Function

    ''' <summary>
    ''' Copies the saved partial bytes into bytCompressed at the current write position, advances
    ''' intProgress by their count and returns that count. A result of 0 means no partial file was
    ''' loaded, and nothing changes.
    ''' </summary>
    Public Function InjectPartialMessage() As Integer
        ' Inject the data from a partial message into the decompression buffer
        If intInputOffset = 0 Then Return 0
        ' Grows the buffer with 10000 bytes of slack when the partial data would reach its end.
        If intProgress + intInputOffset >= UBound(bytCompressed) Then
            ReDim Preserve bytCompressed(UBound(bytCompressed) + intInputOffset + 10000)
        End If
        For intIndex = 0 To intInputOffset - 1
            bytCompressed(intProgress) = bytPartialMessage(intIndex)
            intProgress += 1
        Next
        ' Set the state so we will process the next block
        enmState = DecodeState.GetStartOfBlock
        Return intInputOffset
    End Function

    ''' <summary>
    ''' Builds a new zero-based array of Cc radio addresses on every read. With no Cc entries it
    ''' returns an empty array, never Nothing.
    ''' </summary>
    Public ReadOnly Property CcAddresses As String()
        Get
            ' Return a string array of the "cc" addresses for a message
            If (cllCcAddresses.Count > 0) Then
                ReDim CcAddresses(cllCcAddresses.Count - 1)
                For intIndex = 1 To cllCcAddresses.Count
                    CcAddresses(intIndex - 1) = DirectCast(cllCcAddresses(intIndex), LocalAddress).RadioAddress
                Next
            Else
                ReDim CcAddresses(-1)
            End If
        End Get
    End Property


    ''' <summary>
    ''' Clears the collections and sets them to Nothing. Afterwards any method that touches the
    ''' address lists, Sender or Attachments throws NullReferenceException, so Close must be the
    ''' last call on the instance.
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
    ''' blnDoCompression picks the real encoder or the pass-through one. Either counts as successful
    ''' only when it returns a positive value, and any exception becomes False. The rest of the
    ''' class reads the encoded result from bytCompressed.
    ''' </summary>
    Public Function Compress(blnCRC As Boolean) As Boolean
        Dim bolSuccess As Boolean = False
        Try
            If blnDoCompression Then
                bolSuccess = (Compression.Encode(bytUncompressed, bytCompressed, blnCRC) > 0)
            Else
                bolSuccess = (Compression.EncodeNoCompression(bytUncompressed, bytCompressed, blnCRC) > 0)
            End If
        Catch
            Return False
        End Try
        Return bolSuccess
    End Function

    ''' <summary>
    ''' Parses bytUncompressed in three parts: header lines up to the first blank line, then exactly
    ''' the Body: byte count as the body, then each attachment in File: order. Any exception, such
    ''' as a non-numeric Body: value or an index past the end, is logged and returns False.
    ''' </summary>
    Public Function DecodeB2Message() As Boolean
        ' Decode the uncompressed B2 message into the header fields, body and attachments.

        Dim intLineStart As Integer
        Dim intBodyLength As Integer
        Dim intStart As Integer

        ' The guard looks at the compressed array, so a message whose compressed form has fewer
        ' than 11 bytes is rejected before parsing.
        If UBound(bytCompressed) < 10 Then Return False

        Try
            Dim sbBuf As New StringBuilder
            Dim intByte As Byte
            Dim cllAttachmentNames As New Collection
            Dim cllAttachmentSizes As New Collection

            ' Clear any data that might be left from an earlier decode
            cllToAddresses.Clear()
            cllCcAddresses.Clear()
            RMSDestination = ""
            RMSOriginator = ""
            RMSPath = ""
            RoutingFlag = ""
            AutoForward = False

            ' This will also strip off the frame header
            For Each intByte In bytUncompressed
                intLineStart += 1
                ' LF bytes are ignored, so both CR LF and a lone CR end a line.
                If intByte = 10 Then Continue For
                If intByte = 13 Then
                    ' Process the next line
                    Dim strLine = sbBuf.ToString.ToUpper
                    ' The first blank line ends the header; the remaining bytes are body and
                    ' attachments.
                    If strLine = "" Then Exit For
                    If strLine.IndexOf("DATE:") = 0 Then
                        Dim strDate As String = strLine.Substring(5)
                        ' Dots and dashes become slashes before ReformatDate. If ParseGeneralDate
                        ' still fails, the current UTC time is used.
                        strDate = Replace(strDate, ".", "/")
                        strDate = Replace(strDate, "-", "/")
                        strDate = ReformatDate(strDate)
                        Try
                            MessageDate = objWL2KInterop.ParseGeneralDate(strDate, Nothing)
                        Catch
                            MessageDate = DateTime.UtcNow
                        End Try
                    ElseIf strLine.IndexOf("MID:") = 0 Then
                        MessageId = Trim(strLine.Substring(4))
                    ElseIf strLine.IndexOf("FROM:") = 0 Then
                        ' From: is cleaned with CleanEmailAddress, while To: and Cc: values are
                        ' only trimmed.
                        Sender.RadioAddress = CleanEmailAddress(sbBuf.ToString.Substring(5))
                    ElseIf strLine.IndexOf("TO:") = 0 Then
                        cllToAddresses.Add(New LocalAddress(Trim(sbBuf.ToString.Substring(3))))
                    ElseIf strLine.IndexOf("CC:") = 0 Then
                        cllCcAddresses.Add(New LocalAddress(Trim(sbBuf.ToString.Substring(3))))
                    ElseIf strLine.IndexOf("X-RMS-ORIGINATOR:") = 0 Then
                        RMSOriginator = sbBuf.ToString.Substring(17).Trim
                    ElseIf strLine.IndexOf("X-RMS-DESTINATION:") = 0 Then
                        RMSDestination = sbBuf.ToString.Substring(18).Trim
                    ElseIf strLine.IndexOf("X-RMS-PATH:") = 0 Then
                        ' Control characters are removed from the path before trimming, as
                        ' DecodeHeader also does.
                        RMSPath = RemoveControl(sbBuf.ToString.Substring(11)).Trim
                    ElseIf strLine.IndexOf("X-RMS-ROUTING:") = 0 Then
                        RoutingFlag = sbBuf.ToString.Substring(14).Trim
                    ElseIf strLine.IndexOf("X-RMS-FORWARDING: AUTO") = 0 Then
                        AutoForward = True
                    ElseIf strLine.StartsWith("X-SOURCE:") Then
                        Source = Trim(strLine.Substring(9).Trim)
                    ElseIf strLine.StartsWith("X-LOCATION:") Then
                        Location = Trim(strLine.Substring(11).Trim)
                    ElseIf strLine.IndexOf("BODY:") = 0 Then
                        ' CInt throws on a non-numeric length, which the outer Catch turns into a
                        ' False result.
                        intBodyLength = CInt(strLine.Substring(5))
                    ElseIf strLine.IndexOf("MBO:") = 0 Then
                        ' Mbo and X-Source both feed Source, so whichever line comes later in the
                        ' header wins.
                        Source = Trim(strLine.Substring(4))
                    ElseIf strLine.IndexOf("FILE:") = 0 Then
                        ' For FILE: 1234 report one.txt the split gives 1234 as item 1, and the
                        ' name starts at 7 + 4 = 11, just after the space that follows the size,
                        ' so names containing spaces survive.
                        Dim bytSplit() As String = strLine.Split(CChar(" "))
                        cllAttachmentNames.Add(Trim(sbBuf.ToString.Substring(7 + bytSplit(1).Length)))
                        cllAttachmentSizes.Add(CInt(bytSplit(1)))
                    End If
                    sbBuf.Length = 0
                Else
                    sbBuf.Append(Chr(intByte))
                End If
            Next

            ' If we have a MID with a radio destination but the MID does not include it, then fix that
            If (RMSDestination <> "") And (GetMidRMS(MessageId) = "") Then
                MessageId &= "@" & RMSDestination
                If RoutingFlag <> "" Then MessageId &= "@" & RoutingFlag
            End If
            ' The originator falls back to this site only after the whole header has been read.
            If RMSOriginator = "" Then RMSOriginator = strSiteCallsign

            ' sbBuf is empty, so we can use it to read the message body
            sbBuf.Length = 0
            ' The body starts two bytes after the blank-line CR, skipping its LF. For MID: X, CR,
            ' LF, CR, LF, Hi the blank CR is at 8, intLineStart is 9, and Body: 2 copies indices
            ' 10 and 11.
            For intStart = intLineStart + 1 To intLineStart + intBodyLength
                sbBuf.Append(Chr(bytUncompressed(intStart)))
            Next
            Body = sbBuf.ToString

            ' Unpack any file attachments
            If cllAttachmentNames.Count = 0 Then Return True

            For intAttachment As Integer = 1 To cllAttachmentNames.Count
                Dim objAttachment As New Attachment
                objAttachment.FileName = CStr(cllAttachmentNames(intAttachment))
                ReDim objAttachment.Image(CInt(cllAttachmentSizes(intAttachment)) - 1)
                ' Skip over the CR/LF
                intStart += 2
                ' Exactly the declared size is copied. A size beyond the data raises an index
                ' error, and the method returns False.
                For intCount As Integer = 0 To CInt(cllAttachmentSizes(intAttachment)) - 1
                    objAttachment.Image(intCount) = bytUncompressed(intStart)
                    intStart += 1
                Next
                Attachments.Add(objAttachment)
            Next
            cllAttachmentNames.Clear()
            cllAttachmentNames = Nothing
            cllAttachmentSizes.Clear()
            cllAttachmentSizes = Nothing
        Catch
            Exception("[RMSMessage.DecodeB2Message] " & Err.Description, False)
            Return False
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Same flow as Decompress; the two bodies differ only in the decoder they call.
    ''' </summary>
    Public Function DecompressNoCompression(blnCRC As Boolean, strCaller As String) As Boolean
        Dim bolSuccess As Boolean
        Try
            bolSuccess = (Compression.DecodeNoCompression(bytCompressed, bytUncompressed, blnCRC, intUncompressedSize) > 0)
            If intPartialMessageStart > 0 Then
                If bolSuccess Then
                    RoutingLog(strCaller & ": Partial message decompression successful. MID = " & MessageIdRMS & ", Start = " &
                        intPartialMessageStart.ToString, False)
                    objMessageTrace.Add(MessageIdRMS, "PartialMsgSuccess", "Partial successfully used.  Partial size = " &
                                    intPartialMessageStart.ToString, "", "", "", "", "", 0, 0)

                Else
                    RoutingLog(strCaller & ": Partial message decompression error. MID = " & MessageIdRMS & ", Start = " &
                        intPartialMessageStart.ToString, False)
                    Exception(strCaller & ": Partial message decompression error. MID = " & MessageIdRMS & ", Start = " &
                        intPartialMessageStart.ToString, False)
                    objMessageTrace.Add(MessageIdRMS, "PartialMsgDecompError", "Partial message decompression error. Start = " &
                        intPartialMessageStart.ToString, "", "", "", "", "", 0, 0)
                    File.WriteAllBytes(strPartialsDirectory & MessageIdRMS & "_bad.dat", bytCompressed)
                    If File.Exists(strPartialsDirectory & MessageIdRMS & ".bin") Then
                        Dim bytPartial() As Byte = File.ReadAllBytes(strPartialsDirectory & MessageIdRMS & ".bin")
                        File.WriteAllBytes(strPartialsDirectory & MessageIdRMS & "_PartialSave.dat", bytPartial)
                        DeletePartialMessage(MessageIdRMS)
                    End If
                End If
            End If
            If bolSuccess Then
                ' Now save the good data so we can analyze the failed data later
                If File.Exists(strPartialsDirectory & MessageIdRMS & "_bad.dat") Then
                    File.WriteAllBytes(strPartialsDirectory & MessageIdRMS & "_good.dat", bytCompressed)
                    File.WriteAllBytes(strPartialsDirectory & MessageIdRMS & "_decompressed.dat", bytUncompressed)
                End If
            End If
            Return bolSuccess
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decodes bytCompressed into bytUncompressed and reports success when the decoder returns a
    ''' positive value; exceptions give False. When part of the data came from a saved partial file,
    ''' the outcome is logged and traced, and on failure the data is kept on disk.
    ''' </summary>
    Public Function Decompress(blnCRC As Boolean, strCaller As String) As Boolean
        Dim bolSuccess As Boolean
        Try
            bolSuccess = (Compression.Decode(bytCompressed, bytUncompressed, blnCRC, intUncompressedSize) > 0)
            ' Only resumed transfers get this extra logging and file handling.
            If intPartialMessageStart > 0 Then
                If bolSuccess Then
                    RoutingLog(strCaller & ": Partial message decompression successful. MID = " & MessageIdRMS & ", Start = " & intPartialMessageStart.ToString, False)
                    objMessageTrace.Add(MessageIdRMS, "PartialMsgSuccess", "Partial successfully used.  Partial size = " &
                                    intPartialMessageStart.ToString, "", "", "", "", "", 0, 0)

                Else
                    RoutingLog(strCaller & ": Partial message decompression error. MID = " & MessageIdRMS & ", Start = " & intPartialMessageStart.ToString, False)
                    Exception(strCaller & ": Partial message decompression error. MID = " & MessageIdRMS & ", Start = " & intPartialMessageStart.ToString, False)
                    objMessageTrace.Add(MessageIdRMS, "PartialMsgDecompError", "Partial message decompression error. Start = " & intPartialMessageStart.ToString,
                                        "", "", "", "", "", 0, 0)
                    ' The failing compressed data is saved as _bad.dat and the partial file is
                    ' copied to _PartialSave.dat. Only then is DeletePartialMessage called, so the
                    ' saved copy outlasts the deletion.
                    File.WriteAllBytes(strPartialsDirectory & MessageIdRMS & "_bad.dat", bytCompressed)
                    If File.Exists(strPartialsDirectory & MessageIdRMS & ".bin") Then
                        Dim bytPartial() As Byte = File.ReadAllBytes(strPartialsDirectory & MessageIdRMS & ".bin")
                        File.WriteAllBytes(strPartialsDirectory & MessageIdRMS & "_PartialSave.dat", bytPartial)
                        DeletePartialMessage(MessageIdRMS)
                    End If
                End If
            End If
            If bolSuccess Then
                ' Now save the good data so we can analyze the failed data later
                If File.Exists(strPartialsDirectory & MessageIdRMS & "_bad.dat") Then
                    File.WriteAllBytes(strPartialsDirectory & MessageIdRMS & "_good.dat", bytCompressed)
                    File.WriteAllBytes(strPartialsDirectory & MessageIdRMS & "_decompressed.dat", bytUncompressed)
                End If
            End If
            Return bolSuccess
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads Header line by line. Lines are matched with StartsWith, which is case-sensitive,
    ''' unlike the upper-cased matching in DecodeB2Message.
    ''' </summary>
    Private Sub DecodeHeader()
        ' Parse the mail header into the byte message structure
        ' This returns when the entire header has been processed.

        Dim strAddresses() As String
        blnLocal = True    ' Assume local delivery until we see the message came from a CMS
        cllToAddresses.Clear()
        cllCcAddresses.Clear()
        ' Folded address lines are first rejoined: To: A, CR LF space B becomes To: A;B, matching
        ' the folding EncodeHeader writes, and the later split on ; yields two addresses.
        Dim strLines() As String = Regex.Split(Header.Replace("," & vbCrLf & " ", ";"), vbCrLf)
        For Each strLine As String In strLines
            If strLine.StartsWith("From:") Then
                Sender.RadioAddress = CleanEmailAddress(strLine.Substring(5))
            ElseIf strLine.StartsWith("Sender:") Then
                ' A Sender line overrides From when it comes later in the header, since both write
                ' the same field.
                Sender.RadioAddress = CleanEmailAddress(strLine.Substring(7))
            ElseIf strLine.StartsWith("To:") Then
                strLine = Trim(strLine.Substring(3))
                strAddresses = strLine.Split(CChar(";"))
                For Each strAddr As String In strAddresses
                    cllToAddresses.Add(New LocalAddress(CleanEmailAddress(strAddr)))
                Next
            ElseIf strLine.StartsWith("Cc:") Then
                strLine = Trim(strLine.Substring(3))
                strAddresses = strLine.Split(CChar(";"))
                For Each strAddr As String In strAddresses
                    cllCcAddresses.Add(New LocalAddress(CleanEmailAddress(strAddr)))
                Next
            ElseIf strLine.StartsWith("Subject:") Then
                Subject = Trim(strLine.Substring(8))
                If Subject = "" Then Subject = "---"
                ' AutoForward is only ever turned on here, never off, so a value set earlier
                ' survives.
                If Subject.ToUpper.Contains("/AUTO/") Then AutoForward = True
            ElseIf strLine.StartsWith("Date:") Then
                MessageDate = RFC822DateToDate(Trim(strLine.Substring(5)))
            ElseIf strLine.StartsWith("Message-ID:") Then
                ' Message IDs from MIME headers are upper-cased.
                MessageId = Trim(strLine.Substring(11)).ToUpper
            ElseIf strLine.StartsWith("X-Cancel:") Then
                ' ParseGeneralDate errors are not caught here; they surface in DecodeMime's Catch
                ' and make it return False.
                ExpirationDate = objWL2KInterop.ParseGeneralDate(Trim(strLine.Substring(9)), Nothing)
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
                RMSDestination = Trim(strLine.Substring(18))
            ElseIf strLine.StartsWith("X-RMS-Path:") Then
                RMSPath = Trim(RemoveControl(strLine.Substring(11)))
            ElseIf strLine.StartsWith("X-RMS-Routing:") Then
                RoutingFlag = Trim(strLine.Substring(14))
            ElseIf strLine.StartsWith("X-RMS-Forwarding: Auto") Then
                AutoForward = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False without touching any field when Mime is empty. Otherwise Header, Body and
    ''' Attachments are replaced from the decoder before DecodeHeader fills the remaining fields.
    ''' </summary>
    Public Function DecodeMime() As Boolean
        ' This decodes the mime message and then calls DecodeHeader to
        ' process the mail header.

        If (Mime Is Nothing) OrElse (Mime = "") Then Return False
        Dim objMime As New MimeDecoder
        Dim bolResult As Boolean
        Try
            bolResult = objMime.DecodeMime(Mime)
            If bolResult Then
                Header = objMime.Header
                Body = objMime.Body
                ' Clearing prevents duplicate attachments when the same message is decoded more
                ' than once, as happens in SaveNewMessage.
                Attachments.Clear()
                For Each objA As Attachment In objMime.AttachmentCollection
                    Attachments.Add(objA)
                Next
                DecodeHeader()
            End If
            objMime.Close()
            objMime = Nothing
            Return bolResult

        Catch
            Exception("[DecodeMime] " & Err.Description, False)
            ' The decoder is closed on both the success path and the failure path.
            objMime.Close()
            objMime = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Text for display only. RMSSite and Location are shown as set, without converting a grid
    ''' square.
    ''' </summary>
    Public Function DisplayFormat() As String
        ' Return a printable format of the message content
        Dim sbTarget As New StringBuilder
        sbTarget.Append("Message ID: " & MessageId & vbCrLf)
        sbTarget.Append("Date: " & FormatDate(dttMessageDate, False) & vbCrLf)
        sbTarget.Append("From: " & Sender.RadioAddress & vbCrLf)
        sbTarget.Append("To: ")
        If (cllToAddresses.Count > 0) Then
            For Each objAddress As LocalAddress In cllToAddresses
                sbTarget.Append(objAddress.RadioAddress & "; ")
            Next
            ' Removes the semicolon of the trailing separator and leaves a trailing space, so A;
            ' B; becomes A; B followed by a space.
            sbTarget.Remove(sbTarget.Length - 2, 1)
        End If
        sbTarget.Append(vbCrLf)
        ' The Cc line is written only when there are Cc addresses, while the To line is always
        ' written, even when empty.
        If (cllCcAddresses.Count > 0) Then
            sbTarget.Append("Cc: ")
            For Each objAddress As LocalAddress In cllCcAddresses
                sbTarget.Append(objAddress.RadioAddress & "; ")
            Next
            sbTarget.Remove(sbTarget.Length - 2, 1)
            sbTarget.Append(vbCrLf)
        End If
        sbTarget.Append("Source: " & Source & vbCrLf)
        sbTarget.Append("RMS Site: " & RMSSite & vbCrLf)
        If Location <> "" Then sbTarget.Append("Location: " & Location & vbCrLf)
        sbTarget.Append("Subject: " & Subject & vbCrLf & vbCrLf)
        If (RMSOriginator <> "") Then sbTarget.Append("RMS Originator: " & RMSOriginator & vbCrLf)
        If (RMSDestination <> "") Then sbTarget.Append("RMS Destination: " & RMSDestination & vbCrLf)
        If (RoutingFlag <> "") Then sbTarget.Append("RMS Routing: " & RoutingFlag & vbCrLf)
        If AutoForward Then sbTarget.Append("RMS Forwarding: Auto" & vbCrLf)
        If (RMSPath <> "") Then sbTarget.Append("RMS Path: " & RMSPath & vbCrLf)
        sbTarget.Append(Body)
        Return sbTarget.ToString
    End Function

    ''' <summary>
    ''' Writes RFC 822 style headers from the current fields into Header. A destination or routing
    ''' flag passed in is used only when the fields do not already supply one.
    ''' </summary>
    Private Sub EncodeHeader(strRMSDestination As String,
                             strRoutingFlag As String)
        ' Generate the mail header and add it to "Header"

        Dim sbTarget As New StringBuilder
        If IsDate(MessageDate) Then
            sbTarget.Append("Date: " & DateToRFC822Date(CDate(MessageDate)) & vbCrLf)
        Else
            sbTarget.Append("Date: " & DateToRFC822Date(DateTime.UtcNow) & vbCrLf)
        End If
        If (Sender.RadioAddress <> "") Then sbTarget.Append("From: " & Sender.RadioAddress & vbCrLf)
        If (Subject <> "") Then sbTarget.Append("Subject: " & Subject & vbCrLf)
        If cllToAddresses.Count = 0 Then
            ' nop
        ElseIf cllToAddresses.Count = 1 Then
            sbTarget.Append("To: " & DirectCast(cllToAddresses(1), LocalAddress).RadioAddress & vbCrLf)
        Else
            ' Three recipients A, B and C are written as To: A with a trailing comma, then
            ' space-led continuation lines B with a comma and C without; DecodeHeader rejoins
            ' exactly this form.
            For intIndex = 1 To cllToAddresses.Count
                If intIndex = 1 Then
                    sbTarget.Append("To: " & DirectCast(cllToAddresses(1), LocalAddress).RadioAddress & "," & vbCrLf)
                ElseIf intIndex = cllToAddresses.Count Then
                    sbTarget.Append(" " & DirectCast(cllToAddresses(intIndex), LocalAddress).RadioAddress & vbCrLf)
                Else
                    sbTarget.Append(" " & DirectCast(cllToAddresses(intIndex), LocalAddress).RadioAddress & "," & vbCrLf)
                End If
            Next
        End If
        If cllCcAddresses.Count = 0 Then
            ' nop
        ElseIf cllCcAddresses.Count = 1 Then
            sbTarget.Append("Cc: " & DirectCast(cllCcAddresses(1), LocalAddress).RadioAddress & vbCrLf)
        Else
            For intIndex = 1 To cllCcAddresses.Count
                If intIndex = 1 Then
                    sbTarget.Append("Cc: " & DirectCast(cllCcAddresses(1), LocalAddress).RadioAddress & "," & vbCrLf)
                ElseIf intIndex = cllCcAddresses.Count Then
                    sbTarget.Append(" " & DirectCast(cllCcAddresses(intIndex), LocalAddress).RadioAddress & vbCrLf)
                Else
                    sbTarget.Append(" " & DirectCast(cllCcAddresses(intIndex), LocalAddress).RadioAddress & "," & vbCrLf)
                End If
            Next
        End If
        ' A missing MID is generated here, so encoding always yields an ID. Only the base MID goes
        ' into Message-ID, with routing suffixes stripped.
        If MessageId = "" Then MessageId = GetNewRandomMid()
        sbTarget.Append("Message-ID: " & GetBaseMid(MessageId) & vbCrLf)
        ' X-Cancel appears only when an expiration later than the message date has been set; the
        ' MinValue default never qualifies.
        If ExpirationDate > MessageDate Then sbTarget.Append("X-Cancel: " & FormatDate(ExpirationDate, False) & vbCrLf)
        If Source <> "" Then sbTarget.Append("X-Source: " & Source & vbCrLf)
        Dim strLocation As String = GetLocation()
        If strLocation <> "" Then sbTarget.Append("X-Location: " & strLocation & vbCrLf)
        ' An empty parameter falls back to the RMSDestination field.
        If strRMSDestination = "" Then strRMSDestination = RMSDestination
        If (RMSOriginator IsNot Nothing) AndAlso (RMSOriginator <> "") Then sbTarget.Append("X-RMS-Originator: " & RMSOriginator & vbCrLf)
        sbTarget.Append("X-RMS-Path: " & RemoveControl(MakeRMSPath(RMSPath)) & vbCrLf)
        If (strRMSDestination IsNot Nothing) AndAlso (strRMSDestination <> "") Then
            If strRMSDestination <> "" Then sbTarget.Append("X-RMS-Destination: " & strRMSDestination & vbCrLf)
            ' The message's own RoutingFlag wins over the flag passed in.
            If RoutingFlag <> "" Then
                sbTarget.Append("X-RMS-Routing: " & RoutingFlag & vbCrLf)
            ElseIf strRoutingFlag <> "" Then
                sbTarget.Append("X-RMS-Routing: " & strRoutingFlag & vbCrLf)
            End If
            If AutoForward Then sbTarget.Append("X-RMS-Forwarding: Auto" & strRoutingFlag & vbCrLf)
        End If
        ' Every encoded header names this site as relay and declares MIME version 1.0.
        sbTarget.Append("X-Relay: " & strSiteCallsign & vbCrLf)
        sbTarget.Append("MIME-Version: 1.0" & vbCrLf)
        Header = sbTarget.ToString
        sbTarget = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds Header, then hands the header, body and a copy of the attachment list to
    ''' MimeEncoder. Mime is replaced only on success; on failure it keeps its previous contents and
    ''' False is returned.
    ''' </summary>
    Public Function EncodeMime(Optional strRMSDestination As String = "",
                               Optional strRoutingFlag As String = "") As Boolean
        ' Encode a valid mime message from the current header and uncompressed content.
        ' The result is placed in mime and a return value of true is passed back.

        EncodeHeader(strRMSDestination, strRoutingFlag)
        ' Encode the MIME message
        Dim objMime As New MimeEncoder
        objMime.MessageId = MessageId
        objMime.AddMessageBody(Body)
        objMime.Header = Header
        objMime.Attachments = New List(Of Attachment)
        For Each objA As Attachment In Attachments
            objMime.Attachments.Add(objA)
        Next
        If objMime.EncodeMime Then
            Mime = String.Copy(objMime.Mime)
            objMime.Close()
            objMime = Nothing
            Return True
        End If
        objMime.Close()
        objMime = Nothing
        Return False
    End Function

    ''' <summary>
    ''' Backed by dttExpirationDate, which starts at DateTime.MinValue.
    ''' </summary>
    Public Property ExpirationDate As DateTime
        Get
            Return dttExpirationDate
        End Get
        Set(value As DateTime)
            dttExpirationDate = CDate(value)
        End Set
    End Property

    ''' <summary>
    ''' Builds bytFormatted from bytCompressed starting at intOffset: header, an optional six-byte
    ''' re-send block, data blocks, then EOT with checksum. The array is sized exactly in advance,
    ''' and success requires the final write to land on its last index.
    ''' </summary>
    Private Function FormatForBinaryTransmission(intOffset As Integer) As Boolean
        ' Output = byte array containing the SOH, block length, Subject, STX, block length, data blocks, EOT, crc
        '  Offset = index into "Message.Compressed" for start of transfer
        '  Length = length of the data in OutputBuffer
        '  Progress = checksum for this data array

        Dim intIndex As Integer
        Dim intSum As Integer
        ' Block arithmetic uses 250-byte steps. For 600 bytes to send, intCount is 3 and
        ' intLastCount 100, giving two full blocks and one of 100. For 500 bytes, intCount is 3
        ' and intLastCount 0, and the loop skips the empty third block.
        Dim intCount As Integer = (UBound(bytCompressed) + 1 - intOffset) \ 250 + 1
        Dim intLastCount = (UBound(bytCompressed) + 1 - intOffset) Mod 250
        Dim strOffset As String = intOffset.ToString
        Dim intCopyPointer As Integer = intOffset
        Dim intLength As Integer
        ' intLength is the array's upper bound. SOH, count byte, two NULs, EOT and checksum make 6
        ' fixed bytes, each sent block adds STX and a length byte, and UBound - intOffset is the
        ' data length less one. An even split has one block fewer, hence 4. For subject Hi, offset
        ' 0 and 600 bytes the bound is 6+2+6+1+599 = 614, a 615-byte frame.
        If intLastCount Then
            intLength = 6 + Subject.Length + (intCount * 2) + strOffset.Length + UBound(bytCompressed) - intOffset
        Else
            intLength = 4 + Subject.Length + (intCount * 2) + strOffset.Length + UBound(bytCompressed) - intOffset
        End If
        ' A resumed send adds 8 bytes: STX, the length byte 6, and six data bytes.
        If (intOffset > 0) Then intLength += 8
        ReDim bytFormatted(intLength)
        bytFormatted(intIndex) = SOH
        intIndex += 1
        ' The count covers the subject, the offset digits and both NULs. This runs before the Try,
        ' so a total over 255 makes CByte throw out of the method.
        bytFormatted(intIndex) = CByte(Subject.Length + strOffset.Length + 2)
        intIndex += 1
        For Each chrC As Char In Subject
            bytFormatted(intIndex) = CByte(Asc(chrC))
            intIndex += 1
        Next
        bytFormatted(intIndex) = NUL
        intIndex += 1
        For Each chrC As Char In strOffset
            bytFormatted(intIndex) = CByte(Asc(chrC))
            intIndex += 1
        Next
        bytFormatted(intIndex) = NUL
        intIndex += 1
        ' A resume re-sends the first six compressed bytes as a 6-byte block and adds them to the
        ' checksum. BinaryInput consumes this block in its GetPartialHeaderBlock state.
        If intOffset > 0 Then
            ' Copy the first 6 bytes, which are lost when a partial message is saved and then reconnected
            bytFormatted(intIndex) = STX
            intIndex += 1
            bytFormatted(intIndex) = 6
            intIndex += 1
            For intByte = 0 To 5
                bytFormatted(intIndex) = bytCompressed(intByte)
                intIndex += 1
                intSum += bytCompressed(intByte)
            Next
        End If
        Try
            Do
                ' Skips the zero-length final block when the data divides evenly by 250.
                If Not ((intCount = 1) And (intLastCount = 0)) Then
                    bytFormatted(intIndex) = STX
                    intIndex += 1
                    Dim intTarget As Integer
                    If intCount > 1 Then
                        ' Full blocks carry intB2BlockSize bytes, and the last one carries
                        ' intLastCount.
                        bytFormatted(intIndex) = CByte(intB2BlockSize)
                        intTarget = intB2BlockSize - 1
                    Else
                        bytFormatted(intIndex) = CByte(intLastCount)
                        intTarget = intLastCount - 1
                    End If
                    intCount -= 1
                    intIndex += 1
                    For intSubIndex = 0 To intTarget
                        bytFormatted(intIndex) = bytCompressed(intCopyPointer)
                        intSum += bytCompressed(intCopyPointer)
                        intIndex += 1
                        intCopyPointer += 1
                    Next
                Else
                    intCount -= 1
                End If
            Loop Until intCount = 0
            bytFormatted(intIndex) = EOT
            intIndex += 1
            ' Same two's-complement checksum that BinaryInput verifies.
            bytFormatted(intIndex) = CByte(((intSum And &HFF) * -1 And &HFF))
            ' Any mismatch between the precomputed size and the bytes written is reported as
            ' failure rather than returned as a frame.
            If intIndex = UBound(bytFormatted) Then
                Return True
            Else
                Return False  ' Index error in output message
            End If
        Catch      ' Output buffer overflow
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads Messages\&lt;MID&gt;.mime from the execution directory, decodes it, and packs it so
    ''' both byte arrays are ready. Any step that fails returns False.
    ''' </summary>
    Public Function GetMessage(strMessageId As String) As Boolean
        ' Read a file with a mime encoded message and decode it.
        ' The result is stored in the Message.

        If (strMessageId Is Nothing) OrElse (strMessageId = "") Then Return False
        Try
            ' A read failure is logged and returns False before any field changes.
            Mime = File.ReadAllText(strExecutionDirectory & "Messages\" & strMessageId & ".mime")
        Catch
            Exception("[RMSMessage.GetMessage] " & Err.Description, False)
            Return False
        End Try

        ' Set before decoding, so the ID is known even if the MIME header has no Message-ID line;
        ' a header value replaces it.
        Me.MessageId = strMessageId

        ' Decode the MIME message
        If Not DecodeMime() Then Return False

        ' Decode B2 fields and create the compressed and uncompressed copies
        Return PackB2Message()

    End Function

    Public Property MessageDate As DateTime
        Get
            Return dttMessageDate
        End Get
        Set(value As DateTime)
            dttMessageDate = CDate(value)
        End Set
    End Property

    ''' <summary>
    ''' Packs lazily: the constructor's one-element array, or an empty one, means nothing has been
    ''' packed yet.
    ''' </summary>
    Public ReadOnly Property CompressedSize As Integer
        Get
            If bytCompressed.Length <= 1 Then PackB2Message()
            Return bytCompressed.Length
        End Get
    End Property

    ''' <summary>
    ''' Builds the B2 text header and body, appends attachment bytes, and compresses with CRC. The
    ''' optional destination and routing flag apply only when the fields do not already provide
    ''' them, as in EncodeHeader.
    ''' </summary>
    Public Function PackB2Message(Optional strDestinationRMS As String = "", Optional strRoutingFlag As String = "") As Boolean
        Try
            Dim sbTarget As New StringBuilder
            ' The MID is written with whatever suffixes it carries.
            sbTarget.Append("MID: " & MessageId & vbCrLf)
            sbTarget.Append("Date: " & FormatDate(dttMessageDate, False) & vbCrLf)
            ' Type should not be here.  It is either assigned by the winlink system or the messages remain PRIVATE.
            sbTarget.Append("Type: Private" & vbCrLf)
            sbTarget.Append("From: " & Sender.RadioAddress & vbCrLf)
            For Each objAddress As LocalAddress In cllToAddresses
                sbTarget.Append("To: " & objAddress.RadioAddress & vbCrLf)
            Next
            For Each objAddress As LocalAddress In cllCcAddresses
                sbTarget.Append("Cc: " & objAddress.RadioAddress & vbCrLf)
            Next
            sbTarget.Append("Subject: " & Subject & vbCrLf)
            ' Source is written twice, as Mbo and X-Source; DecodeB2Message reads both into
            ' Source.
            sbTarget.Append("Mbo: " & Source & vbCrLf)
            sbTarget.Append("X-Source: " & Source & vbCrLf)
            Dim strLocation As String = GetLocation()
            If strLocation <> "" Then sbTarget.Append("X-Location: " & strLocation & vbCrLf)
            ' The Body: value is Body.Length in characters, while DecodeB2Message reads that many
            ' bytes. The two agree only when each body character encodes to one byte.
            sbTarget.Append("Body: " & Body.Length.ToString & vbCrLf)
            For Each objAttachment As Attachment In Attachments
                ' Each attachment gets a File: size name line, in the same order as its bytes are
                ' appended below.
                sbTarget.Append("File: " & objAttachment.Image.Length.ToString & " " & objAttachment.FileName & vbCrLf)
            Next

            ' This is the B2 format message content
            If (RMSOriginator IsNot Nothing) AndAlso (RMSOriginator <> "") Then sbTarget.Append("X-RMS-Originator: " & RMSOriginator & vbCrLf)
            sbTarget.Append("X-RMS-Path: " & RemoveControl(MakeRMSPath(RMSPath)) & vbCrLf)
            If (strDestinationRMS Is Nothing) OrElse (strDestinationRMS = "") Then strDestinationRMS = RMSDestination
            If (strDestinationRMS IsNot Nothing) AndAlso (strDestinationRMS <> "") Then
                sbTarget.Append("X-RMS-Destination: " & strDestinationRMS & vbCrLf)
                If RoutingFlag <> "" Then
                    sbTarget.Append("X-RMS-Routing: " & RoutingFlag & vbCrLf)
                ElseIf strRoutingFlag <> "" Then
                    sbTarget.Append("X-RMS-Routing: " & strRoutingFlag & vbCrLf)
                End If
                ' Destination, routing and forwarding lines appear only when there is a
                ' destination.
                If AutoForward Then sbTarget.Append("X-RMS-Forwarding: Auto" & vbCrLf)
            End If
            ' A blank line separates the header from the body, and DecodeB2Message stops its
            ' header scan on it.
            sbTarget.Append(vbCrLf & Body)

            ' If an attachment is present, then append the attachment bytes
            ReDim bytUncompressed(0)
            bytUncompressed = GetBytes(sbTarget.ToString)

            ' After the text, each attachment is written as CR LF followed by its bytes, then a
            ' final CR LF closes the block. With 100 text bytes and one 50-byte attachment, CR LF
            ' sits at 100 and 101, the image at 102 to 151, and the closing CR LF at 152 and 153.
            If Attachments.Count > 0 Then
                Dim intIndex As Integer = bytUncompressed.Length
                Dim intLength As Integer = bytUncompressed.Length + 2
                For Each objAttachment As Attachment In Attachments
                    intLength += 2 + objAttachment.Image.Length
                Next
                ReDim Preserve bytUncompressed(intLength)
                For Each objAttachment As Attachment In Attachments
                    bytUncompressed(intIndex) = 13
                    intIndex += 1
                    bytUncompressed(intIndex) = 10
                    intIndex += 1
                    For Each bytByte As Byte In objAttachment.Image
                        bytUncompressed(intIndex) = bytByte
                        intIndex += 1
                    Next
                Next
                bytUncompressed(intIndex) = 13
                intIndex += 1
                bytUncompressed(intIndex) = 10
            End If
            ' Packing succeeds only if compression does; CRC is always requested.
            If Compress(True) Then Return True
            Return False
        Catch
            Exception("[RMSMessage.PackB2Message] " & Err.Description, False)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Normalises Body line endings. For a, four CR LF pairs, b the LFs are removed, each CR
    ''' becomes CR LF, and each pass turns every triple break into a double until none remains,
    ''' leaving a, CR LF CR LF, b.
    ''' </summary>
    Private Sub ReformatMessageBody()
        ' Remove embedded line feeds
        Body = Body.Trim.Replace(vbLf, "")

        ' With the LFs removed, convert the CRs to CRLF
        Body = Body.Replace(vbCr, vbCrLf)

        ' Limit the separation between lines to a maximum of one empty line
        Do Until Body.IndexOf(vbCrLf & vbCrLf & vbCrLf) = -1
            Body = Body.Replace(vbCrLf & vbCrLf & vbCrLf, vbCrLf & vbCrLf)
        Loop

    End Sub

    ''' <summary>
    ''' Entry point for saving a message. The fields are refreshed from Mime, precedence and HF-only
    ''' forcing are applied, SMTP recipients may be stripped, and then one of five branches stores
    ''' it. Returns an error text or an empty string.
    ''' </summary>
    Public Function SaveNewMessage(blnLocal As Boolean, blnForceRouting As Boolean, blnRadioOnly As Boolean,
                                    Optional blnLocalOnly As Boolean = False,
                                    Optional blnAssignNewMID As Boolean = False,
                                    Optional blnLocalUserHold As Boolean = False) As String
        ' Store new message tasks here
        ' Forced routing turns on the store and forward flag

        ' Ensure version and date are correct in the MIME header.
        ' Always call this immediately before a save so that the local storage arrangements
        ' can make its changes based on the final header content.

        Dim strErrorMessage As String = ""
        ' When Mime is empty, DecodeMime returns False and the fields set by the caller are used
        ' as they are; generated replies reach this point that way.
        DecodeMime()

        ' If the MID will be changed, that should be done before the date is updated.
        If blnAssignNewMID Then
            ' Assigning MessageIdRMS re-derives RMSDestination and RoutingFlag from the new ID
            ' through its setter.
            MessageId = GetNewRandomMid()
            MessageIdRMS = MessageId
        End If
        SetMessagePrecedence()

        ' If HF-only is requested or there is an HF->Internet gateway, then
        ' turn on store-and-forward if there is a routing file attachment
        If (GetMidRMS(MessageIdRMS) <> "") And ((GetMidForwarding(MessageIdRMS) = strHFOnlyFlag) Or (RoutingFlag = strHFOnlyFlag)) Then
            blnLocal = True
            blnForceRouting = True
        End If
        RoutingLog("Saving new message " & MessageIdRMS & ", ForceRouting=" & blnForceRouting.ToString &
                   ", RadioOnly=" & blnRadioOnly.ToString & ", Local=" & blnLocal.ToString & ", LocalOnly=" & blnLocalOnly.ToString &
                   ", LocalUserHold=" & blnLocalUserHold.ToString & ", RadioNetworkNode=" & RadioNetworkNode().ToString &
                   ", UploadThroughInternet=" & UploadThroughInternet().ToString & ", Subject=" & Subject, False)

        ' In PostOffice or LocalStore mode without post-office sync, SMTP recipients are removed
        ' and the sender is warned. If no recipient is left, nothing is saved and an empty string
        ' is returned.
        If Not PoSyncEnabled() And ((enmOperatingMode = OperatingMode.PostOffice) Or (enmOperatingMode = OperatingMode.LocalStore)) Then
            ' If this RMS is not running in a connected postoffice or local store-forward mode,
            ' this will eliminate any SMTP messages from receipt by a postoffice or local store-forward
            If Not CheckPostOfficeSMTP() Then
                RoutingLog("There are no recipients remaining after removing SMTP messages from " & MessageIdRMS, False)
                Return ""
            End If
        End If

        ' Branches are tried in order: a held-local recipient under local-user hold, a local
        ' message or hold request, non-local input or a non-radio node, plain unflagged mail, and
        ' finally radio routing.
        If (blnHoldLocalUserMail) AndAlso IsAnyAddressLocal() Then
            strErrorMessage = SaveLocalUserMessage(blnLocalOnly, blnRadioOnly)
        ElseIf blnLocalMessage Or (blnLocalUserHold) Then
            strErrorMessage = SaveLocalUserMessage(blnLocalOnly, blnRadioOnly)
        ElseIf (Not blnLocal) Or (Not RadioNetworkNode()) Then
            ' If we have no radio network or if we are receiving this in store-forward mode via radio from a client,
            ' route by default to the Internet.
            strErrorMessage = SaveUnRoutedMessage(blnLocalOnly)
        ElseIf (Not blnRadioOnly) And (GetMidForwarding(MessageId) = "") And (RoutingFlag = "") Then
            ' message not marked HF-only or received from radio, so send to CMS if possible
            strErrorMessage = SaveUnRoutedMessage(blnLocalOnly)
            If UploadThroughInternet() Then
                RoutingFlag = strHFOnlyFlag
                blnRadioOnly = True
            End If
        Else
            ' message blnRadioOnly, RoutingFlag, or MID include HF-ONLY or some MPS, so send via radio only
            strErrorMessage = SaveRoutedMessage(blnRadioOnly, False)
        End If

        Return (strErrorMessage)
    End Function

    ''' <summary>
    ''' Splits recipients by IsSMTPAddress, sends one warning reply listing the SMTP ones, and
    ''' replaces both address lists with the non-SMTP remainder. Cc SMTP addresses are collected
    ''' together with the To ones.
    ''' </summary>
    Private Function CheckPostOfficeSMTP() As Boolean
        ' If this is running as a postoffice, the message MUST go out via SMTP
        ' Split the address list into smtp and non-smtp addresses.
        ' If there are any SMTP addresses, generate a warning to the sender
        ' and return with a value of true if there are any addresses remaining
        ' in the to or cc lists and false if there are no valid addresses.

        Dim cllSMTPto As New Collection
        Dim cllOtherTo As New Collection
        Dim cllOtherCc As New Collection

        For Each objAddress As LocalAddress In cllToAddresses
            If IsSMTPAddress(objAddress) Then
                cllSMTPto.Add(objAddress)
            Else
                cllOtherTo.Add(objAddress)
            End If
        Next
        For Each objAddress As LocalAddress In cllCcAddresses
            If IsSMTPAddress(objAddress) Then
                cllSMTPto.Add(objAddress)
            Else
                cllOtherCc.Add(objAddress)
            End If
        Next

        ' With no SMTP recipients, both lists are left untouched and no warning is sent.
        If cllSMTPto.Count = 0 Then Return True

        ' Save the list of all of the SMTP addresses for the warning message
        Dim strAddresses As String = ""
        For Each objAddress As LocalAddress In cllSMTPto
            If (strAddresses <> "") Then strAddresses &= ","
            ' Each address's SMTP: prefix is dropped for the warning text.
            strAddresses &= objAddress.SMTPAddress.Replace("SMTP:", "")
        Next

        ' Generate the warning message
        GenerateMessageReply("Cannot send SMTP e-mail messages",
                             "This RMS is configured to operate as a post office server or a local message hub." & vbCrLf &
                             "It does not upload or forward to a CMS, so it cannot send the message for " & strAddresses,
                             False, False)

        ' All SMTP addresses have been removed.  Return the new, cleaned-up address lists.
        cllToAddresses = cllOtherTo
        cllCcAddresses = cllOtherCc
        ' True when any To or Cc recipient remains.
        Return cllToAddresses.Count > 0 Or cllCcAddresses.Count > 0
    End Function

    ''' <summary>
    ''' Sorts every recipient into SMTP, held-local, radio-to-MPS or other buckets, then saves one
    ''' copy of the message per non-empty bucket by swapping cllToAddresses to that bucket. The
    ''' return value is the result of the last save performed.
    ''' </summary>
    Public Function SaveLocalUserMessage(blnLocalOnly As Boolean, blnRadioOnly As Boolean) As String
        ' This handles messages addressed to local users when someone at the
        ' RMS is handling mail for local users.

        SaveLocalUserMessage = ""

        Dim cllDestinations As New Collection
        Dim cllMPSradio As New Collection
        Dim cllLocalMessages As New Collection
        Dim cllSMTPmessages As New Collection

        For Each objAddress As LocalAddress In cllToAddresses
            ' SMTP is tested first, so a non-callsign address never lands in a local bucket.
            If IsSMTPAddress(objAddress) Then
                ' Never save a message with an SMTP destination for this user.
                cllSMTPmessages.Add(objAddress)
            ElseIf (blnHoldLocalUserMail) AndAlso IsLocalAddress(objAddress) Then
                cllLocalMessages.Add(objAddress)
            ElseIf (enmHFForwardMode = HFForwardMode.RadioNetwork) And IsLocalAddress(objAddress) Then
                ' HoldLocalUserMail is false, but we are supposed to try to find an HF route to the main station
                cllMPSradio.Add(objAddress)
            Else
                cllDestinations.Add(objAddress)
            End If
        Next

        ' The To list is emptied once sorted; the buckets now hold the address objects.
        cllToAddresses.Clear()
        For Each objAddress As LocalAddress In cllCcAddresses
            If IsSMTPAddress(objAddress) Then
                ' Never save a message with an SMTP destination for this user.
                cllSMTPmessages.Add(objAddress)
            ElseIf (blnHoldLocalUserMail) AndAlso IsLocalAddress(objAddress) Then
                cllLocalMessages.Add(objAddress)
            ElseIf (enmHFForwardMode = HFForwardMode.RadioNetwork) And IsLocalAddress(objAddress) Then
                ' HoldLocalUserMail is false, but we are supposed to try to find an HF route to the main station
                cllMPSradio.Add(objAddress)
            Else
                cllDestinations.Add(objAddress)
            End If
        Next
        cllCcAddresses.Clear()

        Dim blnSaved As Boolean = False
        cllCcAddresses.Clear()
        ' Cc stays empty for every copy, so each bucket is saved with To recipients only.
        If cllLocalMessages.Count > 0 Then
            cllToAddresses = cllLocalMessages
            ' Held-local recipients are stored local-only.
            SaveLocalUserMessage = SaveUnRoutedMessage(True)
            blnSaved = True
        End If

        cllCcAddresses.Clear()
        If cllSMTPmessages.Count > 0 Then
            cllToAddresses = cllSMTPmessages
            ' blnSaved makes SaveUnRoutedMessage draw a new MID once an earlier bucket has been
            ' saved, so each stored copy has its own ID.
            SaveLocalUserMessage = SaveUnRoutedMessage(False, blnSaved)
            blnSaved = True
        End If

        cllCcAddresses.Clear()
        If cllDestinations.Count > 0 Then
            cllToAddresses = cllDestinations
            SaveLocalUserMessage = SaveUnRoutedMessage(blnLocalOnly, blnSaved)
            blnSaved = True
        End If

        ' These are messages from local users, so don't set "local" and don't hold for local users.
        If cllMPSradio.Count > 0 Then
            cllToAddresses = cllMPSradio
            ' The radio bucket is saved last through SaveRoutedMessage with hold-for-local set,
            ' and its result overwrites any earlier one.
            SaveLocalUserMessage = SaveRoutedMessage(blnRadioOnly, True)
        End If

    End Function

    ' Save the message to the database for later posting
    ' This method is used only for messages without a routing/destination address list.
    ' The InputFile can still contain addresses for the MPS file.
    Public Function SaveUnRoutedMessage(blnLocalOnly As Boolean, Optional blnNewMsgID As Boolean = False) As String

        ' Always store a MID and register entry for a message
        If (MessageId Is Nothing) OrElse (MessageId = "") Or blnNewMsgID Then MessageId = GetNewRandomMid()
        Dim strBaseMID = GetBaseMid(MessageId)
        Dim objRegisterEntry As New RegisterEntry

        ' On encoding failure, the stored record and MIME file for the MID are removed and the
        ' 110- error text is returned.
        If Not EncodeMime() Then
            RemoveMessage()
            RoutingLog("110-Error encoding message " & MessageId & ". Message cancelled", False)
            Return "110-Error encoding message " & MessageId & ". Message cancelled"
        End If

        ' Packed here so CSize and the priority can use the compressed length.
        PackB2Message()
        If blnLocalOnly Then
            RoutingLog("Saving local message: " & MessageId, False)
        Else
            RoutingLog("Saving local message to send to CMS: " & MessageId, False)
        End If
        With objRegisterEntry
            .MessageId = strBaseMID
            .Time = Timestamp(False)
            .Sender = Sender.RadioAddress
            .Source = Source
            .Location = Location
            .Precedence = CStr(Precedence)
            .Attachment = CStr(Attachments.Count > 0)
            .CSize = CStr(bytCompressed.Count)
            .Subject = Subject
            .RMSOriginator = RMSOriginator
            ' Unrouted entries carry no RMS destination.
            .RMSDestination = ""
        End With
        Dim objAddress As LocalAddress
        Dim intDestinationIndex As Integer = 0
        ' Sized for every To and Cc recipient. With none, the array is empty and the message is
        ' registered with no destinations.
        Dim objDestinations(cllToAddresses.Count + cllCcAddresses.Count - 1) As DestinationEntry
        Dim blnMsgLocalOnly As Boolean
        For Each objAddress In cllToAddresses
            Dim objDestination As New DestinationEntry
            ' SMTP recipients are never local-only. Callsigns are local-only when the caller says
            ' so or when the user is held locally.
            blnMsgLocalOnly = Not (IsSMTPAddress(objAddress)) And (blnLocalOnly Or HoldUserLocally(objAddress.RadioAddress))
            ' Priority is (5 - precedence) x 150000 plus the compressed size, so precedence value
            ' 2 with 3000 compressed bytes gives 453000. Precedence sets the band, and size orders
            ' messages within it.
            Dim intPriority As Integer = (5 - CInt(Precedence)) * 150000 + bytCompressed.Length
            objDestination.MessageId = strBaseMID
            objDestination.Priority = CStr(intPriority)
            objDestination.Destination = objAddress.RadioAddress
            objDestination.ForwardedTo = ""
            objDestination.DeliveredVia = MessageDeliveryMethod.None
            objDestination.blnLocalOnly = blnMsgLocalOnly
            objDestinations(intDestinationIndex) = objDestination
            intDestinationIndex += 1
        Next
        For Each objAddress In cllCcAddresses
            blnMsgLocalOnly = Not (IsSMTPAddress(objAddress)) And (blnLocalOnly Or HoldUserLocally(objAddress.RadioAddress))
            Dim objDestination As New DestinationEntry
            Dim intPriority As Integer = (5 - CInt(Precedence)) * 150000 + bytCompressed.Length
            objDestination.MessageId = strBaseMID
            objDestination.Priority = CStr(intPriority)
            objDestination.Destination = objAddress.RadioAddress
            objDestination.ForwardedTo = ""
            objDestination.DeliveredVia = MessageDeliveryMethod.None
            objDestination.blnLocalOnly = blnMsgLocalOnly
            objDestinations(intDestinationIndex) = objDestination
            intDestinationIndex += 1
        Next
        objLocalDatabase.AddMessage(objRegisterEntry, objDestinations, blnLocal, blnLocalOnly, Mime, False)
        If blnLocalOnly Then
            RoutingLog("Save new local message from " & Sender.RadioAddress &
                       ". ID = " & MessageId &
                       ", Originator RMS = " & RMSOriginator &
                       ", Destination RMS = " & RMSDestination &
                       ", Path = " & RMSPath &
                       ", Subject = """ & Subject & """", False)

        Else
            RoutingLog("Save new Internet message from " & Sender.RadioAddress &
                       ". ID = " & MessageId &
                       ", Originator RMS = " & RMSOriginator &
                       ", Destination RMS = " & RMSDestination &
                       ", Path = " & RMSPath &
                       ", Subject = """ & Subject & """", False)
            ' Set only for messages bound for a CMS.
            blnNewSMTPMessage = True
        End If
        ' The sender's originating RMS is queued for the MPS table only for non-local mail on a
        ' radio network node with routing loaded.
        If (RMSOriginator <> "") And Not blnLocalOnly And RadioNetworkNode() And (objRouting IsNot Nothing) Then
            QueueAddSupplementalMPS(objRegisterEntry.Sender, RMSOriginator, False)
        End If
        Return ""
    End Function

    Public Function SaveUnRoutedMessageTo(objToAddress As LocalAddress) As String
        ' Save message to be sent when we call the CMS

        Dim objDestination As New DestinationEntry
        Dim objRegisterEntry As New RegisterEntry
        Dim objDestinations(0) As DestinationEntry

        ' System addresses HYBRID and MASTER are never stored this way; an empty string is
        ' returned as if the save had happened.
        If (objToAddress.RadioAddress = "HYBRID") Or (objToAddress.RadioAddress = "MASTER") Then Return ""

        If Not EncodeMime() Then
            RemoveMessage()
            RoutingLog("110-Error encoding message " & MessageId & ". Message cancelled", False)
            Return "110-Error encoding message " & MessageId & ". Message cancelled"
        End If

        PackB2Message()
        With objRegisterEntry
            .MessageId = MessageId
            .Time = Timestamp(False)
            .Sender = Sender.RadioAddress
            .Source = Source
            .Location = Location
            .Precedence = CStr(Precedence)
            .Attachment = CStr(Attachments.Count > 0)
            .CSize = CStr(bytCompressed.Count)
            .Subject = Subject
            .RMSOriginator = RMSOriginator
            .RMSDestination = RMSDestination
            If RoutingFlag <> "" Then .RMSDestination &= "@" & RoutingFlag
        End With
        Dim intPriority As Integer = (5 - CInt(Precedence)) * 150000 + bytCompressed.Length
        With objDestination
            .MessageId = MessageId
            .Priority = CStr(intPriority)
            .Destination = objToAddress.RadioAddress
            .ForwardedTo = ""
            .DeliveredVia = MessageDeliveryMethod.None
            .blnLocalOnly = False
        End With
        objDestinations(0) = objDestination
        objLocalDatabase.AddMessage(objRegisterEntry, objDestinations, blnLocal, False, Mime, False)
        ' On a radio network the log notes SMTP, local or HF origin, and the sender's originating
        ' RMS is queued for the MPS table.
        If RadioNetwork() Then
            If objToAddress.RadioAddress.ToUpper.StartsWith("SMTP:") Then
                RoutingLog("Save message " & MessageId & " for CMS from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress, False)
            ElseIf blnLocal Then
                RoutingLog("Save message " & MessageId & " with no MPS from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress, False)
            Else
                RoutingLog("Save HF message " & MessageId & " with no MPS from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress, False)
            End If
            QueueAddSupplementalMPS(objRegisterEntry.Sender, RMSOriginator, False)
        Else
            RoutingLog("SaveUnroutedMessageTo: Not RadioNetwork, Save message " & MessageId & " from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress, False)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Counts an incoming radio message, queues the sender's originating RMS for the MPS table,
    ''' then saves a routed copy per To and Cc recipient through SaveRoutedMessageToGroup. The last
    ''' non-empty error is returned.
    ''' </summary>
    Public Function SaveRoutedMessage(blnRadioOnly As Boolean, blnHoldForLocal As Boolean) As String
        ' This assigns each recipient to one of the following categories:
        '  1.  SMTP message:    set RadioOnly = false, save message for CMS upload
        '  2.  local_user:      save the message in unrouted status
        '  3.  MPS station:     set the RMS values and save a routed message
        '  4.  Nomps station:   save the message in unrouted status
        Dim strInfo As String

        objUsageStats.CountIncomingRadio()

        ' Now that the message is for certain not a ping request, check if the sender is a client station
        ' Queue update of MPS file with sender's home RMS
        If (Sender.RadioAddress <> "") And (RMSOriginator <> "") And RadioNetworkNode() And Not blnHoldForLocal And
            (objRouting IsNot Nothing) Then
            QueueAddSupplementalMPS(Sender.RadioAddress, RMSOriginator, False)
        End If

        Dim intIndex As Integer = 0
        ' The recipients are copied out first because SaveRoutedMessageTo replaces cllToAddresses
        ' and cllCcAddresses on every call. Without the copy, the Cc recipients would already be
        ' gone before their loop ran.
        Dim objAddressGroup As New Collection
        For Each objAddress As LocalAddress In cllToAddresses
            objAddressGroup.Add(objAddress)
        Next
        For Each objAddress As LocalAddress In cllCcAddresses
            objAddressGroup.Add(objAddress)
        Next
        Dim strError As String = ""
        For Each objAddress As LocalAddress In objAddressGroup
            ' The method makes a copy of the objects in BOTH the To and the Cc arrays.
            strInfo = SaveRoutedMessageToGroup(objAddress, blnRadioOnly, intIndex, blnHoldForLocal)
            If strInfo <> "" Then strError = strInfo
            intIndex += 1
        Next
        Return strError

    End Function

    ''' <summary>
    ''' A callsign may name a group, looked up together with the subject. Each member is saved in
    ''' turn with an increasing index; otherwise the address is saved alone. Returns the last
    ''' non-empty error.
    ''' </summary>
    Private Function SaveRoutedMessageToGroup(objToAddress As LocalAddress,
                                              blnRadioOnly As Boolean,
                                              Optional intRecipientIndex As Integer = 0,
                                              Optional blnHoldForLocal As Boolean = False) As String
        Dim strInfo As String
        Dim cllGroupAddresses As List(Of String) = Nothing
        Dim strReturn As String = ""
        ' Only callsigns are checked for groups; other addresses go straight to
        ' SaveRoutedMessageTo.
        If objToAddress.IsCallsign Then cllGroupAddresses = objLocalDatabase.FindGroupAddress(objToAddress.RadioAddress, Subject)
        If cllGroupAddresses IsNot Nothing Then
            For Each strMember As String In cllGroupAddresses
                Dim objAddress As New LocalAddress(strMember)
                strInfo = SaveRoutedMessageTo(objAddress, blnRadioOnly, intRecipientIndex, blnHoldForLocal)
                If strInfo <> "" Then strReturn = strInfo
                intRecipientIndex += 1
            Next
        Else
            strReturn = SaveRoutedMessageTo(objToAddress, blnRadioOnly, intRecipientIndex, blnHoldForLocal)
        End If
        Return strReturn
    End Function

    ''' <summary>
    ''' Handles the special subjects first, each of which returns early when processed here.
    ''' Otherwise it chooses between CMS upload, radio routing to one or more MPS, or an unrouted
    ''' save with a notice to the sender.
    ''' </summary>
    Private Function SaveRoutedMessageTo(objToAddress As LocalAddress,
                                         blnRadioOnly As Boolean,
                                         Optional intRecipientIndex As Integer = 0,
                                         Optional blnHoldForLocal As Boolean = False) As String

        ' Save message addressed directly to a single receiver via RMS nodes that are found
        ' in the To (ToStations) array.  The Index variable indicates which ToStations address is
        ' the recipient.  The list of ToStations addresses is unchanged.
        ' This does not handle the winlink special recipients.  Those should be removed before calling.

        Dim strInfo As String

        If (MessageId Is Nothing) OrElse (MessageId = "") Then
            MessageId = GetNewRandomMid()
        ElseIf intRecipientIndex > 0 Then
            Dim strSplit() As String = MessageId.Split(CChar("@"))
            MessageId = GetNewRandomMid()
            For intPtr = 1 To strSplit.Length - 1
                MessageId &= "@" & strSplit(intPtr)
            Next
        End If

        ' Put the single destination address into the collection of addresses
        ' and clear the Cc list.
        cllToAddresses = New Collection
        ' The message now has this one recipient, so every save below stores a single-recipient
        ' copy.
        cllToAddresses.Add(objToAddress)
        cllCcAddresses = New Collection

        ' Forced routing would be enabled here if a message is from a local user,
        ' but the delivery agent can't set the RMS, destination, etc. for incoming messages
        ' This code assumes that it won't see any incoming traffic at a client station.
        ' Therefore, local branching only matters for outgoing messages from the destination RMS.

        Dim strMPS As String = GetMidRMS(MessageIdRMS)
        If Subject.ToUpper.Contains("/AUTO/") Then AutoForward = True
        ' A radio-only MID or any routing flag forces radio-only for this recipient.
        If RadioOnlyMID(MessageIdRMS) Or (RoutingFlag <> "") Then blnRadioOnly = True

        If (RMSPath IsNot Nothing) AndAlso (RMSPath <> "") Then
            RoutingLog("Save routed message " & MessageIdRMS & " to " & objToAddress.RadioAddress & " from " & Sender.RadioAddress &
                       ", Originator RMS = " & RMSOriginator & ", Path = " & RMSPath &
                       ", Subject = """ & Subject & """, To = " & objToAddress.RadioAddress, False)
        Else
            RoutingLog("Save routed message " & MessageIdRMS & " to " & objToAddress.RadioAddress & " from " & Sender.RadioAddress &
                       ", Originator RMS = " & RMSOriginator &
                       ", Subject = """ & Subject & """, To = " & objToAddress.RadioAddress, False)
        End If


        ' If this is a ping or traceroute message, there is no need to set up for message forwarding.
        ' Just let it look for an MPS to the destination RMS.
        Dim strUCsubject As String = Me.Subject.Trim.ToUpper
        ' Ping, iping and traceroute requests that are not replies go to SavePingOrControlMessage
        ' when there is no MPS, and are answered here when this site is the MPS. Any other MPS
        ' falls through to ordinary routing below.
        If ((strUCsubject.Contains("/PING/")) Or
            (strUCsubject.Contains("/IPING/")) Or
            (IsTraceRoute(strUCsubject) And (IsTraceRouteReply(strUCsubject) = ""))) And objToAddress.IsCallsign Then
            If strMPS = "" Then
                ' No MPS has been set yet. 
                SavePingOrControlMessage(objToAddress, False, blnRadioOnly)
                Return ""
            ElseIf strMPS = strSiteCallsign Then
                If (strUCsubject.Contains("/IPING/")) Or IsTraceRoute(strUCsubject) Then
                    ' Respond to an iping or traceroute request received via the Internet
                    GeneratePingReply(False)
                Else
                    ' Reply to a ping or a traceroute request
                    GeneratePingReply(blnRadioOnly)
                End If
                Return ""
            End If

        ElseIf ((strUCsubject.Contains("/CONTROL/")) Or (strUCsubject.Contains("/SYSTEM/"))) And objToAddress.IsCallsign Then
            ' Request to execute the commands in the body of this message.
            If (strMPS = "") Then
                ' No MPS has been set yet. 
                SavePingOrControlMessage(objToAddress, True, blnRadioOnly)
                Return ""
            ElseIf strMPS = strSiteCallsign Then
                ProcessControlMessage(objToAddress, blnRadioOnly)
                Return ""
            End If

        ElseIf (objToAddress.RadioAddress = "INQUIRY") And ((strUCsubject.Contains("CMSWEBSVC")) Or (strUCsubject.Contains("WLWWEBSVC"))) Then
            ' Check if this is the Master handling a web service request
            If blnIsMasterRMS And (strMPS <> "HYBRID") And blnRadioOnly Then
                ProcessWebServiceRequest(blnRadioOnly)
                Return ""
            ElseIf UploadThroughInternet() And IsHybridRMS() And (strMPS = "HYBRID") Then
                ProcessWebServiceRequest(blnRadioOnly)
                Return ""
            Else
                RoutingLog("Queue message requesting web service from " & Sender.RadioAddress, False)
                If UseSQLdatabase() Then
                    Return SaveRoutedMessageToRMS(objToAddress, "MASTER", True)
                Else
                    Return SaveRoutedMessageToRMS(objToAddress, "HYBRID", True)
                End If
            End If

        ElseIf objToAddress.IsCallsign And (objToAddress.RadioAddress = "CHANNELS") Then
            QueueProcessLocalChannelsRequest(blnRadioOnly)
            Return ""

        ElseIf strUCsubject.Contains("/RMS_PARAMETERS/") Then
            If (objToAddress.RadioAddress = "MASTER") And blnIsMasterRMS Then
                ProcessRMSParametersMessage()
            ElseIf (objToAddress.RadioAddress = "HYBRID") Then
                ' hybrid has to process the message if there is no MPS
                ' or if the HYBRID cannot upload or is not a hybrid RMS
                If (strMPS = "") Or Not UploadThroughInternet() Or Not IsHybridRMS() Then
                    RoutingLog("Save message reporting RMS parameters to Hybrid from " & Sender.RadioAddress, False)
                    Return SaveRoutedMessageToRMS(objToAddress, "HYBRID", True)
                End If
                ProcessRMSParametersMessage()
            ElseIf objToAddress.RadioAddress = strBaseCallsign Then
                ' This is the secondary that has already processed the parameters
                If blnIsMasterRMS Then RoutingLog("Process parameters report from " & Sender.RadioAddress & " sent to this Master RMS", False)
                ProcessRMSParametersMessage()
            Else
                RoutingLog("Save message reporting RMS parameters from " & Sender.RadioAddress, False)
                Return SaveRoutedMessageToRMS(objToAddress, objToAddress.RadioAddress, True)
            End If
            Return ""

        ElseIf strUCsubject.Contains("/NET_PARAMETERS_REQUEST/") Then
            If (objToAddress.RadioAddress = "MASTER") And blnIsMasterRMS Then
                ProcessNetRequestMessage()
            ElseIf (objToAddress.RadioAddress = "HYBRID") Then
                ' hybrid has to process the message if there is no MPS
                ' or if the HYBRID cannot upload or is not a hybrid RMS
                If (strMPS <> "") And UploadThroughInternet() And IsHybridRMS() Then
                    ProcessNetRequestMessage()
                Else
                    RoutingLog("Save message requesting network parameters from " & Sender.RadioAddress, False)
                    Return SaveRoutedMessageToRMS(objToAddress, "HYBRID", True)
                End If
            ElseIf objToAddress.RadioAddress = strBaseCallsign Then
                ' This is the secondary that has already processed the message
                If blnIsMasterRMS Then RoutingLog("Process request for network parameterupdate from " & Sender.RadioAddress &
                                                  " sent to this Master RMS", False)
                ProcessNetRequestMessage()
            Else
                RoutingLog("Save message requesting network parameters from " & Sender.RadioAddress, False)
                Return SaveRoutedMessageToRMS(objToAddress, objToAddress.RadioAddress, True)
            End If
            Return ""

        ElseIf (strUCsubject.Contains("/NET_PARAMETERS_UPDATE/")) And (objToAddress.RadioAddress = strBaseCallsign) Then
            If (strMPS = "MASTER") And blnIsMasterRMS Then
                ProcessNetParametersMessage()
            Else
                If strMPS = "" Then
                    RoutingLog("Save message reporting RMS parameters from " & Sender.RadioAddress, False)
                    If blnIsSecondaryRMS Then
                        Return SaveRoutedMessageToRMS(objToAddress, "MASTER", True)
                    Else
                        Return SaveRoutedMessageToRMS(objToAddress, "HYBRID", True)
                    End If
                End If
                ' Process re-distributed parameters update coming from the Master to a Secondary via other RMS nodes
                ' at the Secondary 
                ProcessNetParametersMessage()

            End If
            Return ""

        ElseIf (strUCsubject.Contains("/TRANSACTION_UPDATE/")) Then
            If objToAddress.RadioAddress = strBaseCallsign Then
                ProcessTransactionUpdateMessage()
            Else
                RoutingLog("Save transaction update from " & Sender.RadioAddress &
                           " being sent to " & objToAddress.RadioAddress, False)
                Return SaveRoutedMessageToRMS(objToAddress, objToAddress.RadioAddress, True)
            End If
            Return ""
        End If

        ' Local user mail is handled on the first hop for the sender.  No link forwarding should be involved.
        ' MID forced radio-only is for network management.  It is done only for the first hop and should be stripped by the Master/Hybrid.
        Dim strMID_RMS As String = GetMidRMS(MessageId)
        Dim blnLocalRecipient As Boolean = False
        ' A recipient is treated as local only on a held-local path with no MPS chosen yet.
        If blnHoldLocalUserMail And blnHoldForLocal And (strMPS = "") Then
            If IsLocalAddress(objToAddress) Then blnLocalRecipient = True
        End If
        ' Plain callsign mail with no embedded RMS and no radio-only requirement goes to a CMS
        ' when possible. Otherwise it is dropped, with a notice to the sender when OkToReply
        ' allows.
        If objToAddress.IsCallsign And Not SystemCallsign(objToAddress.RadioAddress) And (strMID_RMS = "") And Not blnRadioOnly And Not blnLocalRecipient Then
            If CanSendToCMS() Then
                ' Route to CMS through Internet
                Dim strSaveResult As String = SaveUnRoutedMessageTo(objToAddress)
                If strSaveResult = "" Then Return ""
                Return strSaveResult
            Else
                ' The SMTP: prefix is stripped, in either case, for the log and notice text.
                Dim strQuickAddress As String = objToAddress.RadioAddress.Replace("SMTP:", "").Replace("smtp:", "")
                RoutingLog("Unable to send message to " & strQuickAddress & " via CMS for message " & MessageId, False)
                If OkToReply() Then
                    Dim strBody = "Your message to " & strQuickAddress & " could not be sent by the " & strSiteCallsign &
                        " RMS, because" & vbCr & "this RMS is configured to handle only messages sent exclusively via radio-forwarding." & vbCr & vbCr &
                        "The subject of your message was """ & Subject & """" & vbCr &
                        "The ID of your message was " & GetBaseMid(MessageId) & vbCr
                    GenerateMessageReply("Unable to send message to " & strQuickAddress, strBody, True, blnRadioOnly)
                End If
                Return ""
            End If
        ElseIf objToAddress.IsCallsign And Not SystemCallsign(objToAddress.RadioAddress) Then
            Dim cllMPS As List(Of String)
            If strMID_RMS <> "" Then
                cllMPS = New List(Of String)
                cllMPS.Add(strMID_RMS)
            ElseIf blnHoldLocalUserMail And blnHoldForLocal And (strMPS = "") AndAlso IsLocalAddress(objToAddress) Then
                cllMPS = New List(Of String)
                cllMPS.Add(strSiteCallsign)
            ElseIf blnLocalMessage Then
                cllMPS = New List(Of String)
                cllMPS.Add(strSiteCallsign)
            Else
                SyncLock objPropagationLock
                    cllMPS = objRouting.GetMPS(objToAddress.RadioAddress)
                End SyncLock
            End If
            ' Mail addressed to this site's own callsign with no MPS is routed to this site.
            If (cllMPS.Count = 0) And (objToAddress.RadioAddress = strSiteCallsign) Then cllMPS.Add(strSiteCallsign)
            If cllMPS.Count > 0 Then
                ' An MPS (rms that can deliver this message to the final destination) exists
                ' Find out if any of the MPS are reachable
                Dim strMPSinfo As String = "Message " & MessageId & " MPS for " & objToAddress.RadioAddress & " are"
                For Each strNextMPS As String In cllMPS
                    ' One routed copy is saved per MPS; the first error stops the loop and is
                    ' returned.
                    strInfo = SaveRoutedMessageToRMS(objToAddress, strNextMPS, blnRadioOnly)
                    If strInfo <> "" Then Return strInfo
                    strMPSinfo &= " " & strNextMPS
                Next
                RoutingLog(strMPSinfo, False)
            Else
                ' With no MPS, the failure is traced and reported, the sender may be told, and the
                ' message is still saved unrouted.
                objMessageTrace.Add(MessageId, "NoMPS", "There are no MPS for " & objToAddress.RadioAddress,
                                    RMSOriginator, "", "", Subject, Sender.RadioAddress, 0, 0)
                ReportEvent("NoMPS", MessageId, "", "", "", "No MPS for message to " & objToAddress.RadioAddress)
                RoutingLog("There is no registered MPS for " & objToAddress.RadioAddress &
                           " for message " & MessageId & " sent by " & Sender.RadioAddress, False)
                If OkToReply() Then
                    Dim strBody = "The message from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress & " could not be routed via radio by the " &
                        strSiteCallsign & " RMS," & vbCr &
                        "because there are no available MPS for " & objToAddress.RadioAddress & "." & vbCr & vbCr &
                        "The subject of your message was """ & Subject & """" & vbCr &
                        "The ID of your message was " & GetBaseMid(MessageId) & vbCr &
                        "The message was sent by " & Sender.RadioAddress & " to " &
                        objToAddress.RadioAddress & " at " & FormatDate(MessageDate, True) & " UTC" & vbCr
                    ' The notice mentions CMS upload only when this station can upload through the
                    ' Internet.
                    If UploadThroughInternet() Then strBody &= vbCr & "Your message will be uploaded to a CMS for delivery." & vbCr
                    GenerateMessageReply("Unable to route message from " & Sender.RadioAddress & " to " &
                                         objToAddress.RadioAddress, strBody, True, blnRadioOnly)
                End If
                SaveUnRoutedMessageTo(objToAddress)
            End If
        Else
            ' Non-callsign and system addresses take this branch. They go to a CMS when possible;
            ' otherwise web-service inquiries are forwarded by radio and anything else gets a
            ' notice.
            If CanSendToCMS() Then
                ' Route to CMS through Internet
                Dim strSaveResult As String = SaveUnRoutedMessageTo(objToAddress)
                If strSaveResult = "" Then Return ""
                Return strSaveResult
            Else
                ' Web service requests are forwarded by radio to the Master or Hybrid
                If objToAddress.RadioAddress = "INQUIRY" And ((Me.Subject.ToUpper.Contains("CMSWEBSVC")) Or (Me.Subject.ToUpper.Contains("WLWWEBSVC"))) Then
                    RoutingLog("Message " & MessageId & " MPS for " & objToAddress.RadioAddress, False)
                    ' Secondary RMS stations forward radio-only to MASTER; others forward to
                    ' HYBRID with the caller's radio-only setting.
                    If blnIsSecondaryRMS Then
                        strInfo = SaveRoutedMessageToRMS(objToAddress, "MASTER", True)
                    Else
                        strInfo = SaveRoutedMessageToRMS(objToAddress, "HYBRID", blnRadioOnly)
                    End If
                    If strInfo = "" Then
                        Return ""
                    Else
                        Return strInfo
                    End If
                End If
                Dim strQuickAddress As String = objToAddress.RadioAddress.Replace("SMTP:", "").Replace("smtp:", "")
                RoutingLog("Unable to send message to " & strQuickAddress & " via CMS for message " & MessageId, False)
                If OkToReply() Then
                    Dim strBody = "Your message to " & strQuickAddress & " could not be sent by the " & strSiteCallsign &
                        " RMS, because" & vbCr & "this RMS is configured to handle only messages sent exclusively via radio-forwarding." & vbCr & vbCr &
                        "The subject of your message was """ & Subject & """" & vbCr &
                        "The ID of your message was " & GetBaseMid(MessageId) & vbCr
                    GenerateMessageReply("Unable to send message to " & strQuickAddress, strBody, True, blnRadioOnly)
                End If
                Return ""
            End If
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Only the first attachment is used. It is converted to text and queued with the MID and
    ''' sender, and a missing or unconvertible attachment is logged and dropped.
    ''' </summary>
    Public Sub ProcessTransactionUpdateMessage()
        ' Extract the attachment and start a thread to process it
        If Attachments.Count = 0 Then
            RoutingLog("[ProcessTransactionUpdateMessage] - Message does not have a file attachment", False)
            Exception("[ProcessTransactionUpdateMessage] - Message does not have a file attachment", False)
            Exit Sub
        End If
        Try
            Dim strFile As String = ByteArrayToString(Attachments.Item(0).Image)
            If strFile Is Nothing Then
                RoutingLog("[ProcessTransactionUpdateMessage] - Unable to extract file attachment", False)
                Exception("[ProcessTransactionUpdateMessage] - Unable to extract a file attachment", False)
                Exit Sub
            End If
            RoutingLog("Starting a thread to process a transaction update.  Message = " & MessageId & ", Sender = " & Sender.RadioAddress, False)
            QueueIncomingTransactionUpdate(MessageId, Sender.RadioAddress, strFile)
        Catch ex As Exception
            RoutingLog("[ProcessTransactionUpdateMessage] Exception getting attachment: " & ex.Message, False)
            Exception("[ProcessTransactionUpdateMessage] Exception getting attachment: " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Same handling as transaction updates, queued as an RMS parameter report.
    ''' </summary>
    Public Sub ProcessRMSParametersMessage()
        ' Extract the attachment and start a thread to process it
        If Attachments.Count = 0 Then
            RoutingLog("[ProcessRMSParametersMessage] - Message does not have a file attachment", False)
            Exception("[ProcessRMSParametersMessage] - Message does not have a file attachment", False)
            Exit Sub
        End If
        Try
            Dim strFile As String = ByteArrayToString(Attachments.Item(0).Image)
            If strFile Is Nothing Then
                RoutingLog("[ProcessRMSParametersMessage] - Unable to extract file attachment", False)
                Exception("[ProcessRMSParametersMessage] - Unable to extract a file attachment", False)
                Exit Sub
            End If
            RoutingLog("Starting a thread to process a RMS parameter report.  Message = " & MessageId & ", Sender = " & Sender.RadioAddress, False)
            QueueIncomingRMSparameters(MessageId, Sender.RadioAddress, strFile)
        Catch ex As Exception
            RoutingLog("[ProcessRMSParametersMessage] Exception getting attachment: " & ex.Message, False)
            Exception("[ProcessRMSParametersMessage] Exception getting attachment: " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' A request without attachments is ignored silently; only the first attachment is read.
    ''' </summary>
    Public Sub ProcessNetRequestMessage()
        ' Extract the attachment and start a thread to process it
        If Not (Attachments.Count = 0) Then
            Try
                Dim strFile As String = ByteArrayToString(Attachments.Item(0).Image)
                QueueIncomingNetParameterRequest(MessageId, Sender.RadioAddress, strFile)
            Catch ex As Exception
                Exception("[ProcessNetRequestMessage] Exception getting attachment: " & ex.Message, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs only when there is exactly one attachment; any other count is ignored without logging.
    ''' </summary>
    Public Sub ProcessNetParametersMessage()
        ' Extract the attachment and start a thread to process it
        If Attachments.Count = 1 Then
            Try
                Dim strFile As String = ByteArrayToString(Attachments.Item(0).Image)
                QueueIncomingNetparameters(MessageId, Sender.RadioAddress, strFile)
            Catch ex As Exception
                Exception("[ProcessNetParametersMessage] Exception getting attachment: " & ex.Message, False)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies the request fields into a WebServiceUpdateParam that is handed to a worker thread
    ''' started at below-normal priority. thrChannelRequest is shared with channel requests and
    ''' holds only the latest thread.
    ''' </summary>
    Public Sub ProcessWebServiceRequest(blnRadioOnly As Boolean)
        ' Extract the attachment and start a thread to process it
        ' This will check if it is processing locally or if it should be uploaded via Internet
        Dim objRequest As New WebServiceUpdateParam
        objRequest.MessageID = MessageId
        objRequest.Sender = Sender.RadioAddress
        objRequest.Subject = Subject
        objRequest.RMSOriginator = RMSOriginator
        objRequest.RMSDestination = RMSDestination
        objRequest.Body = Body.Trim
        ' Radio-only is set when the caller asks for it, when the MID marks it, or when any
        ' routing flag is present.
        If blnRadioOnly Or RadioOnlyMID(MessageIdRMS) Or (RoutingFlag <> "") Then
            objRequest.RadioOnly = True
        Else
            objRequest.RadioOnly = False
        End If
        objRequest.AutoForward = AutoForward
        thrChannelRequest = New Threading.Thread(AddressOf ProcessWebServiceRequestThread)
        thrChannelRequest.Priority = Threading.ThreadPriority.BelowNormal
        thrChannelRequest.Start(objRequest)
    End Sub

    ''' <summary>
    ''' A Master answers from the local database; other stations need Internet access and use the
    ''' CMS path, or else reply with an error. An empty result is replaced by a generic refusal
    ''' before the reply is built and saved.
    ''' </summary>
    Public Sub ProcessWebServiceRequestThread(objArgument As Object)
        Dim objParam As WebServiceUpdateParam = CType(objArgument, WebServiceUpdateParam)
        Dim strResponse As String = ""
        If blnIsMasterRMS Then strResponse = ProcessLocalWebServiceRequest(objParam)
        If Not blnIsMasterRMS AndAlso InternetAvailable(15) Then
            strResponse = ProcessCMSWebServiceRequest(objParam)
        ElseIf Not blnIsMasterRMS Then
            strResponse &= "Error: Your request cannot be processed, because this RMS does not have access to a CMS." & vbCr
        End If
        If strResponse = "" Then strResponse = "This RMS (" & strSiteCallsign & ") is unable to process your CMS web service request."
        GenerateWebServiceReply(objParam, strResponse)
        thrChannelRequest = Nothing
    End Sub

    Private Function ProcessCMSWebServiceRequest(objParam As WebServiceUpdateParam) As String
        Return "Function not implemented for radio-only messages"
    End Function

    ''' <summary>
    ''' Reads the body line by line inside one database transaction, which the Finally always ends.
    ''' Lines longer than five characters that start with / are parsed as path?query. Those with a
    ''' callsign argument handle /mps/delete? and /mps/add?, writing one ErrorCode line each: 0 for
    ''' success, 1 for failure.
    ''' </summary>
    Private Function ProcessLocalWebServiceRequest(objParam As WebServiceUpdateParam) As String
        Dim sw As New StringWriter
        objSQLdatabase.StartTransactions(objParam.Sender, "")
        Try
        Dim sr As New StringReader(objParam.Body)
        Do
            Dim strLine As String = sr.ReadLine
            If strLine Is Nothing Then Exit Do
            strLine = strLine.Trim
            If strLine.Length <= 5 Then Continue Do
            If CStr(strLine(0)) <> "/" Then Continue Do
            ' For /mps/add?Callsign=C1&MpsCallsign=M1 the keys are lower-cased to callsign and
            ' mpscallsign, while the values keep their case.
            Dim dicArgs As Dictionary(Of String, String) = SetupWebArgs(strLine)
            If dicArgs Is Nothing Then Continue Do
            If Not dicArgs.ContainsKey("callsign") Then Continue Do
            Dim strCallsign As String = dicArgs.Item("callsign")
            Dim strLineLC As String = strLine.ToLower
            If strLineLC.StartsWith("/mps/delete?") Then
                If objSQLdatabase.DeleteAllMPSForCallsign(strCallsign) Then
                    sw.WriteLine("{""ErrorCode"":0,""ServerName"":""" & strBaseCallsign & """}")
                Else
                    sw.WriteLine("{""ErrorCode"":1,""ServerName"":""" & strBaseCallsign & """}")
                End If
                Continue Do
            End If
            If strLineLC.StartsWith("/mps/add?") Then
                ' An add without mpscallsign writes no result line.
                If dicArgs.ContainsKey("mpscallsign") Then
                    If objSQLdatabase.AddMPSEntry(strCallsign, dicArgs("mpscallsign")) Then
                        sw.WriteLine("{""ErrorCode"":0,""ServerName"":""" & strBaseCallsign & """}")
                    Else
                        sw.WriteLine("{""ErrorCode"":1,""ServerName"":""" & strBaseCallsign & """}")
                    End If
                End If
            End If
        Loop
        Finally
            objSQLdatabase.EndTransactions()
        End Try
        Return sw.ToString
    End Function

    ''' <summary>
    ''' Splits the text after the first ? on &amp; and each pair on =. Pairs without exactly one =
    ''' are skipped, keys are lower-cased, values are not decoded, and a repeated key keeps the last
    ''' value. A line with no ? returns Nothing.
    ''' </summary>
    Private Function SetupWebArgs(strLine As String) As Dictionary(Of String, String)
        ' Parse a line with arguments into a dictionary
        Dim intIndex As Integer = strLine.IndexOf("?"c)
        If intIndex < 0 Then Return Nothing
        Dim strParams() As String = strLine.Substring(intIndex + 1).Split(CChar("&"))
        If strParams.Count = 0 Then Return Nothing
        Dim dicArgs As New Dictionary(Of String, String)
        For Each strArg As String In strParams
            Dim strSplit As String() = strArg.Split(CChar("="))
            If strSplit.Count <> 2 Then Continue For
            dicArgs(strSplit(0).ToLower) = strSplit(1)
        Next
        Return dicArgs
    End Function

    ''' <summary>
    ''' Replies to the requester with the given text and always sets the HF-only flag. Radio-only
    ''' requests go back through SaveRoutedMessageToGroup with radio-only set; others go through
    ''' SaveNewMessage. The subject uses this instance's MID, which is the request's own.
    ''' </summary>
    Public Sub GenerateWebServiceReply(objParam As WebServiceUpdateParam,
                                       strBody As String)
        Dim objMessage As New LocalMessage
        ' objAddress is the routing target for the radio branch, while AddAddress puts the same
        ' requester, cleaned, on the To list.
        Dim objAddress As New LocalAddress(objParam.Sender)
        objMessage.AddAddress(objParam.Sender)
        objMessage.SetSender(strSiteCallsign)
        objMessage.SetGridsquare(strGridSquare)
        If objParam.RadioOnly And objParam.AutoForward Then
            objMessage.SetSubject("Reply from " & strSiteCallsign & " for " & GetBaseMid(MessageId) & " /auto/")
        Else
            objMessage.SetSubject("Reply from " & strSiteCallsign & " for " & GetBaseMid(MessageId))
        End If
        objMessage.SetSource("RMS_Relay")
        objMessage.SetRMSOriginator(strSiteCallsign)
        objMessage.SetRoutingFlag(strHFOnlyFlag)
        objMessage.SetAutoForward(objParam.AutoForward)
        Dim strMessageId As String = GetNewRandomMid()
        objMessage.SetMessageID(strMessageId)
        objMessage.SetBody(strBody)
        If objParam.RadioOnly Then
            objMessageTrace.Add(objParam.MessageID, "GenerateReply", "Generate web service reply message: " & objMessage.MessageId,
                                 objParam.RMSOriginator, objParam.RMSDestination, "", "", "", 0, 0)

            objMessageTrace.Add(objMessage.MessageId, "QueueReply", "Post web service reply for " & MessageId & " Send via radio",
                                 objMessage.RMSOriginator, "", "", objMessage.Subject, objMessage.Sender.RadioAddress, 0, 0)
            RoutingLog("Queue web service reply " & objMessage.MessageId & " to " & objParam.Sender & " for " & objParam.MessageID &
                       " Send via radio", False)
            objMessage.SaveRoutedMessageToGroup(objAddress, True)
        Else
            objMessageTrace.Add(objParam.MessageID, "GenerateReply", "Generate web service reply message: " & objMessage.MessageId & " Send via Internet",
                                 objParam.RMSOriginator, "", "", "", "", 0, 0)

            objMessageTrace.Add(objMessage.MessageId, "QueueReply", "Post web service reply for " & objParam.MessageID & " Send via Internet",
                                 objMessage.RMSOriginator, "", "", objMessage.Subject, objMessage.Sender.RadioAddress, 0, 0)
            RoutingLog("Queue web service reply " & objMessage.MessageId & " via Internet for " & objParam.MessageID, False)
            objMessage.SaveNewMessage(False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Same packaging as ProcessWebServiceRequest, but the worker runs ProcessChannelRequest.
    ''' </summary>
    Public Sub QueueProcessLocalChannelsRequest(blnRadioOnly As Boolean)
        ' Extract the attachment and start a thread to process it
        ' This will check if it is processing locally or if it should be uploaded via Internet
        Dim objRequest As New WebServiceUpdateParam
        objRequest.MessageID = MessageId
        objRequest.Sender = Sender.RadioAddress
        objRequest.Subject = Subject
        objRequest.RMSOriginator = RMSOriginator
        objRequest.RMSDestination = RMSDestination
        objRequest.Body = Body.Trim
        If blnRadioOnly Or RadioOnlyMID(MessageIdRMS) Or (RoutingFlag <> "") Then
            objRequest.RadioOnly = True
        Else
            objRequest.RadioOnly = False
        End If
        objRequest.AutoForward = AutoForward
        thrChannelRequest = New Threading.Thread(AddressOf ProcessChannelRequestThread)
        thrChannelRequest.Priority = Threading.ThreadPriority.BelowNormal
        thrChannelRequest.Start(objRequest)
    End Sub

    Public Sub ProcessChannelRequestThread(objArgument As Object)
        Dim objParam As WebServiceUpdateParam = CType(objArgument, WebServiceUpdateParam)
        ProcessChannelRequest(objParam)
        thrChannelRequest = Nothing
    End Sub

    ''' <summary>
    ''' Runs entirely under objPropagationLock. The first non-empty body line containing a space
    ''' supplies the target, taken from the text after that space. Channel records come from the SQL
    ''' database, the CMS over the Internet, or the local routing tables, and are written as a
    ''' pipe-separated file, sent back as an attachment, then deleted.
    ''' </summary>
    Public Sub ProcessChannelRequest(objParam As Object)
        Dim objRequest As WebServiceUpdateParam = CType(objParam, WebServiceUpdateParam)
        Dim blnSuccess As Boolean = False
        SyncLock objPropagationLock
            Dim strAddress As String = objRequest.Sender
            Try
                Dim strBaseTarget As String = ""
                Dim strBody As String = objRequest.Body
                Dim sr As New StringReader(strBody)
                Do
                    Dim strLine As String = sr.ReadLine
                    If strLine Is Nothing Then Exit Do
                    If strLine = "" Then Continue Do
                    Dim intIndex As Integer = strLine.IndexOf(" "c)
                    ' Lines with no space, or starting with one, are skipped; REQUEST PUBLIC
                    ' yields PUBLIC.
                    If intIndex <= 0 Then Continue Do
                    strBaseTarget = strLine.Substring(intIndex + 1)
                    Exit Do
                Loop
                ' No usable line jumps straight to the failure notice.
                If strBaseTarget = "" Then GoTo ChannelFailure

                Dim cll As List(Of WinlinkServiceClasses.GatewayChannelReportRecord) = Nothing
                If UseSQLdatabase() Then
                    cll = objSQLdatabase.GatewayChannelReportHF(strBaseTarget, "")
                ElseIf InternetAvailable(15) Then
                    cll = objWL2KInterop.GatewayChannelReportHF(strBaseTarget, "")
                Else
                    ' The local fallback queries by strServiceCodes rather than by the requested
                    ' target.
                    cll = objRouting.GatewayChannelReportHF(strServiceCodes, "")
                End If
                If (cll IsNot Nothing) AndAlso (cll.Count > 0) Then
                    ' Send this response back as an attachment
                    Dim swChannelData As New StringWriter
                    For Each objChan As WinlinkServiceClasses.GatewayChannelReportRecord In cll
                        ' Each line holds callsign|gridsquare|frequency|mode|hours|service code.
                        swChannelData.WriteLine(objChan.Callsign & "|" &
                                                objChan.Gridsquare & "|" &
                                                objChan.Frequency.ToString & "|" &
                                                objChan.Mode.ToString & "|" &
                                                objChan.Hours & "|" &
                                                objChan.ServiceCode)
                    Next
                    Dim strChannels As String = strExecutionDirectory & "Temp\HF Selected Channels.dat"
                    IO.File.WriteAllText(strChannels, swChannelData.ToString)
                    Call GenerateMessage(strAddress, "Channels", "RMS CHANNELS UPDATE" & vbCr, "SERVICE", "System", objRequest.RadioOnly, objRequest.RadioOnly,
                                         objRequest.AutoForward, strChannels)
                    blnSuccess = True
                    ' The temporary file is removed only after GenerateMessage has been handed its
                    ' path.
                    File.Delete(strChannels)
                End If
            Catch
            End Try

ChannelFailure:
            ' blnSuccess becomes True only after GenerateMessage has been called, so every earlier
            ' failure, including ones swallowed by the empty Catch, produces this notice.
            If Not blnSuccess Then
                GenerateMessage(strAddress, "Channel update request failure", "The " & strSiteCallsign & " was unable to generate a channel update file." & vbCr,
                                "", "", objRequest.RadioOnly, objRequest.AutoForward, False, "")
            End If


        End SyncLock
    End Sub

    ' Save the destination only in the MPS file
    Private Function SaveRoutedMessageToRMS(objToAddress As LocalAddress, strMPS As String, blnRadioOnly As Boolean) As String
        Dim objRegisterEntry As New RegisterEntry
        Dim objDestinations(0) As DestinationEntry
        Dim intPriority As Integer
        Dim strRoutingFlag As String

        If MessageId Is Nothing OrElse MessageId = "" Then MessageId = GetNewRandomMid()
        ' An existing RMSDestination is kept; strMPS fills it only when it is empty.
        If RMSDestination Is Nothing OrElse RMSDestination = "" Then RMSDestination = strMPS

        ' Put the new destination RMS in the X-RMS-Destination field.
        ' It must also be embedded in the addressee unless the message is destined for the Master.
        strRoutingFlag = ""
        ' Radio-only adds the HF-only flag to both the MIME header and the B2 pack below, unless
        ' RoutingFlag already supplies one.
        If blnRadioOnly Then strRoutingFlag = strHFOnlyFlag
        If Not EncodeMime(strMPS, strRoutingFlag) Then
            RemoveMessage()
            RoutingLog("SaveRoutedMessagetoRMS: 110-Error encoding message " & MessageId & ". Message cancelled", False)
            Return "110-Error encoding message " & MessageId & ". Message cancelled"
        End If

        ' Traceroute and iping messages both produce progress reports; strRptName labels which
        ' kind.
        Dim blnSendTraceRouteReport As Boolean = IsTraceRoute(Subject)
        Dim strRptName As String = "TraceRoute"
        If Subject.ToUpper.Contains("/IPING/") Then
            blnSendTraceRouteReport = True
            strRptName = "IPING"
        End If

        ' Check if there is a route to the final destination RMS.
        ' We only check this when we are not at the final RMS
        ' Traceroute messages get returned to the sender with a report when there is no route,
        ' but all other routing failures are silently ignored.
        Dim blnRoutePresent As Boolean = True
        Dim strRouteTarget As String = ""
        Dim dttTransitTime As DateTime = DateTime.UtcNow
        ' No route check is made when this site is the destination.
        If RMSDestination <> strSiteCallsign Then
           Dim cllPriorPath = RMSPathToList(Me.RMSPath)
           Dim dblDelay As Double = -1
           SyncLock objPropagationLock
              ' BestFirstHop is given the path travelled so far as a list, the compressed size and
              ' the allowed radio-only RMS list, all while objPropagationLock is held.
              Dim objRMS As RoutingLib.RMSnode = objRouting.BestFirstHop(strSiteCallsign, RMSDestination, AutoForward, dblDelay, CompressedSize,
                               -1, cllPriorPath, Nothing, Nothing, GetAllowedRadioOnlyRMS(), -1)
              ' A route exists only for a non-null node that has a callsign.
              blnRoutePresent = (objRMS IsNot Nothing) AndAlso (objRMS.m_strCallsign <> "")
              If blnRoutePresent Then
                 strRouteTarget = objRMS.m_strCallsign
                 ReportEvent("BestHop", MessageId, objRMS.m_strCallsign, RMSPath, RMSDestination,
                             "Transit time=" & FormatDouble(objRMS.m_dblDelay, 0, 1, False) & ", Prop. quality=" & objRMS.m_intPathQuality.ToString)
              End If
              If Not blnRoutePresent Then
                 ' VerifyRMSCallsign separates an unreachable known RMS from an unknown MPS in
                 ' traces and events.
                 If objRouting.VerifyRMSCallsign(RMSDestination) Then
                    objMessageTrace.Add(MessageIdRMS, "NoRoute", "No route to " & RMSDestination & ", AutoForward = " & AutoForward.ToString &
                                        ", Path = " & RMSPath, RMSOriginator, RMSDestination, "", Subject, Sender.RadioAddress, 0, 0)
                    RoutingLog("There is no route to the destination RMS: " & RMSDestination & " for " & MessageIdRMS, False)
                    ReportEvent("NoRoute", MessageIdRMS, RMSDestination, "", "No route to " & RMSDestination, "")
                 Else
                    objMessageTrace.Add(MessageIdRMS, "UnknownMPS", "MPS is unknown " & RMSDestination & ", AutoForward = " & AutoForward.ToString &
                                        ", Path = " & RMSPath, RMSOriginator, RMSDestination, "", Subject, Sender.RadioAddress, 0, 0)
                    ReportEvent("UnknownMPS", MessageIdRMS, "", "", RMSDestination, "")
                    RoutingLog("The MPS RMS is not known: " & RMSDestination & " for " & MessageId, False)
                 End If
                 ' When OkToReply is False nothing here returns, and the message is packed and
                 ' stored for strMPS below despite the missing route.
                 If OkToReply() Then
                    Dim strBody = "The message from " & Sender.RadioAddress & " to " & objToAddress.RadioAddress & " could not be routed by the " &
                                strSiteCallsign & " RMS," & vbCr
                    ' Ping messages always get the no-radio-path wording, even when the MPS is
                    ' unknown.
                    If Not objRouting.VerifyRMSCallsign(RMSDestination) And Not Me.Subject.ToLower.Contains("/ping/") Then
                       strBody &= "because the MPS, " & RMSDestination & ", is not known by the " & strSiteCallsign & " RMS." & vbCrLf & vbCrLf
                    Else
                       strBody &= "because there is no radio path from " & strSiteCallsign & " to " & RMSDestination & vbCrLf & vbCrLf
                    End If
                    strBody &= "The subject of your message was """ & Subject & """" & vbCr &
                        "The ID of your message was " & GetBaseMid(MessageId) & vbCr &
                        "The message was sent by " & Sender.RadioAddress & " to " &
                        objToAddress.RadioAddress & " at " & FormatDate(MessageDate, True) & " UTC" & vbCr
                    GenerateMessageReply("Unable to route message from " & Sender.RadioAddress & " to " &
                                         objToAddress.RadioAddress, strBody, True, blnRadioOnly)

                    ' Set "RMSDestination" to "" so this will be routed normally with an MPS at the
                    ' sender's home RMS.  Leave the path to what it is so we can check later if
                    ' this message is stuck in a loop.
                    SaveUnRoutedMessageTo(objToAddress)
                    ' Traceroute and iping senders also get a report carrying the same failure
                    ' text.
                    If blnSendTraceRouteReport Then GenerateTracerouteReport(strBody)
                    Return ""
                 End If
              End If
           End SyncLock
        End If

        ' Rebuilds both byte arrays with strMPS and the routing flag before any sizes are read
        ' below.
        PackB2Message(strMPS, strRoutingFlag)
        RoutingLog("Route message " & MessageId & " from " & Sender.RadioAddress & " for " & objToAddress.RadioAddress &
                   " to MPS " & strMPS, False)

        Dim strBaseMid As String
        Dim strMID_RMS As String = GetMidRMS(MessageId)
        ' An ID with an embedded RMS is kept as is, and strMPS becomes that RMS; otherwise strMPS
        ' is appended. The HF-only flag is added when radio-only or Internet upload applies, and
        ' for an embedded ID only if it has no forwarding part. ABC to RMS1, radio-only, becomes
        ' ABC@RMS1 followed by @ and the flag.
        If strMID_RMS <> "" Then
            ' If a destination has been embedded in the MID, then remove that before entering the MID in the MPS file
            strBaseMid = MessageId
            strMPS = GetMidRMS(MessageId)
            If (GetMidForwarding(MessageId) = "") And (blnRadioOnly Or UploadThroughInternet()) Then
                strBaseMid &= "@" & strHFOnlyFlag
            End If
        ElseIf strMPS <> "" Then
            strBaseMid = MessageId & "@" & strMPS
            If blnRadioOnly Or UploadThroughInternet() Then strBaseMid &= "@" & strHFOnlyFlag
        Else
            strBaseMid = MessageId
        End If
        objMessageTrace.Add(strBaseMid, "RouteMessage", "Route message for " & objToAddress.RadioAddress & " to MPS " & strMPS,
                                RMSOriginator, strMPS, "", Subject, Sender.RadioAddress, UncompressedSize, CompressedSize)
        Dim strTraceReport As String
        ' The report gives the message's position: at its destination here, or the expected next
        ' hop. No report is made when no route was found.
        If blnSendTraceRouteReport And blnRoutePresent Then
            ' Issuing a trace route report to the originating station.
            strTraceReport = strRptName & " message received by " & strSiteCallsign & " RMS at " &
                Format(DateTime.UtcNow, "yyyy/MM/dd HH:mm:ss") & " UTC" & vbCr
            If RMSDestination = strSiteCallsign Then
                strTraceReport &= "The " & strRptName & " message has reached its destination, " & strSiteCallsign & vbCr
            ElseIf strRouteTarget <> "" Then
                strTraceReport &= "The next hop on the path to " & RMSDestination & " is expected to be " & strRouteTarget &
                    " at " & dttTransitTime.ToString("yyyy-MM-dd HH:mm:ss") & vbCr
            End If
            GenerateTracerouteReport(strTraceReport)
        End If

        Dim strTemp As String = Me.Subject.Trim.ToUpper
        ' Everything except ping, iping, traceroute and control messages records the recipient
        ' against strMPS in the MPS table on radio nodes.
        If Not strTemp.Contains("/PING/") And
               Not strTemp.Contains("/IPING/") And
               Not IsTraceRoute(strTemp) And
               Not strTemp.Contains("/CONTROL/") Then
            ' If this is not a ping-type message or a control message, either of which gets a response at the
            ' first node, then this should update the MPS file to prevent another node from sending
            ' one of those response back by radio unnecessarily.
            ' Enter the message in the colN file for this RMS in case the client originating this message 
            ' moves to an RMS that cannot communicate with this receiver.
            If RadioNetworkNode() And (objRouting IsNot Nothing) Then
                QueueAddSupplementalMPS(objToAddress.RadioAddress, strMPS, False)
            End If

        End If

        RoutingLog("Saving new routed message " & strBaseMid & " to be sent via radio to " & strMPS, False)
        With objRegisterEntry
            .MessageId = strBaseMid
            .Time = Timestamp(False)
            .Sender = Sender.RadioAddress
            .Source = Source
            .Location = Location
            .Precedence = CStr(Precedence)
            .Attachment = CStr(Attachments.Count > 0)
            .CSize = CStr(bytCompressed.Count)
            .Subject = Subject
            ' A missing originator and destination are filled in on the message itself, not only
            ' on the entry.
            If RMSOriginator Is Nothing OrElse RMSOriginator = "" Then RMSOriginator = strSiteCallsign
            If RMSDestination Is Nothing OrElse RMSDestination = "" Then RMSDestination = strMPS
            .RMSOriginator = RMSOriginator
            .RMSDestination = RMSDestination
            ' A destination without @ gets the HF-only flag when radio-only, otherwise the routing
            ' flag if one is set; a destination already containing @ is left as is.
            If (Not .RMSDestination.Contains("@")) Then
                If blnRadioOnly Then
                    .RMSDestination &= "@" & strHFOnlyFlag
                ElseIf (RoutingFlag <> "") Then
                    .RMSDestination &= "@" & RoutingFlag
                End If
            End If
        End With
        Dim objDestination As New DestinationEntry
        ' Same priority formula as the unrouted saves.
        intPriority = (5 - CInt(Precedence)) * 150000 + bytCompressed.Length
        With objDestination
            .MessageId = strBaseMid
            .Priority = CStr(intPriority)
            .Destination = objToAddress.RadioAddress
            .ForwardedTo = ""
            .DeliveredVia = MessageDeliveryMethod.None
            .blnLocalOnly = False
        End With
        objDestinations(0) = objDestination

        If RMSPath IsNot Nothing AndAlso RMSPath <> "" Then
            RoutingLog("Save routed message " & strBaseMid & " from " & Sender.RadioAddress &
                   ", Originator RMS = " & RMSOriginator & ", Destination RMS = " & strMPS & ", Path = " & RMSPath &
                       ", Subject = """ & Subject & """, To = " & objToAddress.RadioAddress, False)
        Else
            RoutingLog("Save routed message " & strBaseMid & " from " & Sender.RadioAddress &
                       ", Originator RMS = " & RMSOriginator & ", Destination RMS = " & strMPS &
                       ", Subject = """ & Subject & """, To = " & objToAddress.RadioAddress, False)
        End If

        ' Stored as local and not local-only, after which ForceMessageQueueScan is called.
        objLocalDatabase.AddMessage(objRegisterEntry, objDestinations, True, False, Mime, False)
        ForceMessageQueueScan()
        Return ""

    End Function

    ''' <summary>
    ''' Handles ping and control requests whose MID has no MPS. At the addressed RMS they are
    ''' answered here. Elsewhere the message is routed radio-only toward that RMS when CanReachRMS
    ''' allows, or the sender is told there is no route. Returns an error text or an empty string.
    ''' </summary>
    Private Function SavePingOrControlMessage(objToAddress As LocalAddress,
                                              blnControl As Boolean,
                                              blnRadioOnly As Boolean) As String
        ' This is called for a Ping request message with no MPS for the immediate next hop.
        ' It is called for a Control message request with no MPS for the immediate next hop.
        Dim strMessageType As String = "ping"
        If (blnControl) Then
            strMessageType = "control"
        End If
        Dim blnDisplayPingMessage As Boolean = True
        Dim strUCSubject As String = Me.Subject.Trim.ToUpper

        ' Check if this RMS is the destination
        If (objToAddress.RadioAddress = strSiteCallsign) Then
            ' END-POINT ADDRESSED MESSAGE
            If blnControl Then
                ProcessControlMessage(objToAddress, blnRadioOnly)
            ElseIf strUCSubject.Contains("/IPING/") Or IsTraceRoute(strUCSubject) Then
                blnDisplayPingMessage = False
                GeneratePingReply(False)
            Else
                GeneratePingReply(blnRadioOnly)
            End If
            GoTo PingSuccess

        End If

        ' This is an INTERMEDIATE NODE message 
        ' Check if a next RMS can be found with a queued routing flag.
        ' If one cannot be found, it will try to find a route for the address with no path information
        ' If that also fails, then it will reply that the message cannot be delivered.
        If objRouting Is Nothing Then
            Exception("[SavePingMessage] Trying to save " & strMessageType & " message but no routing object", False)
            RoutingLog("Trying to store " & strMessageType & " message but no routing object", False)
            ' Without a routing object the message is not stored, and this text goes back to the
            ' caller.
            Return "Trying to store " & strMessageType & " message but no routing object"
        Else

            ' In THEORY, we don't care what path the sender believes we should use to reach the
            ' destination.  Just by reply when the ping arrives at that RMS.  So, it is sufficient
            ' that we know if there is a route now from this RMS to the destination.
            ' We could actually be wrong itorder to conserve radio bandwidth. If there is enough mail, then
            ' this will cause a delay in processing a control message, but the PROBABILITY should
            ' at least intuatively be very low that the error of assuming there is a route 
            ' will have any relevance.
            Dim strDestinationRMS As String = objToAddress.RadioAddress
            ' Reachability is tested from this site to the recipient callsign under this message's
            ' AutoForward setting.
            If Not (objRouting.CanReachRMS(strSiteCallsign, strDestinationRMS, AutoForward)) Then

                ' There is no valid path for this message.  We can try changing the first hop,
                ' but that is not likely to result in a solution.  If there is no path, then
                ' so reporting.
                RoutingLog("There is no route to the destination RMS: " & strDestinationRMS, False)
                ReportEvent("NoRoute", MessageId, strDestinationRMS, "", strDestinationRMS, "There is no route to the destination RMS: " & strDestinationRMS)
                If OkToReply() Then
                    Dim strBody As String = "Your " & strMessageType & " message to " & strDestinationRMS & " could not be routed by the " &
                   strSiteCallsign & " RMS," & vbCr & "because there is no available route from " & strSiteCallsign & " to " & strDestinationRMS &
                   "." & vbCr & vbCr & "The ID of your message was " & GetBaseMid(MessageId) & vbCr &
                   "The message was sent by " & Sender.RadioAddress & " to " &
                   strDestinationRMS & " at " & FormatDate(dttMessageDate, True) & " UTC" & vbCr
                    ' blnDisplayPingMessage is still True on this path, so the notice is saved
                    ' with forced routing and radio-only.
                    GenerateMessageReply("Unable to route " & strMessageType & " message to " & strDestinationRMS, strBody, blnDisplayPingMessage, blnDisplayPingMessage)
                    If IsTraceRoute(strUCSubject) Then GenerateTracerouteReport(strBody)
                End If
                Return "There is no route to the destination RMS: " & strDestinationRMS
            End If

            ' If SOMETHING goes wrong in SaveRoutedMessageTo, it will set the variable strSaveResult to
            ' an explanation of the problem.  Otherwise, it will be set to "".
            RMSDestination = strDestinationRMS
            RoutingFlag = strHFOnlyFlag
            RoutingLog("Save " & strMessageType & " request sent by " & Sender.RadioAddress & " to " & strDestinationRMS, False)
            Dim strSaveResult As String = SaveRoutedMessageToRMS(objToAddress, strDestinationRMS, True)
            RMSDestination = ""
            Return strSaveResult
        End If

PingSuccess:
        ' Exit point if processed a ping message without error messages
        Return ""

    End Function

    ''' <summary>
    ''' Accepts commands only from a callsign that passes IsWDTcallsign. Each non-empty body line is
    ''' echoed into the results, dispatched on its first word, and may queue its own reply; a
    ''' summary of all lines is sent last. RADIOONLY and INTERNET lines change how later replies are
    ''' sent, so their position in the body matters.
    ''' </summary>
    Public Sub ProcessControlMessage(objToAddress As LocalAddress,
                                     blnMsgRadioOnly As Boolean)
        ' By default replies are auto-forwarded and not radio-only, until a RADIOONLY or INTERNET
        ' line changes them.
        Dim blnAutoForward As Boolean = True
        Dim blnRadioOnly As Boolean = False
        Dim sbResults As New StringBuilder
        ' Rejections are answered with forced routing and the default, not radio-only, setting.
        If Not Sender.IsCallsign Or Not IsWDTcallsign(Sender.RadioAddress) Then
            GenerateMessageReply("Invalid Control message", "Your Control message could not be processed" & vbCrLf & vbCrLf &
                                 "The subject of your message was """ & Subject & """" & vbCr &
                                 "The ID of your message was " & GetBaseMid(MessageId) & vbCr, True, blnRadioOnly)
            Exit Sub
        End If

        sbResults.AppendLine("---  Processing Control Message  ---")

        ' Emergency repair commands come here.
        Dim sr As New StringReader(Me.Body)
        Do
            Dim strFilePath As String
            Dim dttDate As DateTime
            Dim strReport As String
            Dim strLine As String = sr.ReadLine
            If strLine Is Nothing Then Exit Do
            strLine = strLine.Trim
            If strLine = "" Then Continue Do
            sbResults.AppendLine(strLine)
            ' Split on single spaces means two spaces between words leave an empty second item, so
            ' SEND  ROUTING reports an invalid argument.
            Dim strA() As String = strLine.Split(CChar(" "))
            If strA.Length <= 0 Then Continue Do
            Select Case strA(0)
                ' Both words clear the stored authenticated privilege rather than set it, and the
                ' line reports Success whether or not privileges were found.
                Case "AUTHENTICATE", "AUTHORIZE"
                    Dim objPriv As classRegistryPrivileges = GetRegistryPrivileges()
                    If objPriv IsNot Nothing Then
                        objPriv.blnAuthenticated = False
                        StoreRegistryPrivileges(objPriv)
                    End If
                    sbResults.AppendLine("  Success")
                Case "AUTOUPDATE"
                    ' Only sets the flag; no result line is added for this command.
                    blnForceAutoupdateCheck = True
                Case "SEND", "SHOW"
                    If strA.Length < 2 Then
                        sbResults.AppendLine("  Missing argument for Send command")
                        Continue Do
                    End If
                    Select Case strA(1)
                        Case "UNHANDLEDEXCEPTIONS", "UNHANDLEDEXCEPTION", "UNHANDLED"
                            ' An optional third word names a specific log file; without it, the
                            ' most recent one is attached.
                            If (strA.Length >= 3) Then
                                strFilePath = SpecificLogFile(strExceptionsDirectory, "Unhandled Exceptions", strA(2))
                            Else
                                strFilePath = MostRecentLogFile(strExceptionsDirectory, "Unhandled Exceptions")
                            End If
                            If strFilePath <> "" Then
                                strReport = GenerateMessageReply("Unhandled exceptions log from " & strSiteCallsign,
                                                                 "The unhandled exceptions log for " & strSiteCallsign & " is attached." & vbCr,
                                                                 blnAutoForward, blnRadioOnly, strFilePath)
                                sbResults.AppendLine("  " & strReport)
                            Else
                                sbResults.AppendLine("  Unable to locate unhandled exceptions log file")
                            End If

                        Case "EXCEPTIONS", "EXCEPTION"
                            If strA.Length >= 3 Then
                                strFilePath = SpecificLogFile(strExceptionsDirectory, "Exceptions", strA(2))
                            Else
                                strFilePath = MostRecentLogFile(strExceptionsDirectory, "Exceptions")
                            End If
                            If strFilePath <> "" Then
                                strReport = GenerateMessageReply("Exceptions log from " & strSiteCallsign,
                                                                 "The exceptions log for " & strSiteCallsign & " is attached." & vbCr,
                                                                 blnAutoForward, blnRadioOnly, strFilePath)
                                sbResults.AppendLine("  " & strReport)
                            Else
                                sbResults.AppendLine("  Unable to locate exceptions log file")
                            End If

                        Case "ROUTINGLOG", "ROUTING"
                            If strA.Length >= 3 Then
                                strFilePath = SpecificLogFile(strLogsDirectory, "Routing", strA(2))
                            Else
                                strFilePath = MostRecentLogFile(strLogsDirectory, "Routing")
                            End If
                            If strFilePath <> "" Then
                                strReport = GenerateMessageReply("Routing log from " & strSiteCallsign,
                                                                 "The routing log for " & strSiteCallsign & " is attached." & vbCr,
                                                                 blnAutoForward, blnRadioOnly, strFilePath)
                                sbResults.AppendLine("  " & strReport)
                            Else
                                sbResults.AppendLine("  Unable to locate routing log file")
                            End If

                        Case "TRIMODE", "TRIMODELOG"
                            If strA.Length >= 3 Then
                                strFilePath = SpecificLogFile(strTrimodeFolder & "Logs\", "RMS Trimode", strA(2))
                            Else
                                strFilePath = MostRecentLogFile(strTrimodeFolder & "Logs\", "RMS Trimode")
                            End If
                            If strFilePath <> "" Then
                                strReport = GenerateMessageReply("Trimode log from " & strSiteCallsign,
                                                                 "The Trimode log for " & strSiteCallsign & " is attached." & vbCr,
                                                                 blnAutoForward, blnRadioOnly, strFilePath)
                                sbResults.AppendLine("  " & strReport)
                            Else
                                sbResults.AppendLine("  Unable to locate Trimode log file")
                            End If

                        Case "PROPAGATIONMATRIX", "PROPAGATION"
                            ' The matrix file is attached from the data directory, with its write
                            ' time in UTC given in the text.
                            strFilePath = strDataDirectory & "PropagationMatrix.dat"
                            dttDate = File.GetLastWriteTime(strFilePath).ToUniversalTime
                            Dim strFileWrittenDate As String = dttDate.ToString("yyyy-MM-dd-HH:mm UTC")
                            strReport = GenerateMessageReply("Propagation Matrix from " & strSiteCallsign,
                                                             "The propagation matrix for " & strSiteCallsign & " is attached." & vbCrLf &
                                                             "The file was created " & strFileWrittenDate & vbCr,
                                                             blnAutoForward, blnRadioOnly, strFilePath)
                            sbResults.AppendLine("  " & strReport)

                        Case "MPSFILE", "MPS"
                            strFilePath = strDataDirectory & "MPS.txt"
                            dttDate = File.GetLastWriteTime(strFilePath).ToUniversalTime
                            Dim strFileWrittenDate As String = dttDate.ToString("yyyy-MM-dd-HH:mm UTC")
                            strReport = GenerateMessageReply("MPS file from " & strSiteCallsign,
                                                             "The MPS file for " & strSiteCallsign & " is attached." & vbCrLf &
                                                             "The file was created " & strFileWrittenDate & vbCr,
                                                             blnAutoForward, blnRadioOnly, strFilePath)
                            sbResults.AppendLine("  " & strReport)

                        Case "INIFILE", "INI", "RMSRELAYINI"
                            strReport = GenerateMessageReply("RMS Relay .ini file from " & strSiteCallsign,
                                                             "The RMS Relay .ini file for " & strSiteCallsign & " is attached." & vbCr,
                                                             blnAutoForward, blnRadioOnly, strExecutionDirectory & "RMS Relay.ini")
                            sbResults.AppendLine("  " & strReport)
                        Case "TRIMODEINI"
                            strReport = GenerateMessageReply("Trimode .ini file from " & strSiteCallsign,
                                                             "The Trimode .ini file for " & strSiteCallsign & " is attached." & vbCr,
                                                             blnAutoForward, blnRadioOnly, strTrimodeFolder & "RMS Trimode.ini")
                            sbResults.AppendLine("  " & strReport)

                        Case "PENDINGMESSAGES", "PENDING"
                            ' Send the list of pending radio messages for this RMS
                            Dim swPending As New StringBuilder
                            Dim intCount As Integer = 0
                            swPending.AppendLine("---  Pending radio messages ---")
                            Dim clPending As List(Of PendingMessageEntry) = objLocalDatabase.GetPendingOutboundMessagesList(False, True, False, False)
                            For Each objPending As PendingMessageEntry In clPending
                                ' Messages addressed to this site itself are left out of both the
                                ' pending list and the count.
                                If objPending.objMessage.RMSDestination = strSiteCallsign Then Continue For
                                intCount += 1
                                With objPending.objMessage
                                    swPending.AppendLine(.MessageIdRMS & " Sender = " &
                                                         .Sender.RadioAddress & "; To = " & .ToAddresses(0).ToString & "; Subject = " &
                                                         .Subject)
                                End With
                            Next
                            swPending.AppendLine(vbCrLf & "Report generated at " & Timestamp(False))
                            strReport = GenerateMessageReply("Pending radio messages at " & strSiteCallsign,
                                                             swPending.ToString & vbCr, blnAutoForward, blnRadioOnly)
                            sbResults.AppendLine("  Success.  Num messages = " & intCount.ToString & " " & strReport)

                        Case "HOLDING", "HOLDS", "HELDRMS", "HOLDINGRMS", "BUSYRMS"
                            Dim swReport As New StringBuilder
                            swReport.AppendLine("---  RMS Being Held ---")
                            ' Do-not-send and do-not-receive blocks are listed without delay and
                            ' failure figures, which only the other reasons carry.
                            Dim cllBlocked As List(Of RoutingLib.BlockClass) = UnreachableRMSList(True)
                            For Each objBlock As RoutingLib.BlockClass In cllBlocked
                                If objBlock.m_enmReason = RoutingLib.BlockReason.DoNotSendTo Or
                                 objBlock.m_enmReason = RoutingLib.BlockReason.DoNotReceiveFrom Then
                                    swReport.AppendLine("  " & objBlock.m_strItem &
                                                        ",  Reason = " & objBlock.m_enmReason.ToString)
                                Else
                                    swReport.AppendLine("  " & objBlock.m_strItem &
                                                        ",  Reason = " & objBlock.m_enmReason.ToString &
                                                        ",  Holding minutes = " & Format(objBlock.m_dblDelay, "0.0") &
                                                        ",  Failures = " & objBlock.m_intFailureCount.ToString)
                                End If
                            Next
                            swReport.AppendLine(vbCrLf & "---  Busy Frequencies ---")
                            Dim cll As List(Of RoutingLib.BlockClass) = BusyFrequencyList()
                            For Each objBlock As RoutingLib.BlockClass In cll
                                swReport.AppendLine("  " & objBlock.m_strItem &
                                                    ",  Delay = " & Format(objBlock.m_dblDelay, "0.0"))
                            Next
                            swReport.AppendLine(vbCrLf & "Report generated at " & Timestamp(False))
                            strReport = GenerateMessageReply("RMS being held at " & strSiteCallsign,
                                                             swReport.ToString & vbCr, blnAutoForward, blnRadioOnly)

                        Case "PING"
                            ' blnAutoForward is passed as the radio-message flag. By default, or
                            ' after RADIOONLY, the ping reply goes by radio; after a successful
                            ' INTERNET line it goes through SaveNewMessage.
                            GeneratePingReply(blnAutoForward)
                            sbResults.AppendLine("  Success")

                        Case Else
                            sbResults.AppendLine("  Invalid argument to Send: " & strA(1))
                    End Select

                Case "PING"
                    GeneratePingReply(blnAutoForward)
                    sbResults.AppendLine("  Success")

                Case "MAKE"
                    If strA.Length < 2 Then
                        sbResults.AppendLine("  Missing argument to Send: " & strLine)
                        Continue Do
                    End If
                    Select Case strA(1)
                        Case "PROPAGATIONMATRIX", "PROPAGATION"
                            ' Both arguments set the same flag, blnUpdatePropogationAndMPS.
                            blnUpdatePropogationAndMPS = True
                            sbResults.AppendLine("  Success")
                        Case "MPS"
                            blnUpdatePropogationAndMPS = True
                            sbResults.AppendLine("  Success")
                        Case Else
                            sbResults.AppendLine("  Invalid argument to Make: " & strA(1))
                    End Select

                ' TEMPBLOCK RMS1 2.5 blocks RMS1 until 2.5 hours from now. Any hold time
                ' containing a minus sign leaves the default DateTime, which is not in the future,
                ' so the command reports the block as released.
                Case "TEMPORARYBLOCK", "TEMPBLOCK"
                    If strA.Length < 3 Then
                        sbResults.AppendLine("Missing arguments to TEMPORARYBLOCK command")
                        Continue Do
                    End If
                    Dim strStation As String = strA(1).Trim.ToUpper
                    Dim strHoldTime As String = strA(2).Trim

                    ' If argument is a negative number, then turn off the temporary hold
                    Dim dttBlockUntil As DateTime
                    If Not strHoldTime.Contains("-") Then dttBlockUntil = DateTime.UtcNow.AddHours(ConvertStringToDouble(strHoldTime, ""))
                    SetTemporaryBlock(strStation, dttBlockUntil)
                    If dttBlockUntil > DateTime.UtcNow Then
                        sbResults.AppendLine("Block " & strStation & " until " & FormatStandardDate(dttBlockUntil))
                        objMessageTrace.Add(MessageId, "TempBlock", "Block " & strStation & " until " & FormatStandardDate(dttBlockUntil),
                                            strBaseCallsign, "", "", "", "", 0, 0)
                        RoutingLog("Block " & strStation & " until " & FormatStandardDate(dttBlockUntil), False)
                    Else
                        sbResults.AppendLine("Release temporary block on " & strStation)
                        objMessageTrace.Add(MessageId, "TempBlock", "Release temporary block on " & strStation,
                                            strBaseCallsign, "", "", "", "", 0, 0)
                        RoutingLog("Release temporary block on " & strStation, False)
                    End If

                Case "RADIOONLY", "RADIO"
                    ' From here on, later replies and the summary go radio-only with auto-forward.
                    blnAutoForward = True
                    blnRadioOnly = True
                    sbResults.AppendLine("  Reply will be sent radio-only")

                Case "INTERNET"
                    ' Internet replies are switched on only when Internet upload is available;
                    ' otherwise the settings are unchanged.
                    If UploadThroughInternet() Then
                        blnAutoForward = False
                        blnRadioOnly = False
                        sbResults.AppendLine("  Reply will be sent via the Internet.")
                    Else
                        sbResults.AppendLine("  Internet access is not available.  Reply will be sent via radio.")
                    End If

                Case "CONTROL"
                    ' The optional second word is the encoded argument, handed to
                    ' ProcessControlCommand with the sender's callsign.
                    strReport = ProcessControlCommand(Me.Sender.RadioAddress, If(strA.Length > 1, strA(1), ""))
                    sbResults.AppendLine("  " & strReport)

                Case Else
                    sbResults.AppendLine("  Unrecognized command: " & strA(0))
                    Continue Do
            End Select
        Loop
        sbResults.AppendLine("---  End of commands  ---")
        Dim strMessage As String = sbResults.ToString
        ' The summary is sent with whatever reply settings the last RADIOONLY or INTERNET line
        ' left.
        GenerateMessageReply("Results of commands sent to " & strSiteCallsign,
                     strMessage & vbCr,
                     blnAutoForward, blnRadioOnly)
    End Sub

    ''' <summary>
    ''' The argument is hex text, decoded to bytes and passed to Decrypt with a key name formed from
    ''' this site and the sender, for example RMS1_C1. The plaintext must hold at least five
    ''' |-separated fields: a timestamp, then the authenticated, manual-forward, auto-forward and
    ''' allow-CMS flags.
    ''' </summary>
    Private Function ProcessControlCommand(strSender As String, strArg As String) As String
        ' Process encrypted arguments received as a control command
        If (strArg Is Nothing) OrElse (strArg = "") Then Return "Missing argument"
        Dim bytBytes() As Byte = HexStringToByteArray(strArg)
        If bytBytes Is Nothing Then Return "Invalid argument - 1"
        Dim strAppCallsign As String = strSiteCallsign & "_" & strSender
        Dim strEncrypt As String = Decrypt(bytBytes, strAppCallsign)
        If strEncrypt Is Nothing Then Return "Invalid argument - 2"
        Dim strArgs() As String = strEncrypt.Split(CChar("|"))
        If strArgs.Count < 5 Then Return "Invalid argument - 3"
        Dim strTimeArg As String = strArgs(0)
        Dim dttArgDate As DateTime
        ' Any dots are turned into colons before parsing against yyyy-MM-dd-HH:mm:ss with en-US
        ' rules, so HH.mm.ss is accepted for the time.
        If Not DateTime.TryParseExact(strTimeArg.Replace("."c, ":"c), "yyyy-MM-dd-HH:mm:ss", New System.Globalization.CultureInfo("en-US"),
                               System.Globalization.DateTimeStyles.None, dttArgDate) Then Return "Command date is not valid: " & strTimeArg
        ' When the time between the command and the Relay check is outside of a 10 day period (plus or minus),
        ' then the command will not be executed.
        Dim dblDaysOff As Double = DateTime.UtcNow.Subtract(dttArgDate).TotalDays
        ' A negative difference means the command time lies in the future.
        If dblDaysOff < -5 Or dblDaysOff > 5 Then Return "Command date is not acceptable: " & strTimeArg

        Dim objPriv As classRegistryPrivileges = GetRegistryPrivileges()
        If objPriv Is Nothing Then objPriv = New classRegistryPrivileges
        objPriv.blnForcePrivileges = True
        objPriv.strCallsign = strSiteCallsign
        ' Convert.ToBoolean accepts True or False in any case. Other text throws FormatException,
        ' which this method does not catch.
        objPriv.blnAuthenticated = Convert.ToBoolean(strArgs(1))
        objPriv.blnManualForward = Convert.ToBoolean(strArgs(2))
        objPriv.blnAutoForward = Convert.ToBoolean(strArgs(3))
        objPriv.blnAllowCMS = Convert.ToBoolean(strArgs(4))
        ' Privileges are stored with forcing enabled under this site's callsign, then applied
        ' through SetForwardingPrivileges.
        StoreRegistryPrivileges(objPriv)
        SetForwardingPrivileges()
        Return "Success"

    End Function

    ''' <summary>
    ''' Removes the database record and the MIME file for the current MessageId.
    ''' </summary>
    Public Sub RemoveMessage()
        ' Called by SaveRoutedMessage and SaveRoutedMessageTo to remove the record of a message
        ' If EncodeMime fails.  The alternative is to re-create the mime file for the message.
        objLocalDatabase.RemoveMessage(MessageId, False)
        RoutingLog("Remove message " & MessageId, False)
        DeleteMimeFile(MessageId)
    End Sub

    ''' <summary>
    ''' Starts from routine and lets later checks override earlier ones. The denoter tests run in
    ''' the order R, P, M, O, Z and the first match wins, so a subject containing both R/ and Z/
    ''' stays routine.
    ''' </summary>
    Private Sub SetMessagePrecedence()
        ' Set the message precedence based on the subject line.
        ' Look for Z/, O/, P/, R/ anywhere in the subject.

        Dim strSubject As String = CleanSpaces(Me.Subject).ToUpper

        ' Default
        Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        If Sender.RadioAddress.ToUpper = "SERVICE" Then Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        If Sender.RadioAddress.ToUpper = "SYSTEM" Then Precedence = LocalDatabase.MessagePrecedence.enmRoutine

        ' Special combinations where we always use routine messages for non-radio at all times.
        ' CMS always delivers with the lowest priority.
        Dim strTopWord As String = If(ToAddresses.Length > 0, ToAddresses(0).ToUpper, "")
        ' And binds tighter than Or, so only the SYSTEM address also requires the subject OPTIONS.
        If strTopWord = "INQUIRY" Or strTopWord = "OPTIONS" Or strTopWord = "QTH" Or strTopWord = "SYSTEM" And Me.Subject.ToUpper = "OPTIONS" Then
            Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        End If

        ' A user stats request is also routine
        If strSubject.StartsWith("USER STATS AT") Then Precedence = LocalDatabase.MessagePrecedence.enmRoutine

        ' Look for the denoters.
        If (strSubject.Contains(" R/") Or strSubject.StartsWith("R/")) Then
            Precedence = LocalDatabase.MessagePrecedence.enmRoutine
        ElseIf (strSubject.Contains(" P/") Or strSubject.StartsWith("P/")) Then
            Precedence = LocalDatabase.MessagePrecedence.enmPriority
        ElseIf (strSubject.Contains(" M/") Or strSubject.StartsWith("M/")) Then
            Precedence = LocalDatabase.MessagePrecedence.enmMarsGram
        ElseIf (strSubject.Contains(" O/") Or strSubject.StartsWith("O/")) Then
            Precedence = LocalDatabase.MessagePrecedence.enmImmediate
        ElseIf (strSubject.Contains(" Z/") Or strSubject.StartsWith("Z/")) Then
            Precedence = LocalDatabase.MessagePrecedence.enmFlash
        End If
    End Sub

    ''' <summary>
    ''' Like CcAddresses, this builds a new zero-based array on each read, empty but never Nothing
    ''' when there are no To addresses.
    ''' </summary>
    Public ReadOnly Property ToAddresses As String()
        Get
            If cllToAddresses.Count > 0 Then
                ReDim ToAddresses(cllToAddresses.Count - 1)
                For intIndex = 1 To cllToAddresses.Count
                    ToAddresses(intIndex - 1) = DirectCast(cllToAddresses(intIndex), LocalAddress).RadioAddress
                Next
            Else
                ReDim ToAddresses(-1)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Packs only when the array is empty. The one-element array made by the constructor does not
    ''' count as empty here, unlike in CompressedSize.
    ''' </summary>
    Public ReadOnly Property UncompressedSize As Integer
        Get
            If bytUncompressed.Length = 0 Then PackB2Message()
            Return bytUncompressed.Length
        End Get
    End Property

    ''' <summary>
    ''' The getter returns an ID that already names an RMS unchanged; otherwise it builds the ID
    ''' from the fields, so ABC with destination RMS1 and flag F gives ABC@RMS1@F. The setter
    ''' ignores empty input and splits a value back into RMSDestination, RoutingFlag and the base
    ''' MessageId.
    ''' </summary>
    Public Property MessageIdRMS As String
        Get
            ' the flag returned is "", "SMTP", HF-ONLY,
            If (MessageId Is Nothing) OrElse (MessageId = "") Then Return ""
            If GetMidRMS(MessageId) <> "" Then Return MessageId
            If RMSDestination <> "" Then
                MessageIdRMS = MessageId & "@" & RMSDestination
                If RoutingFlag <> "" Then MessageIdRMS &= "@" & RoutingFlag
            Else
                MessageIdRMS = MessageId
            End If
        End Get
        Set(value As String)
            If (value Is Nothing) OrElse (value = "") Then Return
            Me.RMSDestination = GetMidRMS(value)
            Me.RoutingFlag = GetMidForwarding(value)
            Me.MessageId = GetBaseMid(value)
        End Set
    End Property

    ''' <summary>
    ''' Rewrites the X-RMS-Path value in a stored MIME file with MakeRMStrace, then requests a queue
    ''' scan. Returns True when the file has no path line, and False when the file cannot be read or
    ''' written or the line has no CR after it.
    ''' </summary>
    Public Shared Function ResetPath(strMessageID As String) As Boolean
        ' Reset the path for a message that has already been delivered
        ' This is needed for traceroute message used more than once.
        If (strMessageID Is Nothing) OrElse (strMessageID = "") Then Return False
        Dim strFileName As String = strExecutionDirectory & "Messages\" & strMessageID & ".mime"
        Dim strMime As String
        Try
            strMime = File.ReadAllText(strFileName)
        Catch
            Exception("[ResetPath] " & Err.Description, False)
            Return False
        End Try
        Dim intSearch As Integer = strMime.IndexOf("X-RMS-Path:")
        If intSearch < 0 Then Return True
        Dim intPathEnd As Integer = strMime.IndexOf(vbCr, intSearch)
        If intPathEnd <= intSearch Then Return False
        ' intSearch + 12 keeps the 11-character X-RMS-Path: label and the space after it. The new
        ' path replaces everything up to the next CR, which is kept.
        Dim strNew As String = strMime.Substring(0, intSearch + 12)
        strNew &= MakeRMStrace()
        strNew &= strMime.Substring(intPathEnd)
        Try
            File.Delete(strFileName)
            File.WriteAllText(strFileName, strNew)
        Catch ex As Exception
            Return False
        End Try
        ForceMessageQueueScan()
        Return True
    End Function

#Region "Private Type of sender/receiver checks"

    ''' <summary>
    ''' True as soon as any To or Cc address is a held-local callsign.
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

    ''' <summary>
    ''' Only callsigns that are held locally count, so non-callsign addresses are never local.
    ''' </summary>
    Private Function IsLocalAddress(objAddress As LocalAddress) As Boolean
        If (objAddress.IsCallsign AndAlso HoldUserLocally(objAddress.RadioAddress)) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Any address whose IsCallsign is False counts as SMTP here.
    ''' </summary>
    Private Function IsSMTPAddress(objAddress As LocalAddress) As Boolean
        If Not objAddress.IsCallsign Then Return True
        Return False
    End Function

#End Region

End Class
