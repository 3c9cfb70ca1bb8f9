Imports WinlinkMqtt

''' <summary>
''' Sizes and times are held as text. CSize starts at "0", so it parses as a number before being
''' set.
''' </summary>
Public Class RegisterEntry
	Public MessageId As String = ""
	Public Time As String = ""
	Public Sender As String = ""
	Public Source As String = ""
	Public Location As String = ""
	Public Precedence As String = "R"
	Public Attachment As String = ""
	Public CSize As String = "0"
	Public Subject As String = ""
	Public RMSOriginator As String = ""
	Public RMSDestination As String = ""
	Public SentNotification As Boolean = False
	Public DeliveredToCMS As Boolean = False
End Class

Public Class DestinationEntry
	Public MessageId As String = ""
	Public Priority As String = ""
	Public Destination As String = ""
	Public ForwardedTo As String = ""
	''' <summary>
	''' Stays None until a delivery method is recorded.
	''' </summary>
	Public DeliveredVia As MessageDeliveryMethod = MessageDeliveryMethod.None
	Public blnLocalOnly As Boolean = False
End Class

Public Class PendingMessageEntry
	Public strMessageId As String = ""
	Public objMessage As LocalMessage = Nothing
End Class

Public Class PendingMessageNotify
	Public intNotifyHours As Integer
	''' <summary>
	''' Nothing until assigned.
	''' </summary>
	Public lstMessageId As List(Of String)
End Class

Public Class PendingRMSEntry
	'when dicCachedRMSList is loaded the list of possible nearby RMS servers to connect to is loaded into the first RMS in the list. After that we 
	'check it's status to determine if it's worth connecting, and schedule any pending messages it can handle immediately if it is. We can also set it to 
	'busy if any connection fail with it. If the same RMS has come up for connection within x minutes of the cache timestamp we just delay that RMS 
	'until the cache timestamp +x minutes.
	Public strCallsign, strFrequency As String
	Public intQuality, intReliability, intPactorLevel As Integer
	''' <summary>
	''' Nothing until assigned.
	''' </summary>
	Public lstRecipients As List(Of String)
	Public strFirstMessageId, strFirstMessageDest As String
End Class

Public Class MessageDetail
	Public Property MessageId As String
	Public Property MessageSize As Integer
	Public Property MessageDate As DateTime
	Public Property MarkForDelete As Boolean
End Class

Public Class GroupAddressEntry
	Public strCallsign As String = ""
	Public lstAddress As New List(Of String)
	Public strSubjectFilter As String = ""
	Public strEnteredBy As String = ""
	''' <summary>
	''' Nothing here keeps strAddressList and lstAddress in step.
	''' </summary>
	Public strAddressList As String = ""
End Class

Public Class EmailAuthorizedEntry
	Public Callsign As String = ""
	Public Password As String = ""
End Class
