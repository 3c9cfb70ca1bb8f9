''' <summary>
''' The relay's SMTP and POP3 listeners accept a client on a loopback port, send their session's
''' greeting and hand every received line to the session, whose answers come back on the socket.
''' Several commands sent in one write are answered one by one.
''' </summary>
Public Class MailListenerTests

    Private Shared Sub SendText(objClient As Net.Sockets.TcpClient, strText As String)
        Dim bytData() As Byte = Encoding.ASCII.GetBytes(strText)
        objClient.GetStream().Write(bytData, 0, bytData.Length)
    End Sub

    Private Shared Function OpenReader(objClient As Net.Sockets.TcpClient) As StreamReader
        objClient.ReceiveTimeout = 10000
        Return New StreamReader(objClient.GetStream(), Encoding.ASCII)
    End Function

    <Fact>
    Public Sub SmtpPortGreetsAndAnswersEachLine()
        Dim intPort As Integer = FreeLoopbackPort()
        Dim objPort As New SMTPPort("127.0.0.1", intPort)
        Try
            Using objClient As New Net.Sockets.TcpClient("127.0.0.1", intPort)
                Dim objReader As StreamReader = OpenReader(objClient)
                Assert.StartsWith("220 ", objReader.ReadLine())

                SendText(objClient, "EHLO tester" & vbCrLf & "QUIT" & vbCrLf)
                Dim strFirst As String = objReader.ReadLine()
                Assert.StartsWith("250-", strFirst)
                Assert.EndsWith(" Hello tester", strFirst)
                Assert.Equal("250-AUTH LOGIN PLAIN", objReader.ReadLine())
                Assert.Equal("250-AUTH=LOGIN PLAIN", objReader.ReadLine())
                Assert.Equal("250 OK", objReader.ReadLine())
                Assert.Equal("221 Closing Service", objReader.ReadLine())
                ' The session ends the connection after its 221 reply.
                Assert.Null(objReader.ReadLine())
            End Using
        Finally
            objPort.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Pop3PortGreetsAndAnswersEachLine()
        Dim intPort As Integer = FreeLoopbackPort()
        Dim objPort As New POP3Port("127.0.0.1", intPort)
        Try
            Using objClient As New Net.Sockets.TcpClient("127.0.0.1", intPort)
                Dim objReader As StreamReader = OpenReader(objClient)
                Assert.StartsWith("+OK", objReader.ReadLine())

                ' STAT is refused before a login; QUIT closes the connection.
                SendText(objClient, "USER tester" & vbCrLf & "STAT" & vbCrLf & "QUIT" & vbCrLf)
                Assert.StartsWith("+OK", objReader.ReadLine())
                Assert.StartsWith("-ERR", objReader.ReadLine())
                Assert.StartsWith("+OK", objReader.ReadLine())
                Assert.Null(objReader.ReadLine())
            End Using
        Finally
            objPort.Close()
        End Try
    End Sub

    <Fact>
    Public Sub SmtpPortRefusesClientsOutsideTheIPRestriction()
        Dim strSavedRestriction As String = strSmtpIPRestriction
        Dim intPort As Integer = FreeLoopbackPort()
        Dim objPort As New SMTPPort("127.0.0.1", intPort)
        Dim strLine As String = Nothing
        Try
            strSmtpIPRestriction = "10.*.*.*"
            Using objClient As New Net.Sockets.TcpClient("127.0.0.1", intPort)
                Dim objReader As StreamReader = OpenReader(objClient)
                Try
                    strLine = objReader.ReadLine()
                Catch ex As IOException
                End Try
            End Using
            Assert.Null(strLine)
        Finally
            strSmtpIPRestriction = strSavedRestriction
            objPort.Close()
        End Try
    End Sub

End Class
