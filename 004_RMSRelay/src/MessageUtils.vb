Option Compare Text

''' <summary>
''' Shared helpers that sit between mail client requests and objLocalDatabase. Every user name goes
''' through ImapFixUsername before it is used in a database call or in trace text.
''' </summary>
Public Class MessageUtils


    'Return a list of pending message details for a user (for the show pending messages form)
    Public Shared Function GetPendingMessageList(ByVal callsign As String) As List(Of MessageDetail)
        ImapTrace("IMAP Loading pending message list for " & ImapFixUsername(callsign))
        Return objLocalDatabase.GetPendingMessageDetailsForUser(ImapFixUsername(callsign))
    End Function


    'Return a list of sent items for a user (for the show sent items form)
    Public Shared Function GetSentItemsList(ByVal callsign As String) As List(Of MessageDetail)
        ImapTrace("IMAP Loading Sent Items list for " & ImapFixUsername(callsign))
        Return objLocalDatabase.GetSentItemsDetailsForUser(ImapFixUsername(callsign))
    End Function


    'Return the specified message
    Public Shared Function GetMessage(ByVal messageId As String) As String
        Dim strMessage As String = objLocalDatabase.GetMime(messageId)

        ' A missing message comes back exactly as GetMime returned it (Nothing or ""), so callers
        ' must test for both.
        If Not String.IsNullOrEmpty(strMessage) Then
            ' String.Replace is case-sensitive, so both spellings are stripped everywhere in the
            ' text, body included; "SMTP:bob@x" becomes "bob@x", but a mixed-case "Smtp:" is left
            ' alone.
            strMessage = strMessage.Replace("smtp:", "").Replace("SMTP:", "")
            strMessage = RemoveDuplicateMimeVersionHeaders(strMessage)
            ImapTrace("IMAP got message " & messageId & "  Length = " & strMessage.Length)
        Else
            ImapTrace("IMAP was unable to get message " & messageId)
        End If

        Return strMessage
    End Function

    ''' <summary>
    ''' Keeps only the first MIME-Version line in the header block, which ends at the first blank
    ''' line (CRLF CRLF). A message with no blank line is returned unchanged, and the body is never
    ''' scanned.
    ''' </summary>
    Private Shared Function RemoveDuplicateMimeVersionHeaders(strMessage As String) As String
        Dim idx As Integer = strMessage.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
        If idx < 0 Then
            Return strMessage
        End If

        Dim strHeaders As String = strMessage.Substring(0, idx)
        ' Adding 4 skips the two CRLF pairs that separate headers from body.
        Dim strBody As String = strMessage.Substring(idx + 4)

        ' Only lines that begin with the header name are tested, so folded continuation lines and
        ' every other header pass through in their original order.
        Dim lines = strHeaders.Split(New String() {vbCrLf}, StringSplitOptions.None)
        Dim sb As New System.Text.StringBuilder()
        Dim mimeSeen As Boolean = False
        For Each line In lines
            If line.StartsWith("MIME-Version:", StringComparison.OrdinalIgnoreCase) Then
                If mimeSeen Then
                    Continue For
                End If
                mimeSeen = True
            End If
            ' Each kept line gets its CRLF back, so the extra CRLF added on return rebuilds the
            ' blank separator. For example, "A CRLF MIME-Version: 1.0 CRLF MIME-Version: 1.0 CRLF
            ' CRLF body" becomes "A CRLF MIME-Version: 1.0 CRLF CRLF body".
            sb.Append(line & vbCrLf)
        Next

        Return sb.ToString() & vbCrLf & strBody
    End Function


    'Return the size of the specified message
    Public Shared Function GetMessageSize(ByVal messageId As String, ByVal callsign As String) As Integer
        ImapTrace("IMAP get message size for message " & messageId & " for " & ImapFixUsername(callsign))
        Dim objRegister As RegisterEntry = objLocalDatabase.GetRegisterEntry(messageId)

        ' A missing register entry, or one with an empty MessageId, reports size 0. Otherwise
        ' CSize is parsed, and text that isn't numeric throws from Convert.ToInt32.
        If objRegister Is Nothing Then Return 0

        If objRegister.MessageId <> "" Then
            Return Convert.ToInt32(objRegister.CSize)
        End If

        Return 0
    End Function

    'Returns true if the specified message exists
    Public Shared Function MessageExists(ByVal messageId As String) As Boolean
        ImapTrace("IMAP check message exists " & messageId)
        Dim objRegister As RegisterEntry = objLocalDatabase.GetRegisterEntry(messageId)
        If objRegister Is Nothing Then Return False

        Return (objRegister.MessageId <> "")
    End Function

    'Delete the specified message
    Public Shared Function DeleteMessage(ByVal messageId As String, ByVal callsign As String) As Boolean
        ImapTrace("IMAP Deleting message " & messageId & " for " & ImapFixUsername(callsign))
        ' The size is read from the register before RemoveMessage runs, and it is passed only to
        ' the activity trace.
        Dim intMsgSize As Integer = GetMessageSize(messageId, ImapFixUsername(callsign))
        RecordMessageReadActivity(ImapFixUsername(callsign), intMsgSize)
        objLocalDatabase.RemoveMessage(messageId, False)
        ' Always reports success; nothing from RemoveMessage is checked here.
        Return True
    End Function

    'Mark a message as read or not read
    Public Shared Sub MarkMessageRead(ByVal messageId As String, ByVal UserName As String, ByVal Read As Boolean)
        If Read Then
            ImapTrace("IMAP mark message as read: " & messageId)
        Else
            ImapTrace("IMAP mark message as not read: " & messageId)
        End If
        objLocalDatabase.MarkMessageRead(messageId, ImapFixUsername(UserName), Read)
    End Sub


    'Only traces the activity, nothing is recorded
    Public Shared Sub RecordMessageReadActivity(ByVal strCallsign As String, ByVal intMessageSize As Integer)
        ImapTrace("IMAP record message activity for " & ImapFixUsername(strCallsign))
    End Sub


    'Save a message
    Public Shared Sub SaveMessage(ByVal messageId As String, ByVal msg As String, ByVal callsign As String, ByVal strMailBox As String)
        ImapTrace("IMAP Saving messsage " & messageId & " for " & ImapFixUsername(callsign) & " to " & strMailBox)

        'If we are saving to a mailbox other than the INBOX, delete the message we are overwriting
        If ImapFixMailbox(strMailBox) <> "INBOX" Then
            ' "Message-ID: " is 12 characters, so idx is moved past it and the next 12 characters
            ' are taken as the id; "Message-ID: ABCDEF123456" yields "ABCDEF123456". The match is
            ' case-sensitive, and the length guard skips the delete when fewer than 12 characters
            ' follow.
            Dim idx As Integer = msg.IndexOf("Message-ID: ")
            If idx >= 0 Then
                idx += 12

                If idx + 12 <= msg.Length Then
                    Dim strMessageId = msg.Substring(idx, 12)
                    ImapTrace("IMAP Deleting message " & strMessageId)
                    objLocalDatabase.RemoveMessage(strMessageId, True)
                End If
            End If
        End If

        Try

            ' Messages saved here always get routine precedence.
            Dim intPrecedence As Integer = Convert.ToInt32(MessagePrecedences.R_Routine)
            ' Each precedence step moves the priority by 150000, and the message length is added
            ' on top. Within one precedence, a longer message therefore gets a larger value, e.g.
            ' lengths 1000 and 2000 differ by exactly 1000.
            Dim intPriority As Integer = (5 - intPrecedence) * 150000 + msg.Length

            Dim objRegisterEntry As New RegisterEntry
            objRegisterEntry.MessageId = messageId
            ' UTC with zero-padded 24-hour fields, so the text sorts in time order.
            objRegisterEntry.Time = DateTime.UtcNow.ToString("yyyy/MM/dd HH:mm:ss")
            objRegisterEntry.Sender = ImapFixUsername(callsign)
            objRegisterEntry.Source = "IMAP"
            objRegisterEntry.Precedence = intPrecedence.ToString()
            objRegisterEntry.CSize = msg.Length.ToString()

            ' The array bound is 0, so exactly one destination is created: the saving user
            ' themselves, marked local only.
            Dim objDestination(0) As DestinationEntry
            objDestination(0) = New DestinationEntry
            objDestination(0).MessageId = messageId
            objDestination(0).Priority = intPriority.ToString()
            objDestination(0).Destination = ImapFixUsername(callsign)
            objDestination(0).blnLocalOnly = True

            objLocalDatabase.AddMessage(objRegisterEntry, objDestination, False, True, msg, False)
        Catch ex As Exception
            ImapTrace("IMAP SaveMessage exception: " & ex.Message)
            Throw
        End Try

    End Sub

End Class
