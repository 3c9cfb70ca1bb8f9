''' <summary>
''' The relay's POP3 listener (objPOP3Port): one POP3Session per connection on the [SMTP POP]
''' address and POP port. StartSMTPandPOP creates it and StopSMTP closes it.
''' </summary>
Public Class POP3Port
    Inherits MailPort(Of POP3Session)

    Public Sub New(strIPAddress As String, intPort As Integer)
        MyBase.New("POP3", strIPAddress, intPort)
    End Sub

    Protected Overrides Function NewSession(strConnectionId As String, strRemoteHost As String) As POP3Session
        Return New POP3Session(Me, strConnectionId, strRemoteHost)
    End Function

    Protected Overrides Sub SessionDataIn(objSession As POP3Session, strText As String)
        objSession.DataIn(strText)
    End Sub

    Protected Overrides Sub SessionClose(objSession As POP3Session)
        objSession.Close()
    End Sub

End Class
