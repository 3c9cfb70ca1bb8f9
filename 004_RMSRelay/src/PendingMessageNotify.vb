''' <summary>
''' lstMessageId is not created here, so it is Nothing until a caller assigns a list.
''' </summary>
Public Class PendingMessageNotify
    Public intNotifyHours As Integer
    Public lstMessageId As List(Of String)
End Class
