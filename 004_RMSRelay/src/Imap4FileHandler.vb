' Serves an IMAP4 server's mailbox and message events from a directory tree. Each user gets a
' folder under MailBoxDir: INBOX is that folder itself, and each other mailbox is a subfolder
' whose path follows the mailbox name split on the server's separator. Each mailbox folder holds a
' mailbox info file (UID next, UID validity, subscription, counter) and a messages info file that
' records message names with UIDs and flags, while MessageUtils saves, lists, reads and deletes
' the message bodies. Assigning Server attaches the ten Do* handlers, and Dispose detaches them.
' Option Compare Text makes every = string test here, such as the "INBOX" checks,
' case-insensitive.
Option Compare Text

Imports System.IO
Imports CleverComponents.InetSuite
Imports System.Security.Cryptography

Public Class Imap4FileHandler

    ''' <summary>
    ''' Default name of the per-mailbox info file. It is appended straight onto a mailbox path that
    ''' already ends in a backslash.
    ''' </summary>
    Public Const ImapMailBoxInfoFile As String = "imap.dat"
    ''' <summary>
    ''' Default name of the per-mailbox file that records each message's name, UID and flags.
    ''' </summary>
    Public Const ImapMessagesInfoFile As String = "messages.dat"

    ''' <summary>
    ''' Server whose events are handled. It is only swapped through the Server setter, so handlers
    ''' are never left attached to an old server.
    ''' </summary>
    Private _server As Imap4Server
    ''' <summary>
    ''' Base folder for all users' mailbox roots. It is read on every request, so a change affects
    ''' later calls only.
    ''' </summary>
    Private _mailBoxDir As String = String.Empty
    Private _mailBoxInfoFile As String = ImapMailBoxInfoFile
    Private _messagesInfoFile As String = ImapMessagesInfoFile
    ''' <summary>
    ''' Set once by Dispose(Boolean), so a second Dispose does nothing.
    ''' </summary>
    Private _disposed As Boolean

#Region "Local support functions"

    Private Function GetMailBoxRoot(ByVal userName As String) As String
        Return FileUtils.AddTrailingBackSlash(MailBoxDir) & FileUtils.AddTrailingBackSlash(Globals.ImapFixUsername(userName))
    End Function

    ''' <summary>
    ''' INBOX and blank names map to the user root. With separator "/", "Work/Reports" becomes
    ''' "Work\Reports".
    ''' </summary>
    Private Function MailBoxToPath(ByVal mailBox As String) As String
        If String.IsNullOrWhiteSpace(mailBox) OrElse mailBox.ToUpper() = "INBOX" Then
            Return String.Empty
        End If
        Return mailBox.Replace(Server.MailBoxSeparator, "\"c)
    End Function

    Private Function GetMailBoxPath(ByVal userName As String, ByVal mailBox As String) As String
        ' The user name is normalised again here, so callers may pass it raw or already fixed.
        Dim root As String = GetMailBoxRoot(Globals.ImapFixUsername(userName))
        Dim mailBoxPath As String = root & FileUtils.AddTrailingBackSlash(MailBoxToPath(mailBox))
        ' Both paths are expanded with GetFullPath, so ".." segments in the name are resolved
        ' before the prefix test against the user root. A failing name throws rather than
        ' returning, and only some callers catch UnauthorizedAccessException.
        If Not Path.GetFullPath(mailBoxPath).StartsWith(Path.GetFullPath(root), StringComparison.OrdinalIgnoreCase) Then
            Throw New UnauthorizedAccessException("Mailbox name is outside the mailbox root: " & mailBox)
        End If
        Return mailBoxPath
    End Function

    ''' <summary>
    ''' Walks the folder tree depth first, adding each folder before its children. Folders Work and
    ''' Work\Reports give "Work" and then "Work/Reports" when the separator is "/". Each visited
    ''' folder gets an info file if it lacks one.
    ''' </summary>
    Private Sub CollectMailBoxes(ByVal mailBoxes As Imap4MailBoxList, ByVal path As String, ByVal rootMailBox As String)
        For Each mailBoxDir As String In Directory.GetDirectories(path)
            Dim dirInfo As New DirectoryInfo(mailBoxDir)
            Dim mailBox As New Imap4MailBoxItem(rootMailBox & dirInfo.Name)
            GetMailBoxInfo(mailBox, mailBoxDir, False)
            mailBoxes.Add(mailBox)
            CollectMailBoxes(mailBoxes, mailBoxDir, rootMailBox & dirInfo.Name & CStr(Server.MailBoxSeparator))
        Next
    End Sub

    ' Let's use the last write time ticks as the UID validity of the inbox.
    Private Function GenUidValidity(ByVal mailboxPath As String) As String
        ' A missing folder yields "0" rather than throwing.
        If Directory.Exists(mailboxPath) Then
            Dim mailBoxDir As New DirectoryInfo(mailboxPath)
            Return mailBoxDir.LastWriteTime.Ticks.ToString()
        End If
        Return "0" ' Not there
    End Function

    ''' <summary>
    ''' The counter is kept in the item's general-purpose Data slot, which the mailbox store saves
    ''' and loads with the rest of the item.
    ''' </summary>
    Private Sub SetCounter(ByVal item As Imap4MailBoxItem, ByVal counter As Integer)
        item.Data = counter
    End Sub

    ''' <summary>
    ''' Loads the item from the folder's info file. On first sight it instead sets defaults (UIDNext
    ''' 1, validity from folder ticks, counter 0) and writes them out, so later calls load the same
    ''' values. Creating the file throws DirectoryNotFoundException, an IOException, when the folder
    ''' is missing.
    ''' </summary>
    Private Sub GetMailBoxInfo(ByVal item As Imap4MailBoxItem, ByVal mailboxPath As String, ByVal isSubscribed As Boolean)
        Dim store As New Imap4MailBoxStore(item)
        Dim mailboxInfoFile As String = FileUtils.AddTrailingBackSlash(mailboxPath) & MailBoxInfoFile

        If Not File.Exists(mailboxInfoFile) Then
            item.IsSubscribed = isSubscribed
            item.UIDNext = 1
            item.UIDValidity = GenUidValidity(mailboxPath)
            SetCounter(item, 0)
            Using dstStream As Stream = New FileStream(mailboxInfoFile, FileMode.Create, FileAccess.Write)
                store.Save(dstStream)
            End Using
            Return
        End If

        Using srcStream As Stream = New FileStream(mailboxInfoFile, FileMode.Open, FileAccess.Read)
            store.Load(srcStream)
        End Using
    End Sub

    ''' <summary>
    ''' FileMode.Create truncates, so the item fully replaces the file's previous content.
    ''' </summary>
    Private Sub UpdateMailBoxInfo(ByVal mailBoxPath As String, ByVal mailBox As Imap4MailBoxItem)
        Dim store As New Imap4MailBoxStore(mailBox)
        Using dstStream As Stream = New FileStream(mailBoxPath, FileMode.Create, FileAccess.Write)
            store.Save(dstStream)
        End Using
    End Sub

    ''' <summary>
    ''' Load-modify-save of a messages info file. A missing file starts an empty list, an existing
    ''' entry with the same name only has its flags replaced, and a new entry keeps whatever UID its
    ''' constructor gives.
    ''' </summary>
    Public Sub UpdateMessageInfo(ByVal msgInfoFile As String, ByVal messageFile As String, ByVal flags As MailMessageFlags)
        Globals.ImapTrace("IMAP Updating message file: " & messageFile)
        Dim messageList As New Imap4MessageList
        ' If there are old messages, load them from the file.
        If File.Exists(msgInfoFile) Then
            Using informationStream As Stream = New FileStream(msgInfoFile, FileMode.Open, FileAccess.Read)
                Dim store As New Imap4MessageStore(messageList)
                store.Load(informationStream)
            End Using
        End If
        Dim messageItem As Imap4MessageItem = messageList.FindByName(messageFile)
        If messageItem Is Nothing Then
            messageItem = New Imap4MessageItem(messageFile)
            messageList.Add(messageItem)
        End If
        messageItem.Flags = flags
        ' Save the (updated) list.
        Using informationStream As Stream = New FileStream(msgInfoFile, FileMode.Create, FileAccess.Write)
            Dim store As New Imap4MessageStore(messageList)
            store.Save(informationStream)
        End Using
    End Sub

#End Region

#Region "Server event handlers"

    ''' <summary>
    ''' Lists either every mailbox of the user or just the selected one. The user root is created on
    ''' demand, so a first login always sees an INBOX.
    ''' </summary>
    Private Sub DoGetMailBoxes(ByVal sender As Object, ByVal e As Imap4GetMailBoxesEventArgs)
        SyncLock Me
            Dim userName As String = Globals.ImapFixUsername(e.Connection.UserName)
            Dim rootDir As String = GetMailBoxRoot(userName)
            If Not Directory.Exists(rootDir) Then
                Directory.CreateDirectory(rootDir)
            End If
            ' With no selection, INBOX is read from the root folder itself (subscribed by default
            ' when its info file is first made), followed by every subfolder.
            If StringUtils.IsEmpty(e.SelectedMailBox) Then
                If Directory.Exists(rootDir) Then
                    Dim mailBox As New Imap4MailBoxItem("INBOX")
                    GetMailBoxInfo(mailBox, rootDir, True)
                    e.MailBoxes.Add(mailBox)
                    CollectMailBoxes(e.MailBoxes, rootDir, String.Empty)
                End If

            Else
                ' A selected mailbox whose folder is missing leaves the list empty rather than
                ' failing. A name outside the root throws from GetMailBoxPath, since this handler
                ' has no Try.
                Dim mailBoxDir As String = GetMailBoxPath(userName, e.SelectedMailBox)
                If Directory.Exists(mailBoxDir) Then
                    Dim mailBox As New Imap4MailBoxItem(e.SelectedMailBox)
                    GetMailBoxInfo(mailBox, mailBoxDir, False)
                    e.MailBoxes.Add(mailBox)
                End If
            End If
        End SyncLock
    End Sub

    Private Sub DoUpdateMailBox(ByVal sender As Object, ByVal e As Imap4UpdateMailBoxEventArgs)
        SyncLock Me
            ' Only an existing info file is rewritten. A mailbox whose file has not been created
            ' yet by GetMailBoxInfo is left unchanged.
            Dim mailBoxPathInfoFile As String = GetMailBoxPath(Globals.ImapFixUsername(e.Connection.UserName), e.MailBox.Name) & MailBoxInfoFile
            If Not File.Exists(mailBoxPathInfoFile) Then
                Return
            End If
            UpdateMailBoxInfo(mailBoxPathInfoFile, e.MailBox)
        End SyncLock
    End Sub

    Private Sub DoCreateMailBox(ByVal sender As Object, ByVal e As Imap4MailBoxEventArgs)
        SyncLock Me
            e.Success = False
            ' INBOX is the user root and always exists, so creating it is refused.
            If e.MailBox.ToUpper() = "INBOX" Then
                Return
            End If
            Dim userName As String = Globals.ImapFixUsername(e.Connection.UserName)
            Dim mailBoxDir As String = GetMailBoxPath(userName, e.MailBox)
            If Directory.Exists(mailBoxDir) Then
                Return
            End If
            Try
                ' CreateDirectory also creates missing parents, so "A/B" creates A as well. The
                ' info file is made later, when GetMailBoxInfo first sees the folder.
                Directory.CreateDirectory(mailBoxDir)
                e.Success = True
            Catch ex As UnauthorizedAccessException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            Catch ex As IOException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    Private Sub DoDeleteMailBox(ByVal sender As Object, ByVal e As Imap4MailBoxEventArgs)
        SyncLock Me
            e.Success = False
            If e.MailBox.ToUpper(Globalization.CultureInfo.InvariantCulture) = "INBOX" Then
                Return
            End If
            Dim mailBoxDir As String = GetMailBoxPath(Globals.ImapFixUsername(e.Connection.UserName), e.MailBox)
            If Not Directory.Exists(mailBoxDir) Then
                Return
            End If
            ' A mailbox with child mailboxes is not deleted. Only a leaf folder is removed,
            ' together with the info files inside it.
            If Directory.GetDirectories(mailBoxDir).Length > 0 Then
                Return
            End If
            Try
                Directory.Delete(mailBoxDir, True)
                e.Success = True
            Catch ex As UnauthorizedAccessException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            Catch ex As IOException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    Private Sub DoRenameMailBox(ByVal sender As Object, ByVal e As Imap4RenameMailBoxEventArgs)
        SyncLock Me
            e.Success = False
            ' Renaming to or from INBOX is refused, because INBOX is the root folder itself.
            If e.CurrentName.ToUpper(Globalization.CultureInfo.InvariantCulture) = "INBOX" OrElse e.NewName.ToUpper(Globalization.CultureInfo.InvariantCulture) = "INBOX" Then
                Return
            End If
            Dim currentDir As String = GetMailBoxPath(Globals.ImapFixUsername(e.Connection.UserName), e.CurrentName)
            Dim newDir As String = GetMailBoxPath(Globals.ImapFixUsername(e.Connection.UserName), e.NewName)
            ' The rename fails when the source is missing or the target already exists.
            ' Directory.Move carries subfolders and info files along, so child mailboxes change
            ' names and keep their stored UIDs and flags.
            If Not Directory.Exists(currentDir) OrElse Directory.Exists(newDir) Then
                Return
            End If
            Try
                Directory.Move(currentDir, newDir)
                e.Success = True
            Catch ex As UnauthorizedAccessException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            Catch ex As IOException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Builds the message list for one mailbox. It merges the user's pending messages from
    ''' MessageUtils with the UIDs and flags recorded in the mailbox's messages info file.
    ''' </summary>
    Private Sub DoGetMessages(ByVal sender As Object, ByVal e As Imap4MessagesEventArgs)
        SyncLock Me
            e.Success = False
            Try
                Dim user As String = Globals.ImapFixUsername(e.Connection.UserName)
                Dim mailBoxDir As String = GetMailBoxPath(user, e.MailBox)
                If Directory.Exists(mailBoxDir) Then
                    Dim messagesInformationFile As String = mailBoxDir & MessagesInfoFile
                    Dim messageList As New Imap4MessageList
                    If File.Exists(messagesInformationFile) Then
                        Using usersStream As Stream = New FileStream(messagesInformationFile, FileMode.Open, FileAccess.Read)
                            Globals.ImapTrace("IMAP Loading message info file: " & messagesInformationFile)
                            Dim store As New Imap4MessageStore(messageList)
                            store.Load(usersStream)
                        End Using
                    End If

                    ' The pending list is per user, not per mailbox. Which mailbox shows a message
                    ' is decided by the messages info file below.
                    Dim newMsgList As List(Of MessageDetail) = MessageUtils.GetPendingMessageList(user)
                    Globals.ImapTrace("IMAP Loaded message list for " & user & ". Found " & CStr(newMsgList.Count) & " messages.")
                    ' Runs backwards so RemoveAt does not shift entries still to be checked.
                    ' Entries whose message is no longer pending are dropped from this in-memory
                    ' list only, and the file is not rewritten here.
                    For i As Integer = messageList.Count - 1 To 0 Step -1
                        Dim tmpMessage As Imap4MessageItem = messageList(i)
                        If (newMsgList.FirstOrDefault(Function(o) o.MessageId = tmpMessage.Name)) Is Nothing Then
                            messageList.RemoveAt(i)
                            Globals.ImapTrace("IMAP Removed message info from message list: " & tmpMessage.Name)
                        End If
                    Next

                    ' Example: pending A, B and C, with the Work file holding B and D. D is
                    ' pruned, Work shows only B with its stored UID and flags, and INBOX, with a
                    ' file holding B, shows all three. A and C get no stored UID.
                    For Each newMsg As MessageDetail In newMsgList
                        Dim msgExisting As Imap4MessageItem = messageList.FindByName(newMsg.MessageId)
                        Dim msgNew As New Imap4MessageItem(newMsg.MessageId)
                        msgNew.Date = newMsg.MessageDate
                        If Not msgExisting Is Nothing Then
                            msgNew.UID = msgExisting.UID
                            msgNew.Flags = msgExisting.Flags
                            e.Messages.Add(msgNew)
                        ElseIf String.IsNullOrWhiteSpace(e.MailBox) OrElse e.MailBox.ToUpper() = "INBOX" Then
                            e.Messages.Add(msgNew)
                        End If
                        Globals.ImapTrace("IMAP Added message info to message list: " & msgNew.Name)
                    Next

                    e.Success = True
                End If
            Catch ex As UnauthorizedAccessException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            Catch ex As IOException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores the client's UIDs and flags in the messages info file. Names that MessageUtils does
    ''' not know are skipped, and Success is still set.
    ''' </summary>
    Private Sub DoUpdateMessages(ByVal sender As Object, ByVal e As Imap4MessagesEventArgs)
        SyncLock Me
            e.Success = False
            Try
                Dim mailBoxDir As String = GetMailBoxPath(Globals.ImapFixUsername(e.Connection.UserName), e.MailBox)
                ' There is no folder check here. A missing folder makes the save below throw,
                ' which is caught and leaves Success False.
                Dim messagesInformationFile As String = mailBoxDir & MessagesInfoFile
                Dim messageList As New Imap4MessageList
                If File.Exists(messagesInformationFile) Then
                    Using usersStream As Stream = New FileStream(messagesInformationFile, FileMode.Open, FileAccess.Read)
                        Dim store As New Imap4MessageStore(messageList)
                        store.Load(usersStream)
                    End Using
                End If

                For Each message As Imap4MessageItem In e.Messages
                    If MessageUtils.MessageExists(message.Name) Then
                        Dim messageItem As Imap4MessageItem = messageList.FindByName(message.Name)
                        If messageItem Is Nothing Then
                            messageItem = New Imap4MessageItem(message.Name)
                            messageItem.UID = message.UID
                            messageList.Add(messageItem)
                        ElseIf messageItem.UID < 0 Then
                            ' If the message info was found but the uid of the message wasn't known,
                            ' let's cache it.
                            messageItem.UID = message.UID
                        End If
                        messageItem.Flags = message.Flags
                    End If
                Next
                ' Entries not named in e.Messages are kept, because the whole loaded list is
                ' written back.
                Using usersStream As Stream = New FileStream(messagesInformationFile, FileMode.Create, FileAccess.Write)
                    Dim store As New Imap4MessageStore(messageList)
                    store.Save(usersStream)
                End Using
                e.Success = True
            Catch ex As UnauthorizedAccessException
                Globals.ImapWarn("IMAP exception Unauthorized Access: " & ex.Message)
            Catch ex As IOException
                Globals.ImapWarn("IMAP IOException: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes only the message body through MessageUtils. Its entry in the messages info file is
    ''' dropped later by DoGetMessages once the message stops appearing in the pending list.
    ''' </summary>
    Private Sub DoDeleteMessage(ByVal sender As Object, ByVal e As Imap4MessageEventArgs)
        SyncLock Me
            e.Success = False
            Try
                If MessageUtils.MessageExists(e.Message.Name) Then
                    MessageUtils.DeleteMessage(e.Message.Name, Globals.ImapFixUsername(e.Connection.UserName))
                    e.Success = True
                End If
            Catch ex As UnauthorizedAccessException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            Catch ex As IOException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' StreamWriter(Stream) encodes as UTF-8 without a byte-order mark. The writer is not disposed
    ''' because that would also close the MemoryStream, and Position is reset so the reader starts
    ''' at the first byte.
    ''' </summary>
    Private Function GetStreamFromString(ByVal s As String) As Stream
        ' see: http://stackoverflow.com/questions/1879395/how-do-i-generate-a-stream-from-a-string
        Dim stream As MemoryStream = New MemoryStream()
        Dim writer As StreamWriter = New StreamWriter(stream)
        writer.Write(s)
        writer.Flush()
        stream.Position = 0
        Return stream
    End Function

    Private Sub DoGetMessageSource(ByVal sender As Object, ByVal e As Imap4GetMessageSourceEventArgs)
        SyncLock Me
            e.Success = False
            Try
                Dim message As String = MessageUtils.GetMessage(e.MessageName)
                ' An empty body is treated as "not found" and leaves Success False.
                If message.Length > 0 Then
                    Globals.ImapTrace("IMAP Message " & e.MessageName & " retrieved.")
                    Dim stream As Stream = GetStreamFromString(message)
                    e.MessageSource.LoadFromStream(stream)
                    e.Success = True
                Else
                    Globals.ImapTrace("IMAP Message " & e.MessageName & " not found")
                End If
            Catch ex As UnauthorizedAccessException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            Catch ex As IOException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Stores a client-appended message under a new random id and records it in the target mailbox.
    ''' </summary>
    Private Sub DoAppendMessage(ByVal sender As Object, ByVal e As Imap4AppendMessageEventArgs)
        SyncLock Me
            e.Success = False
            Try
                Dim mailBoxDir As String = GetMailBoxPath(Globals.ImapFixUsername(e.Connection.UserName), e.MailBox)
                Dim mailBoxItem As New Imap4MailBoxItem(e.MailBox)
                ' Runs before the body is saved, so a missing mailbox folder throws here and no
                ' orphan message is stored.
                GetMailBoxInfo(mailBoxItem, mailBoxDir, False)
                Dim message As String = e.MessageSource.ToString()
                Dim messageId As String = Globals.GetNewRandomMid()
                MessageUtils.SaveMessage(messageId, message, Globals.ImapFixUsername(e.Connection.UserName), e.MailBox)
                ' Writes back the mailbox info exactly as loaded; nothing on the item is changed
                ' in between. Then an entry with the client's flags is added to the messages info
                ' file.
                UpdateMailBoxInfo(mailBoxDir & MailBoxInfoFile, mailBoxItem)
                UpdateMessageInfo(mailBoxDir & MessagesInfoFile, messageId, e.Flags)
                e.Success = True
            Catch ex As UnauthorizedAccessException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            Catch ex As IOException
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try
        End SyncLock
    End Sub

#End Region

#Region "Server event handling"

    ''' <summary>
    ''' Detaches all ten handlers from the current server. RemoveHandler for a handler that is not
    ''' attached has no effect.
    ''' </summary>
    Protected Overridable Sub CleanEventHandlers()
        If Not _server Is Nothing Then
            RemoveHandler _server.GetMailBoxes, AddressOf DoGetMailBoxes
            RemoveHandler _server.UpdateMailBox, AddressOf DoUpdateMailBox
            RemoveHandler _server.CreateMailBox, AddressOf DoCreateMailBox
            RemoveHandler _server.DeleteMailBox, AddressOf DoDeleteMailBox
            RemoveHandler _server.RenameMailBox, AddressOf DoRenameMailBox
            RemoveHandler _server.GetMessages, AddressOf DoGetMessages
            RemoveHandler _server.UpdateMessages, AddressOf DoUpdateMessages
            RemoveHandler _server.DeleteMessage, AddressOf DoDeleteMessage
            RemoveHandler _server.GetMessageSource, AddressOf DoGetMessageSource
            RemoveHandler _server.AppendMessage, AddressOf DoAppendMessage
        End If
    End Sub

    ''' <summary>
    ''' Attaches the same ten handlers that CleanEventHandlers removes. Both lists must stay in
    ''' step, or a handler would outlive its server.
    ''' </summary>
    Protected Overridable Sub InitEventHandlers()
        If Not _server Is Nothing Then
            AddHandler _server.GetMailBoxes, AddressOf DoGetMailBoxes
            AddHandler _server.UpdateMailBox, AddressOf DoUpdateMailBox
            AddHandler _server.CreateMailBox, AddressOf DoCreateMailBox
            AddHandler _server.DeleteMailBox, AddressOf DoDeleteMailBox
            AddHandler _server.RenameMailBox, AddressOf DoRenameMailBox
            AddHandler _server.GetMessages, AddressOf DoGetMessages
            AddHandler _server.UpdateMessages, AddressOf DoUpdateMessages
            AddHandler _server.DeleteMessage, AddressOf DoDeleteMessage
            AddHandler _server.GetMessageSource, AddressOf DoGetMessageSource
            AddHandler _server.AppendMessage, AddressOf DoAppendMessage
        End If
    End Sub

#End Region

#Region "Public properties and methods"

    Public Sub New()
    End Sub

    Public Property Server() As Imap4Server
        Get
            Return _server
        End Get
        Set(ByVal value As Imap4Server)
            SyncLock Me
                CleanEventHandlers()
                _server = value
                InitEventHandlers()
            End SyncLock
        End Set
    End Property

    Public Property MailBoxDir() As String
        Get
            Return _mailBoxDir
        End Get
        Set(ByVal value As String)
            ' The setters share the handlers' lock, so a change never lands in the middle of a
            ' request. The getters do not lock.
            SyncLock Me
                _mailBoxDir = value
            End SyncLock
        End Set
    End Property

    Public Property MailBoxInfoFile() As String
        Get
            Return _mailBoxInfoFile
        End Get
        Set(ByVal value As String)
            SyncLock Me
                _mailBoxInfoFile = value
            End SyncLock
        End Set
    End Property

    Public Property MessagesInfoFile() As String
        Get
            Return _messagesInfoFile
        End Get
        Set(ByVal value As String)
            SyncLock Me
                _messagesInfoFile = value
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Detaches the handlers and marks the object disposed. Calling it again does nothing further.
    ''' </summary>
    Public Overloads Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only managed cleanup is done. When disposing is False, the handlers are not touched and the
    ''' object is just marked disposed.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                CleanEventHandlers()
            End If
            _disposed = True
        End If
    End Sub

#End Region

End Class
