Option Compare Text

Imports System.Text
Imports System.Threading

Public Class POP3Session

    ''' <summary>
    ''' Session phases; Protocol dispatches on these, and the phase only moves forward, from
    ''' Authorization to Transaction after a good password and to Update on QUIT.
    ''' </summary>
    Private Enum SessionState
        Authorization = 0
        Transaction = 1
        Update = 2
    End Enum

#Region " Variables "

    ''' <summary>
    ''' Bare success and failure replies for commands that need no text; every reply sent must end
    ''' in CRLF, because the mail program reads line by line.
    ''' </summary>
    Private Const ReplyOK As String = "+OK " & vbCrLf
    Private Const ReplyERR As String = "-ERR " & vbCrLf

    ''' <summary>
    ''' When set, commands, replies and the pending-message list are written to the POP log;
    ''' password parameters are masked before logging.
    ''' </summary>
    Private blnPopTrace As Boolean = True
    ''' <summary>
    ''' Set by QUIT so that DataIn closes the connection only after the final reply has gone out.
    ''' </summary>
    Private blnDisconnectAfterResponse As Boolean = False

    Public ConnectionId As String
    Public AuthorizedUser As String
    Public Timestamp As Date = Now

    Private objPOP3Port As POP3Port

    Private dttSessionStart As Date                 ' 5 minutes from now again.. keep it from a timeout 
    Private WithEvents tmrSessionTimer As System.Timers.Timer

    ''' <summary>
    ''' These arrays run parallel to dicOutboundMessages. Entry n-1 belongs to message number n as
    ''' the client sees it. They are sized only after login, in GetPendingOutboundMessages.
    ''' </summary>
    Private blnDeleteFlags() As Boolean
    Private blnDeliveredFlags() As Boolean
    Private objMimeFileStream As System.IO.FileStream
    Private POP3State As SessionState

    Private strCommand As String
    Private strCommandBuffer As String
    Private strParameter As String
    Private strAccountName As String
    Private strPassword As String
    Private strClientIP As String
    Private intNumberOfMimeFiles, intTotalBytes As Integer

    ''' <summary>
    ''' Pending messages keyed by message id. The client's 1-based message numbers are positions in
    ''' this dictionary's enumeration order, which ElementAt walks.
    ''' </summary>
    Private dicOutboundMessages As New Dictionary(Of String, LocalMessage)
    ''' <summary>
    ''' Account list passed to the database query; it holds only the logged-in account.
    ''' </summary>
    Private aryUsersHandled As New ArrayList

#End Region

#Region " Init "

    ''' <summary>
    ''' ConnectionId is the key used on every send and disconnect through the owning port, and
    ''' strClientIP is later checked at PASS time.
    ''' </summary>
    Public Sub New(parent As POP3Port, strNewConnectionId As String, strConnectingIP As String)

        MyBase.New()

        objPOP3Port = parent
        ConnectionId = strNewConnectionId
        strClientIP = strConnectingIP

        dttSessionStart = Now.AddMinutes(5)             ' 5 minutes from now..

        tmrSessionTimer = New System.Timers.Timer
        AddHandler tmrSessionTimer.Elapsed, AddressOf OnSessionTimer
        tmrSessionTimer.Enabled = False
        ' The idle check runs once a minute, so a silent client is dropped somewhere between five
        ' and six minutes after its last data.
        tmrSessionTimer.Interval = 60000                ' 1 minute timer
        tmrSessionTimer.AutoReset = True
        tmrSessionTimer.Start()

    End Sub

    ''' <summary>
    ''' Each timer step is wrapped on its own, so a failure in Stop cannot prevent Dispose or the
    ''' release of the reference.
    ''' </summary>
    Public Sub Close()
        Try
            tmrSessionTimer.Stop()
        Catch
        End Try
        Try
            tmrSessionTimer.Dispose()
        Catch
        End Try
        tmrSessionTimer = Nothing
    End Sub

    Public ReadOnly Property ClientIP As String
        Get
            Return strClientIP
        End Get
    End Property

#End Region

#Region " Events "

    ''' <summary>
    ''' Entry point for every chunk of received text. Protocol either builds a complete reply or
    ''' returns "" while a command is still incomplete. Only a non-empty reply is sent.
    ''' </summary>
    Public Sub DataIn(ByVal strText As String)

        dttSessionStart = Now.AddMinutes(5)                                     ' 5 minutes from now again.. keep it from a timeout

        Dim strData As String = Protocol(strText)

        If strData <> "" Then
            objPOP3Port.DataToSend(strData, ConnectionId)
            If blnPopTrace = True Then Globals.PopLog("Out: " & strData)
        End If

        ' Runs after the reply is queued, so the client receives +OK to QUIT before the link
        ' drops.
        If blnDisconnectAfterResponse = True Then
            blnDisconnectAfterResponse = False
            objPOP3Port.Disconnect(ConnectionId)
        End If

    End Sub

#End Region

#Region " Timer Events "

    ''' <summary>
    ''' Disconnects once the deadline that DataIn keeps pushing forward has passed. For example, if
    ''' data last arrived at 10:00, the deadline is 10:05, and the first tick after that closes the
    ''' session.
    ''' </summary>
    Private Sub OnSessionTimer(s As Object, e As System.Timers.ElapsedEventArgs)

        If dttSessionStart < Now Then                                           ' Has the idle Timeout period expired?  Its been 1 minute since we reset the timer!
            Try
                tmrSessionTimer.Stop()                                          ' Terminate the idle timer
            Catch
            End Try

            Try
                tmrSessionTimer.Dispose()
            Catch
            End Try

            Try
                objPOP3Port.Disconnect(ConnectionId)
            Catch
            End Try
        End If

    End Sub

#End Region

#Region " Application Protocol "

    ''' <summary>
    ''' Collects fragments until a chunk ends in CRLF. It then splits the command into a
    ''' four-character verb and a trimmed parameter, and answers according to the session phase. It
    ''' returns "" when nothing should be sent.
    ''' </summary>
    Private Function Protocol(ByVal strInputStream As String) As String

        ' Manage incoming raw byte stream.. 
        ' Try to extract fully formed incoming commands.
        Select Case strInputStream
            ' The port passes this marker text when a client connects. Under Option Compare Text
            ' the match ignores case. The greeting resets the buffer and the phase.
            Case "NewConnection"
                Globals.PopLog("POP connection received from " & strClientIP)
                strCommandBuffer = ""
                POP3State = SessionState.Authorization
                Return ReplyOK
        End Select

        ' Only a chunk that ends in CRLF completes a command. Earlier fragments are prefixed, so
        ' "RE" followed by "TR 1" plus CRLF becomes "RETR 1".
        If Strings.Right(strInputStream, 2) = vbCrLf Then
            strInputStream = strCommandBuffer & strInputStream

            strCommand = Strings.Left(strInputStream, 4).ToUpper.Trim
            strCommandBuffer = ""
            ' For "RETR 3" plus CRLF, the length is 8 and Mid(5, 2) gives " 3", which trims to
            ' "3". For "QUIT" plus CRLF, the length is 6 and the parameter is "". Three-letter
            ' verbs such as TOP give "TOP" after trimming.
            strParameter = Trim(Strings.Mid(strInputStream, 5, Math.Max(0, strInputStream.Length - 6)))
        Else
            ' No newline character yet, we must not yet have all of the command.. save for later
            strCommandBuffer = strCommandBuffer & strInputStream
            ' A client that keeps sending without a line end is disconnected once more than
            ' 1,048,576 characters are buffered.
            If strCommandBuffer.Length > 1048576 Then   ' 1Meg 
                objPOP3Port.Disconnect(ConnectionId)
            End If
            Return ""
        End If

        If blnPopTrace = True Then
            Dim cleanParams As String = strParameter
            Select Case strCommand
                Case "PASS", "AUTH", "APOP"
                    cleanParams = "[authentication data omitted]"
            End Select
            PopLog("[" & POP3State.ToString() & "] " & strCommand & " (" & cleanParams & ")")
        End If

        ' We have the entire command.
        Select Case POP3State
            Case SessionState.Authorization                 ' Connected, no valid USER/PW given yet.

                Select Case strCommand

                    Case "USER"
                        ' The account is kept cleaned and in upper case. ImapFixUsername is
                        ' applied to it only for the lockout and database calls, while the
                        ' unconverted form becomes AuthorizedUser.
                        strAccountName = Globals.CleanEmailAddress(strParameter.ToUpper())
                        Return ReplyOK

                    Case "PASS"
                        strPassword = strParameter.Trim

                        If IsValidEmailIP(strClientIP) Then
                            ' The lockout is checked before the password is tested, so a locked
                            ' account and address get the wait message even with a correct
                            ' password.
                            Dim minutesLeft As Integer = MailAccessControl.GetLockoutMinutesRemaining(ImapFixUsername(strAccountName), strClientIP)
                            If minutesLeft > 0 Then
                                Return "-ERR Too many failed login attempts, try again in " & minutesLeft.ToString() & " minute(s)" & vbCrLf
                            End If

                            ' Successes and failures are both recorded for the account and address
                            ' pair, which is what the lockout count above reads.
                            If objLocalDatabase.IsValidEmailAccount(ImapFixUsername(strAccountName), strPassword) Then
                                MailAccessControl.RecordSuccessfulLogin(ImapFixUsername(strAccountName), strClientIP)

                                AuthorizedUser = strAccountName                 ' Valid mailbox
                                POP3State = SessionState.Transaction
                                EmailLog("POP3 link from " & strAccountName & " at " & TimestampEx(False), False)
                                queSMTPDisplay.Enqueue("GPOP3 link from " & strAccountName & " at " & TimestampEx(False))
                                ' The mailbox is captured once at login. Messages that arrive
                                ' later in the session are not seen by STAT, LIST or RETR.
                                GetPendingOutboundMessages(strAccountName)
                                Return ReplyOK
                            Else
                                MailAccessControl.RecordFailedLogin(ImapFixUsername(strAccountName), strClientIP)
                                Return "-ERR Authentication failed" & vbCrLf
                            End If
                        Else
                            Return "-ERR Invalid connecting IP address" & vbCrLf
                        End If

                    Case "QUIT"
                        ' QUIT before login only closes the connection; no message state exists
                        ' yet.
                        blnDisconnectAfterResponse = True
                        Return ReplyOK

                    Case Else
                        ' Invalid command for this state
                        Return ReplyERR
                End Select

            Case SessionState.Transaction                       ' Has valid USER/PW given.
                Select Case strCommand
                    Case "STAT"
                        Return StatResponse()
                    Case "LIST"
                        Return ListResponse(strParameter)
                    Case "RETR"
                        Return RetrieveMessage(strParameter)
                    Case "DELE"
                        Return DeleteMessage(strParameter)
                    Case "NOOP"
                        Return ReplyOK
                    Case "RSET"
                        Return ResetMessages()
                    Case "UIDL"
                        Return UidlResponse(strParameter)
                    Case "QUIT"
                        ' Entering Update makes any later input produce no reply. DeleteMimeFiles
                        ' applies the deletions and deliveries gathered during the session, and
                        ' its reply is the last one sent.
                        POP3State = SessionState.Update
                        blnDisconnectAfterResponse = True
                        Return DeleteMimeFiles()
                    Case "TOP"
                        Return TopResponse(strParameter)
                    Case Else
                        ' Invalid command for this state
                        Return ReplyERR
                End Select

            ' Nothing is answered after QUIT, because the connection is already being closed.
            Case SessionState.Update
                Return ""
            Case Else
                Return ReplyERR
        End Select

    End Function

#End Region

#Region " POP3 Support Methods "

    ''' <summary>
    ''' Rebuilds the session's message list for one account. It sums the prepared sizes for STAT and
    ''' LIST and creates fresh delete and delivered flags, one pair per message.
    ''' </summary>
    Private Sub GetPendingOutboundMessages(strAccount As String)
        ' A cut down version of ScanOutboundMessages()
        Dim intCount As Integer

        intTotalBytes = 0
        dicOutboundMessages.Clear()
        aryUsersHandled.Clear()
        aryUsersHandled.Add(ImapFixUsername(strAccount))

        Dim sl As SortedList = objLocalDatabase.GetPendingMessageIdList(aryUsersHandled, True)

        For Each strMessageId As String In sl.Values

            ' The id list may repeat an id; only its first occurrence is numbered.
            If dicOutboundMessages.ContainsKey(strMessageId) Then Continue For

            Dim objMessage As New LocalMessage

            If objMessage.GetMessage(strMessageId) Then
                dicOutboundMessages.Add(strMessageId, objMessage)
                intTotalBytes += GetPOP3MessageSize(objMessage)
            Else
                ' An id whose message cannot be loaded is removed from the database rather than
                ' offered to the client.
                objLocalDatabase.RemoveMessage(strMessageId, False)
            End If
        Next

        intNumberOfMimeFiles = dicOutboundMessages.Count
        ' With zero messages this gives arrays of length zero, so UBound is -1 and every index
        ' check below rejects all numbers.
        ReDim blnDeleteFlags(intNumberOfMimeFiles - 1)
        ReDim blnDeliveredFlags(intNumberOfMimeFiles - 1)

        For intCount = 0 To intNumberOfMimeFiles - 1
            blnDeleteFlags(intCount) = False
            blnDeliveredFlags(intCount) = False
        Next

        If blnPopTrace = True Then
            PopLog("User: " & strAccount & " has " & intNumberOfMimeFiles.ToString & " messages pending.")
            For intCount = 0 To intNumberOfMimeFiles - 1
                PopLog("  " & Format(intCount + 1, "00") & "  " & dicOutboundMessages.ElementAt(intCount).Key)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The count and byte total come from login time. Messages marked with DELE are still included.
    ''' </summary>
    Private Function StatResponse() As String
        Return "+OK " & intNumberOfMimeFiles & " " & intTotalBytes & vbCrLf
    End Function

    ''' <summary>
    ''' Sizes are recomputed from the prepared text each time, so they agree with the octet count
    ''' that RETR reports. For two messages of 1200 and 800 bytes the reply is "+OK 2 2000", then "1
    ''' 1200", then "2 800", then ".".
    ''' </summary>
    Private Function ListResponse(strMessageIndex As String) As String
        Dim intMessageIndex As Integer                                  ' listing of specific message requested
        Dim intCount As Integer = 0

        If strMessageIndex = "" Then                                    ' List all messages 
            ListResponse = "+OK " & intNumberOfMimeFiles & " " & intTotalBytes & vbCrLf
            If intNumberOfMimeFiles > 0 Then
                For Each kvp As KeyValuePair(Of String, LocalMessage) In dicOutboundMessages
                    intCount += 1
                    ListResponse &= intCount & " " & GetPOP3MessageSize(kvp.Value) & vbCrLf
                Next
            End If
            ListResponse &= "." & vbCrLf
        Else
            intMessageIndex = CInt(strMessageIndex)
            If (intMessageIndex > 0) And (intMessageIndex <= intNumberOfMimeFiles) Then
                ListResponse = "+OK " & intMessageIndex & " " & GetPOP3MessageSize(dicOutboundMessages.ElementAt(intMessageIndex - 1).Value) & vbCrLf
            Else
                ListResponse = "-ERR no such message" & vbCrLf
            End If
        End If

    End Function

    ''' <summary>
    ''' The unique id for each message is its message id, so the same message keeps the same UIDL
    ''' across sessions while it remains pending.
    ''' </summary>
    Private Function UidlResponse(strMessageIndex As String) As String
        Dim intMessageIndex As Integer
        Dim intCount As Integer = 0
        Dim strResult As String

        If strMessageIndex = "" Then
            ' List all messages
            UidlResponse = ReplyOK
            ' An empty mailbox yields a bare +OK followed by the terminating "." line.
            If intNumberOfMimeFiles = 0 Then
                UidlResponse = "+OK" & vbCrLf & "." & vbCrLf
            Else
                For Each kvp As KeyValuePair(Of String, LocalMessage) In dicOutboundMessages
                    intCount += 1
                    strResult = kvp.Key
                    UidlResponse &= intCount & " " & strResult & vbCrLf
                Next
                UidlResponse &= "." & vbCrLf
            End If
        Else
            ' Listing of specific message requested..
            intMessageIndex = CInt(strMessageIndex)
            If intMessageIndex > 0 And intMessageIndex <= intNumberOfMimeFiles Then
                strResult = dicOutboundMessages.ElementAt(intMessageIndex - 1).Key
                UidlResponse = "+OK " & intMessageIndex & " " & strResult & vbCrLf
            Else
                UidlResponse = "-ERR no such message" & vbCrLf
            End If
        End If

    End Function

    ''' <summary>
    ''' Only marks the message; removal happens in DeleteMimeFiles on QUIT. A second DELE of the
    ''' same number is refused.
    ''' </summary>
    Private Function DeleteMessage(ByVal sParam As String) As String

        If sParam <> "" Then
            Dim intMessageIndex As Integer = CInt(sParam)

            ' With three messages UBound is 2, so numbers 1 to 3 pass this check.
            If (intMessageIndex > 0) And (intMessageIndex <= UBound(blnDeleteFlags) + 1) Then
                If blnDeleteFlags(intMessageIndex - 1) = False Then                                             ' Not previously deleted..
                    blnDeleteFlags(intMessageIndex - 1) = True
                    Return ("+OK message " & intMessageIndex & " marked for deletion" & vbCrLf)
                Else                                                                                            ' Already deleted
                    Return ("-ERR message " & intMessageIndex & " already deleted" & vbCrLf)
                End If
            End If

        End If

        Return "-ERR no such message" & vbCrLf

    End Function

    ''' <summary>
    ''' Clears both the delete and delivered marks, so after RSET a QUIT neither removes nor marks
    ''' any message from this session.
    ''' </summary>
    Private Function ResetMessages() As String
        Dim intCount As Integer

        For intCount = 1 To UBound(blnDeleteFlags) + 1
            blnDeleteFlags(intCount - 1) = False
            blnDeliveredFlags(intCount - 1) = False
        Next intCount
        Return "+OK maildrop has " & 1 + UBound(blnDeleteFlags) & " messages" & vbCrLf
    End Function

    ''' <summary>
    ''' Called on QUIT to commit the session. A deletion mark takes priority, so a message that was
    ''' retrieved and then deleted is removed, not recorded as delivered. Unmarked messages stay
    ''' pending.
    ''' </summary>
    Public Function DeleteMimeFiles() As String
        Dim iMessageCount As Integer

        If intNumberOfMimeFiles <= 0 Then
            Return "+OK" & vbCrLf
        End If

        For iMessageCount = 1 To intNumberOfMimeFiles                                   ' Mail program has issued DELE message for this file..
            Dim objMessage As LocalMessage = dicOutboundMessages.ElementAt(iMessageCount - 1).Value

            If blnDeleteFlags(iMessageCount - 1) = True Then
                objLocalDatabase.RemoveMessage(objMessage.MessageId, False)
                PopLog("Delete message: " & objMessage.MessageId)
            ElseIf blnDeliveredFlags(iMessageCount - 1) Then
                objLocalDatabase.Delivered(objMessage.MessageId, strAccountName, ImapFixUsername(strAccountName), MessageDeliveryMethod.Email, False, "", "")
                PopLog("Mark message delivered: " & objMessage.MessageId)
            End If
        Next iMessageCount

        Return "+OK" & vbCrLf

    End Function

    ''' <summary>
    ''' Refuses numbers outside 1 to count and messages already marked deleted. On success it marks
    ''' the message delivered, to be applied at QUIT.
    ''' </summary>
    Public Function RetrieveMessage(strMessageNumber As String) As String

        Dim iCurrentMessage As Integer
        Dim strResponse As String

        If (strMessageNumber = "") Then Return ("-ERR no such message" & vbCrLf)

        iCurrentMessage = CInt(strMessageNumber)

        ' Does the message exist?
        If iCurrentMessage <= 0 Or iCurrentMessage > intNumberOfMimeFiles OrElse blnDeleteFlags(iCurrentMessage - 1) = True Then
            Return "-ERR no messages" & vbCrLf
        End If

        Dim objMessage As LocalMessage = dicOutboundMessages.ElementAt(iCurrentMessage - 1).Value
        strResponse = PreparePOP3Message(objMessage)
        ' The octet count is taken before dot-stuffing, so it matches the size that LIST reports
        ' for the same message.
        Dim intByteCount As Integer = System.Text.Encoding.ASCII.GetByteCount(strResponse)
        ' Dot-stuffing: a line that begins with "." gains a second dot, so it cannot be read as
        ' the terminating line.
        strResponse = Replace(strResponse, vbCrLf & ".", vbCrLf & "..")

        ' Delivery is only recorded in memory; without a later QUIT the database is not updated.
        blnDeliveredFlags(iCurrentMessage - 1) = True
        PopLog("Retrieve message: " & objMessage.MessageId)
        Return ("+OK " & intByteCount & " octets" & vbCrLf & strResponse & "." & vbCrLf)

    End Function

    ''' <summary>
    ''' Size in ASCII bytes of the exact text RETR would send before dot-stuffing.
    ''' </summary>
    Private Function GetPOP3MessageSize(objMessage As LocalMessage) As Integer

        Return System.Text.Encoding.ASCII.GetByteCount(PreparePOP3Message(objMessage))

    End Function

    ''' <summary>
    ''' Every size and every transmission goes through this preparation, so any change here alters
    ''' the LIST and STAT figures as well.
    ''' </summary>
    Private Function PreparePOP3Message(objMessage As LocalMessage) As String

        ' Removes every "smtp:" prefix in either case, from anywhere in the text including the
        ' body.
        Dim strMessage As String = objMessage.Mime.Replace("smtp:", "").Replace("SMTP:", "")
        strMessage = PopAddressFix("From", strMessage)
        strMessage = PopAddressFix("Reply-To", strMessage)
        strMessage = RemoveDuplicateMimeVersionHeaders(strMessage)

        ' Ensures a final CRLF so that the terminating "." that callers append starts on its own
        ' line.
        If Not strMessage.EndsWith(vbCrLf, StringComparison.Ordinal) Then strMessage &= vbCrLf

        Return strMessage

    End Function

    Private Function RemoveDuplicateMimeVersionHeaders(strMessage As String) As String
        ' Some mail clients (I believe Outlook 2016/2019) will not display attachments or even body content if the Mime-Version header occurs more than once.
        ' (Yeah, stupid, I know, but can't do much about that except try to clean up whatever generated that formatting.)
        ' Assuming that strMessage is a complete Mime document including all transport info etc.
        ' This function extracts the header area, looks for the header and body separated by \r\n\r\n
        ' In the header area, it splits the lines sequentially by crlf and identifies the occurrence of the Mime-Version header
        ' and whether that is occurring more than once.  If more than once then the first occurrence is included into the output
        ' produced and all repeated occurrences are dropped.

        Dim sep As Integer = strMessage.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
        If sep < 0 Then Return strMessage ' no usable separator
        Dim head As String = strMessage.Substring(0, sep)
        Dim body As String = strMessage.Substring(sep + 4)

        Dim lines As String() = head.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim output As New StringBuilder
        Dim keptOne As Boolean = False

        ' For a header of "MIME-Version: 1.0", "Subject: x", "MIME-Version: 1.0", the first and
        ' second lines are kept and the third is dropped. The check is case-insensitive.
        For Each line As String In lines

            If line.StartsWith("MIME-Version:", StringComparison.OrdinalIgnoreCase) Then
                If keptOne Then
                    Continue For
                End If
                keptOne = True
            End If

            output.Append(line & vbCrLf)
        Next

        ' Each kept line already ends in CRLF, so the extra CRLF recreates the blank separator
        ' line before the unchanged body.
        Return output.ToString() & vbCrLf & body

    End Function

    ''' <summary>
    ''' Finds the first "Field: " anywhere in the text and reads the value up to the end of its
    ''' line. If that value is non-empty and has no "@", the fixed domain is appended.
    ''' </summary>
    Private Function PopAddressFix(strField As String, strOldMessage As String) As String

        Dim sStartPosition, i As Integer
        Dim strTemp As String

        'RULE:  On the receive side, if the Domain Name is missing, we assume that the sender meant to use the internal winlink address of @winlink.org

        sStartPosition = strOldMessage.IndexOf(strField & ": ", StringComparison.OrdinalIgnoreCase)                     ' Locate the From: Header

        If sStartPosition < 0 Then Return strOldMessage                                                                 ' Return if "From: " Header not found in message

        ' Skips past the field name plus the colon and space, so the index points at the first
        ' character of the value.
        sStartPosition += strField.Length + 2                                                                           ' Account for just how many characters are in "From: "

        i = sStartPosition
        ' Stops at CR, at LF or at the end of the text, so a header on the last line without a
        ' line end is still read.
        Do While (i < strOldMessage.Length) AndAlso strOldMessage(i) <> vbCr AndAlso strOldMessage(i) <> vbLf
            i += 1                                                                                                      ' Look for end of line, increment i each time
        Loop
        strTemp = strOldMessage.Substring(sStartPosition, i - sStartPosition)                                           ' Extract original from header

        ' A header that already holds an address with a domain, or an empty value, is left
        ' untouched.
        If (strTemp = "") Or (strTemp.Contains("@")) Then                                                               ' Empty or already has a domain.. leave as is
            Return strOldMessage
        End If

        strTemp &= ("@winlink.org")

        ' For "From: AB1CD" followed by CRLF, the value "AB1CD" becomes AB1CD plus the domain, and
        ' the CRLF and everything after it are kept from index i onward.
        Return strOldMessage.Substring(0, sStartPosition) & strTemp & strOldMessage.Substring(i)

    End Function

    ''' <summary>
    ''' Returns the full header and its blank line, followed by up to n body lines, taken from the
    ''' same prepared and dot-stuffed text as RETR. It does not mark the message delivered.
    ''' </summary>
    Public Function TopResponse(strMessageIndex As String) As String

        ' Many modern email clients using this method (Betterbird, Mailspring, Outlook)
        ' Syntax: TOP msgno n - return the top x lines from the message with msgid msgid

        Dim intCurrentMessage, intBodyLines As Integer
        Dim strResponse As String

        Try
            If (strMessageIndex <> "") Then

                ' "2 3" gives message 2 and three body lines. With only "2", the line count stays
                ' 0 and just the header is sent.
                Dim vSplit = (strMessageIndex.Split(CChar(" ")))    ' Split this into message number, blank row, body lines to retrieve.
                intCurrentMessage = CInt(vSplit(0))
                intBodyLines = 0
                If (vSplit.Length > 1) Then
                    intBodyLines = CInt(vSplit(1))                  ' What if client only issues "Top msgno" without body lines?
                End If
                ' With an empty mailbox any TOP gets this reply, before the message number is
                ' checked.
                If intNumberOfMimeFiles = 0 Then
                    Return "-ERR no messages" & vbCrLf
                End If

                ' A message marked deleted, or a number out of range, falls through to the "no
                ' such message" reply at the end.
                If intCurrentMessage > 0 And intCurrentMessage <= 1 + UBound(blnDeleteFlags) Then
                    If blnDeleteFlags(intCurrentMessage - 1) = False Then                                       ' Do not include in list if "Marked for deletion"
                        Dim objMessage As LocalMessage = dicOutboundMessages.ElementAt(intCurrentMessage - 1).Value
                        strResponse = PreparePOP3Message(objMessage)
                        strResponse = Replace(strResponse, vbCrLf & ".", vbCrLf & "..")

                        ' The index of the first blank line plus 4 places the cut just after the
                        ' separator, so the header part includes the blank line.
                        Dim intEndOfHeader As Integer = 4 + strResponse.IndexOf(vbCrLf & vbCrLf)                ' Search for the end of the header row + blank line
                        Dim strHeader As String, strRows As String
                        strHeader = strResponse.Substring(0, intEndOfHeader)                                    ' Split message into header and body
                        strResponse = strResponse.Substring(intEndOfHeader)

                        Dim intEndOfLine As Integer
                        strRows = ""
                        ' Find end of next line and append to strRows.. i.e. Remove the first 2 lines from strBody. 
                        For i As Integer = 1 To intBodyLines
                            ' IndexOf gives -1 when no CRLF remains, which makes this value 1. In
                            ' that case the remaining text is copied as it is and the loop stops.
                            ' Because the prepared text always ends in CRLF, this leaves nothing
                            ' more to add.
                            intEndOfLine = 2 + strResponse.IndexOf(vbCrLf)
                            If intEndOfLine <> 1 Then
                                strRows &= strResponse.Substring(0, intEndOfLine)                               ' Copy another row over to result
                                strResponse = strResponse.Substring(intEndOfLine)                               ' Truncate any previously copied rows
                            Else
                                strRows &= strResponse                                                          ' End of Line not found
                                Exit For
                            End If
                        Next i
                        ' ReplyOK ends in CRLF, so the header begins on the line after +OK, and
                        ' the "." line ends the multi-line reply.
                        Return ReplyOK & strHeader & strRows & "." & vbCrLf
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure, such as a non-numeric argument, is logged and answered with an error
            ' instead of escaping the session.
            Globals.Exception("[8273] " + Err.Description, False)
            Return "-ERR internal error" & vbCrLf
        End Try

        Return "-ERR no such message" & vbCrLf

    End Function

#End Region

End Class
