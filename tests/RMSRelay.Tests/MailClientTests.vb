''' <summary>
''' A mail client against the relay's own servers on loopback ports, in post office mode as a
''' stand-alone relay runs: a message submitted over SMTP (SMTPPort/SMTPSession) for a local
''' callsign is stored by LocalDatabase, then read and removed over POP3 (POP3Port/POP3Session) or
''' IMAP (MailIMAPMain and MailboxHandler), whose flags outlive the server; wrong passwords are
''' refused and lock the source out (MailAccessControl).
''' </summary>
Public Class MailClientTests
    Implements IDisposable

    Private Shared ReadOnly objLatin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly objSmtpServer As SMTPPort
    Private ReadOnly intSmtpPort As Integer
    Private objImapServer As MailIMAPMain

    ''' <summary>
    ''' The store as start-up opens it, two authorized accounts as DialogSmtpPopSettings adds them
    ''' (both local users), and the SMTP server.
    ''' </summary>
    Public Sub New()
        LocalDatabaseTests.OpenStore()
        enmOperatingMode = OperatingMode.PostOffice
        For Each strCallsign As String In {"K1ABC", "N0XYZ"}
            Assert.Equal("", objLocalDatabase.AddLocalUser(strCallsign))
            objLocalDatabase.EmailAuthorizedAdd(New EmailAuthorizedEntry With {.Callsign = strCallsign, .Password = strCallsign.ToLower & "pw"})
        Next
        intSmtpPort = FreeLoopbackPort()
        objSmtpServer = New SMTPPort("127.0.0.1", intSmtpPort)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objSmtpServer.Close()
        StopImap()
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' One client connection to 127.0.0.1, optionally from another loopback address; text goes one
    ''' byte per character.
    ''' </summary>
    Private Class MailClient
        Implements IDisposable

        Private ReadOnly objClient As Net.Sockets.TcpClient
        Private ReadOnly objReader As StreamReader

        Public Sub New(intPort As Integer, Optional objSource As Net.IPAddress = Nothing)
            objClient = If(objSource Is Nothing, New Net.Sockets.TcpClient, New Net.Sockets.TcpClient(New Net.IPEndPoint(objSource, 0)))
            objClient.ReceiveTimeout = 20000
            objClient.Connect("127.0.0.1", intPort)
            objReader = New StreamReader(objClient.GetStream(), objLatin1)
        End Sub

        Public Sub Send(strLine As String)
            Dim bytData() As Byte = objLatin1.GetBytes(strLine & vbCrLf)
            objClient.GetStream().Write(bytData, 0, bytData.Length)
        End Sub

        Public Function ReadLine() As String
            Return objReader.ReadLine()
        End Function

        ''' <summary>
        ''' The lines up to and including the first that is strLast or starts with strLast and a
        ''' space (a reply code, an IMAP tag), each ended by CRLF.
        ''' </summary>
        Public Function ReadUntil(strLast As String) As String
            Dim sbdText As New StringBuilder
            Dim strLine As String
            Do
                strLine = objReader.ReadLine()
                Assert.NotNull(strLine)
                sbdText.Append(strLine & vbCrLf)
            Loop Until strLine = strLast OrElse strLine.StartsWith(strLast & " ")
            Return sbdText.ToString
        End Function

        ''' <summary>
        ''' Sends a tagged IMAP command and returns the whole answer, ending in its tagged line.
        ''' </summary>
        Public Function Imap(strTag As String, strCommand As String) As String
            Send(strTag & " " & strCommand)
            Return ReadUntil(strTag)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            objClient.Close()
        End Sub
    End Class

    ''' <summary>
    ''' What a mail program sends: AUTH PLAIN, one recipient, a text part with a line that starts
    ''' with a dot (sent doubled) and an attachment. Returns the stored message's ID.
    ''' </summary>
    Private Function SubmitBySmtp(strSender As String, strRecipient As String, strSubject As String) As String
        Using objSmtp As New MailClient(intSmtpPort)
            Assert.StartsWith("220 ", objSmtp.ReadLine())
            objSmtp.Send("EHLO tester")
            Assert.Contains("AUTH LOGIN PLAIN", objSmtp.ReadUntil("250"))
            objSmtp.Send("AUTH PLAIN " & Convert.ToBase64String(Encoding.ASCII.GetBytes(vbNullChar & strSender & vbNullChar & strSender.ToLower & "pw")))
            Assert.StartsWith("235 ", objSmtp.ReadLine())
            For Each strCommand As String In {"MAIL FROM:<" & strSender & "@winlink.org>", "RCPT TO:<" & strRecipient & "@winlink.org>"}
                objSmtp.Send(strCommand)
                Assert.StartsWith("250 ", objSmtp.ReadLine())
            Next
            objSmtp.Send("DATA")
            Assert.StartsWith("354 ", objSmtp.ReadLine())
            For Each strLine As String In {"From: " & strSender & "@winlink.org", "To: " & strRecipient & "@winlink.org", "Subject: " & strSubject,
                                           "MIME-Version: 1.0", "Content-Type: multipart/mixed; boundary=""b1""", "", "--b1",
                                           "Content-Type: text/plain", "", "First line of the body.", "..starts with a dot", "", "--b1",
                                           "Content-Type: application/octet-stream", "Content-Transfer-Encoding: base64",
                                           "Content-Disposition: attachment; filename=""data.bin""", "",
                                           Convert.ToBase64String(Encoding.ASCII.GetBytes("attached 0123456789")), "--b1--", "."}
                objSmtp.Send(strLine)
            Next
            Assert.Equal("250 OK", objSmtp.ReadLine())
            objSmtp.Send("QUIT")
            Assert.StartsWith("221 ", objSmtp.ReadLine())
        End Using
        Dim lstPending As List(Of String) = objLocalDatabase.GetPendingMessageIdList(New ArrayList From {strRecipient}, True).Values.Cast(Of String).ToList
        Assert.Single(lstPending)
        Return lstPending(0)
    End Function

    ''' <summary>
    ''' Subject, the dotted body line as stored and the attachment, in the text a client received.
    ''' </summary>
    Private Shared Sub AssertWholeMessage(strMessage As String, strSubject As String)
        Assert.Contains("Subject: " & strSubject & vbCrLf, strMessage)
        Assert.Contains(vbCrLf & "First line of the body." & vbCrLf, strMessage)
        Assert.Contains(vbCrLf & ".starts with a dot" & vbCrLf, strMessage)
        Assert.Contains("filename=""data.bin""", strMessage)
        Assert.Contains(Convert.ToBase64String(Encoding.ASCII.GetBytes("attached 0123456789")), strMessage)
    End Sub

    ''' <summary>
    ''' A new IMAP server on a fresh port, as StartSMTPandPOP starts one; an old one is stopped first.
    ''' </summary>
    Private Function StartImap() As Integer
        StopImap()
        intImapPort = FreeLoopbackPort()
        objImapServer = New MailIMAPMain
        objImapServer.StartImap()
        Return intImapPort
    End Function

    Private Sub StopImap()
        If objImapServer Is Nothing Then Return
        objImapServer.StopImap()
        objImapServer.Dispose()
        objImapServer = Nothing
    End Sub

    Private Function ImapLogin(intPort As Integer, strUser As String) As MailClient
        Dim objImap As New MailClient(intPort)
        Assert.StartsWith("* OK", objImap.ReadLine())
        Assert.Contains("a1 OK", objImap.Imap("a1", "LOGIN " & strUser & " " & strUser.ToLower & "pw"))
        Return objImap
    End Function

#End Region

    <Fact>
    Public Sub SmtpMessageIsRetrievedAndDeletedOverPop3()
        Dim strMessageId As String = SubmitBySmtp("K1ABC", "N0XYZ", "By POP3")
        Dim intPort As Integer = FreeLoopbackPort()
        Dim objPop3Server As New POP3Port("127.0.0.1", intPort)
        Try
            Using objPop As New MailClient(intPort)
                Assert.StartsWith("+OK", objPop.ReadLine())
                For Each strCommand As String In {"USER N0XYZ", "PASS n0xyzpw"}
                    objPop.Send(strCommand)
                    Assert.StartsWith("+OK", objPop.ReadLine())
                Next
                ' A line too short for a command is answered, and the session goes on.
                objPop.Send("")
                Assert.StartsWith("-ERR", objPop.ReadLine())
                objPop.Send("UIDL")
                Assert.Contains(vbCrLf & "1 " & strMessageId & vbCrLf, objPop.ReadUntil("."))
                objPop.Send("RETR 1")
                ' On the wire the dotted line is doubled again.
                AssertWholeMessage(objPop.ReadUntil(".").Replace(vbCrLf & "..", vbCrLf & "."), "By POP3")
                objPop.Send("DELE 1")
                Assert.StartsWith("+OK", objPop.ReadLine())
                objPop.Send("QUIT")
                Assert.StartsWith("+OK", objPop.ReadLine())
                Assert.Null(objPop.ReadLine())
            End Using
        Finally
            objPop3Server.Close()
        End Try
        Assert.Null(objLocalDatabase.GetRegisterEntry(strMessageId))
        Assert.Equal("", objLocalDatabase.GetMime(strMessageId))
    End Sub

    <Fact>
    Public Sub SmtpMessageIsFetchedOverImapAndItsFlagsOutliveTheServer()
        Dim strMessageId As String = SubmitBySmtp("K1ABC", "N0XYZ", "By IMAP")
        Using objImap As MailClient = ImapLogin(StartImap(), "N0XYZ")
            Assert.Contains("* 1 EXISTS", objImap.Imap("a2", "SELECT INBOX"))
            AssertWholeMessage(objImap.Imap("a3", "FETCH 1 (BODY.PEEK[])"), "By IMAP")
            Assert.Contains("a4 OK", objImap.Imap("a4", "STORE 1 +FLAGS (\Flagged \Seen)"))
            objImap.Imap("a5", "LOGOUT")
        End Using

        ' A restarted server reads the flags back from the database.
        Using objImap As MailClient = ImapLogin(StartImap(), "N0XYZ")
            objImap.Imap("b2", "SELECT INBOX")
            Dim strFetch As String = objImap.Imap("b3", "FETCH 1 (FLAGS)")
            Assert.Contains("\Flagged", strFetch)
            Assert.Contains("\Seen", strFetch)
            Assert.Contains("b4 OK", objImap.Imap("b4", "STORE 1 +FLAGS (\Deleted)"))
            Assert.Contains("* 1 EXPUNGE", objImap.Imap("b5", "EXPUNGE"))
        End Using
        Assert.Null(objLocalDatabase.GetRegisterEntry(strMessageId))
    End Sub

    <Fact>
    Public Sub MessageExpungedFromAUserFolderLeavesIt()
        SubmitBySmtp("K1ABC", "N0XYZ", "Filed")
        Using objImap As MailClient = ImapLogin(StartImap(), "N0XYZ")
            Assert.Contains("a2 OK", objImap.Imap("a2", "CREATE Keep"))
            objImap.Imap("a3", "SELECT INBOX")
            Assert.Contains("a4 OK", objImap.Imap("a4", "COPY 1 Keep"))
            Assert.Contains("* 1 EXISTS", objImap.Imap("a5", "SELECT Keep"))
            objImap.Imap("a6", "STORE 1 +FLAGS (\Deleted)")
            Assert.Contains("* 1 EXPUNGE", objImap.Imap("a7", "EXPUNGE"))
            Assert.Contains("* 0 EXISTS", objImap.Imap("a8", "SELECT Keep"))
        End Using
    End Sub

    ''' <summary>
    ''' Ten failed logins from one address, over POP3 and both IMAP login forms, lock that address
    ''' for ten minutes. The client connects from a loopback address of its own, so the lock does not
    ''' reach the other tests.
    ''' </summary>
    <Fact>
    Public Sub WrongPasswordsAreRefusedAndLockTheSourceOut()
        Dim objSource As New Net.IPAddress(New Byte() {127, 0, 0, 9})
        Dim intPop3Port As Integer = FreeLoopbackPort()
        Dim objPop3Server As New POP3Port("127.0.0.1", intPop3Port)
        Try
            Using objPop As New MailClient(intPop3Port, objSource)
                objPop.ReadLine()
                objPop.Send("USER N0XYZ")
                objPop.ReadLine()
                objPop.Send("PASS wrong")
                Assert.Equal("-ERR Authentication failed", objPop.ReadLine())
            End Using

            Using objImap As New MailClient(StartImap(), objSource)
                objImap.ReadLine()
                ' A callsign without an account: its "---" placeholder is no password.
                Assert.Contains("a1 NO", objImap.Imap("a1", "LOGIN NOACCOUNT ---"))
                For intTry As Integer = 2 To 9
                    Dim strPlain As String = Convert.ToBase64String(Encoding.ASCII.GetBytes(vbNullChar & "N0XYZ" & vbNullChar & "wrong"))
                    Assert.Contains("a" & intTry & " NO", objImap.Imap("a" & intTry, "AUTHENTICATE PLAIN " & strPlain))
                Next
                ' The tenth failure locks: the right password is refused too.
                Assert.Contains("b1 NO", objImap.Imap("b1", "LOGIN N0XYZ n0xyzpw"))
            End Using

            Using objPop As New MailClient(intPop3Port, objSource)
                objPop.ReadLine()
                objPop.Send("USER N0XYZ")
                objPop.ReadLine()
                objPop.Send("PASS n0xyzpw")
                Assert.Equal("-ERR Too many failed login attempts, try again in 10 minute(s)", objPop.ReadLine())
            End Using
        Finally
            objPop3Server.Close()
        End Try
    End Sub

End Class
