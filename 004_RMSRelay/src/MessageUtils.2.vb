' Static helpers that let the IMAP side list, fetch, size, check, delete, mark and save messages
' through objLocalDatabase, normalizing each callsign with ImapFixUsername and writing a trace
' line per call. Option Compare Text makes the = and <> string tests here case-insensitive, so the
' INBOX check also matches other casings.
Option Compare Text

Public Class MessageUtils

    Public Shared Function GetPendingMessageList(callsign As String) As List(Of RMS_Relay.MessageDetail)

        ImapTrace("IMAP Loading pending message list for " & ImapFixUsername(callsign))
        Dim PendingMsgs As List(Of MessageDetail) = objLocalDatabase.GetPendingMessageDetailsForUser(ImapFixUsername(callsign))

        Return PendingMsgs

    End Function

    Public Shared Function GetSentItemsList(callsign As String) As List(Of RMS_Relay.MessageDetail)

        ImapTrace("IMAP Loading Sent Items list for " & ImapFixUsername(callsign))

        Dim SentItems As List(Of MessageDetail) = objLocalDatabase.GetSentItemsDetailsForUser(ImapFixUsername(callsign))

        Return SentItems

    End Function

    Public Shared Function GetMessage(messageId As String) As String

        Dim strMime As String = objLocalDatabase.GetMime(messageId)

        If strMime <> "" Then
            ' String.Replace is case-sensitive regardless of Option Compare, so the two casings
            ' are stripped separately; e.g. 'SMTP:a@b' becomes 'a@b', while a mixed 'Smtp:' stays.
            strMime = strMime.Replace("smtp:", "").Replace("SMTP:", "")
            ImapTrace("IMAP got message " & messageId & "  Length = " & CStr(strMime.Length))
        Else
            ImapTrace("IMAP was unable to get message " & messageId)
        End If

        Return strMime

    End Function

    Public Shared Function GetMessageSize(messageId As String, callsign As String) As Integer

        ImapTrace("IMAP get message size for message " & messageId & " for " & ImapFixUsername(callsign))

        Dim intSize As Integer

        Dim objRegister As RegisterEntry = objLocalDatabase.GetRegisterEntry(messageId)

        ' A register entry with an empty MessageId means no message was found, and the size is
        ' reported as 0.
        If objRegister.MessageId <> "" Then
            intSize = objRegister.CSize
        Else
            intSize = 0
        End If

        Return intSize

    End Function

    Public Shared Function MessageExists(messageId As String) As Boolean
        ImapTrace("IMAP check message exists " & messageId)
        Dim objRegister As RegisterEntry = objLocalDatabase.GetRegisterEntry(messageId)

        Return objRegister.MessageId <> ""
    End Function

    Public Shared Function DeleteMessage(messageId As String, callsign As String) As Boolean

        ImapTrace("IMAP Deleting message " & messageId & " for " & ImapFixUsername(callsign))

        ' The size is looked up by this id before RemoveMessage runs.
        Dim intSize As Integer = GetMessageSize(messageId, ImapFixUsername(callsign))

        RecordMessageReadActivity(ImapFixUsername(callsign), intSize)

        objLocalDatabase.RemoveMessage(messageId, False)

        ' Returns True on every path that completes.
        Return True

    End Function

    Public Shared Sub MarkMessageRead(messageId As String, UserName As String, Read As Boolean)
        If Read Then
            ImapTrace("IMAP mark message as read: " & messageId)
        Else
            ImapTrace("IMAP mark message as not read: " & messageId)
        End If

        objLocalDatabase.MarkMessageRead(messageId, ImapFixUsername(UserName), Read)

    End Sub

    Public Shared Sub RecordMessageReadActivity(strCallsign As String, intMessageSize As Integer)

        ' Only writes a trace line.
        ImapTrace("IMAP record message activity for " & ImapFixUsername(strCallsign))

    End Sub

    Public Shared Sub SaveMessage(messageId As String, msg As String, callsign As String, strMailBox As String)

        ImapTrace("IMAP Saving messsage " & messageId & " for " & ImapFixUsername(callsign) & " to " & strMailBox)

        ' Only mailboxes other than INBOX, after ImapFixMailbox, take this branch; under Option
        ' Compare Text, 'inbox' counts as INBOX too.
        If ImapFixMailbox(strMailBox) <> "INBOX" Then
            Dim pos As Integer = msg.IndexOf("Message-ID: ")
            ' pos > 0 skips both a missing header (-1) and one at the very start. 12 is the length
            ' of 'Message-ID: ', so a header found at 40 gives the 12 characters starting at 52.
            ' Substring throws if fewer than 12 remain.
            If pos > 0 Then
                pos += 12
                Dim msgId As String = msg.Substring(pos, 12)

                ImapTrace("IMAP Deleting message " & msgId)

                objLocalDatabase.RemoveMessage(msgId, True)

            End If
        End If

    End Sub

End Class
