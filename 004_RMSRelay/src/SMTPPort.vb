''' <summary>
''' The relay's SMTP listener (objSMTPPort): one SMTPSession per connection on the [SMTP POP]
''' address and SMTP port. StartSMTPandPOP creates it and StopSMTP closes it.
''' </summary>
Public Class SMTPPort
    Inherits MailPort(Of SMTPSession)

    Public Sub New(strIPAddress As String, intPort As Integer)
        MyBase.New("SMTP", strIPAddress, intPort)
    End Sub

    Protected Overrides Function NewSession(strConnectionId As String, strRemoteHost As String) As SMTPSession
        Return New SMTPSession(Me, strConnectionId, strRemoteHost)
    End Function

    Protected Overrides Sub SessionDataIn(objSession As SMTPSession, strText As String)
        objSession.DataIn(strText)
    End Sub

    Protected Overrides Sub SessionClose(objSession As SMTPSession)
        objSession.Close()
    End Sub

End Class
