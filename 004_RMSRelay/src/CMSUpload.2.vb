' Sends pending outbound messages from the local database to a CMS over the internet, one entry at
' a time. For each entry it skips messages the CMS already has, drops entries whose .mime file or
' database record is missing, sends the mime text, and records the delivery. Progress and failures
' go to the forwarding display queue and the routing log. After at least one success it deletes
' "Message Entries.txt" and calls ReduceCmsPollingTime(2).
Option Compare Text

Public Class CMSUpload

    Dim dttLastGatewayCheck As Date = Nothing

    Public Sub UploadMessagesToCMS()

        ' Both the upload route and a working internet connection are checked before the database
        ' is queried, so a failed check returns without touching any message.
        If UploadThroughInternet() = False Then Exit Sub

        If objWL2KInterop.TestInternet("UploadMessagesToCMS", False) = False Then
            Exit Sub
        End If

        blnNewSMTPMessage = False

        Dim lstUploadEntries As List(Of PendingMessageEntry)

        lstUploadEntries = objLocalDatabase.GetPendingOutboundMessagesList(True, False, False, blnHoldLocalUserMail)

        If lstUploadEntries.Count = 0 Then
            queForwardingDisplay.Enqueue(" ")
            Exit Sub
        End If

        queForwardingDisplay.Enqueue("Uploading to CMS")

        Try

            Dim Uploadcount As Integer = 0

            For i As Integer = 0 To lstUploadEntries.Count - 1

                ' The counters run for every entry, including ones later skipped or removed.
                objUsageStats.CountConnection()
                objUsageStats.CountConnectionCMS()

                Dim strMessageID As String = lstUploadEntries.Item(i).strMessageId
                Dim OutboundMsg As WinlinkMessage = lstUploadEntries.Item(i).objMessage

                Dim strBadMid As String = GetBaseMid(strMessageID)

                ' Checked per entry, so shutdown stops the loop between messages rather than
                ' during a send.
                If blnProgramClosing = True Then
                    Exit Sub
                End If
                ' The lookup uses the base MID; a hit marks the message delivered without
                ' re-sending it, and removes it locally only when GetMidRMS returns an empty
                ' string.
                If objWL2KInterop.MessageOnCMS(strBadMid) = True Then
                    RoutingLog("Message was previously uploaded to a CMS: " & strMessageID, False)

                    objLocalDatabase.Delivered(strMessageID, "", "", MessageDeliveryMethod.CMS, False)

                    If GetMidRMS(strMessageID) = "" Then
                        objLocalDatabase.RemoveMessage(strMessageID, False)
                    End If
                    Continue For

                End If

                ' A missing .mime file or an unreadable record removes the entry rather than
                ' leaving it to be retried.
                If System.IO.File.Exists(strMessageDirectory & strMessageID & ".mime") = False Then
                    RoutingLog("CMSUpload: mime file for message no longer exits " & strMessageID, False)
                    objLocalDatabase.RemoveMessage(strMessageID, False)
                    Continue For
                End If

                Dim objMessage As New LocalMessage
                If objMessage.GetMessage(strMessageID) = False Then
                    RoutingLog("CMSUpload: Unable to read message from database " & strMessageID, False)
                    objLocalDatabase.RemoveMessage(strMessageID, False)
                    Continue For

                End If

                Dim strMime As String = objMessage.Mime

                Dim strResponse As String = objWL2KInterop.MessageSend(strBaseCallsign, strPassword, strMessageID, strMime)

                ' An empty response means success; any text is treated as the error. The failed
                ' message stays pending, and the loop moves to the next entry unless the internet
                ' test now fails.
                If Not strResponse = "" Then
                    ' A failure
                    RoutingLog("[CMSUpload.UploadMessagesToCMS B] " & strMessageID & " " & strResponse, True)
                    Exception("[CMSUpload.UploadMessagesToCMS B] " & strResponse, False)

                    Exception("[CMSUpload.UploadMessagesToCMS B] Forwarding failure for " & strMessageID, False)
                    queForwardingDisplay.Enqueue("CMS Forwarding failure")

                    If objWL2KInterop.TestInternet("Relay:UploadMessagesToCMS2", False) = False Then
                        Exit Sub
                    End If
                    Continue For

                End If
                RoutingLog("Uploaded message " & strMessageID & " to CMS", False)

                objLocalDatabase.DeliveredToCMS(strMessageID)

                ' DeliveredToCMS is recorded on every success, but Delivered is called only when
                ' no local copy is kept.
                If blnKeepLocalCopy = False Then
                    objLocalDatabase.Delivered(strMessageID, "", "", MessageDeliveryMethod.CMS, False)
                End If

                Uploadcount += 1

            Next

            ' Uploadcount counts only successful sends. For example, 3 entries with one already on
            ' the CMS and one failed send give 1, which selects the singular text.
            If Uploadcount > 0 Then
                If System.IO.File.Exists(strDataDirectory & "Message Entries.txt") = True Then
                    System.IO.File.Delete(strDataDirectory & "Message Entries.txt")
                End If

                If Uploadcount = 1 Then
                    queForwardingDisplay.Enqueue("Successfully uploaded 1 message")
                Else
                    queForwardingDisplay.Enqueue("Successfully uploaded " & Uploadcount.ToString & " messages")
                End If

                ReduceCmsPollingTime(2)
            End If

        Catch ex As Exception
            ' Any exception ends the whole pass, and the remaining entries stay pending.
            queForwardingDisplay.Enqueue("CMS Forwarding failure")
            Exception("[CMSUpload.UploadMessagesToCMS C] " & Err.Description, False)
        End Try

    End Sub


End Class
