Imports CleverComponents.InetSuite
Imports System.Collections.Generic

''' <summary>
''' Folder is written on save but not restored by MessageStore.Load.
''' </summary>
Public Class MessageItem
	Public Property Name As String
	Public Property UID As Integer
	Public Property Flags As Integer
	Public Property [Date] As DateTime
	Public Property Folder As String
End Class

''' <summary>
''' Count is set to Items.Count on save and is not read back on load.
''' </summary>
Public Class MessageInfo
	Public Property Count() As Integer
	Public Property Items() As List(Of MessageItem) = New List(Of MessageItem)()
End Class

''' <summary>
''' Stores one mailbox's message list as JSON under the key PropertyName + user name + mailbox name.
''' </summary>
Public Class MessageStore
	Public Const PropertyName As String = "MessageInfo"
	Public Property Messages() As Imap4MessageList
	Public Property UserName() As String
	Public Property MailBox() As String

	Public Sub New(messages__1 As Imap4MessageList, userName__2 As String, mailBox__3 As String)
		Me.Messages = messages__1
		Me.UserName = ImapFixUsername(userName__2)
		Me.MailBox = mailBox__3
	End Sub

	Public Function Exists() As Boolean
		Return Not String.IsNullOrWhiteSpace(Imap4Property.Load(MessageStore.PropertyName, ImapFixUsername(Me.UserName), Me.MailBox, ""))
	End Function

	Public Overridable Sub Load()
		' Cleared first, so a missing or blank store leaves an empty list, never the previous
		' contents.
		Messages.Clear()
		Dim json As String = Imap4Property.Load(MessageStore.PropertyName, ImapFixUsername(UserName), MailBox, "")
		If Not String.IsNullOrWhiteSpace(json) Then
			Dim info As MessageInfo = WinlinkInterop.JsonSerializer(Of MessageInfo).DeSerialize(json)
			' A JSON value that deserializes to Nothing also leaves the list empty.
			If info IsNot Nothing Then
				For Each storedItem As MessageItem In info.Items
					Dim msg As New Imap4MessageItem()
					msg.Name = storedItem.Name
					msg.UID = storedItem.UID
					msg.Flags = CType(storedItem.Flags, MailMessageFlags)
					msg.Date = storedItem.Date
					Messages.Add(msg)
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Writes a snapshot of the whole current list, replacing whatever was stored before.
	''' </summary>
	Public Overridable Sub Save()
		Dim info As New MessageInfo()

		For Each message As Imap4MessageItem In Me.Messages
			Dim item As New MessageItem()
			item.Name = message.Name
			item.UID = message.UID
			item.Flags = CInt(message.Flags)
			item.Date = message.Date
			' Every item records the store's mailbox name, not one taken from the message.
			item.Folder = Me.MailBox
			info.Items.Add(item)
		Next
		info.Count = info.Items.Count
		Dim json As String = WinlinkInterop.JsonSerializer(Of MessageInfo).Serialize(info)
		Imap4Property.Save(MessageStore.PropertyName, ImapFixUsername(Me.UserName), Me.MailBox, json)
	End Sub

	''' <summary>
	''' Removes only the stored list. The Messages collection in memory is not changed.
	''' </summary>
	Public Overridable Sub Delete()
		'remove messages from the store for this recycled mailbox
		Imap4Property.Delete(MessageStore.PropertyName, ImapFixUsername(Me.UserName), Me.MailBox)
	End Sub

End Class
