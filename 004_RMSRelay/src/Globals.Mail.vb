Partial Public Module Globals

#Region "E-mail servers"

    ''' <summary>
    ''' Starts the SMTP, POP3 and IMAP servers on the [SMTP POP] address and ports held in
    ''' strSmtpIPAddress, intSMTPPortNumber, intPOP3PortNumber and intImapPort. The SMTP and POP3
    ''' listeners refuse clients outside the IP Restriction. Servers still running are stopped
    ''' first, so a call after a settings change restarts all three on the new values.
    ''' </summary>
    Public Sub StartSMTPandPOP()
        StopSMTP()
        Try
            EmailLog("Starting e-mail servers on " & strSmtpIPAddress & ": SMTP port " & intSMTPPortNumber.ToString &
                     ", POP port " & intPOP3PortNumber.ToString & ", IMAP port " & intImapPort.ToString &
                     ", IP restriction " & strSmtpIPRestriction, False)
            objSMTPPort = New SMTPPort(strSmtpIPAddress, intSMTPPortNumber)
            objPOP3Port = New POP3Port(strSmtpIPAddress, intPOP3PortNumber)
            objImapServer = New MailIMAPMain
            objImapServer.StartImap()
        Catch ex As Exception
            Exception("[StartSMTPandPOP] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Stops whichever of the three servers are running and clears their references; each is
    ''' stopped on its own, so one failure does not keep the others open.
    ''' </summary>
    Public Sub StopSMTP()
        Try
            If objSMTPPort IsNot Nothing Then objSMTPPort.Close()
        Catch ex As Exception
            Exception("[StopSMTP] SMTP: " & ex.Message, False)
        End Try
        objSMTPPort = Nothing
        Try
            If objPOP3Port IsNot Nothing Then objPOP3Port.Close()
        Catch ex As Exception
            Exception("[StopSMTP] POP3: " & ex.Message, False)
        End Try
        objPOP3Port = Nothing
        Try
            If objImapServer IsNot Nothing Then
                objImapServer.StopImap()
                objImapServer.Dispose()
            End If
        Catch ex As Exception
            Exception("[StopSMTP] IMAP: " & ex.Message, False)
        End Try
        objImapServer = Nothing
    End Sub

#End Region

End Module
