''' <summary>
''' One message's row in the register. Numbers are kept as text, e.g. CSize "0" is parsed by
''' Convert.ToInt32 in GetMessageSize, and Precedence defaults to routine written as digits.
''' </summary>
Public Class RegisterEntry
    ' Stores information in the message register
    Public MessageId As String = ""
    Public Time As String = ""
    Public Sender As String = ""
    Public Source As String = ""
    Public Location As String = ""
    Public Precedence As String = Convert.ToInt32(MessagePrecedences.R_Routine).ToString
    Public Attachment As String = ""
    Public CSize As String = "0"
    Public Subject As String = ""
    Public RMSOriginator As String = ""
    Public RMSDestination As String = ""
    Public SentNotification As Boolean = False
    Public DeliveredToCMS As Boolean = False
    Public LocalOnly As Boolean = False
    Public FromCMS As Boolean = False
End Class
