''' <summary>
''' Pairs a message id with its LocalMessage, which stays Nothing until it is assigned.
''' </summary>
Public Class PendingMessageEntry
    Public strMessageId As String = ""
    Public objMessage As LocalMessage = Nothing
End Class
