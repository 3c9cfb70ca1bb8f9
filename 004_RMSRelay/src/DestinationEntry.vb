''' <summary>
''' One addressee of a message, tied to it by MessageId. Priority is held as text, as SaveMessage
''' writes it.
''' </summary>
Public Class DestinationEntry
    Public MessageId As String = ""
    Public Priority As String = ""
    Public Destination As String = ""
    Public ForwardedTo As String = ""
    Public DeliveredVia As MessageDeliveryMethod = MessageDeliveryMethod.None
    Public blnLocalOnly As Boolean = False
End Class
