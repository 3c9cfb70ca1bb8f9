''' <summary>
''' The relay's message store, kept in the Relay* tables of the network database (objSQLdatabase):
''' RelayRegister holds one RegisterEntry per message, RelayDestinations one DestinationEntry per
''' addressee (its ForwardedTo stays empty until the addressee is served), RelayPending the
''' messages still to be uploaded to a CMS, and RelayMidsSeen the message IDs already handled. The
''' entries are stored as JSON and read back through RMSDatabaseLib's readers. The MIME text of a
''' message is the file strMessageDirectory &amp; MessageId &amp; ".mime". Local users, e-mail
''' accounts, password hashes, group addresses, the radio-only traffic log and stored relay events
''' have tables of their own. Message changes made here are queued for the post-office peers
''' unless they came from one (blnFromPoSync).
''' </summary>
Public Class LocalDatabase

    ''' <summary>
    ''' RegisterEntry.Precedence keeps these numbers as digits; queues sort Flash first.
    ''' </summary>
    Public Enum MessagePrecedence
        enmFlash = 0
        enmImmediate = 1
        enmPriority = 2
        enmRoutine = 3
        enmMarsGram = 4
    End Enum

#Region "Fields"
    Private ReadOnly objStoreLock As New Object        ' Held while a message's register, destination and pending rows change together
    Private ReadOnly objMidsSeenLock As New Object     ' Makes the seen-MID test and insert one step
    Private thrUpdateRecords As Threading.Thread = Nothing
    Private Const intRecordsUpdateHours As Integer = 6   ' Passwords and group addresses are downloaded again after this
    Private Const intDeliveredKeepHours As Integer = 24  ' Delivered messages stay listed (message views) this long
    Private Const intMidsSeenKeepDays As Integer = 30    ' How long a handled message ID is remembered
    Private Const strEmailPasswordKey As String = "RMS Relay e-mail account "

    ''' <summary>
    ''' Where an undelivered addressee is to be served from: here (pickup by the user or a mail
    ''' client), by a CMS upload, or by radio to the RMS named in the message ID.
    ''' </summary>
    Private Enum DeliveryPath
        LocalPickup
        CMS
        Radio
    End Enum
#End Region

    Public Sub New()
        If objSQLdatabase Is Nothing Then Exception("[LocalDatabase.New] The network database is not open", False)
        Try
            If Not String.IsNullOrEmpty(strMessageDirectory) AndAlso Not Directory.Exists(strMessageDirectory) Then
                Directory.CreateDirectory(strMessageDirectory)
            End If
        Catch ex As Exception
            Exception("[LocalDatabase.New] " & ex.Message, False)
        End Try
    End Sub

#Region "Messages"
    ''' <summary>
    ''' Registers a message with its addressees and writes its MIME file. A message ID already
    ''' registered keeps its addressees and gains only the new ones. The ID is recorded as seen, and
    ''' the message is queued for the CMS when it is neither routed to an RMS nor kept local.
    ''' </summary>
    Public Sub AddMessage(objEntry As RegisterEntry, objDestinations() As DestinationEntry, blnLocal As Boolean,
                          blnLocalOnly As Boolean, strMime As String, blnFromPoSync As Boolean)
        If objEntry Is Nothing OrElse String.IsNullOrEmpty(objEntry.MessageId) Then Return
        Try
            Dim strMid As String = objEntry.MessageId
            If blnLocalOnly Then objEntry.LocalOnly = True
            If Not String.IsNullOrEmpty(strMime) Then File.WriteAllText(MimePath(strMid), strMime)

            SyncLock objStoreLock
                objSQLdatabase.ExecuteNonQuery("INSERT OR REPLACE INTO RelayRegister (MessageId,Sender,Time,Json,Timestamp) VALUES (@MessageId,@Sender,@Time,@Json,@Timestamp);",
                    New Dictionary(Of String, Object) From {{"@MessageId", strMid}, {"@Sender", objEntry.Sender}, {"@Time", objEntry.Time},
                                                            {"@Json", WinlinkInterop.JsonSerializer(Of RegisterEntry).Serialize(objEntry)}, {"@Timestamp", objSQLdatabase.CurrentNetTime()}}, False)

                Dim lstKnown As List(Of DestinationEntry) = ReadDestinations(objSQLdatabase.RelayGetDestinations(strMid))
                Dim blnForCMS As Boolean = False
                If objDestinations IsNot Nothing Then
                    For Each objDst As DestinationEntry In objDestinations
                        If objDst Is Nothing OrElse lstKnown.Exists(Function(d) SameAddress(d.Destination, objDst.Destination)) Then Continue For
                        objDst.MessageId = strMid
                        objSQLdatabase.ExecuteNonQuery("INSERT INTO RelayDestinations (MessageId,Destination,ForwardedTo,Json,Timestamp) VALUES (@MessageId,@Destination,@ForwardedTo,@Json,@Timestamp);",
                            New Dictionary(Of String, Object) From {{"@MessageId", strMid}, {"@Destination", objDst.Destination}, {"@ForwardedTo", objDst.ForwardedTo},
                                                                    {"@Json", WinlinkInterop.JsonSerializer(Of DestinationEntry).Serialize(objDst)}, {"@Timestamp", objSQLdatabase.CurrentNetTime()}}, False)
                        lstKnown.Add(objDst)
                        If objDst.ForwardedTo = "" AndAlso Not objDst.blnLocalOnly Then blnForCMS = True
                    Next
                End If

                If blnForCMS AndAlso GetMidRMS(strMid) = "" AndAlso Not objEntry.LocalOnly AndAlso Not objEntry.FromCMS AndAlso Not objEntry.DeliveredToCMS Then
                    objSQLdatabase.ExecuteNonQuery("INSERT OR IGNORE INTO RelayPending (MessageId,Timestamp) VALUES (@MessageId,@Timestamp);",
                        New Dictionary(Of String, Object) From {{"@MessageId", strMid}, {"@Timestamp", objSQLdatabase.CurrentNetTime()}}, False)
                End If
            End SyncLock
            RecordMidSeen(strMid)

            If Not blnFromPoSync AndAlso objPostOfficeSync IsNot Nothing Then objPostOfficeSync.AddMessage(objEntry, objDestinations, blnLocal, blnLocalOnly, strMime)
        Catch ex As Exception
            Exception("[LocalDatabase.AddMessage] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the message's register, addressee and CMS-queue rows and its MIME file. The ID
    ''' stays in the seen list, so the message is not taken in again.
    ''' </summary>
    Public Sub RemoveMessage(strMessageId As String, blnFromPoSync As Boolean)
        If String.IsNullOrEmpty(strMessageId) Then Return
        Try
            DeleteMessageRows(strMessageId)
            If Not blnFromPoSync AndAlso objPostOfficeSync IsNot Nothing Then objPostOfficeSync.RemoveMessage(strMessageId)
        Catch ex As Exception
            Exception("[LocalDatabase.RemoveMessage] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' The stored MIME text of a message, or "" when there is none.
    ''' </summary>
    Public Function GetMime(strMessageId As String) As String
        Try
            If Not String.IsNullOrEmpty(strMessageId) AndAlso File.Exists(MimePath(strMessageId)) Then Return File.ReadAllText(MimePath(strMessageId))
        Catch ex As Exception
            Exception("[LocalDatabase.GetMime] " & ex.Message, False)
        End Try
        Return ""
    End Function

    Public Function GetRegisterEntry(strMessageId As String) As RegisterEntry
        Try
            Dim strJson As String = objSQLdatabase.RegisterGet(strMessageId)
            If strJson <> "" Then Return WinlinkInterop.JsonSerializer(Of RegisterEntry).DeSerialize(strJson)
        Catch ex As Exception
            Exception("[LocalDatabase.GetRegisterEntry] " & ex.Message, False)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The stored message loaded into a LocalMessage, or Nothing when it is not registered or its
    ''' MIME file cannot be read.
    ''' </summary>
    Public Function GetLocalMessage(strMessageId As String) As LocalMessage
        If GetRegisterEntry(strMessageId) Is Nothing Then Return Nothing
        Dim objMessage As New LocalMessage
        If objMessage.GetMessage(strMessageId) Then Return objMessage
        Return Nothing
    End Function

    Public Function GetAllEntries() As RegisterEntry()
        Dim lstEntries As New List(Of RegisterEntry)
        For Each strJson As String In objSQLdatabase.RegisterGetAll()
            Dim objEntry As RegisterEntry = ReadJson(Of RegisterEntry)(strJson)
            If objEntry IsNot Nothing Then lstEntries.Add(objEntry)
        Next
        Return lstEntries.ToArray
    End Function

    Public Function GetDestinationList(strMessageId As String) As List(Of DestinationEntry)
        Return ReadDestinations(objSQLdatabase.RelayGetDestinations(strMessageId))
    End Function

    Public Function GetDestinationsList() As List(Of DestinationEntry)
        Return ReadDestinations(objSQLdatabase.RelayGetDestinations())
    End Function

    ''' <summary>
    ''' One line per addressee: where it went and how, or that it is still pending.
    ''' </summary>
    Public Function GetForwardedToList(strMessageId As String) As String
        Dim sbdList As New StringBuilder
        For Each objDst As DestinationEntry In GetDestinationList(strMessageId)
            If objDst.ForwardedTo = "" Then
                sbdList.AppendLine(objDst.Destination & ": pending")
            Else
                sbdList.AppendLine(objDst.Destination & ": forwarded to " & objDst.ForwardedTo & " (" & objDst.DeliveredVia.ToString & ")")
            End If
        Next
        If sbdList.Length = 0 Then Return "No addressees are recorded for " & strMessageId
        Return sbdList.ToString
    End Function

    ''' <summary>
    ''' Messages addressed to the user (delivered or not) for the mail client's INBOX.
    ''' </summary>
    Public Function GetPendingMessageDetailsForUser(strCallsign As String) As List(Of MessageDetail)
        Dim lstIds As New List(Of String)
        For Each objDst As DestinationEntry In ReadDestinations(objSQLdatabase.RelayGetDestinations("", UCase(strCallsign)))
            If Not lstIds.Contains(objDst.MessageId) Then lstIds.Add(objDst.MessageId)
        Next
        Dim lstEntries As New List(Of RegisterEntry)
        For Each strMid As String In lstIds
            Dim objEntry As RegisterEntry = GetRegisterEntry(strMid)
            If objEntry IsNot Nothing Then lstEntries.Add(objEntry)
        Next
        Return MessageDetails(lstEntries)
    End Function

    ''' <summary>
    ''' Messages the user sent, for the mail client's Sent Items.
    ''' </summary>
    Public Function GetSentItemsDetailsForUser(strCallsign As String) As List(Of MessageDetail)
        Dim lstEntries As New List(Of RegisterEntry)
        For Each strJson As String In objSQLdatabase.RegisterGetSender(UCase(strCallsign))
            Dim objEntry As RegisterEntry = ReadJson(Of RegisterEntry)(strJson)
            If objEntry IsNot Nothing Then lstEntries.Add(objEntry)
        Next
        Return MessageDetails(lstEntries)
    End Function

    ''' <summary>
    ''' Read marks the user's addressee row delivered by e-mail (so it is not picked up again);
    ''' unread opens it again. The message stays listed for the mail client either way.
    ''' </summary>
    Public Sub MarkMessageRead(strMessageId As String, strUser As String, blnRead As Boolean)
        Try
            SyncLock objStoreLock
                For Each objDst As DestinationEntry In GetDestinationList(strMessageId)
                    If Not SameAddress(objDst.Destination, strUser) Then Continue For
                    objDst.ForwardedTo = If(blnRead, UCase(strUser), "")
                    objDst.DeliveredVia = If(blnRead, MessageDeliveryMethod.Email, MessageDeliveryMethod.None)
                    UpdateDestination(objDst)
                Next
            End SyncLock
            If blnRead AndAlso objPostOfficeSync IsNot Nothing Then objPostOfficeSync.Delivered(strMessageId, strUser, UCase(strUser), MessageDeliveryMethod.Email)
        Catch ex As Exception
            Exception("[LocalDatabase.MarkMessageRead] " & ex.Message, False)
        End Try
    End Sub
#End Region

#Region "Pending lists"
    ''' <summary>
    ''' Pending messages with their LocalMessage loaded, in queue order (precedence, then size):
    ''' those for the CMS, for an RMS by radio, waiting here for pickup, as the flags select.
    ''' blnHoldLocalUserMail keeps addressees held as local users here.
    ''' </summary>
    Public Function GetPendingOutboundMessages(blnCMS As Boolean, blnRadioNetwork As Boolean, Optional blnLocal As Boolean = False,
                                               Optional blnHoldLocalUserMail As Boolean = False) As Collection
        Dim cllPending As New Collection
        For Each strMid As String In SelectPending(blnCMS, blnRadioNetwork, blnLocal, blnHoldLocalUserMail).Values
            Dim objMessage As New LocalMessage
            If objMessage.GetMessage(strMid) Then
                cllPending.Add(New PendingMessageEntry With {.strMessageId = strMid, .objMessage = objMessage})
            Else
                RoutingLog("Pending message " & strMid & " cannot be read from its MIME file", False)
            End If
        Next
        Return cllPending
    End Function

    ''' <summary>
    ''' The same selection as GetPendingOutboundMessages, without loading the messages.
    ''' </summary>
    Public Function GetPendingOutboundMessagesList(blnCMS As Boolean, blnRadioNetwork As Boolean, blnLocal As Boolean, blnHoldLocalUserMail As Boolean) As List(Of PendingMessageEntry)
        Return PendingEntries(SelectPending(blnCMS, blnRadioNetwork, blnLocal, blnHoldLocalUserMail))
    End Function

    Public Function CountPendingMessages(blnCMS As Boolean, blnRadioNetwork As Boolean, blnLocal As Boolean, blnHoldLocalUserMail As Boolean) As Integer
        Return SelectPending(blnCMS, blnRadioNetwork, blnLocal, blnHoldLocalUserMail).Count
    End Function

    Public Function CheckPendingOutboundCMS() As Boolean
        Return SelectPending(True, False, False, blnHoldLocalUserMail).Count > 0
    End Function

    ''' <summary>
    ''' Messages waiting here to be picked up.
    ''' </summary>
    Public Function GetPendingLocalMessages() As List(Of PendingMessageEntry)
        Return PendingEntries(SelectPending(False, False, True, blnHoldLocalUserMail))
    End Function

    Public Function LocalPickupMessage(strMessageId As String) As Boolean
        Dim objEntry As RegisterEntry = GetRegisterEntry(strMessageId)
        If objEntry Is Nothing Then Return False
        Dim blnInCMSQueue As Boolean = objSQLdatabase.PendingGetAll().Contains(strMessageId)
        Return GetDestinationList(strMessageId).Exists(Function(d) d.ForwardedTo = "" AndAlso PathOf(objEntry, d, blnInCMSQueue, blnHoldLocalUserMail) = DeliveryPath.LocalPickup)
    End Function

    ''' <summary>
    ''' IDs (values, in queue order) of the undelivered messages for the connecting users. A relay
    ''' station (blnClientConnection False) is not given copies routed to another RMS; those go
    ''' through GetPendingMessageIdListRadioNetwork.
    ''' </summary>
    Public Function GetPendingMessageIdList(aryUsers As ArrayList, blnClientConnection As Boolean) As SortedList
        Dim srlPending As New SortedList
        If aryUsers Is Nothing Then Return srlPending
        For Each objUser As Object In aryUsers
            For Each objDst As DestinationEntry In ReadDestinations(objSQLdatabase.RelayGetDestinations("", UCase(CStr(objUser))))
                If objDst.ForwardedTo <> "" Then Continue For
                Dim strMPS As String = GetMidRMS(objDst.MessageId)
                If Not blnClientConnection AndAlso strMPS <> "" AndAlso Not IsThisStation(strMPS) Then Continue For
                Dim objEntry As RegisterEntry = GetRegisterEntry(objDst.MessageId)
                If objEntry IsNot Nothing AndAlso Not srlPending.ContainsKey(QueueKey(objEntry)) Then srlPending.Add(QueueKey(objEntry), objEntry.MessageId)
            Next
        Next
        Return srlPending
    End Function

    ''' <summary>
    ''' IDs of the undelivered copies routed by radio to another RMS.
    ''' </summary>
    Public Function GetPendingMessageIdListRadioNetwork() As SortedList
        Return SelectPending(False, True, False, False)
    End Function

    ''' <summary>
    ''' The RMS to call for the pending radio copies, one entry per RMS (co-located ones first),
    ''' with the addressees it will carry. The RMS is the first hop toward the message's RMS, or
    ''' that RMS itself without a routing table. MASTER and HYBRID copies count only when asked
    ''' for; held messages and RMS in a busy or unreachable hold are left out. A local-database
    ''' connection forwards nothing.
    ''' </summary>
    Public Function GetPendingOutboundRMS(enmConnectionType As ConnectionType, blnMaster As Boolean, blnHybrid As Boolean,
                                          blnHoldLocalUserMail As Boolean) As List(Of PendingRMSEntry)
        Dim lstRMS As New List(Of PendingRMSEntry)
        If enmConnectionType = ConnectionType.LocalDatabase Then Return lstRMS
        Try
            For Each strMid As String In SelectPending(False, True, False, blnHoldLocalUserMail).Values
                Dim strMPS As String = GetMidRMS(strMid)
                If (strMPS = "MASTER" AndAlso Not blnMaster) OrElse (strMPS = "HYBRID" AndAlso Not blnHybrid) Then Continue For
                If GetMessageHoldingTime(strMid) > 0 Then Continue For
                Dim objEntry As RegisterEntry = GetRegisterEntry(strMid)
                If objEntry Is Nothing Then Continue For

                Dim objRoute As New PendingRMSEntry With {.strCallsign = strMPS, .strFrequency = "", .lstRecipients = New List(Of String),
                                                          .strFirstMessageId = strMid, .strFirstMessageDest = strMPS}
                If objRouting IsNot Nothing AndAlso blnHaveRoutingTable Then
                    Dim intSize As Integer
                    Integer.TryParse(objEntry.CSize, intSize)
                    Dim dblRouteMinutes As Double = -1
                    Dim objNode As RoutingLib.RMSnode
                    SyncLock objPropagationLock
                        objNode = objRouting.BestFirstHop(strSiteCallsign, strMPS, objEntry.Subject.ToUpper.Contains("/AUTO/"), dblRouteMinutes, intSize, -1, Nothing, Nothing, Nothing, GetAllowedRadioOnlyRMS(), -1)
                    End SyncLock
                    If objNode Is Nothing OrElse String.IsNullOrEmpty(objNode.m_strCallsign) Then Continue For
                    objRoute.strCallsign = objNode.m_strCallsign
                    objRoute.strFrequency = objNode.m_strFrequency
                    objRoute.intReliability = objNode.m_intPathReliability
                    objRoute.intPactorLevel = objNode.m_intPactorMode
                    objRoute.SetRouteEvaluation(objNode, dblRouteMinutes, intSize)
                ElseIf strMPS = "MASTER" OrElse strMPS = "HYBRID" Then
                    Continue For
                End If
                If RMSHoldTime(objRoute.strCallsign) > 0 Then Continue For

                Dim objKnown As PendingRMSEntry = lstRMS.Find(Function(r) r.strCallsign = objRoute.strCallsign)
                If objKnown Is Nothing Then
                    objKnown = objRoute
                    If dicCoLocatedRMS.ContainsKey(objRoute.strCallsign) Then lstRMS.Insert(lstRMS.FindAll(Function(r) dicCoLocatedRMS.ContainsKey(r.strCallsign)).Count, objRoute) Else lstRMS.Add(objRoute)
                End If
                For Each objDst As DestinationEntry In GetDestinationList(strMid)
                    If objDst.ForwardedTo = "" AndAlso Not objKnown.lstRecipients.Contains(objDst.Destination) Then objKnown.lstRecipients.Add(objDst.Destination)
                Next
            Next
        Catch ex As Exception
            Exception("[LocalDatabase.GetPendingOutboundRMS] " & ex.Message, False)
        End Try
        Return lstRMS
    End Function

    ''' <summary>
    ''' Whether GetPendingOutboundRMS has an RMS to call: with blnTelnet a co-located RMS (reached
    ''' by telnet), without it any other RMS (reached by radio).
    ''' </summary>
    Public Function CheckPendingOutboundRMS(enmConnectionType As ConnectionType, blnMaster As Boolean, blnHybrid As Boolean, blnTelnet As Boolean,
                                            blnHoldLocalUserMail As Boolean) As Boolean
        Return GetPendingOutboundRMS(enmConnectionType, blnMaster, blnHybrid, blnHoldLocalUserMail).Exists(Function(r) dicCoLocatedRMS.ContainsKey(r.strCallsign) = blnTelnet)
    End Function
#End Region

#Region "Delivery"
    ''' <summary>
    ''' Marks the addressee strDestination served by strForwardedTo. A call naming no addressee, or
    ''' none of the message's (a station that carries the message on: the RMS of a routed copy,
    ''' the CMS), marks every open addressee. A message with nothing left open leaves the CMS queue.
    ''' </summary>
    Public Sub Delivered(strMessageId As String, strDestination As String, strForwardedTo As String, enmDeliveredVia As MessageDeliveryMethod,
                         blnFromPoSync As Boolean, strConnectionAttemptID As String, strRouteDecisionID As String)
        If String.IsNullOrEmpty(strMessageId) Then Return
        Try
            Dim strStation As String = If(String.IsNullOrEmpty(strForwardedTo), enmDeliveredVia.ToString, strForwardedTo)
            Dim intServed As Integer = 0
            SyncLock objStoreLock
                Dim lstOpen As List(Of DestinationEntry) = GetDestinationList(strMessageId).FindAll(Function(d) d.ForwardedTo = "")
                Dim lstServed As List(Of DestinationEntry) = lstOpen.FindAll(Function(d) SameAddress(d.Destination, strDestination))
                If lstServed.Count = 0 AndAlso (String.IsNullOrEmpty(strDestination) OrElse GetMidRMS(strMessageId) <> "" OrElse enmDeliveredVia = MessageDeliveryMethod.CMS) Then lstServed = lstOpen
                For Each objDst As DestinationEntry In lstServed
                    objDst.ForwardedTo = strStation
                    objDst.DeliveredVia = enmDeliveredVia
                    UpdateDestination(objDst)
                Next
                intServed = lstServed.Count
                If lstServed.Count = lstOpen.Count Then DeletePending(strMessageId)
            End SyncLock
            If intServed > 0 Then
                MessageSendFinished(strMessageId)
                RoutingLog("Delivered " & strMessageId & " to " & strStation & " via " & enmDeliveredVia.ToString &
                           If(strConnectionAttemptID <> "", ", attempt " & strConnectionAttemptID, "") & If(strRouteDecisionID <> "", ", route " & strRouteDecisionID, ""), False)
            End If
            If Not blnFromPoSync AndAlso objPostOfficeSync IsNot Nothing Then objPostOfficeSync.Delivered(strMessageId, strDestination, strForwardedTo, enmDeliveredVia)
        Catch ex As Exception
            Exception("[LocalDatabase.Delivered] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' The message reached a CMS: it leaves the CMS queue and its CMS-bound addressees are served.
    ''' Addressees kept for pickup here stay open.
    ''' </summary>
    Public Sub DeliveredToCMS(strMessageId As String)
        Try
            SyncLock objStoreLock
                Dim objEntry As RegisterEntry = GetRegisterEntry(strMessageId)
                If objEntry Is Nothing Then Return
                For Each objDst As DestinationEntry In GetDestinationList(strMessageId)
                    If objDst.ForwardedTo = "" AndAlso PathOf(objEntry, objDst, True, blnHoldLocalUserMail) = DeliveryPath.CMS Then
                        objDst.ForwardedTo = "CMS"
                        objDst.DeliveredVia = MessageDeliveryMethod.CMS
                        UpdateDestination(objDst)
                    End If
                Next
                objEntry.DeliveredToCMS = True
                UpdateRegister(objEntry)
                DeletePending(strMessageId)
            End SyncLock
        Catch ex As Exception
            Exception("[LocalDatabase.DeliveredToCMS] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' A post-office peer reports that the message reached an RMS: our copy of it (under its own
    ''' ID or routed to strMPS) needs no radio forwarding of its own.
    ''' </summary>
    Public Sub ReachedRMS(strMessageId As String, strRMS As String, strMPS As String)
        Dim lstIds As New List(Of String) From {strMessageId}
        If strMPS <> "" AndAlso GetMidRMS(strMessageId) = "" Then
            lstIds.Add(strMessageId & "@" & strMPS)
            lstIds.Add(strMessageId & "@" & strMPS & "@" & strHFOnlyFlag)
        End If
        For Each strMid As String In lstIds
            If GetRegisterEntry(strMid) IsNot Nothing Then Delivered(strMid, "", strRMS, MessageDeliveryMethod.Radio, True, "", "")
        Next
    End Sub
#End Region

#Region "Message IDs seen"
    Public Function IsMidSeen(strMessageId As String) As Boolean
        If String.IsNullOrEmpty(strMessageId) Then Return False
        Return objSQLdatabase.RecordExists("SELECT MessageId FROM RelayMidsSeen WHERE MessageId=@id;", strMessageId)
    End Function

    ''' <summary>
    ''' Records the ID unless it is already recorded, in one step so two sessions offering the same
    ''' ID cannot both claim it. Returns whether the seen table could be used; blnSeen tells whether
    ''' the ID was already there.
    ''' </summary>
    Public Function TryClaimMidSeen(strMessageId As String, ByRef blnSeen As Boolean) As Boolean
        blnSeen = False
        If String.IsNullOrEmpty(strMessageId) Then Return False
        Try
            SyncLock objMidsSeenLock
                If IsMidSeen(strMessageId) Then
                    blnSeen = True
                    Return True
                End If
                Return objSQLdatabase.ExecuteNonQuery("INSERT INTO RelayMidsSeen (MessageId,Timestamp) VALUES (@MessageId,@Timestamp);",
                    New Dictionary(Of String, Object) From {{"@MessageId", strMessageId}, {"@Timestamp", objSQLdatabase.CurrentNetTime()}}, False)
            End SyncLock
        Catch ex As Exception
            Exception("[LocalDatabase.TryClaimMidSeen] " & ex.Message, False)
            Return False
        End Try
    End Function

    Public Sub ReleaseMidSeenClaim(strMessageId As String)
        SyncLock objMidsSeenLock
            objSQLdatabase.ExecuteNonQuery("DELETE FROM RelayMidsSeen WHERE MessageId=@MessageId;", New Dictionary(Of String, Object) From {{"@MessageId", strMessageId}}, False)
        End SyncLock
    End Sub
#End Region

#Region "Local users"
    ''' <summary>
    ''' "" when the name is a callsign (with optional -SSID) or a tactical address, else the reason.
    ''' </summary>
    Public Function LocalUserValidate(strCallsign As String) As String
        Dim strUser As String = UCase(If(strCallsign, "").Trim)
        If objSQLdatabase.IsValidCallsign(strUser) OrElse objSQLdatabase.IsValidTacticalAddress(strUser, False) Then Return ""
        Return "A callsign has 3 to 12 letters and digits with an optional -SSID; a tactical address has 3 to 24 letters with an optional -suffix."
    End Function

    ''' <summary>
    ''' "" when the user is stored, else the reason.
    ''' </summary>
    Public Function AddLocalUser(strCallsign As String) As String
        Dim strResult As String = LocalUserValidate(strCallsign)
        If strResult <> "" Then Return strResult
        If Not objSQLdatabase.ExecuteNonQuery("INSERT OR REPLACE INTO RelayLocalUsers (LocalUser,Timestamp) VALUES (@LocalUser,@Timestamp);",
                New Dictionary(Of String, Object) From {{"@LocalUser", UCase(strCallsign.Trim)}, {"@Timestamp", objSQLdatabase.CurrentNetTime()}}, False) Then
            Return "Unable to store the local user: " & objSQLdatabase.LastException()
        End If
        Return ""
    End Function

    Public Sub RemoveLocalUser(strCallsign As String)
        objSQLdatabase.ExecuteNonQuery("DELETE FROM RelayLocalUsers WHERE LocalUser=@LocalUser;", New Dictionary(Of String, Object) From {{"@LocalUser", UCase(If(strCallsign, "").Trim)}}, False)
    End Sub

    Public Sub PurgeAllLocalUsers()
        objSQLdatabase.ExecuteNonQuery("DELETE FROM RelayLocalUsers;", New Dictionary(Of String, Object), False)
    End Sub

    Public Function LocalUsersList() As List(Of String)
        Dim lstUsers As List(Of String) = objSQLdatabase.RelayGetAllLocalUsers()
        lstUsers.Sort(StringComparer.Ordinal)
        Return lstUsers
    End Function

    Public Function LocalUserContains(strCallsign As String) As Boolean
        Return objSQLdatabase.RecordExists("SELECT LocalUser FROM RelayLocalUsers WHERE LocalUser=@id;", UCase(If(strCallsign, "").Trim))
    End Function

    ''' <summary>
    ''' A connecting user: a known local user's time is refreshed, an unknown one is added when
    ''' blnAddUser is set. True when the user is (now) a local user.
    ''' </summary>
    Public Function UpdateLocalUser(strCallsign As String, blnAddUser As Boolean) As Boolean
        If strCallsign Is Nothing OrElse strCallsign.Trim.Length < 3 Then Return False
        If LocalUserContains(strCallsign) OrElse blnAddUser Then Return AddLocalUser(strCallsign) = ""
        Return False
    End Function

    ''' <summary>
    ''' Local users not seen for intLocalUserLifetime days are dropped (0 keeps them).
    ''' </summary>
    Public Sub PurgeLocalUsersTable()
        If intLocalUserLifetime <= 0 Then Return
        objSQLdatabase.ExecuteNonQuery("DELETE FROM RelayLocalUsers WHERE Timestamp<@OldDate;",
            New Dictionary(Of String, Object) From {{"@OldDate", objSQLdatabase.FormatNetTime(Date.UtcNow.AddDays(-intLocalUserLifetime))}}, False)
    End Sub

    ''' <summary>
    ''' The ;FR: line that asks the CMS for the local users' mail, each user with its stored
    ''' password response when blnWithPasswords is set and the hash was made for strChallenge.
    ''' </summary>
    Public Function GetFRString(strChallenge As String, blnWithPasswords As Boolean) As String
        Dim sbdFR As New StringBuilder(";FR:")
        For Each strUser As String In LocalUsersList()
            sbdFR.Append(" " & strUser)
            If blnWithPasswords Then
                Dim objPassword As WinlinkInterop.Enumerations.PasswordEntry = FindPasswordEntry(strUser)
                If objPassword IsNot Nothing AndAlso objPassword.strPasswordHash <> "" AndAlso objPassword.strChallenge = strChallenge Then sbdFR.Append("|" & objPassword.strPasswordHash)
            End If
        Next
        Return sbdFR.ToString
    End Function
#End Region

#Region "E-mail accounts"
    ''' <summary>
    ''' Stores (or replaces) the account; the password is kept encrypted.
    ''' </summary>
    Public Sub EmailAuthorizedAdd(objEntry As EmailAuthorizedEntry)
        If objEntry Is Nothing OrElse String.IsNullOrEmpty(objEntry.Callsign) Then Return
        Dim strCallsign As String = UCase(objEntry.Callsign.Trim)
        Dim objStored As New EmailAuthorizedEntry With {.Callsign = strCallsign, .Password = EncryptEmailPassword(strCallsign, objEntry.Password)}
        objSQLdatabase.ExecuteNonQuery("INSERT OR REPLACE INTO RelayEmailAuthorized (Callsign,Json,Timestamp) VALUES (@Callsign,@Json,@Timestamp);",
            New Dictionary(Of String, Object) From {{"@Callsign", strCallsign}, {"@Json", WinlinkInterop.JsonSerializer(Of EmailAuthorizedEntry).Serialize(objStored)},
                                                    {"@Timestamp", objSQLdatabase.CurrentNetTime()}}, False)
    End Sub

    ''' <summary>
    ''' The account with its password in plain text, or Nothing.
    ''' </summary>
    Public Function EmailAuthorizedGet(strCallsign As String) As EmailAuthorizedEntry
        Return ReadEmailAccount(objSQLdatabase.JsonFindCallsign("RelayEmailAuthorized", UCase(If(strCallsign, "").Trim)))
    End Function

    Public Function EmailAuthorizedGetList() As List(Of EmailAuthorizedEntry)
        Dim lstAccounts As New List(Of EmailAuthorizedEntry)
        For Each strJson As String In objSQLdatabase.GetJsonList("RelayEmailAuthorized")
            Dim objEntry As EmailAuthorizedEntry = ReadEmailAccount(strJson)
            If objEntry IsNot Nothing Then lstAccounts.Add(objEntry)
        Next
        lstAccounts.Sort(Function(a, b) String.CompareOrdinal(a.Callsign, b.Callsign))
        Return lstAccounts
    End Function

    Public Sub EmailAuthorizedRemove(strCallsign As String)
        objSQLdatabase.ExecuteNonQuery("DELETE FROM RelayEmailAuthorized WHERE Callsign=@Callsign;", New Dictionary(Of String, Object) From {{"@Callsign", UCase(If(strCallsign, "").Trim)}}, False)
    End Sub

    Public Function IsEmailAuthorizedCallsign(strCallsign As String) As Boolean
        Return EmailAuthorizedGet(strCallsign) IsNot Nothing
    End Function

    ''' <summary>
    ''' A stored account must give its own password. Without one, "Callsigns Allowed" set to the
    ''' listed accounts refuses; otherwise the account is checked as any mail login is
    ''' (MailAccessControl).
    ''' </summary>
    Public Function IsValidEmailAccount(strAccount As String, strPassword As String) As Boolean
        Dim objEntry As EmailAuthorizedEntry = EmailAuthorizedGet(strAccount)
        If objEntry IsNot Nothing Then Return objEntry.Password <> "" AndAlso ConstantTimeEquals(objEntry.Password, If(strPassword, ""))
        If enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowSpecific Then Return False
        Return MailAccessControl.IsAccountAuthorized(strAccount, strPassword)
    End Function

    ''' <summary>
    ''' Encrypts every stored e-mail password still kept in plain text. False when one could not be
    ''' encrypted.
    ''' </summary>
    Public Function MigrateEmailAuthorizedPasswords() As Boolean
        Dim blnResult As Boolean = True
        Try
            For Each strJson As String In objSQLdatabase.GetJsonList("RelayEmailAuthorized")
                Dim objStored As EmailAuthorizedEntry = ReadJson(Of EmailAuthorizedEntry)(strJson)
                If objStored Is Nothing OrElse objStored.Password = "" OrElse DecryptEmailPassword(objStored.Callsign, objStored.Password) <> "" Then Continue For
                EmailAuthorizedAdd(objStored)
                Dim objCheck As EmailAuthorizedEntry = ReadJson(Of EmailAuthorizedEntry)(objSQLdatabase.JsonFindCallsign("RelayEmailAuthorized", UCase(objStored.Callsign)))
                If objCheck Is Nothing OrElse DecryptEmailPassword(objCheck.Callsign, objCheck.Password) <> objStored.Password Then blnResult = False
            Next
        Catch ex As Exception
            Exception("[LocalDatabase.MigrateEmailAuthorizedPasswords] " & ex.Message, False)
            blnResult = False
        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Saves an IMAP property and passes it on to the post-office peers.
    ''' </summary>
    Public Sub ImapPropertyWrite(strUser As String, strPropertyName As String, strItem As String, strValue As String)
        objSQLdatabase.ImapPropertyWrite(strUser, strPropertyName, strItem, strValue)
        If objPostOfficeSync IsNot Nothing Then objPostOfficeSync.ImapPropertyWrite(strPropertyName, strUser, strItem, strValue)
    End Sub
#End Region

#Region "Passwords and group addresses"
    ''' <summary>
    ''' The stored password hash of the callsign (its base callsign), or Nothing.
    ''' </summary>
    Public Function FindPasswordEntry(strCallsign As String) As WinlinkInterop.Enumerations.PasswordEntry
        If String.IsNullOrEmpty(strCallsign) Then Return Nothing
        Return ReadJson(Of WinlinkInterop.Enumerations.PasswordEntry)(objSQLdatabase.PasswordFind(strCallsign))
    End Function

    ''' <summary>
    ''' A callsign with a password hash on record must log in with the ;PQ:/;PR: exchange.
    ''' </summary>
    Public Function IsSecureLogin(strCallsign As String) As Boolean
        Dim objPassword As WinlinkInterop.Enumerations.PasswordEntry = FindPasswordEntry(strCallsign)
        Return objPassword IsNot Nothing AndAlso objPassword.strPasswordHash <> ""
    End Function

    ''' <summary>
    ''' Replaces the stored password hashes with the list from the web service, hashed with the
    ''' current challenge. False (and a Routing log line) when the list cannot be had.
    ''' </summary>
    Public Function DownloadPasswords() As Boolean
        Try
            If objWL2KInterop Is Nothing Then Return False
            Dim lstPasswords As List(Of WinlinkInterop.Enumerations.PasswordEntry) = objWL2KInterop.DownloadPasswords(strSiteCallsign, strCurrentChallenge, False, False)
            If lstPasswords Is Nothing Then
                RoutingLog("Unable to download the list of passwords", True)
                Return False
            End If
            Dim lstRows As New List(Of Dictionary(Of String, Object))
            For Each objPassword As WinlinkInterop.Enumerations.PasswordEntry In lstPasswords
                lstRows.Add(New Dictionary(Of String, Object) From {{"@Callsign", PasswordKey(objPassword.strCallsign)},
                            {"@Json", WinlinkInterop.JsonSerializer(Of WinlinkInterop.Enumerations.PasswordEntry).Serialize(objPassword)}, {"@Timestamp", objSQLdatabase.CurrentNetTime()}})
            Next
            ReplaceTable("DELETE FROM RelayPasswords;", "INSERT OR REPLACE INTO RelayPasswords (Callsign,Json,Timestamp) VALUES (@Callsign,@Json,@Timestamp);", lstRows)
            RoutingLog("Downloaded " & lstPasswords.Count.ToString & " passwords", False)
            Return True
        Catch ex As Exception
            RoutingLog("Error downloading passwords: " & ex.Message, True)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Number of stored password hashes; -2 when the table cannot be read.
    ''' </summary>
    Public Function PasswordCount() As Integer
        Return CInt(objSQLdatabase.PasswordCount())
    End Function

    Public Function LastDbException() As String
        Return objSQLdatabase.LastException()
    End Function

    ''' <summary>
    ''' The members of the group address strCallsign when the subject matches its filter, or
    ''' Nothing when it is not a group (or the filter does not match).
    ''' </summary>
    Public Function FindGroupAddress(strCallsign As String, strSubject As String) As List(Of String)
        Dim objGroup As GroupAddressEntry = ReadJson(Of GroupAddressEntry)(objSQLdatabase.GroupAddressFind(UCase(If(strCallsign, ""))))
        If objGroup Is Nothing OrElse objGroup.lstAddress Is Nothing OrElse objGroup.lstAddress.Count = 0 Then Return Nothing
        If objGroup.strSubjectFilter <> "" AndAlso If(strSubject, "").IndexOf(objGroup.strSubjectFilter, StringComparison.OrdinalIgnoreCase) < 0 Then Return Nothing
        Return New List(Of String)(objGroup.lstAddress)
    End Function

    ''' <summary>
    ''' Hashes that tell the network whether our password and group-address lists are current.
    ''' </summary>
    Public Function GetPasswordHashcodesHash() As String
        Return HashOf(objSQLdatabase.PasswordGetAll())
    End Function

    Public Function GetGetGroupAddressHash() As String
        Return HashOf(objSQLdatabase.GroupAddressGetAll())
    End Function

    ''' <summary>
    ''' Starts downloading passwords and group addresses in the background, unless a download is
    ''' running; the next one is due intRecordsUpdateHours later.
    ''' </summary>
    Public Sub BeginUpdatingRecords()
        dttNextUpdateRecords = Date.UtcNow.AddHours(intRecordsUpdateHours)
        If UpdatingRecords() Then Return
        thrUpdateRecords = New Threading.Thread(AddressOf UpdateRecords)
        thrUpdateRecords.IsBackground = True
        thrUpdateRecords.Start()
    End Sub

    Public Function UpdatingRecords() As Boolean
        Dim thrUpdate As Threading.Thread = thrUpdateRecords
        Return thrUpdate IsNot Nothing AndAlso thrUpdate.IsAlive
    End Function

    Private Sub UpdateRecords()
        Try
            DownloadPasswords()
            Dim lstRecords As List(Of WinlinkServiceClasses.GroupAddressRecord) = objWL2KInterop.DownloadGroupAddresses()
            If lstRecords Is Nothing Then
                RoutingLog("Unable to download the group addresses", True)
                Return
            End If
            Dim dicGroups As New Dictionary(Of String, GroupAddressEntry)
            For Each objRecord As WinlinkServiceClasses.GroupAddressRecord In lstRecords
                Dim strGroup As String = UCase(objRecord.GroupCallsign)
                If Not dicGroups.ContainsKey(strGroup) Then dicGroups.Add(strGroup, New GroupAddressEntry With {.strCallsign = strGroup, .strSubjectFilter = objRecord.SubjectContains, .strEnteredBy = objRecord.EnteredBy})
                dicGroups(strGroup).lstAddress.Add(objRecord.Address)
            Next
            Dim lstRows As New List(Of Dictionary(Of String, Object))
            For Each objGroup As GroupAddressEntry In dicGroups.Values
                objGroup.strAddressList = String.Join(";", objGroup.lstAddress)
                lstRows.Add(New Dictionary(Of String, Object) From {{"@GroupCallsign", objGroup.strCallsign},
                            {"@Json", WinlinkInterop.JsonSerializer(Of GroupAddressEntry).Serialize(objGroup)}, {"@Timestamp", objSQLdatabase.CurrentNetTime()}})
            Next
            ReplaceTable("DELETE FROM RelayGroupAddresses;", "INSERT OR REPLACE INTO RelayGroupAddresses (GroupCallsign,Json,Timestamp) VALUES (@GroupCallsign,@Json,@Timestamp);", lstRows)
        Catch ex As Exception
            Exception("[LocalDatabase.UpdateRecords] " & ex.Message, False)
        End Try
    End Sub
#End Region

#Region "Housekeeping"
    ''' <summary>
    ''' Drops seen message IDs older than intMidsSeenKeepDays.
    ''' </summary>
    Public Sub PurgeMidsSeenTable()
        objSQLdatabase.ExecuteNonQuery("DELETE FROM RelayMidsSeen WHERE Timestamp<@OldDate;",
            New Dictionary(Of String, Object) From {{"@OldDate", objSQLdatabase.FormatNetTime(Date.UtcNow.AddDays(-intMidsSeenKeepDays))}}, False)
    End Sub

    ''' <summary>
    ''' Removes messages served to every addressee more than intDeliveredKeepHours ago, except those
    ''' read by a mail client, which stay until the client deletes them or they expire.
    ''' </summary>
    Public Sub PurgeMessageRegister()
        Try
            For Each strJson As String In objSQLdatabase.RegisterGetOld(objSQLdatabase.FormatNetTime(Date.UtcNow.AddHours(-intDeliveredKeepHours)))
                Dim objEntry As RegisterEntry = ReadJson(Of RegisterEntry)(strJson)
                If objEntry Is Nothing Then Continue For
                Dim lstDestinations As List(Of DestinationEntry) = GetDestinationList(objEntry.MessageId)
                If lstDestinations.Exists(Function(d) d.ForwardedTo = "" OrElse d.DeliveredVia = MessageDeliveryMethod.Email) Then Continue For
                DeleteMessageRows(objEntry.MessageId)
            Next
        Catch ex As Exception
            Exception("[LocalDatabase.PurgeMessageRegister] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every message registered more than intMessageExpiration days ago (0 keeps them).
    ''' </summary>
    Public Sub ExpireOldMessages()
        If intMessageExpiration <= 0 Then Return
        Try
            For Each strJson As String In objSQLdatabase.RegisterGetOld(objSQLdatabase.FormatNetTime(Date.UtcNow.AddDays(-intMessageExpiration)))
                Dim objEntry As RegisterEntry = ReadJson(Of RegisterEntry)(strJson)
                If objEntry Is Nothing Then Continue For
                RoutingLog("Message " & objEntry.MessageId & " expired after " & intMessageExpiration.ToString & " days", False)
                DeleteMessageRows(objEntry.MessageId)
            Next
        Catch ex As Exception
            Exception("[LocalDatabase.ExpireOldMessages] " & ex.Message, False)
        End Try
    End Sub

    Public Sub Vacuum()
        If Not objSQLdatabase.Vacuum() Then Exception("[LocalDatabase.Vacuum] " & objSQLdatabase.LastException(), False)
    End Sub

    ''' <summary>
    ''' Removes every message that still has an addressee to serve.
    ''' </summary>
    Public Sub DeletePendingMessages()
        For Each strMid As String In SelectPending(True, True, True, False).Values
            DeleteMessageRows(strMid)
        Next
    End Sub

    ''' <summary>
    ''' Empties the message store: all register, addressee and CMS-queue rows and MIME files.
    ''' </summary>
    Public Sub DeleteAllMessages()
        Try
            SyncLock objStoreLock
                For Each strTable As String In {"RelayRegister", "RelayDestinations", "RelayPending"}
                    objSQLdatabase.ExecuteNonQuery("DELETE FROM " & strTable & ";", New Dictionary(Of String, Object), False)
                Next
            End SyncLock
            If Directory.Exists(strMessageDirectory) Then
                For Each strFile As String In Directory.GetFiles(strMessageDirectory, "*.mime")
                    File.Delete(strFile)
                Next
            End If
        Catch ex As Exception
            Exception("[LocalDatabase.DeleteAllMessages] " & ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sends one notice per waiting message to each addressee that registered a notification
    ''' address (network parameter PendingMessageNotification).
    ''' </summary>
    Public Sub SendPendingMessageNotifications()
        Try
            For Each strMid As String In SelectPending(False, False, True, blnHoldLocalUserMail).Values
                Dim objEntry As RegisterEntry = GetRegisterEntry(strMid)
                If objEntry Is Nothing OrElse objEntry.SentNotification Then Continue For
                For Each objDst As DestinationEntry In GetDestinationList(strMid).FindAll(Function(d) d.ForwardedTo = "")
                    Dim strEmail As String = objSQLdatabase.GetPendingMessageNotification(objDst.Destination)
                    If String.IsNullOrEmpty(strEmail) Then Continue For
                    Dim objNotice As New LocalMessage
                    objNotice.SetSender(strSiteCallsign)
                    objNotice.AddAddress("SMTP:" & strEmail)
                    objNotice.SetSubject("Message waiting for " & objDst.Destination & " at " & strSiteCallsign)
                    objNotice.SetBody("A message for " & objDst.Destination & " from " & objEntry.Sender & " (subject """ & objEntry.Subject &
                                      """) is waiting to be picked up at " & strSiteCallsign & "." & vbCrLf)
                    objNotice.SaveNewMessage(False, False, False, False, True)
                Next
                objEntry.SentNotification = True
                UpdateRegister(objEntry)
            Next
        Catch ex As Exception
            Exception("[LocalDatabase.SendPendingMessageNotifications] " & ex.Message, False)
        End Try
    End Sub
#End Region

#Region "Traffic log and relay events"
    ''' <summary>
    ''' Keeps the message for the radio-only traffic upload and wakes the upload thread. False when
    ''' the message has no MIME text or cannot be stored.
    ''' </summary>
    Public Function LogRadioOnlyMessage(strMessageId As String, intFrequency As Integer, enmEventType As WinlinkServiceClasses.EventType) As Boolean
        Dim strMime As String = GetMime(strMessageId)
        If strMime = "" Then Return False
        Dim objTraffic As New WinlinkServiceClasses.TrafficAdd With {.MessageId = strMessageId, .Mime = strMime}
        If Not objSQLdatabase.ExecuteNonQuery("INSERT OR REPLACE INTO RelayMessageLog (MessageId,Json,Timestamp) VALUES (@MessageId,@Json,@Timestamp);",
                New Dictionary(Of String, Object) From {{"@MessageId", strMessageId}, {"@Json", WinlinkInterop.JsonSerializer(Of WinlinkServiceClasses.TrafficAdd).Serialize(objTraffic)},
                                                        {"@Timestamp", objSQLdatabase.CurrentNetTime()}}, False) Then Return False
        blnNeedRadioOnlyMessageLogging = True
        Return True
    End Function

    Public Function TrafficLogGetAll() As List(Of WinlinkServiceClasses.TrafficAdd)
        Dim lstTraffic As New List(Of WinlinkServiceClasses.TrafficAdd)
        For Each strJson As String In objSQLdatabase.TrafficLogGetAll()
            Dim objTraffic As WinlinkServiceClasses.TrafficAdd = ReadJson(Of WinlinkServiceClasses.TrafficAdd)(strJson)
            If objTraffic IsNot Nothing Then lstTraffic.Add(objTraffic)
        Next
        Return lstTraffic
    End Function

    Public Sub DeleteTrafficEntry(strMessageId As String)
        objSQLdatabase.ExecuteNonQuery("DELETE FROM RelayMessageLog WHERE MessageId=@MessageId;", New Dictionary(Of String, Object) From {{"@MessageId", strMessageId}}, False)
    End Sub

    Public Sub LogRelayEvent(strReportType As String, strJson As String)
        objSQLdatabase.ExecuteNonQuery("INSERT INTO RelayEvent (ReportType,Json) VALUES (@ReportType,@Json);",
            New Dictionary(Of String, Object) From {{"@ReportType", strReportType}, {"@Json", strJson}}, False)
    End Sub

    ''' <summary>
    ''' The stored relay events; reading them empties the table.
    ''' </summary>
    Public Function RelayEventGetAll() As List(Of RMSDatabaseLib.RelayEvent)
        Return objSQLdatabase.RelayEventGetAll()
    End Function
#End Region

#Region "Private helpers"
    Private Function MimePath(strMessageId As String) As String
        Return strMessageDirectory & strMessageId & ".mime"
    End Function

    Private Function ReadJson(Of T As Class)(strJson As String) As T
        If String.IsNullOrEmpty(strJson) Then Return Nothing
        Try
            Return WinlinkInterop.JsonSerializer(Of T).DeSerialize(strJson)
        Catch ex As Exception
            Exception("[LocalDatabase.ReadJson] " & ex.Message, False)
            Return Nothing
        End Try
    End Function

    Private Function ReadDestinations(lstJson As List(Of String)) As List(Of DestinationEntry)
        Dim lstDestinations As New List(Of DestinationEntry)
        For Each strJson As String In lstJson
            Dim objDst As DestinationEntry = ReadJson(Of DestinationEntry)(strJson)
            If objDst IsNot Nothing Then lstDestinations.Add(objDst)
        Next
        Return lstDestinations
    End Function

    Private Sub UpdateRegister(objEntry As RegisterEntry)
        objSQLdatabase.ExecuteNonQuery("UPDATE RelayRegister SET Json=@Json WHERE MessageId=@MessageId;",
            New Dictionary(Of String, Object) From {{"@Json", WinlinkInterop.JsonSerializer(Of RegisterEntry).Serialize(objEntry)}, {"@MessageId", objEntry.MessageId}}, False)
    End Sub

    Private Sub UpdateDestination(objDst As DestinationEntry)
        objSQLdatabase.ExecuteNonQuery("UPDATE RelayDestinations SET ForwardedTo=@ForwardedTo,Json=@Json WHERE MessageId=@MessageId AND Destination=@Destination;",
            New Dictionary(Of String, Object) From {{"@ForwardedTo", objDst.ForwardedTo}, {"@Json", WinlinkInterop.JsonSerializer(Of DestinationEntry).Serialize(objDst)},
                                                    {"@MessageId", objDst.MessageId}, {"@Destination", objDst.Destination}}, False)
    End Sub

    Private Sub DeletePending(strMessageId As String)
        objSQLdatabase.ExecuteNonQuery("DELETE FROM RelayPending WHERE MessageId=@MessageId;", New Dictionary(Of String, Object) From {{"@MessageId", strMessageId}}, False)
    End Sub

    Private Sub DeleteMessageRows(strMessageId As String)
        SyncLock objStoreLock
            For Each strTable As String In {"RelayRegister", "RelayDestinations", "RelayPending"}
                objSQLdatabase.ExecuteNonQuery("DELETE FROM " & strTable & " WHERE MessageId=@MessageId;", New Dictionary(Of String, Object) From {{"@MessageId", strMessageId}}, False)
            Next
        End SyncLock
        DeleteMimeFile(strMessageId)
    End Sub

    Private Sub RecordMidSeen(strMessageId As String)
        SyncLock objMidsSeenLock
            objSQLdatabase.ExecuteNonQuery("INSERT OR IGNORE INTO RelayMidsSeen (MessageId,Timestamp) VALUES (@MessageId,@Timestamp);",
                New Dictionary(Of String, Object) From {{"@MessageId", strMessageId}, {"@Timestamp", objSQLdatabase.CurrentNetTime()}}, False)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs the delete and the inserts as one SQLite transaction, so readers never see the table
    ''' half filled.
    ''' </summary>
    Private Sub ReplaceTable(strDeleteSql As String, strInsertSql As String, lstRows As List(Of Dictionary(Of String, Object)))
        SyncLock objStoreLock
            objSQLdatabase.ExecuteNonQuery("BEGIN TRANSACTION;", New Dictionary(Of String, Object), False)
            Try
                objSQLdatabase.ExecuteNonQuery(strDeleteSql, New Dictionary(Of String, Object), False)
                For Each dicRow As Dictionary(Of String, Object) In lstRows
                    objSQLdatabase.ExecuteNonQuery(strInsertSql, dicRow, False)
                Next
            Finally
                objSQLdatabase.ExecuteNonQuery("COMMIT;", New Dictionary(Of String, Object), False)
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' The undelivered messages that have an addressee on a selected path, keyed in queue order.
    ''' </summary>
    Private Function SelectPending(blnCMS As Boolean, blnRadio As Boolean, blnLocal As Boolean, blnHoldLocalUserMail As Boolean) As SortedList
        Dim srlPending As New SortedList
        Try
            Dim lstCMSQueue As List(Of String) = objSQLdatabase.PendingGetAll()
            Dim dicEntries As New Dictionary(Of String, RegisterEntry)
            For Each objDst As DestinationEntry In ReadDestinations(objSQLdatabase.RelayGetDestinationsNotForwarded())
                If Not dicEntries.ContainsKey(objDst.MessageId) Then dicEntries.Add(objDst.MessageId, GetRegisterEntry(objDst.MessageId))
                Dim objEntry As RegisterEntry = dicEntries(objDst.MessageId)
                If objEntry Is Nothing OrElse srlPending.ContainsKey(QueueKey(objEntry)) Then Continue For
                Select Case PathOf(objEntry, objDst, lstCMSQueue.Contains(objEntry.MessageId), blnHoldLocalUserMail)
                    Case DeliveryPath.CMS
                        If Not blnCMS Then Continue For
                    Case DeliveryPath.Radio
                        If Not blnRadio Then Continue For
                    Case Else
                        If Not blnLocal Then Continue For
                End Select
                srlPending.Add(QueueKey(objEntry), objEntry.MessageId)
            Next
        Catch ex As Exception
            Exception("[LocalDatabase.SelectPending] " & ex.Message, False)
        End Try
        Return srlPending
    End Function

    Private Function PathOf(objEntry As RegisterEntry, objDst As DestinationEntry, blnInCMSQueue As Boolean, blnHoldLocalUserMail As Boolean) As DeliveryPath
        If blnHoldLocalUserMail AndAlso HoldUserLocally(objDst.Destination) Then Return DeliveryPath.LocalPickup
        Dim strMPS As String = GetMidRMS(objEntry.MessageId)
        If strMPS <> "" Then Return If(IsThisStation(strMPS), DeliveryPath.LocalPickup, DeliveryPath.Radio)
        If objDst.blnLocalOnly OrElse objEntry.LocalOnly OrElse Not blnInCMSQueue Then Return DeliveryPath.LocalPickup
        Return DeliveryPath.CMS
    End Function

    ''' <summary>
    ''' Precedence digit (Flash first), then compressed size, then registration time, then the ID.
    ''' </summary>
    Private Function QueueKey(objEntry As RegisterEntry) As String
        Dim intSize As Integer
        Integer.TryParse(objEntry.CSize, intSize)
        Return objEntry.Precedence & intSize.ToString("D10") & " " & objEntry.Time & " " & objEntry.MessageId
    End Function

    Private Function PendingEntries(srlPending As SortedList) As List(Of PendingMessageEntry)
        Dim lstEntries As New List(Of PendingMessageEntry)
        For Each strMid As String In srlPending.Values
            lstEntries.Add(New PendingMessageEntry With {.strMessageId = strMid})
        Next
        Return lstEntries
    End Function

    Private Function MessageDetails(lstEntries As List(Of RegisterEntry)) As List(Of MessageDetail)
        Dim lstDetails As New List(Of MessageDetail)
        For Each objEntry As RegisterEntry In lstEntries
            Dim intSize As Integer
            Integer.TryParse(objEntry.CSize, intSize)
            Dim dttDate As Date
            If Not Date.TryParse(objEntry.Time, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeUniversal Or Globalization.DateTimeStyles.AdjustToUniversal, dttDate) Then
                dttDate = objSQLdatabase.ParseNetTime(objEntry.Time)
            End If
            lstDetails.Add(New MessageDetail With {.MessageId = objEntry.MessageId, .MessageSize = intSize, .MessageDate = dttDate})
        Next
        Return lstDetails
    End Function

    Private Function IsThisStation(strCallsign As String) As Boolean
        Return String.Equals(strCallsign, strSiteCallsign, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(strCallsign, strBaseCallsign, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Addresses are stored in their radio form; a login or mail account may carry a domain.
    ''' </summary>
    Private Function SameAddress(strStored As String, strAddress As String) As Boolean
        If String.IsNullOrEmpty(strAddress) Then Return False
        Return String.Equals(strStored, strAddress, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(strStored, ImapFixUsername(strAddress), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The key RMSDatabaseLib.PasswordFind looks a callsign up by: the callsign without SSID, or a
    ''' tactical address as it is.
    ''' </summary>
    Private Function PasswordKey(strCallsign As String) As String
        Dim strKey As String = UCase(If(strCallsign, "").Trim)
        If objSQLdatabase.IsValidTacticalAddress(strKey, True) Then Return strKey
        Return strKey.Split("-"c)(0)
    End Function

    Private Function HashOf(lstLines As List(Of String)) As String
        If lstLines.Count = 0 Then Return ""
        lstLines.Sort(StringComparer.Ordinal)
        Dim objMD5 As New MD5lib.MD5
        Return BitConverter.ToString(objMD5.MD5ByteHash(Encoding.UTF8.GetBytes(String.Join(vbCrLf, lstLines)))).Replace("-", "")
    End Function

    Private Function ReadEmailAccount(strJson As String) As EmailAuthorizedEntry
        Dim objEntry As EmailAuthorizedEntry = ReadJson(Of EmailAuthorizedEntry)(strJson)
        If objEntry IsNot Nothing AndAlso objEntry.Password <> "" Then
            Dim strPlain As String = DecryptEmailPassword(objEntry.Callsign, objEntry.Password)
            If strPlain <> "" Then objEntry.Password = strPlain    ' Else a password stored before encryption
        End If
        Return objEntry
    End Function

    Private Function EncryptEmailPassword(strCallsign As String, strPassword As String) As String
        If String.IsNullOrEmpty(strPassword) Then Return ""
        Try
            Dim strEncrypted As String = EncryptString(strPassword, strEmailPasswordKey & strCallsign)
            If Not String.IsNullOrEmpty(strEncrypted) AndAlso DecryptEmailPassword(strCallsign, strEncrypted) = strPassword Then Return strEncrypted
        Catch ex As Exception
            Exception("[LocalDatabase.EncryptEmailPassword] " & ex.Message, False)
        End Try
        Return strPassword
    End Function

    ''' <summary>
    ''' The plain password, or "" when the text is not one encrypted for this account.
    ''' </summary>
    Private Function DecryptEmailPassword(strCallsign As String, strStored As String) As String
        Try
            Return If(DecryptString(strStored, strEmailPasswordKey & UCase(strCallsign)), "")
        Catch
            Return ""
        End Try
    End Function
#End Region

End Class
