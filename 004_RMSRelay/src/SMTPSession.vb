' Runs one SMTP server conversation for a single connection, driven by its owning SMTPPort. The
' port hands each received chunk to DataIn, which passes it to Protocol and sends back whatever
' reply text Protocol returns. Protocol is a state machine kept in SMTPState: it assembles command
' lines, handles greeting, AUTH PLAIN and AUTH LOGIN, MAIL, RCPT and DATA, and during DATA feeds
' raw chunks to InboundMessage, which removes dot-stuffing into a StringBuilder. When the
' terminator arrives, the radio-only markers are stripped from the To header and the text is saved
' as a LocalMessage. A timer disconnects idle sessions, and Close releases the timer and the
' Base64 codec.
Option Compare Text
Option Strict Off
Option Explicit On

Imports nsoftware.IPWorks
Imports System.Timers
Imports System.Text

Public Class SMTPSession
    
    ''' <summary>
    ''' Every reply constant already ends in CRLF, so Protocol can return it as a complete wire
    ''' line; the multi-line EHLO reply is built inline instead.
    ''' </summary>
    Private Const Reply220 As String = "220 Winlink.org" & vbCrLf
    Private Const Reply221 As String = "221 Closing Service" & vbCrLf
    Private Const Reply250 As String = "250 OK" & vbCrLf
    Private Const Reply500 As String = "500 Syntax Error, command unrecognized" & vbCrLf
    Private Const Reply501 As String = "501 Syntax Error in parameters or arguments" & vbCrLf
    Private Const Reply503 As String = "503 Bad sequence of commands" & vbCrLf
    Private Const Reply504 As String = "504 Command parameter not implemented" & vbCrLf
    Private Const Reply211 As String = "211 System status, or system help reply" & vbCrLf
    Private Const Reply214 As String = "214 Help Message" & vbCrLf
    Private Const Reply450 As String = "450 mailbox not available" & vbCrLf
    Private Const Reply550 As String = "550 user not registered" & vbCrLf
    Private Const Reply451 As String = "451 requested action aborted" & vbCrLf
    Private Const Reply452 As String = "452 action not taken, insufficient resources" & vbCrLf
    Private Const Reply553 As String = "553 action not taken; mailbox name syntax error" & vbCrLf
    Private Const Reply354 As String = "354 Start mail input, end with <CRLF>.<CRLF>" & vbCrLf
    Private Const Reply554 As String = "554 Transaction failed or rejected" & vbCrLf
    ''' <summary>
    ''' Disconnected has no Case in Protocol, so any command after QUIT falls to Case Else and gets
    ''' 503.
    ''' </summary>
    Private Enum SessionState
        Connected
        Ready
        AuthPlain
        AuthLoginID
        AuthLoginPass
        StartMail
        GetRecipients
        GetData
        Failure
        Disconnected
    End Enum
    ''' <summary>
    ''' Key the port uses for DataToSend and Disconnect on this session.
    ''' </summary>
    Public ConnectionId As String
    Public Timestamp As DateTime
    Private objNetcode As Netcode
    Private objSMTPPort As SMTPPort
    ''' <summary>
    ''' Despite the name, this holds the idle deadline, not the start time; it is pushed five
    ''' minutes ahead on construction and on every DataIn.
    ''' </summary>
    Private dttSessionStart As DateTime
    Private WithEvents tmrSessionTimer As System.Timers.Timer
    Private SMTPState As SessionState
    Private strMessageId As String
    ''' <summary>
    ''' Only the last four characters of DATA text seen so far are kept here, so a terminator split
    ''' across chunks can still be detected.
    ''' </summary>
    Private strMessageBody As String
    ''' <summary>
    ''' First four characters of the latest complete line, uppercased; it keeps its old value
    ''' ("DATA") while in GetData.
    ''' </summary>
    Private strCommand As String
    ''' <summary>
    ''' Partial command text waiting for its CRLF.
    ''' </summary>
    Private strCommandBuffer As String
    Private strRecordBuffer As String
    ''' <summary>
    ''' Last two characters of the previous DATA chunk, so a CRLF followed by a dot can be found
    ''' across a chunk boundary; two spaces mean "no line start pending".
    ''' </summary>
    Private strTransparentBuffer As String
    Private strNextTransparentBuffer As String
    Private blnMessageErrorFlag As Boolean
    Private strAccountName As String = ""
    Private strPassword As String = ""
    ''' <summary>
    ''' Nothing means the next DATA chunk starts a fresh message; MAIL sets it back to Nothing.
    ''' </summary>
    Private sbdInboundMessage As StringBuilder
    Private strRecipients As String = ""
    Private strClientIP As String
    ''' <summary>
    ''' Set by every AUTH attempt and required by MAIL; it stays set for the rest of the session.
    ''' </summary>
    Private blnAuthorizedUser As Boolean = False
    Private blnSmtpTrace As Boolean = True
    ''' <summary>
    ''' Cleared at MAIL and set by any RCPT that carries a radio suffix, so it applies per
    ''' transaction.
    ''' </summary>
    Private blnRadioOnly As Boolean = True

    '   Create a new SMTP session and allocate resources
    Public Sub New(parent As SMTPPort, strNewConnectionId As String, strConnectingIP As String)
        Timestamp = Now

        objSMTPPort = parent
        ConnectionId = strNewConnectionId
        strClientIP = strConnectingIP
        objNetcode = New Netcode
        strMessageBody = ""
        strCommandBuffer = ""
        SMTPState = SessionState.Connected
        ' Initial idle deadline, five minutes from now.
        dttSessionStart = Now.AddMinutes(5)
        tmrSessionTimer = New System.Timers.Timer()
        AddHandler tmrSessionTimer.Elapsed, AddressOf OnSessionTimer
        tmrSessionTimer.Enabled = False
        tmrSessionTimer.Interval = 60000
        tmrSessionTimer.AutoReset = True
        ' Start enables the timer, so the first tick comes 60 seconds later and then every minute.
        tmrSessionTimer.Start()
    End Sub
    '   Close the current SMTP session and free resources
    Public Sub Close()
        tmrSessionTimer.Stop()
        tmrSessionTimer.Dispose()
        tmrSessionTimer = Nothing
        ' Netcode is shared by all Base64 helpers, so they must not be called after Close.
        If Not objNetcode Is Nothing Then objNetcode.Dispose()
        objNetcode = Nothing
    End Sub
    '   Handle data from DataIn event
    Public Sub DataIn(strText As String)
        Dim strResponse As String

        ' Any incoming data, even a partial line, resets the idle deadline.
        dttSessionStart = Now.AddMinutes(5)
        strResponse = Protocol(strText)
        If strResponse <> "" Then
            If blnSmtpTrace Then SmtpLog("Send: " & strResponse)
            objSMTPPort.DataToSend(strResponse, ConnectionId)
            ' The 221 reply is sent before disconnecting, so the client sees it.
            If strResponse.StartsWith("221 ") Then objSMTPPort.Disconnect(ConnectionId)
        End If
    End Sub
    '   Force termination of inactive connections
    Private Sub OnSessionTimer(ByVal s As Object, ByVal e As ElapsedEventArgs)
        ' Checked once a minute, so an idle session ends between five and six minutes after its
        ' last data.
        If dttSessionStart < Now Then
            tmrSessionTimer.Stop()
            tmrSessionTimer.Dispose()
            objSMTPPort.Disconnect(ConnectionId)
        End If
    End Sub
    '   Process incoming data to extract a full line of data.  This value is then
    '   passed to the state machine to parse.
    Private Function Protocol(strInputStream As String) As String
        Dim intColon1 As Integer
        Dim strArguments As String

        ' Wait for a full line of text to be assembled before processing it
        If SMTPState = SessionState.GetData Then
        ElseIf strInputStream = "NewConnection" Then
            If blnSmtpTrace Then SmtpLog("SMTP connection recieved from " & strClientIP)
            strCommandBuffer = ""
            Return Reply220
        ElseIf Right(strInputStream, 2) = vbCrLf Then
            strInputStream = strCommandBuffer & strInputStream
            strCommand = UCase(Left(strInputStream, 4))
            strCommandBuffer = ""
        Else
            strCommandBuffer = strCommandBuffer & strInputStream
            Return ""
        End If
        If blnSmtpTrace Then SmtpLog("[" & SMTPState.ToString & "] " & strCommand)
        '   Finite State Machine for the SMTPState
        Select Case SMTPState
            Case SessionState.Connected
                '   Waiting for inital communication from the client
                Select Case strCommand
                    Case "EHLO"
                        SMTPState = SessionState.Ready
                        ' Substring(5) keeps the client's text after "EHLO " including its own
                        ' CRLF, so "EHLO host" plus CRLF yields a first line ending "Hello host"
                        ' followed by the capability lines.
                        Return "250-smtp.winlink.org Hello " & strInputStream.Substring(5) & "250-AUTH LOGIN PLAIN" & vbCrLf & "250-AUTH=LOGIN PLAIN" & vbCrLf & "250 OK" & vbCrLf
                    Case "QUIT"
                        SMTPState = SessionState.Disconnected
                        Return Reply221
                    Case "VRFY"
                        Return "250 OK " & strInputStream & vbCrLf
                    Case Else
                        Return Reply504
                End Select
            Case SessionState.AuthPlain
                If strCommand = "RSET" Then
                    SMTPState = SessionState.Ready
                    Return Reply250
                Else
                    ' The line following the bare "334 " prompt is the Base64 PLAIN response; it
                    ' is split into account and password here.
                    UserPasswordDecode(strAccountName, strPassword, strInputStream)
                    SMTPState = SessionState.Ready
                    blnAuthorizedUser = objLocalDatabase.IsValidEmailAccount(ImapFixUsername(strAccountName), strPassword)
                    ' The IP check runs after the credential check and overrides it, so a correct
                    ' password from a rejected address still leaves the user unauthorized.
                    If Not IsValidEmailIP(strClientIP) Then
                        blnAuthorizedUser = False
                        Return "501 Invalid connecting IP address" & vbCrLf
                    ElseIf blnAuthorizedUser Then
                        Return "235 OK Authenticated" & vbCrLf
                    Else
                        Return "501 Authentication failed" & vbCrLf
                    End If
                End If
            Case SessionState.AuthLoginID
                If strCommand = "RSET" Then
                    SMTPState = SessionState.Ready
                    Return Reply250
                Else
                    ' The username is uppercased and cleaned here; ImapFixUsername is applied only
                    ' when the password arrives.
                    strAccountName = Base64Decode(strInputStream).ToUpper
                    strAccountName = CleanEmailAddress(strAccountName)
                    SMTPState = SessionState.AuthLoginPass
                    Return "334 " & Base64Encode("Password:") & vbCrLf
                End If
            Case SessionState.AuthLoginPass
                If strCommand = "RSET" Then
                    SMTPState = SessionState.Ready
                    Return Reply250
                Else
                    ' String.Trim strips the trailing CRLF and spaces after decoding.
                    strPassword = Base64Decode(strInputStream).Trim
                    SMTPState = SessionState.Ready
                    blnAuthorizedUser = objLocalDatabase.IsValidEmailAccount(ImapFixUsername(strAccountName), strPassword)
                    If Not IsValidEmailIP(strClientIP) Then
                        blnAuthorizedUser = False
                        Return "501 Invalid connecting IP address" & vbCrLf
                    ElseIf blnAuthorizedUser Then
                        ' Only a successful LOGIN exchange through this state writes the link log
                        ' and queues a "B"-prefixed display line.
                        EmailLog("SMTP link from " & ImapFixUsername(strAccountName) & " at " & TimestampEx(False), False)
                        queSMTPDisplay.Enqueue("BSMTP link from " & ImapFixUsername(strAccountName) & " at " & TimestampEx(False))
                        Return "235 OK Authenticated" & vbCrLf
                    Else
                        Return "501 Authentication failed" & vbCrLf
                    End If
                End If
            Case SessionState.Ready
                Select Case strCommand
                    Case "MAIL", "SOML"
                        strRecipients = ""
                        ' MAIL starts a new transaction: recipients and the radio flag reset even
                        ' when authentication then fails.
                        blnRadioOnly = False
                        If blnAuthorizedUser Then
                            blnMessageErrorFlag = False
                            SMTPState = SessionState.StartMail
                            sbdInboundMessage = Nothing
                            Return Reply250
                        Else
                            Return "530 Authentication required" & vbCrLf
                        End If
                    Case "RSET"
                        SMTPState = SessionState.Ready
                        Return Reply250
                    Case "QUIT"
                        SMTPState = SessionState.Disconnected
                        Return Reply221
                    Case "AUTH"
                        ' InStr is 1-based: for "AUTH PLAIN" plus CRLF (length 12), PLAIN is at 6
                        ' and 12 < 6 + 7, so no credentials follow and the client is prompted; a
                        ' longer line carries them inline after the mechanism name.
                        intColon1 = InStr(strInputStream.ToUpper, "PLAIN", CompareMethod.Text)
                        If intColon1 <> 0 And strInputStream.Length < intColon1 + 7 Then
                            SMTPState = SessionState.AuthPlain
                            Return "334 " & vbCrLf
                        ElseIf intColon1 <> 0 Then
                            ' Mid from position intColon1 + 5 takes the text just after "PLAIN",
                            ' trimmed of spaces.
                            strArguments = Trim(Mid(strInputStream, intColon1 + 5))
                            UserPasswordDecode(strAccountName, strPassword, strArguments)
                            SMTPState = SessionState.Ready
                            blnAuthorizedUser = objLocalDatabase.IsValidEmailAccount(ImapFixUsername(strAccountName), strPassword)
                            If Not IsValidEmailIP(strClientIP) Then
                                blnAuthorizedUser = False
                                Return "501 Invalid connecting IP address" & vbCrLf
                            ElseIf blnAuthorizedUser Then
                                Return "235 OK Authenticated" & vbCrLf
                            Else
                                Return "501 Authentication failed" & vbCrLf
                            End If
                        ElseIf InStr(strInputStream.ToUpper, "LOGIN", CompareMethod.Text) <> 0 Then
                            intColon1 = InStr(strInputStream.ToUpper, "LOGIN", CompareMethod.Text)
                            If strInputStream.Length < intColon1 + 7 Then
                                SMTPState = SessionState.AuthLoginID
                                Return "334 " & Base64Encode("Username:") & vbCrLf
                            Else
                                strArguments = Trim(Mid(strInputStream, intColon1 + 5))
                                strArguments = CleanEmailAddress(Base64Decode(strArguments))
                                strAccountName = ImapFixUsername(strArguments)
                                SMTPState = SessionState.AuthLoginPass
                                Return "334 " & Base64Encode("Password:") & vbCrLf
                            End If
                        Else
                            Return "504 Unrecognized authentication type" & vbCrLf
                        End If
                    Case Else
                        Return Reply500
                End Select
            Case SessionState.GetData
                '   .gets special handling because it has different rules.
                If blnSmtpTrace Then SmtpLog("Data: " & strInputStream)
                InboundMessage(strInputStream)
                ' Joins the stored four-character tail with this chunk and tests the last five
                ' characters, so CRLF "." CRLF is found even when split across chunks, though only
                ' at the end of a chunk.
                If Right(Right(strMessageBody, 4) & strInputStream, 5) = vbCrLf & "." & vbCrLf Then
                    Dim objMsg As New LocalMessage
                    Dim resps As String
                    objMsg.Source = "SMTPclient"
                    ' InboundMessage has already removed the terminator's dot, so the text ends
                    ' with two CRLFs.
                    Dim mime As String = sbdInboundMessage.ToString
                    objMsg.Mime = FixRadioOnlyTo(mime)
                    ' Radio forwarding is used when a recipient carried a suffix or the global
                    ' force flag is set, and only while the forward mode is RadioNetwork;
                    ' otherwise different save flags are passed.
                    If (blnRadioOnly Or blnEmailForceRadioOnly) And enmHFForwardMode = HFForwardMode.RadioNetwork Then
                        If blnSmtpTrace Then SmtpLog("Store SMTP message for radio forwarding: " & objMsg.MessageId)
                        resps = objMsg.SaveNewMessage(True, True, True, False, True, False)
                    Else
                        If blnSmtpTrace Then SmtpLog("Store SMTP message for CMS: " & objMsg.MessageId)
                        resps = objMsg.SaveNewMessage(False, False, False, False, True, False)
                    End If
                    If resps <> "" Then
                        If blnSmtpTrace Then SmtpLog("Error storing SMTP    message: " & resps)
                    End If
                    ' An empty string from SaveNewMessage means success; any other text is the
                    ' error and is returned to the client in the 554 reply.
                    If resps = "" Then
                        EmailLog("SMTP " & objMsg.MessageId & " received from " & ImapFixUsername(strAccountName) & " Subject: " & objMsg.Subject, False)
                        queSMTPDisplay.Enqueue("B" & objMsg.MessageId & " received from " & ImapFixUsername(strAccountName))
                        queSMTPDisplay.Enqueue("B   Subject: " & objMsg.Subject)
                        SMTPState = SessionState.Ready
                        blnNewSMTPMessage = True
                        Return Reply250
                    Else
                        ' After a failed save only RSET or QUIT leave Failure; anything else gets
                        ' 451.
                        SMTPState = SessionState.Failure
                        Return "554 " & resps & vbCrLf
                    End If
                Else
                    ' Keeps only the last four characters, e.g. tail "ab" CRLF plus chunk "."
                    ' leaves "b" CRLF ".".
                    strMessageBody = Right(strMessageBody & strInputStream, 4)
                    Return ""
                End If
            Case SessionState.StartMail
                Select Case strCommand
                    Case "RSET"
                        SMTPState = SessionState.Ready
                        Return Reply250
                    Case "QUIT"
                        SMTPState = SessionState.Disconnected
                        Return Reply221
                    Case "RCPT"
                        ' Takes everything after the first colon; with no colon IndexOf gives -1,
                        ' so the whole line is used.
                        strArguments = strInputStream.Substring(1 + strInputStream.IndexOf(":")).Trim
                        strRecipients = CheckRadioOnly(strArguments)
                        SMTPState = SessionState.GetRecipients
                        Return Reply250
                    Case "VRFY"
                        Return Reply250
                    Case Else
                        Return Reply500
                End Select
            Case SessionState.GetRecipients
                Select Case strCommand
                    Case "RSET"
                        SMTPState = SessionState.Ready
                        Return Reply250
                    Case "RCPT"
                        strArguments = strInputStream.Substring(1 + strInputStream.IndexOf(":")).Trim
                        ' Later recipients are appended after a semicolon.
                        strRecipients &= ";" & CheckRadioOnly(strArguments)
                        SMTPState = SessionState.GetRecipients
                        Return Reply250
                    Case "DATA"
                        SMTPState = SessionState.GetData
                        ' Clears the tail so an earlier message cannot complete the terminator
                        ' test.
                        strMessageBody = ""
                        Return Reply354
                    Case "RSET"
                        SMTPState = SessionState.Ready
                        Return Reply250
                    Case "QUIT"
                        SMTPState = SessionState.Disconnected
                        Return Reply221
                    Case "VRFY"
                        Return Reply250
                    Case Else
                        Return Reply500
                End Select
            Case SessionState.Failure
                Select Case strCommand
                    Case "RSET"
                        SMTPState = SessionState.Ready
                        Return Reply250
                    Case "QUIT"
                        SMTPState = SessionState.Disconnected
                        Return Reply221
                    Case Else
                        Return "451 Local error cannot process command" & vbCrLf
                End Select
            Case Else
                Return Reply503
        End Select
        Return ""
    End Function
    '   Extract the TO: address from a message and strip out any radio-only (-r or -t indicator)
    '   and fix the message content in the same way so the client will see the message content after
    '   conversion on the client side.
    Private Function FixRadioOnlyTo(strMessage As String) As String
        ' A leading LF lets a To header on the first line match, and the index found in the
        ' prefixed string is where "to: " starts in the original, so start lands just after it;
        ' e.g. "To: a-r@x" gives start 4 and address "a-r@x".
        Dim intToPos As Integer = (vbLf & strMessage.ToLower).IndexOf(vbLf & "to: ")
        If intToPos < 0 Then
            Return strMessage
        End If
        Dim start As Integer = intToPos + 4
        ' The address runs to the next CR; without one the message is returned unchanged.
        Dim finish As Integer = strMessage.IndexOf(vbCr, start)
        If finish < 0 Then
            Return strMessage
        End If
        Dim addr As String = strMessage.Substring(start, finish - start)
        strMessage = RemoveCharacters(strMessage, start, addr.Length)
        ' Every suffix is removed, one two-character cut per pass, then the cleaned address is put
        ' back at the same position, so "a-r@x" becomes "a@x".
        While True
            Dim b As Integer = FindRadioSuffix(addr)
            If b < 0 Then Exit While
            addr = RemoveCharacters(addr, b, 2)
        End While
        strMessage = strMessage.Insert(start, addr)
        Return strMessage
    End Function
    '   Change the recipient string to remove spurious information and set the radio only
    '   flag if the TO includes a -r or -t indicator
    Private Function CheckRadioOnly(strRecipient As String) As String
        ' The 12-character domain suffix is cut only when it follows at least one character, e.g.
        ' "<abc-r@" plus that domain plus ">" becomes "<abc-r>".
        Dim intPos As Integer = strRecipient.ToLower.IndexOf("@winlink.org")
        If intPos > 0 Then
            strRecipient = RemoveCharacters(strRecipient, intPos, 12)
        End If
        intPos = FindRadioSuffix(strRecipient)
        ' Only the first suffix found is removed here, and a match at position 0 is ignored;
        ' continuing the example, "-R>" at 4 gives "<abc>" and sets the radio flag.
        If intPos > 0 Then
            blnRadioOnly = True
            strRecipient = RemoveCharacters(strRecipient, intPos, 2)
        End If
        Return strRecipient
    End Function
    '   Return the position of a -r or -t indicator at the end of a mailbox name, or -1
    Private Function FindRadioSuffix(strAddress As String) As Integer
        Dim strUpper As String = strAddress.ToUpper
        ' Patterns are tried in this order and the first one that occurs wins, not the leftmost
        ' position; a bare name ending in the suffix, e.g. "abc-r", returns 3.
        For Each strSuffix As String In New String() {"-R@", "-T@", "-R>", "-T>"}
            Dim intPos As Integer = strUpper.IndexOf(strSuffix)
            If intPos >= 0 Then Return intPos
        Next
        If strUpper.EndsWith("-R") Or strUpper.EndsWith("-T") Then Return strUpper.Length - 2
        Return -1
    End Function
    '   Return a string after removing the specified characters.
    Private Function RemoveCharacters(strInput As String, intStart As Integer, intLength As Integer) As String
        Dim strTemp As String = ""

        ' The span must lie inside the string, or Substring throws.
        If intStart = 0 Then
            strTemp = strInput.Substring(intLength)
        Else
            strTemp = strInput.Substring(0, intStart) & strInput.Substring(intStart + intLength)
        End If
        Return strTemp
    End Function
    '   Process an incoming message and look for records and the end of message and
    '   the start of transparent data
    Private Sub InboundMessage(strMessage As String)
        ' First chunk of a message: a new builder, and two spaces so the first line's start is
        ' treated as following no CRLF.
        If IsNothing(sbdInboundMessage) Then
            sbdInboundMessage = New StringBuilder
            strTransparentBuffer = "  "
            strRecordBuffer = ""
        End If
        ' Saved before the loop changes strMessage, so the next chunk sees this chunk's real last
        ' two characters.
        strNextTransparentBuffer = Right(strTransparentBuffer & strMessage, 2)
        Dim intDotPos As Integer
        Do
            ' The prefix is two characters long, so a match at position p means the dot is
            ' character p of strMessage: the text before it goes to the record buffer and the text
            ' after it is searched again, e.g. "a" CRLF "..b" keeps "a" CRLF ".b".
            intDotPos = InStr(strTransparentBuffer & strMessage, vbCrLf & ".", CompareMethod.Text)
            If intDotPos Then
                strRecordBuffer = strRecordBuffer & Left(strMessage, intDotPos - 1)
                strMessage = Right(strMessage, Len(strMessage) - intDotPos)
                strTransparentBuffer = "  "     ' only the line's first dot goes; the rest starts no line
            Else
                strRecordBuffer = strRecordBuffer & strMessage
            End If
        Loop While intDotPos > 0
        ' Each call appends its unstuffed text at once; the record buffer does not carry over
        ' between calls.
        sbdInboundMessage.Append(strRecordBuffer)
        strRecordBuffer = ""
        strTransparentBuffer = strNextTransparentBuffer
    End Sub
    '   Decode a Base64 string using IPWorks
    Private Function Base64Decode(strB64String As String) As String
        ' Reuses the shared Netcode object; any failure is reported through Exception with code
        ' 3203 and yields an empty string.
        Try
            objNetcode.Format = NetcodeFormats.fmtBase64
            objNetcode.EncodedData = strB64String
            objNetcode.Decode()
            Return objNetcode.DecodedData
        Catch
            Exception("[3203] " & Err.Description, False)
            Return ""
        End Try
    End Function
    '   Encode a string in Base64 using IPWorks
    Private Function Base64Encode(strText As String) As String
        Try
            ' Failure reports code 3201 and returns an empty string.
            objNetcode.Format = NetcodeFormats.fmtBase64
            objNetcode.DecodedData = strText
            objNetcode.Encode()
            Return objNetcode.EncodedData
        Catch
            Exception("[3201] " & Err.Description, False)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Splits a PLAIN response of the form authorization NUL user NUL password: the text before the
    ''' last NUL becomes the account, uppercased, and the text after it the password; a decode
    ''' failure leaves both empty.
    ''' </summary>
    Private Sub UserPasswordDecode(ByRef strAccount As String, ByRef strPassword As String, strB64String As String)
        Dim byteDecoded() As Byte
        Dim strOutput1 As String = ""
        Dim strOutput2 As String = ""
        Dim intCount As Integer
        Dim intLimit As Integer
        Dim blnNullFound As Boolean

        Try
            objNetcode.Format = NetcodeFormats.fmtBase64
            objNetcode.EncodedData = strB64String
            objNetcode.Decode()
            ' If decoding throws, intLimit stays 0, so the split is skipped and both outputs are
            ' empty.
            intLimit = UBound(objNetcode.DecodedDataB)
        Catch
            Exception("[3202] " & Err.Description, False)
        End Try

        ' At least three decoded bytes are needed to attempt a split.
        If intLimit > 1 Then
            ReDim byteDecoded(intLimit)
            byteDecoded = objNetcode.DecodedDataB
            intLimit = UBound(byteDecoded)
            intCount = 0
            Do While intCount <= intLimit
                ' Bytes before the first separator build the account.
                If byteDecoded(intCount) <> 0 And Not blnNullFound Then
                    strOutput1 = strOutput1 & Chr(byteDecoded(intCount))
                End If
                ' A second NUL promotes what was collected as the password into the account and
                ' restarts the password, so "z" NUL "u" NUL "p" yields account "U" and password
                ' "p".
                If byteDecoded(intCount) = 0 And blnNullFound Then
                    strOutput1 = strOutput2
                    strOutput2 = ""
                End If
                ' A NUL at index 0 does not count as a separator, so NUL "user" NUL "pass" yields
                ' "USER" and "pass".
                blnNullFound = blnNullFound Or (intCount > 0 And byteDecoded(intCount) = 0)
                If byteDecoded(intCount) <> 0 And blnNullFound Then
                    strOutput2 = strOutput2 & Chr(byteDecoded(intCount))
                End If
                intCount = intCount + 1
            Loop
        End If
        strAccount = strOutput1.ToUpper
        strPassword = strOutput2
    End Sub
End Class
