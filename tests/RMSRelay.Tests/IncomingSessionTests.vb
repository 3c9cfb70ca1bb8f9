''' <summary>
''' A client on the relay's incoming port, in post office mode as a stand-alone relay runs:
''' TCPInbound accepts it, TCPConnection reads the callsign and hands the session to
''' LocalConnection, which logs it in, takes ASCII commands or a B2F exchange, stores messages in
''' LocalDatabase and delivers what is pending for the callsign.
''' </summary>
Public Class IncomingSessionTests
    Implements IDisposable

    Private Shared ReadOnly objLatin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly objInbound As TCPInbound
    Private ReadOnly intPort As Integer
    Private ReadOnly strSavedStore As String = Environment.GetEnvironmentVariable("WINLINK_STORE")

    ''' <summary>
    ''' The store as start-up opens it, the post office settings the first run writes, and the
    ''' listener start-up creates on the incoming port.
    ''' </summary>
    Public Sub New()
        LocalDatabaseTests.OpenStore()
        enmOperatingMode = OperatingMode.PostOffice
        enmHFForwardMode = HFForwardMode.None
        blnPostOfficePasswords = False
        strCurrentChallenge = GetRandomChallengePhrase()
        Environment.SetEnvironmentVariable("WINLINK_STORE", strExecutionDirectory & "Store")
        intPort = FreeLoopbackPort()
        strIncomingConnectionIP = "127.0.0.1"
        intIncomingConnectionPort = intPort
        objInbound = New TCPInbound()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        objInbound.Close("test end")
        Environment.SetEnvironmentVariable("WINLINK_STORE", strSavedStore)
    End Sub

#Region "Helpers"

    ''' <summary>
    ''' A telnet client: the relay ends its lines with CR; received bytes are kept so that binary
    ''' B2 data and lines can be read from the same stream.
    ''' </summary>
    Private Class SessionClient
        Implements IDisposable

        Private ReadOnly objClient As New Net.Sockets.TcpClient
        Private ReadOnly lstReceived As New List(Of Byte)

        Public Sub New(intPort As Integer)
            objClient.ReceiveTimeout = 20000
            objClient.Connect("127.0.0.1", intPort)
        End Sub

        Public Sub Send(strLine As String)
            SendBytes(objLatin1.GetBytes(strLine & vbCr))
        End Sub

        Public Sub SendBytes(bytData() As Byte)
            objClient.GetStream().Write(bytData, 0, bytData.Length)
        End Sub

        ''' <summary>
        ''' The next byte, or -1 when the relay has closed the connection.
        ''' </summary>
        Public Function ReadByte() As Integer
            If lstReceived.Count = 0 Then
                Dim bytBuffer(4095) As Byte
                Dim intCount As Integer = 0
                Try
                    intCount = objClient.GetStream().Read(bytBuffer, 0, bytBuffer.Length)
                Catch ex As IOException
                End Try
                If intCount <= 0 Then Return -1
                lstReceived.AddRange(bytBuffer.Take(intCount))
            End If
            Dim intByte As Integer = lstReceived(0)
            lstReceived.RemoveAt(0)
            Return intByte
        End Function

        ''' <summary>
        ''' The next line without its CR (and LF), or Nothing when the connection is closed.
        ''' </summary>
        Public Function ReadLine() As String
            Dim sbdLine As New StringBuilder
            Do
                Dim intByte As Integer = ReadByte()
                If intByte < 0 Then Return Nothing
                If intByte = 13 Then Return sbdLine.ToString
                If intByte <> 10 Then sbdLine.Append(ChrW(intByte))
            Loop
        End Function

        ''' <summary>
        ''' Skips lines up to the first that starts with strStart and returns it.
        ''' </summary>
        Public Function ReadUntil(strStart As String) As String
            Do
                Dim strLine As String = ReadLine()
                Assert.True(strLine IsNot Nothing, "Closed before a line starting with " & strStart)
                If strLine.StartsWith(strStart) Then Return strLine
            Loop
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            objClient.Close()
        End Sub
    End Class

    ''' <summary>
    ''' Answers the callsign and password prompts; the relay's greeting ends in its command prompt.
    ''' </summary>
    Private Function Login(strCallsign As String, Optional strPassword As String = "HAM_PASSWORD") As SessionClient
        Dim objClient As New SessionClient(intPort)
        Assert.Equal("Callsign :", objClient.ReadLine())
        objClient.Send(strCallsign)
        Assert.Equal("Password :", objClient.ReadLine())
        objClient.Send(strPassword)
        Return objClient
    End Function

    ''' <summary>
    ''' The "F>" line that closes a proposal block: the negated sum of its characters and CRs.
    ''' </summary>
    Private Shared Function ProposalChecksum(strProposal As String) As String
        Dim intSum As Integer = strProposal.Sum(Function(c) AscW(c)) + 13
        Return "F> " & ((-intSum) And &HFF).ToString("X2")
    End Function

    Private Shared Function PendingFor(strUser As String) As List(Of String)
        Return objLocalDatabase.GetPendingMessageIdList(New ArrayList From {strUser}, True).Values.Cast(Of String).ToList
    End Function

#End Region

    <Fact>
    Public Sub AsciiUserSendsAndAddresseeListsReadsAndKills()
        Using objSender As SessionClient = Login("K1ABC")
            objSender.ReadUntil(strSiteCallsign & " RMS Relay >")
            objSender.Send("SP N0CALL")
            Assert.Equal("Enter subject line for new message:", objSender.ReadLine())
            objSender.Send("Meeting")
            objSender.ReadUntil("Enter the message body")
            objSender.Send("See you at noon.")
            objSender.Send("/EX")
            Dim strAccepted As String = objSender.ReadUntil("Your message ")
            Dim strMid As String = strAccepted.Split(" "c)(2)
            objSender.Send("LM")
            Assert.Equal("No messages pending...", objSender.ReadUntil("No messages"))

            Using objAddressee As SessionClient = Login("N0CALL")
                objAddressee.ReadUntil(strSiteCallsign & " RMS Relay >")
                objAddressee.Send("LM")
                Dim strListed As String = objAddressee.ReadLine()
                Assert.StartsWith(strMid & " ", strListed)
                Assert.EndsWith(" K1ABC Meeting", strListed)
                objAddressee.ReadUntil(strSiteCallsign & " RMS Relay >")
                objAddressee.Send("R " & strMid)
                Assert.Equal("Message ID: " & strMid, objAddressee.ReadLine())
                objAddressee.ReadUntil("See you at noon.")
                objAddressee.Send("K " & strMid)
                Assert.Equal(strMid & " completed...", objAddressee.ReadUntil(strMid))
                Assert.Empty(PendingFor("N0CALL"))
                objAddressee.Send("LM")
                Assert.Equal("No messages pending...", objAddressee.ReadUntil("No messages"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub B2ClientSendsCompressedMessageAndAddresseeReceivesIt()
        Using objSender As SessionClient = Login("K1ABC")
            objSender.ReadUntil(strSiteCallsign & " RMS Relay >")
            objSender.Send("[TestClient-1.0-B2FHM$]")
            Dim objMessage As New LocalMessage
            objMessage.SetMessageID("B2TEST000001")
            objMessage.SetSender("K1ABC")
            objMessage.AddAddress("N0CALL")
            objMessage.SetSubject("Over B2")
            objMessage.SetBody("Compressed body")
            Dim strProposal As String = objMessage.B2Proposal()
            objSender.Send(strProposal)
            objSender.Send(ProposalChecksum(strProposal))
            Assert.Equal("FS Y", objSender.ReadUntil("FS"))
            objSender.SendBytes(objMessage.B2Output(0))
            ' Stored before the relay goes on with its own (empty) proposal.
            Assert.Equal("FF", objSender.ReadUntil("F"))
            objSender.Send("FQ")
        End Using
        Assert.Equal({"B2TEST000001"}, PendingFor("N0CALL"))

        Using objAddressee As SessionClient = Login("N0CALL")
            objAddressee.ReadUntil(strSiteCallsign & " RMS Relay >")
            objAddressee.Send("[TestClient-1.0-B2FHM$]")
            objAddressee.Send("FF")
            Dim strProposal As String = objAddressee.ReadUntil("FC ")
            Assert.Equal(ProposalChecksum(strProposal), objAddressee.ReadLine())
            objAddressee.Send("FS Y")
            Dim strField() As String = strProposal.Split(" "c)
            Dim objReceived As New LocalMessage
            objReceived.MessageIdRMS = strField(2)
            objReceived.intUncompressedSize = CInt(strField(3))
            Dim intResult As Integer
            Do
                Dim intByte As Integer = objAddressee.ReadByte()
                Assert.True(intByte >= 0, "Closed inside the B2 message")
                intResult = objReceived.BinaryInput(CByte(intByte))
                Assert.True(intResult >= 0)
            Loop Until intResult = CompressionResult.Success
            Assert.Equal(CInt(strField(4)), objReceived.CompressedSize)
            Assert.True(objReceived.Decompress(True, "test"))
            Assert.True(objReceived.DecodeB2Message())
            Assert.Equal("Over B2", objReceived.Subject)
            Assert.Equal("Compressed body", objReceived.Body)
            Assert.Equal("K1ABC", objReceived.Sender.RadioAddress)

            ' The next FF confirms the delivery; nothing is left to send.
            Assert.Equal("FF", objAddressee.ReadLine())
            objAddressee.Send("FF")
            Assert.Equal("FQ", objAddressee.ReadLine())
        End Using
        Assert.Empty(PendingFor("N0CALL"))
    End Sub

    <Fact>
    Public Sub WrongPasswordAndWrongSecureLoginAnswerAreRefused()
        ' An account as the central service keeps it, its hash downloaded with our challenge.
        blnPostOfficePasswords = True
        Assert.Equal("", objWL2KInterop.AccountAdd("K2SEC", "secret1"))
        Assert.True(objLocalDatabase.DownloadPasswords())

        Using objClient As SessionClient = Login("K1ABC", "WRONG")
            Assert.StartsWith("*** RMS Relay Password does not match", objClient.ReadLine())
            Assert.Null(objClient.ReadLine())
        End Using

        For Each strSecret As String In {"wrong", "secret1"}
            Using objClient As SessionClient = Login("K2SEC")
                Dim strChallenge As String = objClient.ReadUntil(";PQ: ").Substring(5)
                Assert.Equal(strCurrentChallenge, strChallenge)
                objClient.ReadUntil(strSiteCallsign & " RMS Relay >")
                objClient.Send("[TestClient-1.0-B2FHM$]")
                objClient.Send(";PR: " & MakeChallengeResponse(strChallenge, strSecret))
                objClient.Send("FF")
                If strSecret = "wrong" Then
                    Assert.StartsWith("*** RMS Relay Secure login failed. Incorrect password for K2SEC", objClient.ReadLine())
                Else
                    Assert.Equal("FQ", objClient.ReadLine())
                End If
            End Using
        Next

        ' A server logs in with its name alone and answers the ";SQ:" challenge.
        For Each strSecret As String In {"wrong", strHamPassword}
            Using objClient As New SessionClient(intPort)
                Assert.Equal("Callsign :", objClient.ReadLine())
                objClient.Send("K1ABC W1SRV")
                Dim strChallenge As String = objClient.ReadUntil(";SQ: ").Substring(5)
                objClient.Send(";SR: " & MakeChallengeResponse(strChallenge, strSecret) & " 0 0")
                If strSecret = "wrong" Then
                    Assert.StartsWith("*** RMS Relay Secure Server login failed", objClient.ReadLine())
                Else
                    objClient.ReadUntil(strSiteCallsign & " RMS Relay >")
                End If
            End Using
        Next
    End Sub

    <Fact>
    Public Sub MalformedProposalIsRefused()
        Using objClient As SessionClient = Login("K1ABC")
            objClient.ReadUntil(strSiteCallsign & " RMS Relay >")
            objClient.Send("[TestClient-1.0-B2FHM$]")
            objClient.Send("FC EM B2TEST000009 many 10 0")
            Assert.StartsWith("*** [129] RMS Relay invalid or oversized B2 proposal", objClient.ReadLine())
        End Using
        Assert.Empty(PendingFor("N0CALL"))
    End Sub

    <Fact>
    Public Sub ConnectionsBeyondTenFromOneAddressAreRefusedAndIdleOnesPurged()
        Dim lstClients As New List(Of SessionClient)
        Dim intSavedIdle As Integer = intMaxIdleTime
        Try
            For intN As Integer = 1 To 10
                lstClients.Add(New SessionClient(intPort))
                Assert.Equal("Callsign :", lstClients.Last.ReadLine())
            Next
            Using objEleventh As New SessionClient(intPort)
                Assert.Null(objEleventh.ReadLine())
            End Using
            Assert.Equal(10, objInbound.Connections)

            ' With no idle time allowed, the periodic purge ends every session.
            intMaxIdleTime = 0
            objInbound.PurgeStuckConnections()
            Assert.Equal(0, objInbound.Connections)
            Assert.Null(lstClients.First.ReadLine())
        Finally
            intMaxIdleTime = intSavedIdle
            lstClients.ForEach(Sub(c) c.Dispose())
        End Try
    End Sub

End Class
