''' <summary>
''' Single entry for authorized SMTP sender (using a login validation).
''' </summary>
Public Class EmailAuthorizedEntry

    ''' <summary>
    ''' Both fields start empty rather than Nothing, so comparing them on a new entry never
    ''' meets a null string.
    ''' </summary>
    Public Callsign As String = ""                      ' callsign is the SMTP username

    Public Password As String = ""                      ' login/password to match with SMTP client setting

End Class
