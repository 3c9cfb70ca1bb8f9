Option Compare Text

Imports System.IO
Imports WinlinkInterop
Imports CleverComponents.InetSuite

''' <summary>
''' Connects an Imap4Server to the station's message store by handling its mailbox, message, search
''' and connection events. Every handler locks on this instance, so only one event runs at a time
''' and the per-connection dictionaries below are never touched by two threads at once. Those
''' dictionaries hold state that lasts for a single IMAP command. DoCommandReceived clears it when
''' each command starts, and DoConnectionClosed drops it when the connection goes away.
''' </summary>
Public Class MailboxHandler

    Private _server As Imap4Server
    ''' <summary>
    ''' Holds the number of messages already removed during the connection's current EXPUNGE. A key
    ''' exists only while the latest command on that connection is EXPUNGE, because
    ''' DoCommandReceived sets it to 0 then. DoDeleteMessage uses it to shift the IDs it reports
    ''' back to the server.
    ''' </summary>
    Private ReadOnly _expungeDeletedCounts As New Dictionary(Of Imap4CommandConnection, Integer)
    ''' <summary>
    ''' Counts how many SearchMessage events the current command has raised on the connection. The
    ''' count serves as the sequence number of the message being tested, so the Nth event of a
    ''' SEARCH is matched as message N.
    ''' </summary>
    Private ReadOnly _searchMessageIndexes As New Dictionary(Of Imap4CommandConnection, Integer)
    ''' <summary>
    ''' Holds the message count of the connection's current mailbox. It is loaded lazily once per
    ''' command and stands for "*" in sequence-number sets.
    ''' </summary>
    Private ReadOnly _searchLastIndexes As New Dictionary(Of Imap4CommandConnection, Integer)
    ''' <summary>
    ''' Holds the highest UID in the connection's current mailbox. It is loaded together with the
    ''' count above and stands for "*" in UID sets.
    ''' </summary>
    Private ReadOnly _searchLastUids As New Dictionary(Of Imap4CommandConnection, Long)

    ''' <summary>
    ''' Setting this detaches every handler from the previous server before attaching them to the
    ''' new one. Setting Nothing therefore just detaches.
    ''' </summary>
    Public Property Server() As Imap4Server
        Get
            Return _server
        End Get
        Set(ByVal value As Imap4Server)
            ' CleanEventHandlers reads _server, so it must run before the assignment or the old
            ' server would keep its handlers. The lock keeps two concurrent sets from interleaving
            ' their remove and add steps.
            SyncLock Me
                'clean previous
                CleanEventHandlers()

                'set new
                _server = value

                'init new
                If _server IsNot Nothing Then
                    InitEventHandlers()
                End If
            End SyncLock
        End Set
    End Property

    ''' <summary>
    ''' Attaches the thirteen handlers. CleanEventHandlers must remove exactly the same list, or
    ''' handlers would stay attached to a replaced server.
    ''' </summary>
    Protected Overridable Sub InitEventHandlers()
        If _server IsNot Nothing Then
            AddHandler _server.GetMailBoxes, AddressOf DoGetMailBoxes
            AddHandler _server.UpdateMailBox, AddressOf DoUpdateMailBox
            AddHandler _server.CreateMailBox, AddressOf DoCreateMailbox
            AddHandler _server.DeleteMailBox, AddressOf DoDeleteMailBox
            AddHandler _server.RenameMailBox, AddressOf DoRenameMailBox
            AddHandler _server.GetMessages, AddressOf DoGetMessages
            AddHandler _server.UpdateMessages, AddressOf DoUpdateMessages
            AddHandler _server.DeleteMessage, AddressOf DoDeleteMessage
            AddHandler _server.GetMessageSource, AddressOf DoGetMessageSource
            AddHandler _server.AppendMessage, AddressOf DoAppendMessage
            AddHandler _server.SearchMessage, AddressOf DoSearchMessage
            AddHandler _server.CommandReceived, AddressOf DoCommandReceived
            AddHandler _server.ConnectionClosed, AddressOf DoConnectionClosed
        End If
    End Sub

    ''' <summary>
    ''' Detaches the handlers but leaves _server as it is, so it can be called directly to stop
    ''' handling events without replacing the server.
    ''' </summary>
    Public Overridable Sub CleanEventHandlers()
        If _server IsNot Nothing Then
            RemoveHandler _server.GetMailBoxes, AddressOf DoGetMailBoxes
            RemoveHandler _server.UpdateMailBox, AddressOf DoUpdateMailBox
            RemoveHandler _server.CreateMailBox, AddressOf DoCreateMailbox
            RemoveHandler _server.DeleteMailBox, AddressOf DoDeleteMailBox
            RemoveHandler _server.RenameMailBox, AddressOf DoRenameMailBox
            RemoveHandler _server.GetMessages, AddressOf DoGetMessages
            RemoveHandler _server.UpdateMessages, AddressOf DoUpdateMessages
            RemoveHandler _server.DeleteMessage, AddressOf DoDeleteMessage
            RemoveHandler _server.GetMessageSource, AddressOf DoGetMessageSource
            RemoveHandler _server.AppendMessage, AddressOf DoAppendMessage
            RemoveHandler _server.SearchMessage, AddressOf DoSearchMessage
            RemoveHandler _server.CommandReceived, AddressOf DoCommandReceived
            RemoveHandler _server.ConnectionClosed, AddressOf DoConnectionClosed
        End If
    End Sub

    ''' <summary>
    ''' Runs at the start of every command. It clears the search state, so the next SEARCH counts
    ''' messages from 1 and reloads its bounds. It arms the expunge offset only for EXPUNGE, which
    ''' means deletions made by any other command keep their original IDs. Connections of any other
    ''' type are ignored.
    ''' </summary>
    Private Sub DoCommandReceived(sender As Object, e As TcpCommandEventArgs)
        SyncLock Me
            Dim connection = TryCast(e.Connection, Imap4CommandConnection)
            If connection Is Nothing Then
                Return
            End If

            _searchMessageIndexes.Remove(connection)
            _searchLastIndexes.Remove(connection)
            _searchLastUids.Remove(connection)

            If String.Equals(e.CommandParams.Command, "EXPUNGE", StringComparison.OrdinalIgnoreCase) Then
                _expungeDeletedCounts(connection) = 0
            Else
                _expungeDeletedCounts.Remove(connection)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes every per-connection entry so the dictionaries do not keep closed connections alive.
    ''' </summary>
    Private Sub DoConnectionClosed(sender As Object, e As ConnectionEventArgs)
        SyncLock Me
            Dim connection = TryCast(e.Connection, Imap4CommandConnection)
            If connection IsNot Nothing Then
                _expungeDeletedCounts.Remove(connection)
                _searchMessageIndexes.Remove(connection)
                _searchLastIndexes.Remove(connection)
                _searchLastUids.Remove(connection)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called once per candidate message during SEARCH. The first step bumps the per-command
    ''' counter, so the third event of a command is evaluated as message 3.
    ''' </summary>
    Private Sub DoSearchMessage(sender As Object, e As Imap4SearchMessageEventArgs)
        SyncLock Me
            Dim messageIndex = 0
            _searchMessageIndexes.TryGetValue(e.Connection, messageIndex)
            messageIndex += 1
            _searchMessageIndexes(e.Connection) = messageIndex

            Dim tokens = TokenizeSearchCriteria(e.Criteria)
            Dim index = 0
            Dim supported = True
            ' Only a US-ASCII charset is accepted. Any other charset marks the search unsupported,
            ' but the two tokens are still skipped so parsing stays aligned.
            If tokens.Count >= 2 AndAlso String.Equals(tokens(0), "CHARSET", StringComparison.OrdinalIgnoreCase) Then
                supported = String.Equals(tokens(1), "US-ASCII", StringComparison.OrdinalIgnoreCase)
                index = 2
            End If
            Dim lastMessageIndex = 0
            Dim lastUid As Long = 0
            ' Bounds are loaded only on the first event of a command, and later events find the
            ' stored key. When the connection has no current mailbox nothing is stored, so
            ' lastMessageIndex stays 0 and the load is retried on each event.
            If Not _searchLastIndexes.TryGetValue(e.Connection, lastMessageIndex) Then
                LoadSearchBounds(e.Connection)
                _searchLastIndexes.TryGetValue(e.Connection, lastMessageIndex)
            End If
            _searchLastUids.TryGetValue(e.Connection, lastUid)
            ' With stopAtParenthesis False, the top-level keys are combined as an implicit AND.
            ' For example, "SEEN FLAGGED" matches only when both flags are set.
            Dim matches = EvaluateSearchGroup(tokens, index, e, messageIndex, lastMessageIndex, lastUid, supported, False)
            ' The result is applied only when every token was understood and consumed. Otherwise
            ' e.Handled stays False and the handler gives no answer.
            If supported AndAlso index = tokens.Count Then
                e.Matches = matches
                e.Handled = True
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Loads the flag store of the current mailbox to find the bounds used for "*". If the store is
    ''' missing, both bounds are 0. For example, stored UIDs 4, 9 and 7 give a count of 3 and a last
    ''' UID of 9.
    ''' </summary>
    Private Sub LoadSearchBounds(connection As Imap4CommandConnection)
        Dim mailBox = connection.CurrentMailBox
        If String.IsNullOrWhiteSpace(mailBox) Then
            Return
        End If
        Dim messages = New Imap4MessageList()
        Dim messageStore = New MessageStore(messages, connection.UserName, mailBox)
        If messageStore.Exists() Then
            messageStore.Load()
        End If
        _searchLastIndexes(connection) = messages.Count
        Dim lastUid As Long = 0
        For Each message As Imap4MessageItem In messages
            lastUid = Math.Max(lastUid, CLng(message.UID))
        Next
        _searchLastUids(connection) = lastUid
    End Sub

    ''' <summary>
    ''' Splits the search text on whitespace and makes each parenthesis its own token. Quoted text
    ''' becomes part of a single token with its quotes removed, and a backslash inside quotes keeps
    ''' the next character literally. For example, OR (FROM "a b") SEEN gives OR, (, FROM, a b, ),
    ''' SEEN.
    ''' </summary>
    Private Shared Function TokenizeSearchCriteria(criteria As String) As List(Of String)
        Dim tokens = New List(Of String)()
        Dim current = New System.Text.StringBuilder()
        Dim inQuotes = False
        Dim escaped = False

        For Each item As Char In criteria
            If inQuotes Then
                If escaped Then
                    current.Append(item)
                    escaped = False
                ElseIf item = "\"c Then
                    escaped = True
                ElseIf item = """"c Then
                    inQuotes = False
                Else
                    current.Append(item)
                End If
            ElseIf item = """"c Then
                inQuotes = True
            ElseIf item = "("c OrElse item = ")"c Then
                If current.Length > 0 Then
                    tokens.Add(current.ToString())
                    current.Clear()
                End If
                tokens.Add(item.ToString())
            ElseIf Char.IsWhiteSpace(item) Then
                If current.Length > 0 Then
                    tokens.Add(current.ToString())
                    current.Clear()
                End If
            Else
                current.Append(item)
            End If
        Next

        ' The last word has no separator after it, so it has to be flushed here.
        If current.Length > 0 Then
            tokens.Add(current.ToString())
        End If

        Return tokens
    End Function

    ''' <summary>
    ''' Evaluates keys one after another and ANDs their results, advancing the shared ByRef cursor.
    ''' A nested group (stopAtParenthesis True) ends at ")" and consumes it. At the top level, a ")"
    ''' is unbalanced and marks the search unsupported.
    ''' </summary>
    Private Shared Function EvaluateSearchGroup(tokens As List(Of String), ByRef index As Integer, e As Imap4SearchMessageEventArgs, messageIndex As Integer, lastMessageIndex As Integer, lastUid As Long, ByRef supported As Boolean, stopAtParenthesis As Boolean) As Boolean
        Dim result = True

        While index < tokens.Count AndAlso supported
            If tokens(index) = ")" Then
                If stopAtParenthesis Then
                    Exit While
                End If
                supported = False
                Exit While
            End If

            ' The key is evaluated before the AND with result so that its arguments are always
            ' consumed. With the operands reversed, a False result would skip the call, the cursor
            ' would never advance, and the loop would not end.
            result = EvaluateSearchKey(tokens, index, e, messageIndex, lastMessageIndex, lastUid, supported) AndAlso result
        End While

        ' A nested group must close with ")". For example, "(SEEN" runs out of tokens and is
        ' marked unsupported.
        If stopAtParenthesis Then
            If index >= tokens.Count OrElse tokens(index) <> ")" Then
                supported = False
            Else
                index += 1
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reads one search key at the cursor and advances past the key and its arguments. It returns
    ''' whether the current message matches. Any parse failure sets supported to False instead of
    ''' throwing.
    ''' </summary>
    Private Shared Function EvaluateSearchKey(tokens As List(Of String), ByRef index As Integer, e As Imap4SearchMessageEventArgs, messageIndex As Integer, lastMessageIndex As Integer, lastUid As Long, ByRef supported As Boolean) As Boolean
        If index >= tokens.Count Then
            supported = False
            Return False
        End If

        ' Upper-casing makes the keys case-insensitive before the Select Case.
        Dim key = tokens(index).ToUpperInvariant()
        index += 1

        If key = "(" Then
            Return EvaluateSearchGroup(tokens, index, e, messageIndex, lastMessageIndex, lastUid, supported, True)
        End If

        If key = "NOT" Then
            Return Not EvaluateSearchKey(tokens, index, e, messageIndex, lastMessageIndex, lastUid, supported)
        End If

        ' OR always evaluates both operands so that the cursor moves past both of them. For
        ' example, "OR SEEN FLAGGED" consumes three tokens.
        If key = "OR" Then
            Dim left = EvaluateSearchKey(tokens, index, e, messageIndex, lastMessageIndex, lastUid, supported)
            Dim right = EvaluateSearchKey(tokens, index, e, messageIndex, lastMessageIndex, lastUid, supported)
            Return left OrElse right
        End If

        Dim flags = e.Message.Flags

        Select Case key
            Case "ALL"
                Return True
            Case "ANSWERED"
                Return HasFlag(flags, MailMessageFlags.Answered)
            Case "UNANSWERED"
                Return Not HasFlag(flags, MailMessageFlags.Answered)
            Case "DELETED"
                Return HasFlag(flags, MailMessageFlags.Deleted)
            Case "UNDELETED"
                Return Not HasFlag(flags, MailMessageFlags.Deleted)
            Case "DRAFT"
                Return HasFlag(flags, MailMessageFlags.Draft)
            Case "UNDRAFT"
                Return Not HasFlag(flags, MailMessageFlags.Draft)
            Case "FLAGGED"
                Return HasFlag(flags, MailMessageFlags.Flagged)
            Case "UNFLAGGED"
                Return Not HasFlag(flags, MailMessageFlags.Flagged)
            Case "SEEN"
                Return HasFlag(flags, MailMessageFlags.Seen)
            Case "UNSEEN"
                Return Not HasFlag(flags, MailMessageFlags.Seen)
            Case "RECENT"
                Return HasFlag(flags, MailMessageFlags.Recent)
            Case "OLD"
                Return Not HasFlag(flags, MailMessageFlags.Recent)
            ' NEW means Recent and not yet Seen.
            Case "NEW"
                Return HasFlag(flags, MailMessageFlags.Recent) AndAlso Not HasFlag(flags, MailMessageFlags.Seen)
            ' The key name itself is used as the header field, so FROM searches the From header. A
            ' message that lacks the header never matches.
            Case "FROM", "TO", "CC", "BCC", "SUBJECT"
                Dim value = GetSearchArgument(tokens, index, supported)
                ' A missing argument returns False without scanning the source.
                Return supported AndAlso HeaderContains(e.MessageSource.ToString(), key, value)
            ' HEADER takes two arguments, the field name and then the text to look for.
            Case "HEADER"
                Dim field = GetSearchArgument(tokens, index, supported)
                Dim value = GetSearchArgument(tokens, index, supported)
                Return supported AndAlso HeaderContains(e.MessageSource.ToString(), field, value)
            ' BODY searches only the text after the first blank line. TEXT searches the whole
            ' source, headers included.
            Case "BODY"
                Return ContainsIgnoreCase(GetBody(e.MessageSource.ToString()), GetSearchArgument(tokens, index, supported))
            Case "TEXT"
                Return ContainsIgnoreCase(e.MessageSource.ToString(), GetSearchArgument(tokens, index, supported))
            ' These keys compare the message's internal date, on the date part only. The argument
            ' must look like day-month abbreviation-year in invariant culture. BEFORE is strictly
            ' earlier and ON is equal. SINCE falls through to the greater-or-equal test at the
            ' end.
            Case "BEFORE", "ON", "SINCE"
                Dim [date] As Date
                If Not Date.TryParseExact(GetSearchArgument(tokens, index, supported), "d-MMM-yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, [date]) Then
                    supported = False
                    Return False
                End If

                If key = "BEFORE" Then
                    Return e.Message.Date.Date < [date].Date
                ElseIf key = "ON" Then
                    Return e.Message.Date.Date = [date].Date
                End If

                Return e.Message.Date.Date >= [date].Date
            ' These keys use the message's own Date header, parsed with invariant culture. If
            ' either the argument or the header cannot be parsed, the whole search is marked
            ' unsupported rather than just this message failing to match.
            Case "SENTBEFORE", "SENTON", "SENTSINCE"
                Dim [date] As Date
                Dim headerDate As Date
                If Not Date.TryParseExact(GetSearchArgument(tokens, index, supported), "d-MMM-yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, [date]) OrElse Not Date.TryParse(GetHeaderValue(e.MessageSource.ToString(), "Date"), Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, headerDate) Then
                    supported = False
                    Return False
                End If

                If key = "SENTBEFORE" Then
                    Return headerDate.Date < [date].Date
                ElseIf key = "SENTON" Then
                    Return headerDate.Date = [date].Date
                End If

                Return headerDate.Date >= [date].Date
            ' Size is taken from StringsSize of the message source. The comparisons are strict, so
            ' LARGER n excludes a message of exactly n. NumberStyles.None rejects signs and
            ' spaces.
            Case "LARGER", "SMALLER"
                Dim size As Long
                If Not Long.TryParse(GetSearchArgument(tokens, index, supported), Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, size) Then
                    supported = False
                    Return False
                End If

                If key = "LARGER" Then
                    Return e.MessageSource.StringsSize > size
                End If

                Return e.MessageSource.StringsSize < size
            ' The UID set is tested against the message UID, with "*" meaning the highest UID in
            ' the mailbox.
            Case "UID"
                Return SequenceSetContains(GetSearchArgument(tokens, index, supported), e.Message.UID, lastUid, supported)
        End Select

        ' A bare sequence set is matched against the per-command event counter. For example, "2:*"
        ' in a five-message mailbox matches events 2 through 5.
        If Char.IsDigit(key(0)) OrElse key(0) = "*"c Then
            Return SequenceSetContains(key, messageIndex, lastMessageIndex, supported)
        End If

        ' Any other key leaves the search unhandled.
        supported = False
        Return False
    End Function

    ''' <summary>
    ''' A parenthesis cannot serve as an argument. When the argument is missing, the cursor does not
    ''' move, supported becomes False and an empty string is returned.
    ''' </summary>
    Private Shared Function GetSearchArgument(tokens As List(Of String), ByRef index As Integer, ByRef supported As Boolean) As String
        If index >= tokens.Count OrElse tokens(index) = "(" OrElse tokens(index) = ")" Then
            supported = False
            Return String.Empty
        End If

        Dim value = tokens(index)
        index += 1
        Return value
    End Function

    ''' <summary>
    ''' Tests whether any bit of flag is set in the combined flags value.
    ''' </summary>
    Private Shared Function HasFlag(value As MailMessageFlags, flag As MailMessageFlags) As Boolean
        Return (value And flag) <> 0
    End Function

    ''' <summary>
    ''' An empty value always matches, because IndexOf returns 0 for an empty string.
    ''' </summary>
    Private Shared Function ContainsIgnoreCase(source As String, value As String) As Boolean
        Return source.IndexOf(value, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' The body starts after the first CRLF blank line, or after an LF blank line when there is no
    ''' CRLF one. A source with no blank line returns an empty body.
    ''' </summary>
    Private Shared Function GetBody(source As String) As String
        Dim bodyIndex = source.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
        Dim headerTerminatorLength = 4
        If bodyIndex < 0 Then
            bodyIndex = source.IndexOf(vbLf & vbLf, StringComparison.Ordinal)
            headerTerminatorLength = 2
        End If

        If bodyIndex < 0 Then
            Return String.Empty
        End If

        Return source.Substring(bodyIndex + headerTerminatorLength)
    End Function

    ''' <summary>
    ''' A header that is absent (Nothing) never matches.
    ''' </summary>
    Private Shared Function HeaderContains(source As String, field As String, value As String) As Boolean
        Dim headerValue = GetHeaderValue(source, field)
        Return headerValue IsNot Nothing AndAlso ContainsIgnoreCase(headerValue, value)
    End Function

    ''' <summary>
    ''' Scans only the header block, which runs up to the first blank line or covers the whole
    ''' source if there is none. Line endings are normalised to LF first. The first line whose name
    ''' before ":" equals field, ignoring case, is returned. Its continuation lines, which start
    ''' with a space or tab, are joined with single spaces. For example, "Subject: Hi" followed by "
    ''' there" gives "Hi there". The result is Nothing when the field is absent and an empty string
    ''' when it is present but blank.
    ''' </summary>
    Private Shared Function GetHeaderValue(source As String, field As String) As String
        Dim headerEnd = source.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
        If headerEnd < 0 Then
            headerEnd = source.IndexOf(vbLf & vbLf, StringComparison.Ordinal)
        End If

        Dim headerText = If(headerEnd < 0, source, source.Substring(0, headerEnd))
        Dim lines = headerText.Replace(vbCrLf, vbLf).Split(New Char() {ControlChars.Lf})
        Dim value = New System.Text.StringBuilder()
        Dim found = False
        Dim reading = False

        For Each line As String In lines
            If line.StartsWith(" ") OrElse line.StartsWith(vbTab) Then
                If reading Then
                    value.Append(" ").Append(line.Trim())
                End If
                Continue For
            End If

            If reading Then
                Exit For
            End If

            Dim separator = line.IndexOf(":"c)
            ' found is reset on each line, but the loop exits as soon as a header line follows a
            ' match, so it stays True once set.
            found = separator >= 0 AndAlso String.Equals(line.Substring(0, separator).Trim(), field, StringComparison.OrdinalIgnoreCase)
            reading = found
            If reading Then
                value.Append(line.Substring(separator + 1).Trim())
            End If
        Next

        If Not found Then
            Return Nothing
        End If

        Return value.ToString()
    End Function

    ''' <summary>
    ''' Checks a comma-separated set of numbers and a:b ranges. Range ends may come in either order,
    ''' so "5:2" covers 2 to 5, and "*" becomes lastValue. The function returns at the first
    ''' matching part, so parts after a match are never validated. A malformed part marks the search
    ''' unsupported.
    ''' </summary>
    Private Shared Function SequenceSetContains(sequenceSet As String, value As Long, lastValue As Long, ByRef supported As Boolean) As Boolean
        For Each part As String In sequenceSet.Split(New Char() {","c})
            Dim bounds = part.Split(New Char() {":"c})
            If bounds.Length = 1 Then
                Dim bound As Long
                If Not TryParseSequenceBound(bounds(0), lastValue, bound) Then
                    supported = False
                    Return False
                End If
                If value = bound Then
                    Return True
                End If
            ElseIf bounds.Length = 2 Then
                Dim first As Long
                Dim last As Long
                If Not TryParseSequenceBound(bounds(0), lastValue, first) OrElse Not TryParseSequenceBound(bounds(1), lastValue, last) Then
                    supported = False
                    Return False
                End If
                If value >= Math.Min(first, last) AndAlso value <= Math.Max(first, last) Then
                    Return True
                End If
            Else
                supported = False
                Return False
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' NumberStyles.None accepts plain digits only, so "-1" or "+3" fail and mark the set
    ''' unsupported.
    ''' </summary>
    Private Shared Function TryParseSequenceBound(value As String, lastValue As Long, ByRef result As Long) As Boolean
        If value = "*" Then
            result = lastValue
            Return True
        End If

        Return Long.TryParse(value, Globalization.NumberStyles.None, Globalization.CultureInfo.InvariantCulture, result)
    End Function

    ''' <summary>
    ''' Adds every stored folder name for the user except INBOX, which the caller adds itself, and
    ''' blank names. isSubscribed False only applies to folders that have no stored info yet.
    ''' </summary>
    Private Sub CollectMailBoxes(mailBoxes As Imap4MailBoxList, userName As String)
        Dim lowerUser As String = Globals.ImapFixUsername(userName)
        Dim userItems = Imap4Property.GetUserItems("MailboxInfo", lowerUser)
        For Each mailbox In userItems
            If "INBOX" <> mailbox.ToUpper() _
                AndAlso Not String.IsNullOrWhiteSpace(mailbox) Then
                Dim mailBoxItem As New Imap4MailBoxItem(mailbox)
                GetMailBoxInfo(mailBoxItem, False, lowerUser)
                mailBoxes.Add(mailBoxItem)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles APPEND. The source is saved under a freshly generated message id. Then the mailbox
    ''' info and the message's flags are written into that mailbox's flag store. Any exception is
    ''' logged and leaves Success False.
    ''' </summary>
    Private Sub DoAppendMessage(sender As Object, e As Imap4AppendMessageEventArgs)
        SyncLock Me
            e.Success = False

            Try
                Dim userName As String = Globals.ImapFixUsername(e.Connection.UserName)
                Dim mailBox As String = Globals.ImapFixMailbox(e.MailBox)

                Dim mailBoxItem As New Imap4MailBoxItem(mailBox)
                ' Loads or creates the mailbox info first, so the save in UpdateMailBoxInfo writes
                ' back existing values rather than blank ones.
                GetMailBoxInfo(mailBoxItem, False, userName)

                'convert message to properly parsed format
                Dim messageSource As String = e.MessageSource.ToString()

                Dim mid As String = Globals.GetNewRandomMid()

                ' The message is saved before any info is written. If the save throws, no mailbox
                ' or flag entry is left pointing at a missing message.
                MessageUtils.SaveMessage(mid, messageSource, userName, mailBox)

                'update mailbox info
                UpdateMailBoxInfo(mailBoxItem, userName)

                'update message info
                UpdateMessageInfo(userName, mid, e.Flags, mailBox)

                e.Success = True

            Catch ex As Exception
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Refuses INBOX, blank names and folders that already exist, each with Success False. A new
    ''' folder starts subscribed with UIDNext 1.
    ''' </summary>
    Private Sub DoCreateMailbox(sender As Object, e As Imap4MailBoxEventArgs)
        SyncLock Me
            e.Success = False

            ' Option Compare Text makes this comparison ignore case.
            If "INBOX" = Globals.ImapFixMailbox(e.MailBox) Then
                'ignore. accounts always contain inbox
                Return
            End If

            If String.IsNullOrWhiteSpace(e.MailBox) Then
                Return
            End If

            Dim userName As String = Globals.ImapFixUsername(e.Connection.UserName)
            Dim mailBox As String = Globals.ImapFixMailbox(e.MailBox)
            Dim item As New Imap4MailBoxItem(mailBox)
            Dim store As New MailBoxStore(item, userName)

            If store.Exists() Then
                Globals.ImapTrace("IMAP MailBox " & mailBox & " already exists. Can't create.")
            Else
                Try
                    item.UIDNext = 1
                    item.IsSubscribed = True
                    ' Uses the same seconds-based UIDValidity as GetMailBoxInfo, so folders
                    ' created here and folders created lazily follow one scheme.
                    item.UIDValidity = Math.Abs(CInt(DateTime.UtcNow.Subtract(New DateTime(2020, 1, 1)).TotalSeconds)).ToString
                    store.Save()
                    Globals.ImapTrace("MailBox " & mailBox & " created.")
                    e.Success = True
                Catch ex As Exception
                    Globals.ImapWarn("IMAP exception: " & ex.Message)
                End Try
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes a folder's flag store and then its stored mailbox info. INBOX and blank names are
    ''' refused with Success False.
    ''' </summary>
    Private Sub DoDeleteMailBox(sender As Object, e As Imap4MailBoxEventArgs)
        SyncLock Me
            e.Success = False
            Dim userName As String = Globals.ImapFixUsername(e.Connection.UserName)
            Dim mailBox As String = Globals.ImapFixMailbox(e.MailBox)
            If "INBOX" = mailBox Then
                'ignore, account always contains INBOX
            ElseIf String.IsNullOrWhiteSpace(e.MailBox) Then
                'ignore, nonexistant folder referenced
            Else
                Try
                    Dim MessageStore As MessageStore
                    MessageStore = New MessageStore(New Imap4MessageList(), userName, mailBox)
                    MessageStore.Delete()

                    'delete mailbox info from properties
                    Dim mailboxStore As New MailBoxStore(New Imap4MailBoxItem(mailBox), userName)
                    mailboxStore.Delete()

                    Globals.ImapTrace("IMAP MailBox " & mailBox & " deleted.")
                    e.Success = True
                Catch ex As Exception
                    Globals.ImapWarn("IMAP DoDeleteMailBox exception: " & ex.Message)
                End Try
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' During EXPUNGE the server raises this once per deleted message. Each removal shifts later
    ''' sequence numbers down by one, so the reported ID is reduced by the number of messages
    ''' already removed in this command. For example, deleting messages 3 and 5 reports 3 and then 5
    ''' - 1 = 4. Outside EXPUNGE there is no entry, so IDs are left unchanged. A message that no
    ''' longer exists leaves Success False.
    ''' </summary>
    Private Sub DoDeleteMessage(sender As Object, e As Imap4MessageEventArgs)
        SyncLock Me
            e.Success = False

            Try

                If MessageUtils.MessageExists(e.Message.Name) Then
                    'remove message from outbox
                    MessageUtils.DeleteMessage(e.Message.Name, Globals.ImapFixUsername(e.Connection.UserName))

                    e.Success = True

                    'set return number accoring to deleted messages count
                    Dim prevOffset As Integer

                    If (_expungeDeletedCounts.TryGetValue(e.Connection, prevOffset)) Then
                        e.Message.ID -= prevOffset
                        _expungeDeletedCounts(e.Connection) = prevOffset + 1
                    End If

                    Globals.EmailLog("IMAP Message " & e.Message.Name & " deleted.", False)
                End If

            Catch ex As Exception
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' With no selected mailbox, this lists INBOX, whose default is subscribed, followed by every
    ''' stored folder. With a name, it returns just that mailbox. INBOX is always returned because
    ''' GetMailBoxInfo creates its info if needed, while other names are returned only when their
    ''' store exists.
    ''' </summary>
    Private Sub DoGetMailBoxes(ByVal sender As Object, ByVal e As Imap4GetMailBoxesEventArgs)
        SyncLock Me
            Dim userName As String = Globals.ImapFixUsername(e.Connection.UserName)

            If String.IsNullOrWhiteSpace(e.SelectedMailBox) Then
                'return list of all subscribed mailboxes
                Dim inboxMailBoxItem As New Imap4MailBoxItem("INBOX")
                GetMailBoxInfo(inboxMailBoxItem, True, userName)
                e.MailBoxes.Add(inboxMailBoxItem)

                CollectMailBoxes(e.MailBoxes, userName)

                Dim MbxList As String = ""
                For Each MailboxItem As Imap4MailBoxItem In e.MailBoxes
                    MbxList = MbxList & MailboxItem.Name & " "
                Next

                Globals.ImapTrace("IMAP Loaded mailboxes for " & userName & ":" & MbxList)
            Else
                Dim mailBox As String = Globals.ImapFixMailbox(e.SelectedMailBox)

                'return selected info only
                Dim mailBoxItem As New Imap4MailBoxItem(mailBox)

                If "INBOX" = mailBox Then
                    GetMailBoxInfo(mailBoxItem, True, userName)
                    e.MailBoxes.Add(mailBoxItem)
                    Globals.ImapTrace("IMAP Loaded INBOX mailbox for " & userName)
                Else
                    Dim mailBoxStore As New MailBoxStore(mailBoxItem, userName)
                    If mailBoxStore.Exists Then
                        GetMailBoxInfo(mailBoxItem, False, userName)
                        e.MailBoxes.Add(mailBoxItem)
                        Globals.ImapTrace("IMAP Loaded " & mailBox & " mailbox for " & userName)
                    Else
                        Globals.ImapTrace("IMAP was unable to load " & mailBox & " mailbox for " & userName)
                    End If
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Scans every serialized message-info entry for the user and returns the folder of the first
    ''' item with this name. It returns an empty string when none is found. DoGetMessages uses the
    ''' result to keep messages that are filed in another folder out of INBOX and Sent Items.
    ''' </summary>
    Private Function GetMessageMailBox(userName As String, messageId As String) As String
        Dim LowerUser As String = Globals.ImapFixUsername(userName)
        Dim values = Imap4Property.GetUserItemsAndValues("MessageInfo", LowerUser)
        For Each value As KeyValuePair(Of String, String) In values
            Dim serialized As String = value.Value
            If String.IsNullOrWhiteSpace(serialized) Then
                Continue For
            End If

            Dim messageInfo = JsonSerializer(Of MessageInfo).DeSerialize(serialized)
            If messageInfo IsNot Nothing Then
                For Each messageItem As MessageItem In messageInfo.Items
                    If messageItem.Name = messageId Then
                        Globals.ImapTrace("IMAP Find mailbox " & messageItem.Folder & " for message " & messageId)
                        Return messageItem.Folder
                    End If
                Next
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' For INBOX and Sent Items, the station's own lists decide which messages exist. Stored
    ''' entries missing from the list are dropped, and listed messages take their UID and flags from
    ''' the store when present. For any other folder, the stored flag list is returned, less the
    ''' messages the station no longer holds (EXPUNGE removes a message from the station only).
    ''' </summary>
    Private Sub DoGetMessages(ByVal sender As Object, ByVal e As Imap4MessagesEventArgs)
        SyncLock Me
            e.Success = False

            Try
                Dim userName As String = Globals.ImapFixUsername(e.Connection.UserName)
                Dim mailBox As String = Globals.ImapFixMailbox(e.MailBox)

                Globals.ImapTrace("IMAP Getting messages for " & userName & ":" & mailBox)

                'retrieve messages for current mailbox
                Dim items As New Imap4MessageList()
                Dim messageStore As New MessageStore(items, userName, mailBox)
                If messageStore.Exists() Then
                    messageStore.Load()
                End If

                ' Stays empty for user-created folders, which never use it.
                Dim infoList As New List(Of MessageDetail)()

                If "INBOX" = mailBox Then
                    infoList = MessageUtils.GetPendingMessageList(userName)
                ElseIf String.Compare(mailBox, "SENT ITEMS", StringComparison.OrdinalIgnoreCase) = 0 Then
                    infoList = MessageUtils.GetSentItemsList(userName)
                End If
                Globals.ImapTrace("IMAP Loaded message list for " & userName & ":" & mailBox & "  Found " & CStr(infoList.Count) & " messages.")

                'load messages from data source
                If ("INBOX" = mailBox OrElse String.Compare(mailBox, "SENT ITEMS", StringComparison.OrdinalIgnoreCase) = 0) Then
                    'delete nonexitent messages (should be zero anyway)
                    'must be in reverse order to prvent index shifting
                    For i As Integer = items.Count - 1 To 0 Step -1
                        Dim message As Imap4MessageItem = items(i)
                        If infoList.FirstOrDefault(Function(o) o.MessageId = message.Name) Is Nothing Then
                            items.RemoveAt(i)
                        End If
                    Next

                    'update remaining pending messages from info list
                    For Each info As MessageDetail In infoList
                        ' A fresh item is built for each listed message, so the date always comes
                        ' from the station's list rather than from the store.
                        Dim storedMessage As Imap4MessageItem = items.FindByName(info.MessageId)
                        Dim messageItem As Imap4MessageItem = New Imap4MessageItem(info.MessageId) With {
                           .Date = info.MessageDate
                        }
                        ' Only stored messages carry a UID and flags here. DoUpdateMessages later
                        ' copies the server's UID into the store when the stored entry is missing
                        ' or has a negative UID.
                        If storedMessage IsNot Nothing Then
                            'message exists, contains flags
                            messageItem.UID = storedMessage.UID
                            messageItem.Flags = storedMessage.Flags
                            e.Messages.Add(messageItem)
                            Globals.ImapTrace("IMAP found message " & messageItem.Name & " UID=" & messageItem.UID & " for mailbox " & mailBox)
                        Else
                            'message is not in storage, no flags set
                            If GetMessageMailBox(userName, messageItem.Name) = String.Empty Then
                                If "INBOX" = mailBox Then
                                    'new message, send to imap
                                    Globals.ImapTrace("IMAP Adding new item " & messageItem.Name & " to InBox")
                                    e.Messages.Add(messageItem)
                                ElseIf String.Compare(mailBox, "SENT ITEMS", System.StringComparison.OrdinalIgnoreCase) = 0 Then
                                    'add messageItemsent to folder since it has no flags to give it a UID
                                    Globals.ImapTrace("IMAP Adding new item " & messageItem.Name & " Sent Items")
                                    e.Messages.Add(messageItem)
                                End If
                            End If
                        End If
                    Next

                Else
                    'for user created folder, return stored items
                    For Each messageItem As Imap4MessageItem In items
                        If Not MessageUtils.MessageExists(messageItem.Name) Then Continue For
                        e.Messages.Add(messageItem)
                        Globals.ImapTrace("IMAP found stored message " & messageItem.Name & " UID=" & messageItem.UID & " for custom mailbox " & mailBox)
                    Next
                End If

                ' An empty folder still counts as success. Only an exception leaves Success False.
                e.Success = True

            Catch ex As Exception
                Globals.ImapTrace("IMAP DoGetMessages exception " + ex.Message)
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Fetches a message's text by name from the station's message store. An empty string is
    ''' treated as not found and leaves Success False.
    ''' </summary>
    Private Sub DoGetMessageSource(sender As Object, e As Imap4GetMessageSourceEventArgs)
        SyncLock Me
            'mail client is requesting a message body
            e.Success = False

            Try
                Dim message As String = MessageUtils.GetMessage(e.MessageName)
                If message.Length > 0 Then
                    Dim length = message.Length
                    ' Capping the preview at 200 characters keeps Substring from throwing on short
                    ' messages and keeps the log small.
                    If length > 200 Then length = 200
                    Globals.ImapTrace("IMAP Message " & e.MessageName & ":" & vbNewLine & message.Substring(0, length))
                    Dim stream As Stream = GetStreamFromString(message)
                    e.MessageSource.LoadFromStream(stream)
                    e.Success = True
                    Globals.ImapTrace("IMAP Message " & e.MessageName & " retrieved.")
                Else
                    Globals.ImapTrace("IMAP Message " & e.MessageName & " not found")
                End If
            Catch ex As Exception
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try

        End SyncLock
    End Sub

    ''' <summary>
    ''' Refuses to rename INBOX, a source that does not exist, or a target that already exists, each
    ''' with Success False. Otherwise it moves the mailbox info and then moves the flag store to the
    ''' new name. There is no Try here, so exceptions reach the caller.
    ''' </summary>
    Private Sub DoRenameMailBox(sender As Object, e As Imap4RenameMailBoxEventArgs)
        SyncLock Me
            e.Success = False
            Dim userName As String = Globals.ImapFixUsername(e.Connection.UserName)

            ' Both ToUpper and Option Compare Text make this test ignore case.
            If "INBOX" = e.CurrentName.ToUpper Then
                Return
            End If

            Dim mailBoxItem As New Imap4MailBoxItem(e.CurrentName)
            Dim mailBoxStore As New MailBoxStore(mailBoxItem, userName)

            If Not mailBoxStore.Exists() Then
                'mail box does not exist
                Globals.ImapTrace("IMAP Mailbox " & e.CurrentName & " does not exist. Can't rename.")
                Return
            End If

            'check that target is not already in use
            Dim targetMailBoxItem As New Imap4MailBoxItem(e.NewName)
            Dim targetMailBoxStore As New MailBoxStore(targetMailBoxItem, userName)

            If targetMailBoxStore.Exists() Then
                Globals.ImapTrace("IMAP Mailbox " & e.NewName & " already exists. Can't rename.")
                Exit Sub
            End If

            'move mailbox info to new mailbox
            mailBoxStore.MoveTo(e.NewName)

            'new mail box and message info
            Dim message As New Imap4MessageList()
            Dim messageStore As New MessageStore(message, userName, e.CurrentName)

            ' The flag list is saved under the new name before the old store is deleted, so the
            ' flags exist somewhere at every step. A folder without a flag store is just renamed.
            If messageStore.Exists() Then
                messageStore.Load()
                Dim newMessageStore As New MessageStore(message, userName, e.NewName)
                newMessageStore.Save()
                messageStore.Delete()
            End If

            'success
            e.Success = True
        End SyncLock

    End Sub

    ''' <summary>
    ''' Persists the mailbox item supplied by the server, including values such as UIDNext, under
    ''' the user's name.
    ''' </summary>
    Private Sub DoUpdateMailBox(sender As Object, e As Imap4UpdateMailBoxEventArgs)
        SyncLock Me
            Globals.ImapTrace("IMAP update mailbox " & Globals.ImapFixUsername(e.Connection.UserName) & ":" & e.MailBox.Name)
            Dim MailBoxStore As New MailBoxStore(e.MailBox, Globals.ImapFixUsername(e.Connection.UserName))
            MailBoxStore.Save()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Receives flag changes from the server. For each message still on the station, it finds or
    ''' creates the stored entry, adopts the server UID when needed and copies Seen transitions to
    ''' the station's read state, then stores the new flags. The store is saved once after the loop.
    ''' Success becomes True only if at least one message still exists.
    ''' </summary>
    Private Sub DoUpdateMessages(sender As Object, e As Imap4MessagesEventArgs)
        SyncLock Me
            Globals.ImapTrace("IMAP update messages " & Globals.ImapFixUsername(e.Connection.UserName) & ":" & e.MailBox)
            e.Success = False

            Try
                Dim userName As String = Globals.ImapFixUsername(e.Connection.UserName)
                Dim mailBox As String = Globals.ImapFixMailbox(e.MailBox)

                'retrieve messages for current mailbox
                Dim lstItems As New Imap4MessageList()
                Dim messageStore As New MessageStore(lstItems, userName, mailBox)
                If messageStore.Exists() Then
                    messageStore.Load()
                End If

                For Each itmFromImap As Imap4MessageItem In e.Messages
                    If MessageUtils.MessageExists(itmFromImap.Name) Then
                        'set message flags in message store
                        Dim itmFromMessageStorage As Imap4MessageItem

                        itmFromMessageStorage = lstItems.FindByName(itmFromImap.Name)

                        If itmFromMessageStorage Is Nothing Then
                            'create item if it does not exist
                            itmFromMessageStorage = New Imap4MessageItem(itmFromImap.Name)
                            itmFromMessageStorage.UID = itmFromImap.UID
                            lstItems.Add(itmFromMessageStorage)
                        ElseIf itmFromMessageStorage.UID < 0 Then
                            'set UID from imap
                            itmFromMessageStorage.UID = itmFromImap.UID
                        End If
                        Globals.ImapTrace("IMAP Set Message Flags MID=" & itmFromMessageStorage.Name & " UID=" & itmFromMessageStorage.UID & " Old Flags=" & itmFromMessageStorage.Flags.ToString + "; New Flags=" & itmFromImap.Flags.ToString)
                        ' A Deleted flag in INBOX does not touch the station. Actual removal waits
                        ' for EXPUNGE, which calls DoDeleteMessage.
                        If (itmFromImap.Flags And MailMessageFlags.Deleted) <> 0 And e.MailBox.ToUpper = "INBOX" Then
                            'message has delete flag
                            Globals.ImapTrace("IMAP Delete flag set for message " & itmFromMessageStorage.Name & " in " & Globals.ImapFixUsername(e.Connection.UserName) & ":" & e.MailBox & "; waiting for EXPUNGE")
                        ElseIf (itmFromMessageStorage.Flags And MailMessageFlags.Seen) = 0 And (itmFromImap.Flags And MailMessageFlags.Seen) <> 0 Then
                            ' Marks the message read only when Seen changes from clear to set, by
                            ' comparing the stored flags with the incoming ones.
                            MessageUtils.MarkMessageRead(itmFromMessageStorage.Name, userName, True)
                        ElseIf (itmFromMessageStorage.Flags And MailMessageFlags.Seen) <> 0 And (itmFromImap.Flags And MailMessageFlags.Seen) = 0 Then
                            ' Marks the message unread only when Seen changes from set to clear.
                            MessageUtils.MarkMessageRead(itmFromMessageStorage.Name, userName, False)
                        End If
                        ' The stored flags must be overwritten only after the comparisons above.
                        ' Done earlier, both sides would be equal and read state would never sync.
                        itmFromMessageStorage.Flags = itmFromImap.Flags

                        e.Success = True
                    End If
                Next

                'save message store
                messageStore.Save()

            Catch ex As Exception
                Globals.ImapWarn("IMAP exception: " & ex.Message)
            End Try

        End SyncLock

    End Sub

    ''' <summary>
    ''' Loads the mailbox info if it is stored, and otherwise initialises and saves it. isSubscribed
    ''' therefore only matters the first time a mailbox is seen.
    ''' </summary>
    Private Sub GetMailBoxInfo(item As Imap4MailBoxItem, isSubscribed As Boolean, userName As String)
        Dim lowerUser As String = Globals.ImapFixUsername(userName)

        Dim store As New MailBoxStore(item, lowerUser)
        If Not store.Exists() Then
            item.IsSubscribed = isSubscribed
            item.UIDNext = 1
            'uid validity is the number of seconds since 2020-01-01 at the time the mailbox info is first stored
            item.UIDValidity = Math.Abs(CInt(DateTime.UtcNow.Subtract(New DateTime(2020, 1, 1)).TotalSeconds)).ToString

            ' Saving on first sight keeps UIDValidity stable across sessions. A changed value
            ' would tell IMAP clients to discard the UIDs they have cached.
            store.Save()
        Else
            store.Load()
        End If
    End Sub

    ''' <summary>
    ''' Writes the string as UTF-8, which is the StreamWriter default, into a memory stream. Flush
    ''' pushes the buffered text into the stream, and resetting Position lets the reader start at
    ''' the beginning. The writer is not disposed, because disposing it would close the stream.
    ''' </summary>
    Private Function GetStreamFromString(ByVal s As String) As Stream
        Dim stream As New MemoryStream()
        Dim writer As New StreamWriter(stream)
        writer.Write(s)
        writer.Flush()
        stream.Position = 0
        Return stream
    End Function

    ''' <summary>
    ''' Saves the mailbox item's current values for the user, overwriting what was stored.
    ''' </summary>
    Private Sub UpdateMailBoxInfo(ByVal mailBox As Imap4MailBoxItem, ByVal userName As String)
        'save mailbox info to properties
        Dim mailBoxStore As New MailBoxStore(mailBox, Globals.ImapFixUsername(userName))
        mailBoxStore.Save()
    End Sub

    ''' <summary>
    ''' Loads the mailbox's flag store, or starts empty, and finds or adds the named message. It
    ''' sets the flags and saves. The UID of a newly added entry is not set here.
    ''' </summary>
    Public Sub UpdateMessageInfo(ByVal userName As String, ByVal messageName As String, ByVal flags As MailMessageFlags, ByVal mailBox As String)
        Dim lowerUserName As String = Globals.ImapFixUsername(userName)
        'save message info to store
        Dim list As New Imap4MessageList()
        Dim store As New MessageStore(list, lowerUserName, mailBox)
        If store.Exists() Then
            store.Load()
        End If

        Dim item As Imap4MessageItem = list.FindByName(messageName)
        If item Is Nothing Then
            item = New Imap4MessageItem(messageName)
            list.Add(item)
        End If

        item.Flags = flags

        store.Save()
    End Sub

End Class
