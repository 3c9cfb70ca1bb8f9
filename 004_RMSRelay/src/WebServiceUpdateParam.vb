''' <summary>
''' Groups six public string fields and two Boolean flags, with no behaviour or validation of its
''' own.
''' </summary>
Public Class WebServiceUpdateParam
    Public MessageID As String
    Public Sender As String
    Public Subject As String
    Public RMSOriginator As String
    Public RMSDestination As String
    Public Body As String
    Public RadioOnly As Boolean
    Public AutoForward As Boolean
End Class
