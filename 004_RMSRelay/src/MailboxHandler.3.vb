' Maps the IMAP server component's mailbox and message events onto per-user stores. Assigning
' Server detaches the handlers from the previous server and attaches them to the new one. Each
' handler normalises the connection's user name and mailbox name. It then reads or writes
' MailBoxStore records for folder state and MessageStore lists for UIDs and flags, while message
' bodies go through MessageUtils. Every event handler and the Server setter lock on the instance,
' so events are handled one at a time, and Option Compare Text makes each = and <> string
' comparison here case-insensitive.
Option Compare Text

Imports System.Globalization
Imports System.IO
Imports CleverComponents.InetSuite
Imports WinlinkInterop

Public Class MailboxHandler
    Private _server As Imap4Server
    ''' <summary>
    ''' The setter clears handlers from the old server before replacing it, so a server never holds
    ''' duplicate subscriptions and a replaced server stops calling into this instance. Assigning
    ''' Nothing only detaches.
    ''' </summary>
    Public Property Server As Imap4Server
        Set(ByVal value As Imap4Server)
            ' Locking on the instance keeps a server swap from interleaving with an event handler,
            ' since every handler locks the same object.
            SyncLock Me
                Me.CleanEventHandlers()
                Me._server = value
                If (Not Me._server Is Nothing) Then
                    Me.InitEventHandlers()
                End If
            End SyncLock
        End Set
        Get
            Return Me._server
        End Get
    End Property

    ''' <summary>
    ''' Wires all ten server events to the handlers below; the Server setter calls this after
    ''' _server has been set.
    ''' </summary>
    Protected Overridable Sub InitEventHandlers()
        If (Not Me._server Is Nothing) Then
            AddHandler _server.GetMailBoxes, New Imap4GetMailBoxesEventHandler(AddressOf Me.DoGetMailBoxes)
            AddHandler _server.UpdateMailBox, New Imap4UpdateMailBoxEventHandler(AddressOf Me.DoUpdateMailBox)
            AddHandler _server.CreateMailBox, New Imap4MailBoxEventHandler(AddressOf Me.DoCreateMailbox)
            AddHandler _server.DeleteMailBox, New Imap4MailBoxEventHandler(AddressOf Me.DoDeleteMailBox)
            AddHandler _server.RenameMailBox, New Imap4RenameMailBoxEventHandler(AddressOf Me.DoRenameMailBox)
            AddHandler _server.GetMessages, New Imap4MessagesEventHandler(AddressOf Me.DoGetMessages)
            AddHandler _server.UpdateMessages, New Imap4MessagesEventHandler(AddressOf Me.DoUpdateMessages)
            AddHandler _server.DeleteMessage, New Imap4MessageEventHandler(AddressOf Me.DoDeleteMessage)
            AddHandler _server.GetMessageSource, New Imap4GetMessageSourceEventHandler(AddressOf Me.DoGetMessageSource)
            AddHandler _server.AppendMessage, New Imap4AppendMessageEventHandler(AddressOf Me.DoAppendMessage)
        End If
    End Sub

    ''' <summary>
    ''' Removal works with freshly built delegates because delegates for the same method and target
    ''' compare equal.
    ''' </summary>
    Public Overridable Sub CleanEventHandlers()
        If (Not Me._server Is Nothing) Then
            RemoveHandler Me._server.GetMailBoxes, New Imap4GetMailBoxesEventHandler(AddressOf Me.DoGetMailBoxes)
            RemoveHandler Me._server.UpdateMailBox, New Imap4UpdateMailBoxEventHandler(AddressOf Me.DoUpdateMailBox)
            RemoveHandler Me._server.CreateMailBox, New Imap4MailBoxEventHandler(AddressOf Me.DoCreateMailbox)
            RemoveHandler Me._server.DeleteMailBox, New Imap4MailBoxEventHandler(AddressOf Me.DoDeleteMailBox)
            RemoveHandler Me._server.RenameMailBox, New Imap4RenameMailBoxEventHandler(AddressOf Me.DoRenameMailBox)
            RemoveHandler Me._server.GetMessages, New Imap4MessagesEventHandler(AddressOf Me.DoGetMessages)
            RemoveHandler Me._server.UpdateMessages, New Imap4MessagesEventHandler(AddressOf Me.DoUpdateMessages)
            RemoveHandler Me._server.DeleteMessage, New Imap4MessageEventHandler(AddressOf Me.DoDeleteMessage)
            RemoveHandler Me._server.GetMessageSource, New Imap4GetMessageSourceEventHandler(AddressOf Me.DoGetMessageSource)
            RemoveHandler Me._server.AppendMessage, New Imap4AppendMessageEventHandler(AddressOf Me.DoAppendMessage)

        End If
    End Sub

    ''' <summary>
    ''' Adds every stored mailbox name for the user except INBOX and blank names. INBOX is skipped
    ''' because DoGetMailBoxes adds it first and it would otherwise appear twice. Each entry is
    ''' loaded, or created unsubscribed, through GetMailBoxInfo before it is added.
    ''' </summary>
    Private Sub CollectMailBoxes(ByVal mailBoxes As Imap4MailBoxList, ByVal userName As String)
        Dim un As String = ImapFixUsername(userName)
        Dim items As List(Of String) = (Imap4Property.GetUserItems(MailBoxStore.PropertyName, un))
        For Each name As String In items
            If name.ToUpper <> "INBOX" AndAlso Not String.IsNullOrWhiteSpace(name) Then
                Dim item As New Imap4MailBoxItem(name)
                Me.GetMailBoxInfo(item, False, un)
                mailBoxes.Add(item)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stores an appended message under a newly generated id. GetMailBoxInfo first creates the
    ''' target mailbox record if it is missing. The message text is then saved, the mailbox record
    ''' is re-saved, and the client's flags are recorded in that mailbox's message list so later
    ''' listings return them.
    ''' </summary>
    Private Sub DoAppendMessage(ByVal sender As Object, ByVal e As Imap4AppendMessageEventArgs)
        SyncLock Me
            ' Success starts False, so any early return or caught exception reports failure to the
            ' client.
            e.Success = False
            Try
                Dim un As String = ImapFixUsername(e.Connection.UserName)
                Dim mailBoxName As String = ImapFixMailbox(e.MailBox)
                Dim imapItem As New Imap4MailBoxItem(mailBoxName)

                GetMailBoxInfo(imapItem, False, un)

                Dim lb As String = e.MessageSource.ToString
                Dim mid As String = GetNewRandomMid()
                MessageUtils.SaveMessage(mid, lb, un, e.MailBox)
                UpdateMailBoxInfo(imapItem, un)
                UpdateMessageInfo(un, mid, e.Flags, mailBoxName)

                e.Success = True
            Catch ex As Exception
                Dim s As String = "IMAP exception: " + ex.Message
                ImapWarn(s)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Creates a mailbox record that is subscribed, has UIDNext 1 and takes its UIDValidity from
    ''' the user name's hash rather than from the mailbox. INBOX and blank names are refused because
    ''' DoGetMailBoxes supplies INBOX. An existing record is left untouched and reported as a
    ''' failure.
    ''' </summary>
    Private Sub DoCreateMailbox(ByVal sender As Object, ByVal e As Imap4MailBoxEventArgs)
        SyncLock Me
            e.Success = False
            If ("INBOX" = ImapFixMailbox(e.MailBox) OrElse String.IsNullOrWhiteSpace(e.MailBox)) Then Return

            Dim un As String = ImapFixUsername(e.Connection.UserName)
            Dim mailBoxName As String = ImapFixMailbox(e.MailBox)
            Dim imapItem As New Imap4MailBoxItem(mailBoxName)
            Dim store As New MailBoxStore(imapItem, un)
            ' Check for existing mailbox

            If store.Exists() Then

                ImapTrace("IMAP MailBox " + mailBoxName + " already exists. Can't create.")
                Return
            End If
            Try
                imapItem.UIDNext = 1
                imapItem.IsSubscribed = True
                imapItem.UIDValidity = (un.GetHashCode().ToString())
                store.Save()

                ImapTrace("MailBox " + mailBoxName + " created.")
                e.Success = True
            Catch ex As Exception
                Dim s As String = "IMAP exception: " + ex.Message
                ImapWarn(s)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes the mailbox's message list first and then its mailbox record. INBOX and blank names
    ''' are refused, and no exception is caught here.
    ''' </summary>
    Private Sub DoDeleteMailBox(ByVal sender As Object, ByVal e As Imap4MailBoxEventArgs)
        SyncLock Me
            e.Success = False

            Dim un As String = ImapFixUsername(e.Connection.UserName)

            Dim mailBoxName As String = ImapFixMailbox(e.MailBox)

            If "INBOX" = mailBoxName OrElse String.IsNullOrWhiteSpace(e.MailBox) Then
                Return
            End If


            Dim store As New MessageStore(New Imap4MessageList, un, mailBoxName)
            store.Delete()

            Dim mb As New Imap4MailBoxItem(mailBoxName)
            Dim loc As New MailBoxStore(mb, un)
            loc.Delete()

            ImapTrace("IMAP MailBox " + mailBoxName + " deleted.")
            e.Success = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Deletes by message name alone, because neither the existence check nor the delete receives
    ''' e.MailBox. A name that does not exist leaves Success False without logging an error.
    ''' </summary>
    Private Sub DoDeleteMessage(ByVal sender As Object, ByVal e As Imap4MessageEventArgs)
        SyncLock Me
            e.Success = False
            Try
                If (MessageUtils.MessageExists(e.Message.Name)) Then

                    MessageUtils.DeleteMessage(e.Message.Name, ImapFixUsername(e.Connection.UserName))
                    e.Success = True
                    EmailLog("IMAP Message " + e.Message.Name + " deleted.", False)
                End If
            Catch ex As Exception
                Dim s As String = "IMAP exception: " + ex.Message
                ImapWarn(s)
            End Try
        End SyncLock
    End Sub


    ''' <summary>
    ''' With no selected mailbox, the full list is built: INBOX first (created subscribed if
    ''' missing), then the user's other stored mailboxes, and the names are traced. With a
    ''' selection, only that mailbox is returned, and only if its record already exists. A missing
    ''' selected mailbox is not created.
    ''' </summary>
    Private Sub DoGetMailBoxes(ByVal sender As Object, ByVal e As Imap4GetMailBoxesEventArgs)
        SyncLock Me
            Dim un As String = ImapFixUsername(e.Connection.UserName)

            If String.IsNullOrWhiteSpace(e.SelectedMailBox) Then
                Dim inbox As New Imap4MailBoxItem("INBOX")
                Me.GetMailBoxInfo(inbox, True, un)
                e.MailBoxes.Add(inbox)
                Me.CollectMailBoxes(e.MailBoxes, un)

                Dim s As String = ""
                For Each mb As Imap4MailBoxItem In e.MailBoxes
                    s &= mb.Name & " "
                Next
                ImapTrace("IMAP Loaded mailboxes for " + un + ":" + s)
            Else
                Dim mbItem As New Imap4MailBoxItem(e.SelectedMailBox)
                Dim store As New MailBoxStore(mbItem, un)
                If (store.Exists) Then
                    Me.GetMailBoxInfo(mbItem, False, un)
                    e.MailBoxes.Add(mbItem)
                    ImapTrace("IMAP Loaded " + e.SelectedMailBox + " mailbox for " + un)
                Else
                    ImapTrace("IMAP was unable to load " + e.SelectedMailBox + " mailbox for " + un)
                End If
            End If
        End SyncLock
    End Sub

    ' MessageName is session scope for the IMAP User
    ' returns mailbox by finding message info
    Private Function GetMessageMailBox(ByVal userName As String, ByVal messageId As String) As String
        ' Deserialises every non-blank MessageInfo entry stored for the user and returns the
        ' Folder of the first item whose Name equals messageId. String.Empty means that no entry
        ' files the message. DoGetMessages calls this once for each uncached message.
        Dim eun As String = ImapFixUsername(userName)

        Dim d As Dictionary(Of String, String) = Imap4Property.GetUserItemsAndValues("MessageInfo", eun)
        For Each kvp As KeyValuePair(Of String, String) In d
            Dim v As String = kvp.Value
            If Not String.IsNullOrWhiteSpace(v) Then
                Dim mi As MessageInfo = JsonSerializer(Of MessageInfo).DeSerialize(v)
                For Each mItem As MessageItem In mi.Items
                    If mItem.Name = messageId Then
                        ImapTrace("IMAP Find mailbox " + mItem.Folder + " for message " + messageId)
                        Return mItem.Folder
                    End If
                Next mItem
            End If
        Next
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the message list for INBOX or Sent Items from the relay's pending or sent lists; any
    ''' other mailbox gets an empty detail list. The stored list supplies UIDs and flags for known
    ''' ids. An id that is not cached is returned only when no MessageInfo entry files it in a
    ''' folder, and it carries no UID from here.
    ''' </summary>
    Private Sub DoGetMessages(ByVal sender As Object, ByVal e As Imap4MessagesEventArgs)
        SyncLock Me
            e.Success = False
            Try
                Dim un As String = ImapFixUsername(e.Connection.UserName)
                Dim mailBoxName As String = ImapFixMailbox(e.MailBox)
                ImapTrace("IMAP Getting messages for " + un + ":" + mailBoxName)
                Dim _mailBox As New Imap4MessageList
                Dim msgStore As New MessageStore(_mailBox, un, mailBoxName)
                If (msgStore.Exists()) Then msgStore.Load()

                Dim details As New List(Of MessageDetail)
                If mailBoxName = "INBOX" Then
                    details = GetPendingMessageList(un)

                ElseIf mailBoxName = "SENT ITEMS" Then
                    details = GetSentItemsList(un)
                End If

                ImapTrace("IMAP Loaded message list for " + un + ":" + mailBoxName + "  Found " + CStr(details.Count) + " messages.")
                ' Drops cached entries whose id is no longer in the detail list, walking backwards
                ' so RemoveAt does not shift unvisited indexes. For example, cached A (UID 5) and
                ' B (UID 6) with details A and C leaves only A. The pruned list is used only for
                ' lookups and is not saved.
                For i As Integer = _mailBox.Count - 1 To 0 Step -1
                    Dim item = _mailBox(i)
                    If (details.FirstOrDefault(Function(o As MessageDetail) o.MessageId = item.Name) Is Nothing) Then
                        _mailBox.RemoveAt(i)
                    End If
                Next

                ' Continuing the example, A is returned with UID 5 and its stored flags. C is
                ' returned without a UID only if GetMessageMailBox finds no folder for it. A
                ' detail that is filed in a folder but not cached is left out.
                For Each detail As MessageDetail In details
                    Dim cachedItem As Imap4MessageItem = _mailBox.FindByName(detail.MessageId)
                    Dim item As New Imap4MessageItem(detail.MessageId)
                    item.Date = detail.MessageDate
                    If (Not cachedItem Is Nothing) Then
                        item.UID = cachedItem.UID
                        item.Flags = cachedItem.Flags
                        e.Messages.Add(item)
                        ImapTrace("IMAP found message " + item.Name + " UID=" + CStr(item.UID) + " for mailbox " + mailBoxName)

                    ElseIf GetMessageMailBox(un, item.Name) = String.Empty Then
                        If (mailBoxName = "INBOX") Then
                            ImapTrace("IMAP Adding new item " + item.Name + " to InBox")
                            e.Messages.Add(item)
                        ElseIf (mailBoxName.ToUpper = "SENT ITEMS") Then
                            ImapTrace("IMAP Adding new item " + item.Name + " Sent Items")
                            e.Messages.Add(item)
                        End If
                    End If
                Next

                e.Success = True
            Catch ex As Exception
                ImapTrace("IMAP DoGetMessages exception " + ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Fetches the message text by name and loads it into the server's message source, treating an
    ''' empty result as not found. Only the first 200 characters are traced, so a 500-character
    ''' message logs 200 characters and a 50-character one logs all 50.
    ''' </summary>
    Private Sub DoGetMessageSource(ByVal sender As Object, ByVal e As Imap4GetMessageSourceEventArgs)
        SyncLock Me
            e.Success = False
            Try
                Dim msg As String = MessageUtils.GetMessage(e.MessageName)
                If (msg.Length > 0) Then
                    Dim len As Integer = msg.Length
                    If (len > 200) Then
                        len = 200
                    End If
                    ImapTrace("IMAP Message " + e.MessageName + ":" + vbCrLf + msg.Substring(0, len))
                    Dim s As Stream = Me.GetStreamFromString(msg)
                    e.MessageSource.LoadFromStream(s)
                    e.Success = True
                    ImapTrace("IMAP Message " + e.MessageName + " retrieved.")
                Else
                    ImapTrace("IMAP Message " + e.MessageName + " not found")
                End If
            Catch ex As Exception
                Dim s As String = "IMAP exception: " + ex.Message
                ImapWarn(s)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Renames by moving the stored mailbox record, after checking that the current name exists and
    ''' the new one does not. Both names are used as sent, without ImapFixMailbox, and MoveTo moves
    ''' only the mailbox info record. INBOX cannot be renamed.
    ''' </summary>
    Private Sub DoRenameMailBox(ByVal sender As Object, ByVal e As Imap4RenameMailBoxEventArgs)
        SyncLock Me
            e.Success = False

            Dim un As String = ImapFixUsername(e.Connection.UserName)

            If ("INBOX" = e.CurrentName.ToUpper()) Then Return

            Dim currItem As New Imap4MailBoxItem(e.CurrentName)
            Dim currLoc As New MailBoxStore(currItem, un)
            ' Check for existing mailbox

            If (False = currLoc.Exists()) Then

                ImapTrace("IMAP Mailbox " + e.CurrentName + " does not exist. Can't rename.")
                Return
            End If

            ' Check for existing mailbox

            Dim newItem As New Imap4MailBoxItem(e.NewName)
            Dim newLoc As New MailBoxStore(newItem, un)
            If (newLoc.Exists()) Then

                ImapTrace("IMAP Mailbox " + e.NewName + " already exists. Can't rename.")
                Return
            Else
                currLoc.MoveTo(e.NewName)
            End If

            e.Success = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Saves the server's current subscription, UIDNext, UIDValidity and attributes for the mailbox
    ''' through MailBoxStore.Save; Success is not assigned.
    ''' </summary>
    Private Sub DoUpdateMailBox(ByVal sender As Object, ByVal e As Imap4UpdateMailBoxEventArgs)
        SyncLock Me
            ImapTrace("IMAP update mailbox " + ImapFixUsername(e.Connection.UserName) + ":" + e.MailBox.Name)
            Dim store As New MailBoxStore(e.MailBox, ImapFixUsername(e.Connection.UserName))
            store.Save()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies client flag changes to the stored message list and mirrors them into the relay. Only
    ''' messages that MessageUtils reports as existing are processed, and Success becomes True if at
    ''' least one was. The list is saved after the loop even when nothing changed, while an
    ''' exception skips the save.
    ''' </summary>
    Private Sub DoUpdateMessages(ByVal sender As Object, ByVal e As Imap4MessagesEventArgs)
        SyncLock Me
            Dim ifu As String = ImapFixUsername(e.Connection.UserName)
            ImapTrace("IMAP update messages " + ifu + ":" + e.MailBox)
            e.Success = False
            Try
                Dim fu As String = ImapFixUsername(e.Connection.UserName)
                Dim mb As String = ImapFixMailbox(e.MailBox)
                Dim _mailBox As New Imap4MessageList
                Dim msgStore As New MessageStore(_mailBox, fu, mb)
                If (msgStore.Exists()) Then msgStore.Load()
                For Each item As Imap4MessageItem In e.Messages

                    Dim messageExists As Boolean = MessageUtils.MessageExists(item.Name)
                    If (messageExists) Then
                        Dim lItem As Imap4MessageItem = _mailBox.FindByName(item.Name)
                        If (lItem Is Nothing) Then
                            ' A new entry takes the client's UID, and an existing entry keeps its
                            ' stored UID unless that UID is negative.
                            lItem = New Imap4MessageItem(item.Name)
                            lItem.UID = item.UID
                            _mailBox.Add(lItem)
                        Else
                            If (lItem.UID < 0) Then lItem.UID = item.UID
                        End If

                        ImapTrace("IMAP Set Message Flags MID=" + lItem.Name + " UID=" + CStr(lItem.UID) + " Old Flags=" + lItem.Flags.ToString + "; New Flags=" + item.Flags.ToString)
                        ' The checks run in order and only one action fires. Deleted in INBOX
                        ' removes the message from the local database; otherwise a change in Seen
                        ' marks it read or unread. For example, old flags without Seen and new
                        ' flags with Seen call MarkMessageRead with True. A message in INBOX that
                        ' gains both Deleted and Seen is only removed. The INBOX test uses the raw
                        ' e.MailBox.
                        If (item.Flags And MailMessageFlags.Deleted) <> 0 And e.MailBox.ToUpper = "INBOX" Then
                            ImapTrace("IMAP Delete flag set for message " + lItem.Name + " in " + fu + ":" + e.MailBox)
                            objLocalDatabase.RemoveMessage(lItem.Name, True)
                        ElseIf (lItem.Flags And MailMessageFlags.Seen) = 0 And (item.Flags And MailMessageFlags.Seen) <> 0 Then
                            MarkMessageRead(lItem.Name, ifu, True)
                        ElseIf (lItem.Flags And MailMessageFlags.Seen) <> 0 And (item.Flags And MailMessageFlags.Seen) = 0 Then
                            MarkMessageRead(lItem.Name, ifu, False)
                        End If

                        ' The flags are stored only after the comparison above, because that
                        ' comparison needs the old value.
                        lItem.Flags = item.Flags
                        e.Success = True
                    End If
                Next
                msgStore.Save()


            Catch ex As Exception
                Dim s As String = "IMAP exception: " + ex.Message
                ImapWarn(s)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Loads the mailbox record into the item. When no record exists, it initialises the item with
    ''' UIDNext 1, the given subscription state and a UIDValidity from the user name's hash, then
    ''' saves it so the next call loads it instead.
    ''' </summary>
    Private Sub GetMailBoxInfo(ByVal item As Imap4MailBoxItem, ByVal isSubscribed As Boolean, ByVal userName As String)
        Dim un As String = ImapFixUsername(userName)
        Dim store As New MailBoxStore(item, un)
        If Not store.Exists() Then
            item.IsSubscribed = isSubscribed
            item.UIDNext = 1
            item.UIDValidity = un.GetHashCode().ToString(CultureInfo.InvariantCulture)
            store.Save()
        Else
            store.Load()
        End If
    End Sub

    ''' <summary>
    ''' Writes the string with StreamWriter's default UTF-8 encoding and rewinds to position 0 so
    ''' the reader starts at the first byte. The writer is flushed but not disposed, because
    ''' disposing it would also close the MemoryStream being returned.
    ''' </summary>
    Private Function GetStreamFromString(ByVal s As String) As Stream
        Dim m As New MemoryStream
        Dim sw As StreamWriter = New StreamWriter(m)
        sw.Write(s)
        sw.Flush()
        m.Position = 0
        Return m
    End Function

    ''' <summary>
    ''' Re-saves the item as it stands. In DoAppendMessage this writes back the state that
    ''' GetMailBoxInfo loaded, which the append does not change.
    ''' </summary>
    Private Sub UpdateMailBoxInfo(ByVal mailBox As Imap4MailBoxItem, ByVal userName As String)
        Dim un As String = ImapFixUsername(userName)
        Dim store As New MailBoxStore(mailBox, un)
        store.Save()
    End Sub

    ''' <summary>
    ''' Upserts the flags for one message in the user's list for the given mailbox, creating the
    ''' entry without a UID when it is absent, and then saves the list.
    ''' </summary>
    Public Sub UpdateMessageInfo(ByVal userName As String, ByVal messageName As String, ByVal flags As MailMessageFlags, ByVal mailBox As String)
        Dim un As String = ImapFixUsername(userName)

        Dim messages As New Imap4MessageList
        Dim msgStore As New MessageStore(messages, un, mailBox)
        If (msgStore.Exists()) Then msgStore.Load()

        Dim item As Imap4MessageItem = messages.FindByName(messageName)
        If (item Is Nothing) Then
            item = New Imap4MessageItem(messageName)
            messages.Add(item)
        End If
        item.Flags = flags
        msgStore.Save()
    End Sub
End Class
