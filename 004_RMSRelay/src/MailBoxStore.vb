Imports CleverComponents.InetSuite

''' <summary>
''' JSON form of one mailbox's state. Attributes holds the integer value of Imap4MailBoxAttributes.
''' </summary>
<Serializable>
Public Class MailboxInfo
	Public Property IsSubscribed As Boolean
	Public Property UIDNext As Integer
	Public Property UIDValidity As String
	Public Property Attributes As Integer
End Class

''' <summary>
''' Stores one user's mailbox state as JSON under the key PropertyName + user name + mailbox name.
''' </summary>
Public Class MailBoxStore
	Public Const PropertyName As String = "MailboxInfo"
	Public Property MailBox() As Imap4MailBoxItem
	Public Property UserName() As String

	Public Sub New(mailBox__1 As Imap4MailBoxItem, userName__2 As String)
		Me.MailBox = mailBox__1
		' Every mailbox built here gets NoInferiors. Load replaces Attributes with the stored
		' value, so the flag remains only if it was saved.
		Me.MailBox.Attributes = Me.MailBox.Attributes Or Imap4MailBoxAttributes.NoInferiors
		Me.UserName = ImapFixUsername(userName__2)
	End Sub

	Public Function Exists() As Boolean
		' A stored value that is blank or only whitespace counts as missing.
		Return Not String.IsNullOrWhiteSpace(Imap4Property.Load(MailBoxStore.PropertyName, ImapFixUsername(Me.UserName), Me.MailBox.Name, ""))
	End Function

	Public Overridable Sub Load()

		ImapTrace("IMAP Loading mailbox info for: " & ImapFixUsername(UserName) & " : " & MailBox.Name)
		Dim json As String = Imap4Property.Load(MailBoxStore.PropertyName, ImapFixUsername(UserName), MailBox.Name, "")
		' When no JSON is stored, the mailbox keeps the values it had before Load.
		If Not String.IsNullOrWhiteSpace(json) Then
			Dim info As MailboxInfo = WinlinkInterop.JsonSerializer(Of MailboxInfo).DeSerialize(json)
			MailBox.IsSubscribed = info.IsSubscribed
			MailBox.UIDNext = info.UIDNext
			MailBox.UIDValidity = info.UIDValidity
			MailBox.Attributes = CType(info.Attributes, Imap4MailBoxAttributes)
			MailBox.Data = Nothing
		End If
	End Sub

	Public Overridable Sub Save()
		ImapTrace("IMAP Saving mailbox info for: " & ImapFixUsername(UserName) & " : " & MailBox.Name)
		Dim info As MailboxInfo = New MailboxInfo()
		info.IsSubscribed = MailBox.IsSubscribed
		info.UIDNext = MailBox.UIDNext
		info.UIDValidity = MailBox.UIDValidity
		' The enum is stored as its integer value and cast back in Load.
		info.Attributes = MailBox.Attributes

		Dim json As String = WinlinkInterop.JsonSerializer(Of MailboxInfo).Serialize(info)

		Imap4Property.Save(MailBoxStore.PropertyName, ImapFixUsername(UserName), MailBox.Name, json)
	End Sub
	Public Overridable Sub Delete()
		ImapTrace("IMAP Deleting mailbox info for: " & ImapFixUsername(UserName) & " : " & MailBox.Name)
		Imap4Property.Delete(MailBoxStore.PropertyName, ImapFixUsername(UserName), MailBox.Name)
	End Sub

	''' <summary>
	''' Reads the stored JSON under the old name before renaming, because every key includes
	''' MailBox.Name.
	''' </summary>
	Public Overridable Sub MoveTo(mailBoxName As String)
		'When a mailbox is renamed, we have to re-save the store in the new location'

		Dim userName As String = ImapFixUsername(Me.UserName)
		Dim currentMailboxName As String = Me.MailBox.Name
		Dim currentJson As String = Imap4Property.Load(MailBoxStore.PropertyName, userName, Me.MailBox.Name, "")
		' The name changes even when nothing is stored, and the old key is always deleted.
		Me.MailBox.Name = mailBoxName
		ImapTrace("IMAP Moving mailbox " & currentMailboxName & " to " & mailBoxName)

		' Example: moving "Drafts" to "Old" copies its JSON to "Old" and then deletes the "Drafts"
		' entry. With no JSON, only the delete runs.
		If Not String.IsNullOrWhiteSpace(currentJson) Then
			Imap4Property.Save(MailBoxStore.PropertyName, userName, Me.MailBox.Name, currentJson)
		End If
		Imap4Property.Delete(MailBoxStore.PropertyName, userName, currentMailboxName)
	End Sub
End Class
