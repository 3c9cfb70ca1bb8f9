Option Compare Text
Imports System.IO
''' <summary>
''' Sends pending outbound messages to the central server over the internet, one at a time. After
''' both internet checks pass, it takes the pending list from the local database and asks the server
''' whether each message is already there. If not, it sends the message's MIME text and records the
''' delivery. Messages already on the server, without a MIME file or unreadable from the database
''' are marked or removed locally so they are not retried, and progress goes to
''' queForwardingDisplay.
''' </summary>
Public Class CMSUpload

	Private dttLastGatewayCheck As DateTime = #12:00:00 AM#


	Public Sub UploadMessagesToCMS()

		Dim colMessagesToCMS As List(Of PendingMessageEntry)
		Dim intUploadCount As Integer
		Dim intMessageCount As Integer
		Dim strMid As String
		Dim strBaseMid As String
		Dim strRmsMid As String
		Dim strMimeFileName As String
		Dim strReply As String
		Dim objMessage As LocalMessage
		Dim strMime As String

		If Not UploadThroughInternet() Then
			Exit Sub
		End If

		If Not objWL2KInterop.TestInternet("UploadMessagesToCMS", False) Then
			Exit Sub
		End If

		' Cleared before the pending list is read, so mail arriving after this point can set it
		' again for a later pass.
		blnNewSMTPMessage = False

		colMessagesToCMS = objLocalDatabase.GetPendingOutboundMessagesList(True, False, False, blnHoldLocalUserMail)
		intMessageCount = colMessagesToCMS.Count

		If intMessageCount = 0 Then
			queForwardingDisplay.Enqueue(" ")
			Exit Sub
		End If

		queForwardingDisplay.Enqueue("Uploading to CMS")

		Try
			intUploadCount = 0
			For i As Integer = 0 To intMessageCount - 1

				' Both counters go up once for each pending message, including messages found
				' already on the server or removed.
				objUsageStats.CountConnection()
				objUsageStats.CountConnectionCMS()

				strMid = colMessagesToCMS.Item(i).strMessageId
				objMessage = colMessagesToCMS.Item(i).objMessage
				strBaseMid = GetBaseMid(strMid)

				If blnProgramClosing Then
					Exit Sub
				End If

				' The server is checked using the base ID from GetBaseMid, while the local
				' database calls use the full ID.
				Dim blnOnCMS As Boolean = objWL2KInterop.MessageOnCMS(strBaseMid)

				If blnOnCMS Then
					' it is already in CMS, possibly from another mail relay
					RoutingLog("Message was previously uploaded to a CMS: " & strMid, False)
					objLocalDatabase.Delivered(strMid, "", "", MessageDeliveryMethod.CMS, False, "", "")
					strRmsMid = GetMidRMS(strMid)
					' The local record is removed only when GetMidRMS returns an empty string for
					' this ID.
					If strRmsMid = "" Then
						objLocalDatabase.RemoveMessage(strMid, False)
					End If
				Else
					strMimeFileName = strMessageDirectory & strMid & ".mime"
					If Not File.Exists(strMimeFileName) Then
						RoutingLog("CMSUpload: mime file for message no longer exits " & strMid, False)
						objLocalDatabase.RemoveMessage(strMid, False)
					Else
						objMessage = New LocalMessage
						If Not objMessage.GetMessage(strMid) Then
							RoutingLog("CMSUpload: Unable to read message from database " & strMid, False)
							objLocalDatabase.RemoveMessage(strMid, False)
						Else
							strMime = objMessage.Mime

							' An empty reply means success; any other text is taken as the failure
							' reason.
							strReply = objWL2KInterop.MessageSend(strBaseCallsign, strPassword, strMid, strMime)
							If strReply <> "" Then
								RoutingLog("[CMSUpload.UploadMessagesToCMS B] " & strMid & " " & strReply, True)
								Exception("[CMSUpload.UploadMessagesToCMS B] " & strReply, False)
								Exception("[CMSUpload.UploadMessagesToCMS B] Forwarding failure for " & strMid, False)
								queForwardingDisplay.Enqueue("CMS Forwarding failure")
								' After a failed send the loop goes on only if the internet still
								' tests good; otherwise the pass ends and the summary below is
								' skipped.
								If objWL2KInterop.TestInternet("Relay:UploadMessagesToCMS2", False) Then
									Continue For
								Else
									Exit Sub
								End If
							Else
								RoutingLog("Uploaded message " & strMid & " to CMS", False)
								objLocalDatabase.DeliveredToCMS(strMid)
								' With blnKeepLocalCopy set, the message is only marked as
								' delivered to CMS and is not passed to Delivered.
								If blnKeepLocalCopy Then
								Else
									objLocalDatabase.Delivered(strMid, "", "", MessageDeliveryMethod.CMS, False, "", "")
								End If
								intUploadCount += 1
							End If
						End If
					End If
				End If

			Next

			If intUploadCount > 0 Then
				If File.Exists(strDataDirectory & "Message Entries.txt") Then
					File.Delete(strDataDirectory & "Message Entries.txt")
				End If

				If intUploadCount = 1 Then
					queForwardingDisplay.Enqueue("Successfully uploaded 1 message")
				Else
					queForwardingDisplay.Enqueue("Successfully uploaded " & intUploadCount.ToString & " messages")
				End If
				' Reached only when at least one message was sent.
				ReduceCmsPollingTime(2)
			End If

		Catch ex As Exception
			queForwardingDisplay.Enqueue("CMS Forwarding failure")
			Exception("[CMSUpload.UploadMessagesToCMS C] " & Err.Description, False)
		End Try

	End Sub

End Class
