' Persists per-user IMAP mailbox state as JSON in a property store keyed by user name and mailbox
' name. MailboxInfo is the serialised shape. MailBoxStore wraps one mailbox item and copies its
' subscription, UID counters and attributes to and from that record. It also checks whether a
' record exists, deletes records and renames a mailbox by moving its record.
Imports WinlinkInterop
Imports CleverComponents.InetSuite

<Serializable>
Public Class MailboxInfo
    Public Property IsSubscribed As Boolean
    Public Property UIDNext As Integer
    Public Property UIDValidity As String
    Public Property Attributes As Integer
End Class

Public Class MailBoxStore

    Public Const PropertyName As String = "MailboxInfo"
    Public Property MailBox As Imap4MailBoxItem
    Public Property UserName As String

    ''' <summary>
    ''' Constructing a store ORs NoInferiors into the caller's own item, so that mailbox is marked
    ''' as unable to hold child mailboxes and later saves include that bit.
    ''' </summary>
    Public Sub New(mailBox__1 As Imap4MailBoxItem, userName__2 As String)
        Me.MailBox = mailBox__1
        Me.MailBox.Attributes = (Me.MailBox.Attributes Or Imap4MailBoxAttributes.NoInferiors)
        Me.UserName = ImapFixUsername(userName__2)
    End Sub

    ''' <summary>
    ''' A record counts as present only when the stored string is not blank; the empty default
    ''' covers a missing key.
    ''' </summary>
    Public Function Exists() As Boolean
        Dim s As String = Imap4Property.Load(PropertyName, ImapFixUsername(Me.UserName), Me.MailBox.Name, "")
        Return Not String.IsNullOrWhiteSpace(s)
    End Function

    Public Overridable Sub Load()

        Dim fixedUserName As String = ImapFixUsername(Me.UserName)
        ImapTrace("IMAP Loading mailbox info for: " + fixedUserName + " : " + Me.MailBox.Name)
        Dim s As String = Imap4Property.Load(PropertyName, fixedUserName, Me.MailBox.Name, "")
        ' A missing or blank record leaves the item's current values in place.
        If (Not String.IsNullOrWhiteSpace(s)) Then
            Dim info As MailboxInfo = JsonSerializer(Of MailboxInfo).DeSerialize(s)
            Me.MailBox.IsSubscribed = info.IsSubscribed
            Me.MailBox.UIDNext = info.UIDNext
            Me.MailBox.UIDValidity = info.UIDValidity
            Me.MailBox.Attributes = CType(info.Attributes, Imap4MailBoxAttributes)

            ' note: there have been problems with repeated retrieval from the DB if data is not cleared
            Me.MailBox.Data = Nothing
        End If
    End Sub

    Public Overridable Sub Save()

        Dim fixedUserName As String = ImapFixUsername(Me.UserName)

        ImapTrace("IMAP Saving mailbox info for: " + fixedUserName + " : " + Me.MailBox.Name)
        Dim s As String = JsonSerializer(Of MailboxInfo).Serialize(New MailboxInfo With {.IsSubscribed = Me.MailBox.IsSubscribed,
                                                                   .UIDNext = Me.MailBox.UIDNext,
                                                                   .UIDValidity = Me.MailBox.UIDValidity,
                                                                   .Attributes = CInt(Me.MailBox.Attributes)})
        Imap4Property.Save(PropertyName, fixedUserName, Me.MailBox.Name, s)
    End Sub

    Public Overridable Sub Delete()
        Dim fixedUserName As String = ImapFixUsername(Me.UserName)

        ImapTrace("IMAP Deleting mailbox info for: " + fixedUserName + " : " + Me.MailBox.Name)
        Imap4Property.Delete(PropertyName, fixedUserName, Me.MailBox.Name)
    End Sub

    ''' <summary>
    ''' Copies the raw stored text to the new key before deleting the old one, so an interruption
    ''' between the two steps leaves the record under both names rather than neither. The item's
    ''' Name also changes, and a blank record is still written under the new name.
    ''' </summary>
    Public Overridable Sub MoveTo(mailBoxName As String)
        Dim fixedUserName As String = ImapFixUsername(Me.UserName)
        Dim oldName As String = Me.MailBox.Name
        Dim s As String = Imap4Property.Load(PropertyName, fixedUserName, Me.MailBox.Name, "")
        Me.MailBox.Name = mailBoxName
        ImapTrace("IMAP Moving mailbox " + oldName + " to " + mailBoxName)
        Imap4Property.Save(PropertyName, fixedUserName, Me.MailBox.Name, s)
        Imap4Property.Delete(PropertyName, fixedUserName, oldName)
    End Sub
End Class
