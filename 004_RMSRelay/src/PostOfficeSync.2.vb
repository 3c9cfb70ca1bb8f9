Option Compare Text

Imports System.Threading

Public Class PostOfficeSync

    Private WithEvents objTCPPort As nsoftware.IPWorks.Ipdaemon = Nothing
    Private tmrTimeout As System.Timers.Timer
    Private aryPoIncomingSessions(50) As PostOfficeSyncIncoming
    Private aryPoOutoingSessions(50) As PostOfficeSyncOutgoing
    Private intSessionTimeout As Integer = 30   ' minutes
    Private intStationSyncScanTime As Integer = 30   ' minutes
    Private dttLastDebugReport As Date = Nothing

    Public Sub New()
        ' Set up a 1 second timer for connection timeouts

        tmrTimeout = New System.Timers.Timer
        tmrTimeout.Interval = 1000
        tmrTimeout.AutoReset = False
        AddHandler tmrTimeout.Elapsed, AddressOf CheckTimeouts

    End Sub

    Public Sub StartListening()
        ' Start listening on the sync port

        objTCPPort = New nsoftware.IPWorks.Ipdaemon

        With objTCPPort
            .Linger = False
            .Listening = False
        End With

        Globals.PoSyncLog("")
        Globals.PoSyncLog("----  Starting synchronization server on " & Globals.PoSyncCallsign & "  ----")

        With objTCPPort
            .ConnectionBacklog = 30     ' Simultaneous connections allowed at any one time
            .Linger = True
            If Globals.strPoSyncIPAddress <> "" And Globals.strPoSyncIPAddress <> "Default" Then .LocalHost = Globals.strPoSyncIPAddress
            .LocalPort = Globals.intPoSyncPort

            If Globals.strPoSyncIPAddress <> "" Then
                Globals.PoSyncLog("Main: Post office synchronization starting to listen on " & Globals.strPoSyncIPAddress & ":" & Globals.intPoSyncPort.ToString)
            Else
                Globals.PoSyncLog("Main: Post office synchronization starting to listen on port " & Globals.intPoSyncPort.ToString)
            End If

            Try
                .Listening = True
            Catch
                Globals.PoSyncLog("Main: Error trying to listen on port " & Globals.strPoSyncIPAddress & ":" & Globals.intPoSyncPort.ToString & " " & Err.Description)
                Globals.Exception("[PostOffice.StartListening] Error trying to listen on port " & Globals.strPoSyncIPAddress & ":" & Globals.intPoSyncPort.ToString & " " & Err.Description)
            End Try

        End With

        ' Start the timeout timer
        tmrTimeout.Start()

    End Sub

    Public Sub Close()
        ' Stop listening and close all active sessions.

        If Not IsNothing(tmrTimeout) Then tmrTimeout.Stop()

        If Not objTCPPort Is Nothing Then
            If blnPoSyncTrace Then Globals.PoSyncLog("Main: Shut down all connections")

            Try
                objTCPPort.Linger = False
                objTCPPort.Listening = False

                For I = 0 To aryPoIncomingSessions.GetUpperBound(0)
                    Try
                        If Not aryPoIncomingSessions(I) Is Nothing Then
                            objTCPPort.Disconnect(aryPoIncomingSessions(I).strConnectionId)
                            aryPoIncomingSessions(I).TerminateSession()
                            aryPoIncomingSessions(I) = Nothing
                        End If
                    Catch
                    End Try
                Next

                objTCPPort.Shutdown()
                objTCPPort.Dispose()

            Catch
                Globals.Exception("[PoSync.Close]: " + Err.Description)
            End Try

            objTCPPort = Nothing
        End If

        ' Now close all the outgoing connections

        For Each objStation As KeyValuePair(Of String, RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) In dicPoSyncStations
            Dim objInfo As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = objStation.Value

            If Not IsNothing(objInfo.thrOutgoingThread) Then
                objInfo.thrOutgoingThread.Abort()
                Threading.Thread.Sleep(100)
                objInfo.thrOutgoingThread = Nothing
            End If
        Next

    End Sub

    Private Sub CheckTimeouts(ByVal s As Object, ByVal e As System.Timers.ElapsedEventArgs)
        ' This sub runs every 1 second and checks for any connections the have timed out.
        Static dttLastCheckpendingSend As Date = Date.MinValue
        Static dttLastCheckPendingIncoming As Date = Date.MinValue

        If blnPoSyncEnable = False Then Exit Sub

        tmrTimeout.Stop()

        Try

        ' Check for timed out incoming connections

        For I = 0 To aryPoIncomingSessions.GetUpperBound(0)
            Try
                If Not aryPoIncomingSessions(I) Is Nothing Then
                    If aryPoIncomingSessions(I).Timestamp < Date.UtcNow.AddMinutes(-1 * intSessionTimeout) Then
                        With aryPoIncomingSessions(I)
                            Globals.PoSyncLog("Main: Incoming session timeout.  Forcing a disconnection.")
                            objTCPPort.Disconnect(.strConnectionId)
                            .TerminateSession()
                        End With
                    End If
                End If
            Catch
            End Try
        Next


        ' Check for timed out outgoing connections

        For Each objStation As KeyValuePair(Of String, RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) In dicPoSyncStations
            Dim objInfo As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = objStation.Value

            Dim thrOutgoing As Threading.Thread = objInfo.thrOutgoingThread
            If Not IsNothing(thrOutgoing) Then
                If objInfo.dttOutgoingSessionStart < Date.UtcNow.AddMinutes(-1 * intSessionTimeout) Then

                    Globals.PoSyncLog("Main: Outgoing session timeout sending to " & objInfo.strCallsign)
                    thrOutgoing.Abort()
                    Threading.Thread.Sleep(100)
                    objInfo.thrOutgoingThread = Nothing
                End If
            End If

        Next

        ' Check for pending outgoing blocks
        If (Date.UtcNow - dttLastCheckpendingSend).TotalSeconds >= 3 Then
            CheckForPendingSends()
            dttLastCheckpendingSend = Date.UtcNow
        End If


        ' Check for pending inbound blocks
        If (Date.UtcNow - dttLastCheckPendingIncoming).TotalSeconds >= 3 Then
            CheckForPendingIncoming()
            dttLastCheckPendingIncoming = Date.UtcNow
        End If

        Finally
            tmrTimeout.Start()
        End Try

    End Sub

    Public Sub CheckForPendingIncoming()
        ' Check for pending incoming blocks to process

        If Not objSQLdatabase Is Nothing Then
            If objSQLdatabase.PoSyncCountPendingRecords > 0 Then
                ProcessPendingMessages()
            End If
        End If
    End Sub

    Private Sub CheckForPendingSends()
        ' Called every 3 seconds
        Dim dtNow As Date = Date.UtcNow
        Dim blnDebug As Boolean = False

        If blnPoSyncDebug = True And (dtNow - dttLastDebugReport).TotalSeconds >= 120 Then
            blnDebug = True
            dttLastDebugReport = dtNow
        End If


        ' Check for outbound post office sessions that need to commence
        For Each objStation As KeyValuePair(Of String, RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) In dicPoSyncStations
            Dim objInfo As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = objStation.Value

            If blnDebug = True Then
                Dim strDebug As String = "Debug: Scanning " & objInfo.strCallsign & " Enabled=" & objInfo.blnEnable.ToString
                Dim dblSeconds As Double = (objInfo.dttNextSend - dtNow).TotalSeconds
                If dblSeconds < 0 Then dblSeconds = 0
                strDebug = strDebug & " Seconds till check=" & dblSeconds.ToString
                strDebug = strDebug & " Num pending=" & objSQLdatabase.PoSyncCountPendingRecords(objInfo.strCallsign).ToString
                If Not IsNothing(objInfo.thrOutgoingThread) Then
                    strDebug = strDebug & " Outgoing session is active"
                End If
                Globals.PoSyncLog(strDebug)
            End If

            If objInfo.blnEnable = True And dtNow >= objInfo.dttNextSend Then
                ' Check to see if there is any work to do
                Dim intPending As Long = objSQLdatabase.PoSyncCountPendingRecords(objInfo.strCallsign)

                If blnPoSyncDebug = True Then
                    Globals.PoSyncLog("Debug: Checking " & objInfo.strCallsign & " Num pending=" & intPending.ToString)
                End If

                If intPending > 0 Then
                    If IsNothing(objInfo.thrOutgoingThread) = True Then
                        ' Time to do it
                        BeginSendingToStation(objInfo)

                    Else
                        ' We already have an outgoing thread
                        If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: There are " & intPending.ToString & " pending transations for " & objInfo.strCallsign & " but an outgoing session is already active.")
                    End If

                End If

                ' Wait for some period of time before we check again for this station
                objInfo.dttNextSend = Date.UtcNow.AddSeconds(intStationSyncScanTime)

            End If

        Next

    End Sub

    Public Function CheckActiveOutgoing(ByVal strCallsign As String) As Boolean
        ' Returns true if there is an active outgoing session

        For Each objStation As KeyValuePair(Of String, RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) In dicPoSyncStations
            Dim objInfo As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = objStation.Value

            If objInfo.strCallsign = strCallsign Then
                If IsNothing(objInfo.thrOutgoingThread) Then
                    Return False
                Else
                    Return True
                End If
            End If

        Next

        Return False
    End Function

    Public Function CheckActiveIncoming(ByVal strCallsign As String) As Boolean
        ' Returns true if there is an active incoming session

        For Each objStation As KeyValuePair(Of String, RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) In dicPoSyncStations
            Dim objInfo As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = objStation.Value

            If objInfo.strCallsign = strCallsign Then
                If IsNothing(objInfo.objIncomingStation) Then
                    Return False
                Else
                    Return True
                End If
            End If

        Next

        Return False
    End Function

    Public Sub BeginSendingToStation(ByVal objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation)
        ' Start sending to a station

        If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Starting outgoing session for " & objStation.strCallsign)

        Dim objInfo As New Globals.PoSyncOutgoingInfo

        objInfo.objPoStation = objStation
        objInfo.enmAction = Globals.PoOutgoingActionStates.SendPendingTransactions
        objStation.dttOutgoingSessionStart = Date.UtcNow

        objStation.thrOutgoingThread = New Threading.Thread(AddressOf OutgoingSendThread)
        objStation.thrOutgoingThread.Start(objInfo)

    End Sub

    Private Sub OutgoingSendThread(ByVal objArg As Object)
        ' This thread sends records in the background

        Dim objInfo As Globals.PoSyncOutgoingInfo = CType(objArg, Globals.PoSyncOutgoingInfo)
        Dim objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = objInfo.objPoStation

        ' When we set the next send far out we can avoid consuming memory with extra threads
        objStation.dttNextSend = Date.MaxValue

        ' Wait for a and outgoing thread to be available
        Dim objPoOutgoing As New PostOfficeSyncOutgoing(objStation, objInfo.enmAction)

        Do Until objPoOutgoing.Finished = True Or blnMainClosing = True
            Threading.Thread.Sleep(100)
        Loop

        Dim strResult As String = objPoOutgoing.FinalResult

        If objStation.blnOutgoingSuccessful = True Then
            ' Successful send
            Globals.objSQLdatabase.PoSyncSuccess(objStation.strCallsign)
            Globals.objUsageStats.CountConnectionPoSyncOutgoing()

            ' Delay between check For more trnasactions
            objStation.dttNextSend = Date.UtcNow.AddSeconds(intStationSyncScanTime)

            If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Successfully finished outgoing session for " & objStation.strCallsign)
        Else
            ' Error outgoing.  Tell global updater that there is no success
            Globals.objSQLdatabase.PoSyncFailed(objStation.strCallsign)

            ' Delay before we try to connect again
            objStation.dttNextSend = Date.UtcNow.AddMinutes(intPoSyncRetryTime)

            If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Failure on outgoing session to " & objStation.strCallsign & " -- " & strResult & "  Retry in " & intPoSyncRetryTime.ToString & " minutes.")
        End If

        objInfo.strFinalResult = objPoOutgoing.FinalResult
        objInfo.blnFinished = True
        objStation.thrOutgoingThread = Nothing

        If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Finished outgoing session for " & objStation.strCallsign)
    End Sub

    Private Sub OnConnectionRequest(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonConnectionRequestEventArgs) Handles objTCPPort.OnConnectionRequest
        ' Accepting a new connection to the server port
        Dim intFreeSlot As Integer

        ' Index pointer
        intFreeSlot = ConnectionCount()

        If intFreeSlot >= aryPoIncomingSessions.GetUpperBound(0) Then ' Cannot honor request.  The connection table is full

            e.Accept = False
        End If

    End Sub

    Private Sub OnConnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonConnectedEventArgs) Handles objTCPPort.OnConnected
        ' Accepted connection

        Dim strClientIp As String = objTCPPort.Connections.Item(e.ConnectionId).RemoteHost

        If blnPoSyncTrace = True Then
            Globals.PoSyncLog("Main: Received incoming connection from " & strClientIp)
        End If

        ' We have established a connection with a client.  Add it to our station object
        For X = 0 To aryPoIncomingSessions.GetUpperBound(0)
            If IsNothing(aryPoIncomingSessions(X)) Then
                aryPoIncomingSessions(X) = New PostOfficeSyncIncoming(Me, objTCPPort, e.ConnectionId, strClientIp)
                Exit Sub
            End If
        Next

    End Sub

    Public Sub EndIncomingSession(strConnectionId As String)
        ' End an incoming session
        For X = 0 To aryPoIncomingSessions.GetUpperBound(0)
            If IsNothing(aryPoIncomingSessions(X)) = False Then
                If aryPoIncomingSessions(X).strConnectionId = strConnectionId Then
                    ' This is the guy to insert the data
                    If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: End session. Id = " & strConnectionId)

                    aryPoIncomingSessions(X).TerminateSession()
                    aryPoIncomingSessions(X) = Nothing
                    Exit Sub

                End If
            End If
        Next
    End Sub

    Private Sub OnReadyToSend(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonReadyToSendEventArgs) Handles objTCPPort.OnReadyToSend
        ' Connection is ready for outgoing data

    End Sub

    Private Sub OnDataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonDataInEventArgs) Handles objTCPPort.OnDataIn

        If e Is Nothing = True Then Exit Sub
        If e.TextB Is Nothing Then Exit Sub
        If e.TextB.Length <= 0 Then Exit Sub

        For Each objIncoming As PostOfficeSyncIncoming In aryPoIncomingSessions
            Try
                If objIncoming.strConnectionId = e.ConnectionId Then
                    objIncoming.DataIn(e.TextB)
                    Exit For
                End If
            Catch
            End Try
        Next

    End Sub

    Private Sub OnError(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonErrorEventArgs) Handles objTCPPort.OnError
        ' Connection error

        Globals.PoSyncLog("Main: Error reported by connection: " & e.Description)

    End Sub

    Private Sub OnDisconnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonDisconnectedEventArgs) Handles objTCPPort.OnDisconnected
        ' Disconnect.  End the session.

        If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Disconnection occurred")

        EndIncomingSession(e.ConnectionId)
    End Sub

    Public Function ConnectionCount() As Integer
        ' Returns the number of incoming connection sessions

        Dim intCount As Integer

        For I = 0 To aryPoIncomingSessions.GetUpperBound(0)
            If Not IsNothing(aryPoIncomingSessions(I)) Then
                intCount += 1
            End If
        Next

        Return intCount

    End Function

    Public Sub Disconnect(ByVal strConnectionId As String)
        objTCPPort.Disconnect(strConnectionId)

        For I = 0 To aryPoIncomingSessions.GetUpperBound(0)
            If Not IsNothing(aryPoIncomingSessions(I)) Then
                If aryPoIncomingSessions(I).strConnectionId = strConnectionId Then
                    aryPoIncomingSessions(I).TerminateSession()
                    aryPoIncomingSessions(I) = Nothing
                End If
            End If

        Next
    End Sub

    Public Sub ProcessPendingMessages()
        ' Checks queue for pending messages to process
        Dim lstXmlPaths As List(Of String)
        Dim strTransactionID As String
        Dim strXML As String

        lstXmlPaths = objSQLdatabase.GetPendingIncomingTransactions

        For Each strTransactionID In lstXmlPaths
            strXML = objSQLdatabase.GetTransactionXml(, strTransactionID)

            If IsNothing(strXML) = True OrElse strXML.Length = 0 Then
                Globals.PoSyncLog("Main: Unable to fetch incoming transaction XML " & strTransactionID)
            Else
                Dim bytMIME As Byte() = objSQLdatabase.GetTransactionMIME(, strTransactionID)
                Dim strReceivedFrom As String = objSQLdatabase.GetReceivedFrom(strTransactionID)

                ProcessTransaction(strTransactionID, strXML, bytMIME, strReceivedFrom)

                ' Inform the population tracker of this station if the call is not ""
                If strReceivedFrom <> "" Then
                    If dicPoSyncStations.ContainsKey(strReceivedFrom) = True Then
                        objSQLdatabase.PoSyncSentTransaction(strReceivedFrom, strTransactionID)
                    End If
                End If

                If blnPoSyncDistributor = True Then DistributeTransaction(strTransactionID, strXML, bytMIME)
            End If

        Next

    End Sub

    Private Sub DistributeTransaction(ByVal strTransactionID As String, ByVal strXml As String, ByVal bytMIME As Byte())
        ' Distributes a transaction that was received to all peers, except the peer we received it from.
        Dim xmlHead As XMLlib.XMLelement
        Dim strTransactionType As String
        Dim strTimestamp As String
        Dim strOriginatingStation As String = ""
        Dim strReceivedFrom As String

        ' Parse the XML data in the database into an XML tree
        xmlHead = New XMLlib.XMLclass().Parse(strXml)
        If IsNothing(xmlHead) Then
            Globals.PoSyncLog("Main: Unable to find head of transaction XML " & strTransactionID)
            Exit Sub
        End If

        Dim xmlSync As XMLlib.XMLelement = xmlHead.Find("po_sync")

        If IsNothing(xmlSync) Then
            Globals.PoSyncLog("Main: DistributeTransaction The XML does not have a po_sync section " & strTransactionID)
            Exit Sub
        End If

        ' Find the originating station plus message type
        strOriginatingStation = xmlSync.ValueOf("originating_station", "")
        strTransactionType = xmlSync.ValueOf("transaction_type", "")
        strTimestamp = xmlSync.ValueOf("timestamp", "")

        ' Only continue to distribute the following types of messages
        Select Case strTransactionType
            Case "request_sync", "request_sync_reply"
                ' Do not propagate

            Case Else
                ' Fetch who got this from us
                strReceivedFrom = objSQLdatabase.GetReceivedFrom(strTransactionID)

                For Each objStation As KeyValuePair(Of String, RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) In dicPoSyncStations
                    Dim strCallsign As String = objStation.Key
                    Dim objRecord As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = objStation.Value

                    ' Only send if he is enabled, not the originator, or the one where we got the record from
                    If objRecord.blnEnable = True And strCallsign <> strReceivedFrom And strCallsign <> strOriginatingStation Then
                        If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Queue message " & strTransactionID & " to be sent to " & strCallsign)

                        ' Queue for delivery
                        If objSQLdatabase.QueueOutgoingTransaction(strCallsign, strTransactionID, strXML, bytMIME) = False Then
                            Globals.PoSyncLog("Main: Error queueing transaction to be sent to " & strCallsign & ". Transaction ID = " & strTransactionID)
                        Else
                            PoScheduleSend(strCallsign)
                        End If

                    End If
                Next

        End Select

    End Sub

    Private Sub ProcessTransaction(ByVal strTransactionID As String, ByVal strXml As String, ByVal bytMIME As Byte(), ByVal strReceivedFrom As String)
        ' Process this transaction
        Dim xmlHead As XMLlib.XMLelement
        Dim strTransactionType As String
        Dim strTimestamp As String
        Dim strOriginatingStation As String

        ' Parse the XML data in the database into an XML tree
        xmlHead = New XMLlib.XMLclass().Parse(strXml)
        If IsNothing(xmlHead) Then
            Globals.PoSyncLog("Main: Unable to find head of transaction XML " & strTransactionID)
            objSQLdatabase.DeleteTransaction(, strTransactionID)
            Exit Sub
        End If


        Dim xmlSync As XMLlib.XMLelement = xmlHead.Find("po_sync")

        If IsNothing(xmlSync) Then
            Globals.PoSyncLog("Main: The XML does not have a po_sync section " & strTransactionID)
            objSQLdatabase.DeleteTransaction(, strTransactionID)
            Exit Sub
        End If

        ' Find the transaction type
        strTransactionType = xmlSync.ValueOf("transaction_type", "")
        strTimestamp = xmlSync.ValueOf("timestamp", "")
        strOriginatingStation = xmlSync.ValueOf("originating_station", "")

        If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Processing transaction " & strTransactionID & " Type=" & strTransactionType & " Originator=" & strOriginatingStation)

        Select Case strTransactionType
            Case "add_message"
                ProcessAddMessage(strTransactionID, xmlHead, bytMIME)

            Case "delivered"
                ProcessDeliveredMessage(strTransactionID, xmlHead)

            Case "remove_message"
                ProcessRemoveMessage(strTransactionID, xmlHead)

            Case "request_sync"
                ProcessRequestSync(strTransactionID, xmlHead)

            Case "request_sync_reply"
                ProcessRequestSyncReply(strTransactionID, xmlHead)

            Case "imap_property_update"
                ProcessImapUpdate(strTransactionID, xmlHead)

            Case "reached_rms"
                ProcessReachedRMS(strTransactionID, xmlHead, strReceivedFrom)

            Case "rms_location"
                ProcessRMSLocation(strTransactionID, xmlHead, strReceivedFrom)

            Case Else
                Globals.PoSyncLog("Main: Unknown incoming transaction type: " & strTransactionType & "  ID = " & strTransactionID)
        End Select

        ' Remove this from the database
        objSQLdatabase.DeleteTransaction(, strTransactionID)
    End Sub

    Private Sub ProcessAddMessage(ByVal strTransactionID As String, ByVal objHead As XMLlib.XMLelement, bytMIME As Byte())
        ' Process an add record
        Dim xmlAddMessage As XMLlib.XMLelement
        Dim xmlRegisterEntry As XMLlib.XMLelement
        Dim xmlDestinations As XMLlib.XMLelement
        Dim xmlMisc As XMLlib.XMLelement

        Dim stcRegisterEntry As RegisterEntry
        Dim strDestinationList As String
        Dim aryDestinations() As DestinationEntry

        Dim blnLocal As Boolean
        Dim blnLocalOnly As Boolean
        Dim strMime As String

        ' Find the AddMessage block
        xmlAddMessage = objHead.Find("add_message")
        If IsNothing(xmlAddMessage) Then
            Globals.PoSyncLog("Main: Unable to find add_message XML block")
            Exit Sub
        End If

        ' Find the Register Entry block
        xmlRegisterEntry = xmlAddMessage.Find("register_entry")
        If IsNothing(xmlRegisterEntry) Then
            Globals.PoSyncLog("Main: add_message xml is missing register block " & strTransactionID)
            Exit Sub
        End If


        ' Load the register entry
        With xmlRegisterEntry
            stcRegisterEntry = New RegisterEntry

            stcRegisterEntry.MessageId = .ValueOf("MessageId", "")
            stcRegisterEntry.Time = .ValueOf("Time", "")
            stcRegisterEntry.Sender = .ValueOf("Sender", "")
            stcRegisterEntry.Source = .ValueOf("Source", "")
            stcRegisterEntry.Precedence = .ValueOf("Precedence", "")
            stcRegisterEntry.Attachment = .ValueOf("Attachment", "")
            stcRegisterEntry.CSize = .ValueOf("CSize", "")
            stcRegisterEntry.Subject = .ValueOf("Subject", "")
            stcRegisterEntry.RMSOriginator = .ValueOf("RMSOriginator", "")
            stcRegisterEntry.RMSDestination = .ValueOf("RMSDestination", "")

        End With

        ' Find the destinations block
        xmlDestinations = xmlAddMessage.Find("destinations")

        If IsNothing(xmlDestinations) Then
            Globals.PoSyncLog("Main: add_message xml is missing destinations block " & strTransactionID)
            Exit Sub
        End If

        ' Load the destinations 
        strDestinationList = ""
        ReDim aryDestinations(xmlDestinations.Elements("").Count - 1)
        Dim I As Integer = 0

        For Each objDest As XMLlib.XMLelement In xmlDestinations.Elements("")
            With objDest
                Dim stcDest As New DestinationEntry

                stcDest.MessageId = .ValueOf("MessageId", "")
                stcDest.Priority = .ValueOf("Priority", "")
                stcDest.Destination = .ValueOf("Destination", "")
                stcDest.ForwardedTo = .ValueOf("ForwardedTo", "")
                stcDest.DeliveredVia = CType(.ValueOf("DeliveredVia", "-1"), MessageDeliveryMethod)

                ' See if we are using the old delivery system.  If so, convert it.
                If stcDest.DeliveredVia = MessageDeliveryMethod.Unspecified Then
                    Dim blnSendToCMS As Boolean = Convert.ToBoolean(.ValueOf("SentToCMS", ""))
                    Dim blnSentViaRadio As Boolean = Convert.ToBoolean(.ValueOf("SentViaRadio", ""))

                    If blnSendToCMS = True Then
                        stcDest.DeliveredVia = MessageDeliveryMethod.CMS
                    ElseIf blnSentViaRadio = True Then
                        stcDest.DeliveredVia = MessageDeliveryMethod.Radio
                    End If

                End If

                stcDest.blnLocalOnly = Convert.ToBoolean(.ValueOf("LocalOnly", ""))

                aryDestinations(I) = stcDest
                I += 1

                strDestinationList = strDestinationList & " " & stcDest.Destination
                If stcDest.ForwardedTo <> "" Then strDestinationList = strDestinationList & "/" & stcDest.ForwardedTo

            End With
        Next

        ' Look up the misc block
        xmlMisc = xmlAddMessage.Find("misc")

        If IsNothing(xmlMisc) Then
            Globals.PoSyncLog("Main: add_message xml is missing misc block " & strTransactionID)
            Exit Sub
        End If

        blnLocal = Convert.ToBoolean(xmlMisc.ValueOf("Local", ""))
        blnLocalOnly = Convert.ToBoolean(xmlMisc.ValueOf("LocalOnly", ""))

        ' Convert the MIME to base64
        strMime = ""
        If Not IsNothing(bytMIME) Then
            If bytMIME.Length > 0 Then strMime = ByteArrayToString(bytMIME)
        End If

        If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Processing AddMessage " & strTransactionID & " Destinations = " & strDestinationList)

        ' All parsed.  Now add the message
        objLocalDatabase.AddMessage(stcRegisterEntry, aryDestinations, blnLocal, blnLocalOnly, strMime, True)

    End Sub

    Private Sub ProcessDeliveredMessage(ByVal strTransactionID As String, ByVal objHead As XMLlib.XMLelement)
        ' Process add a delivered message
        Dim xmlDelivered As XMLlib.XMLelement
        Dim strMessageId As String
        Dim strDestination As String
        Dim strForwardedTo As String
        Dim enmDeliveredVia As MessageDeliveryMethod
        Dim strDeliveryMethod As String

        ' Find the delivery block
        xmlDelivered = objHead.Find("delivered")
        If IsNothing(xmlDelivered) Then
            Globals.PoSyncLog("Main: Unable to find delivered XML block")
            Exit Sub
        End If


        ' Load the delivery block
        strMessageId = xmlDelivered.ValueOf("MessageId", "")
        strDestination = xmlDelivered.ValueOf("Destination", "")
        strForwardedTo = xmlDelivered.ValueOf("ForwardedTo", "")
        enmDeliveredVia = CType(xmlDelivered.ValueOf("DeliveredVia", "-1"), MessageDeliveryMethod)

        ' Process the old fields if we are on an old sync version
        If enmDeliveredVia = MessageDeliveryMethod.Unspecified Then
            Dim blnSentToCMS As Boolean = Convert.ToBoolean(xmlDelivered.ValueOf("SentToCMS", ""))
            Dim blnSentViaRadio As Boolean = Convert.ToBoolean(xmlDelivered.ValueOf("SentViaRadio", ""))
            Dim blnSentViaTelnet As Boolean = Convert.ToBoolean(xmlDelivered.ValueOf("SentViaTelnet", ""))

            If blnSentToCMS Then
                enmDeliveredVia = MessageDeliveryMethod.CMS
            ElseIf blnSentViaRadio = True Then
                enmDeliveredVia = MessageDeliveryMethod.Radio
            ElseIf blnSentViaTelnet = True Then
                enmDeliveredVia = MessageDeliveryMethod.Telnet
            End If

        End If

        ' Do it

        objLocalDatabase.Delivered(strMessageId, strDestination, strForwardedTo, enmDeliveredVia, True)

    End Sub

    Private Sub ProcessReachedRMS(ByVal strTransactionID As String, ByVal objHead As XMLlib.XMLelement, strReceivedFrom As String)
        ' Process reached rms
        Dim xmlReachedRMS As XMLlib.XMLelement
        Dim strMessageId As String
        Dim strRMS As String
        Dim strMPS As String

        ' Find the delivery block
        xmlReachedRMS = objHead.Find("reached_rms")
        If IsNothing(xmlReachedRMS) Then
            Globals.PoSyncLog("Main: Unable to find reached_rms XML block")
            Exit Sub
        End If

        ' Load the delivery block
        strMessageId = xmlReachedRMS.ValueOf("MessageId", "")
        strRMS = xmlReachedRMS.ValueOf("RMS", "")
        strMPS = xmlReachedRMS.ValueOf("MPS", "")

        ' If there is a last station specified in the block, use it instead of the RMS
        If strReceivedFrom <> "" Then strRMS = strReceivedFrom

        ' Do it
        objLocalDatabase.ReachedRMS(strMessageId, strRMS, strMPS)
        objSQLdatabase.PoSyncReachedRMS(strMessageId, strRMS, strMPS)

    End Sub

    Private Sub ProcessRMSLocation(ByVal strTransactionID As String, ByVal objHead As XMLlib.XMLelement, strReceivedFrom As String)
        ' Process rms location
        Dim xmlLocation As XMLlib.XMLelement
        Dim strRMS As String
        Dim strLatitude As String
        Dim strLongitude As String
        Dim strPoSyncRecord As String

        ' Find the block
        xmlLocation = objHead.Find("rms_location")
        If IsNothing(xmlLocation) Then
            Globals.PoSyncLog("Main: Unable to find rms_location XML block")
            Exit Sub
        End If

        strRMS = xmlLocation.ValueOf("RMS", "")
        strLatitude = xmlLocation.ValueOf("latitude", "")
        strLongitude = xmlLocation.ValueOf("longitude", "")

        ' If there is a last station specified in the block, use it instead of the RMS
        If strReceivedFrom <> "" Then strRMS = strReceivedFrom

        Globals.PoSyncLog("Incoming: RMS " & strRMS & " reports its location is " & strLatitude & ", " & strLongitude)

        ' update the base record
        If dicPoSyncStations.ContainsKey(strRMS) Then
            Dim objPoStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation
            objPoStation = dicPoSyncStations(strRMS)

            objPoStation.strLatitude = strLatitude
            objPoStation.strLongitude = strLongitude

            strPoSyncRecord = PackPoSyncStation(objPoStation)

            objSQLdatabase.PoSyncUpdateStation(objPoStation.strCallsign, objPoStation.blnEnable, strPoSyncRecord)

            ' Dirty the population record so we push it to remote post offices so their Mapper HTML file is correct
            PoScheduleSend(strRMS)
        End If

    End Sub

    Private Sub ProcessRemoveMessage(ByVal strTransactionID As String, ByVal objHead As XMLlib.XMLelement)
        ' Process removing a message
        Dim xmlRemoveMessage As XMLlib.XMLelement
        Dim strMessageId As String

        ' Find the remove_message block
        xmlRemoveMessage = objHead.Find("remove_message")
        If IsNothing(xmlRemoveMessage) Then
            Globals.PoSyncLog("Main: Unable to find remove_message XML block")
            Exit Sub
        End If


        ' Load the remove block
        strMessageId = xmlRemoveMessage.ValueOf("MessageId", "")

        ' Do it
        objLocalDatabase.RemoveMessage(strMessageId, True)

    End Sub

    Private Sub ProcessImapUpdate(ByVal strTransactionID As String, ByVal objHead As XMLlib.XMLelement)
        ' Process an imap property update
        Dim xmlImapProperty As XMLlib.XMLelement
        Dim strPropertyName As String
        Dim strUser As String
        Dim strItem As String
        Dim strValue As String

        ' Find the imap_property_update block
        xmlImapProperty = objHead.Find("imap_property_update")
        If IsNothing(xmlImapProperty) Then
            Globals.PoSyncLog("Main: Unable to find imap_property_update XML block")
            Exit Sub
        End If

        ' Load the update block
        strPropertyName = xmlImapProperty.ValueOf("PropertyName", "")
        strUser = xmlImapProperty.ValueOf("User", "")
        strItem = xmlImapProperty.ValueOf("Item", "")
        strValue = xmlImapProperty.ValueOf("Value", "")

        If strValue = "" Then
            ' Empty value = delete the property
            objSQLdatabase.ImapPropertyDelete(strUser, strPropertyName, strItem)
        Else
            ' Store the value
            objSQLdatabase.ImapPropertyWrite(strUser, strPropertyName, strItem, strValue)
        End If

    End Sub

    Private Sub ProcessRequestSync(ByVal strTransactionID As String, ByVal objHead As XMLlib.XMLelement)
        ' Another station is requesting to synchronize with this one.  Add them to our list.
        Dim blnSameIP As Boolean = False
        Dim xmlRequestSync As XMLlib.XMLelement
        Dim strCallsign As String
        Dim strPassword As String
        Dim strAddress As String
        Dim intPort As Integer
        Dim strLatitude As String
        Dim strLongitude As String
        Dim strNote As String
        Dim objPoStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation
        Dim strPoSyncData As String
        Dim strReturnString As String

        ' Find the request_sync block
        xmlRequestSync = objHead.Find("request_sync")
        If IsNothing(xmlRequestSync) Then
            Globals.PoSyncLog("Main: Unable to find request_sync XML block")
            Exit Sub
        End If

        ' Load the sync request block
        strCallsign = xmlRequestSync.ValueOf("callsign", "")
        strPassword = xmlRequestSync.ValueOf("password", "")
        strAddress = xmlRequestSync.ValueOf("ip_address", "")
        intPort = Convert.ToInt32(xmlRequestSync.ValueOf("ip_port", "0"))
        strLatitude = xmlRequestSync.ValueOf("latitude", "")
        strLongitude = xmlRequestSync.ValueOf("longitude", "")
        strNote = xmlRequestSync.ValueOf("note", "")

        Globals.PoSyncLog("Main: Received request to sync from " & strCallsign & " IP=" & strAddress & " Port=" & intPort.ToString & " Latitude=" & strLatitude & " Longitude=" & strLongitude & " Note=" & strNote)

        ' Look up if we have another station running on this IP/port
        Dim strOldStation As String = LookupPoStationByIP(strAddress, intPort)

        If strOldStation <> "" And strOldStation <> strCallsign And (enmPoSyncRequestAction = PoSyncRequestAction.Allow Or dicPoSyncStations.ContainsKey(strCallsign)) Then
            ' We found another old station listening on the same IP/port.  Therefore, the older station needs to be purged.
            objSQLdatabase.PoSyncRemoveStation(strOldStation)
            If dicPoSyncStations.ContainsKey(strOldStation) = True Then dicPoSyncStations.Remove(strOldStation)
            blnSameIP = True
        End If

        If dicPoSyncStations.ContainsKey(strCallsign) Then
            ' We are already synced with this guy.  Just modify the record, but keep him enabled
            objPoStation = dicPoSyncStations(strCallsign)

            ' Update his information
            If strAddress <> "" Then objPoStation.strAddress = strAddress
            objPoStation.intPort = intPort
            objPoStation.strPassword = strPassword
            objPoStation.strLatitude = strLatitude
            objPoStation.strLongitude = strLongitude
            If objPoStation.strNote = "" Then objPoStation.strNote = strNote


            ' Convert to a delimited list and add to the database
            strPoSyncData = PackPoSyncStation(objPoStation)

            ' Update or insert the record into the database
            strReturnString = objSQLdatabase.PoSyncUpdateStation(objPoStation.strCallsign, objPoStation.blnEnable, strPoSyncData)

            If strReturnString <> "" Then
                Globals.PoSyncLog("Main: Error updating entry for " & objPoStation.strCallsign & " -- " & strReturnString)
                QueueSyncRequestReply(objPoStation, False, "Error occurred updating your sync station information on " & PoSyncCallsign)
            Else
                ' Indicate the last time that this station requested to sync with us
                objSQLdatabase.UpdateLastIncoming(strCallsign, Date.Now)
                QueueSyncRequestReply(objPoStation, True, "Request to synchronize with " & strCallsign & " has been granted.  You were already being synced.")
            End If


        Else
            ' This is a NEW sync request.  We will process it by the value of the sync request action setting
            If enmPoSyncRequestAction = PoSyncRequestAction.Allow Then
                ' Yes, add this guy!

                ' build a new station record
                objPoStation = New RMSDatabaseLib.RMSDatabaseLib.PoSyncStation
                objPoStation.strCallsign = strCallsign
                objPoStation.strAddress = strAddress
                objPoStation.intPort = intPort
                objPoStation.strPassword = strPassword
                objPoStation.strLatitude = strLatitude
                objPoStation.strLongitude = strLongitude
                objPoStation.strNote = strNote
                objPoStation.blnEnable = True

                ' Convert to a delimited list and add to the database
                strPoSyncData = PackPoSyncStation(objPoStation)

                ' Update or insert the record into the database
                strReturnString = objSQLdatabase.PoSyncAddStation(objPoStation.strCallsign, objPoStation.blnEnable, strPoSyncData)

                If strReturnString = "" Then
                    Globals.PoSyncLog("Add sync station entry for " & objPoStation.strCallsign & " address " & strAddress & ":" & intPort.ToString)
                Else
                    Globals.PoSyncLog("Main: Error adding sync station entry for " & objPoStation.strCallsign & " -- " & strReturnString)
                    Exit Sub
                End If

                ' Add this guy to our list of enabled post office synchronizing systems
                dicPoSyncStations.Add(strCallsign, objPoStation)

                ' Indicate the last time that this station requested to sync with us
                objSQLdatabase.UpdateLastIncoming(strCallsign, Date.Now)
                QueueSyncRequestReply(objPoStation, True, "Request to synchronize with " & strCallsign & " has been granted.")

            Else
                ' REJECT!

                ' Address the reply to the requesting station
                objPoStation = New RMSDatabaseLib.RMSDatabaseLib.PoSyncStation
                objPoStation.strCallsign = strCallsign

                QueueSyncRequestReply(objPoStation, False, "Request to synchronize with " & strCallsign & " from " & PoSyncCallsign & " has been denied.")

            End If

        End If

    End Sub

    Private Sub QueueSyncRequestReply(ByVal objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation, ByVal blnGrant As Boolean, ByVal strMessage As String)
        ' Tell a station whether we granted or denied his sync request
        Dim xmlMsg As New XMLlib.XMLclass
        Dim strXML As String
        Dim strTransactionID As String

        xmlMsg.BeginRecord(2)
        xmlMsg.BeginBlock("sync_record")
        xmlMsg.BeginBlock("po_sync")
        xmlMsg.AddElement("transaction_type", "request_sync_reply")
        xmlMsg.AddElement("timestamp", Globals.FormatNetTime)
        xmlMsg.AddElement("originating_station", Globals.PoSyncCallsign)   ' The callsign responding to the sync request
        xmlMsg.EndBlock()
        xmlMsg.BeginBlock("request_sync_reply")
        xmlMsg.AddElement("callsign", strSiteCallsign.Replace("-"c, "_"c))    ' Send back our real callsign so the originator knows how to delete us if we reject him
        xmlMsg.AddElement("granted", blnGrant.ToString)
        xmlMsg.AddElement("message", strMessage)
        xmlMsg.EndBlock()
        xmlMsg.EndBlock()
        strXML = xmlMsg.EndRecord

        strTransactionID = "RequestSyncReply_" & strSiteCallsign.Replace("-"c, "_"c) & "_" & objSQLdatabase.GetNextTransactionNumber.ToString

        If objSQLdatabase.QueueOutgoingTransaction(objStation.strCallsign, strTransactionID, strXML) = True Then
            PoScheduleSend(objStation.strCallsign)
            Globals.PoSyncLog("Main: Reply to sync request from " & objStation.strCallsign & ": Granted=" & blnGrant.ToString & " Message=" & strMessage)
        Else
            Globals.PoSyncLog("Main: Error queueing reply to sync request form " & objStation.strCallsign)
        End If
    End Sub

    Private Sub ProcessRequestSyncReply(ByVal strTransactionID As String, ByVal objHead As XMLlib.XMLelement)
        ' Another station is replying to our station sync request.  This can be a success or failure notice
        Dim xmlRequestSyncReply As XMLlib.XMLelement
        Dim strCallsign As String
        Dim blnGranted As Boolean
        Dim strMessage As String

        ' Find the request_sync_reply block
        xmlRequestSyncReply = objHead.Find("request_sync_reply")
        If IsNothing(xmlRequestSyncReply) Then
            Globals.PoSyncLog("Main: Unable to find request_sync_reply XML block")
            Exit Sub
        End If

        ' Load the sync request reply block
        strCallsign = xmlRequestSyncReply.ValueOf("callsign", "")
        blnGranted = Convert.ToBoolean(xmlRequestSyncReply.ValueOf("granted", ""))
        strMessage = xmlRequestSyncReply.ValueOf("message", "")

        Globals.PoSyncLog("Main: Reply from sync request from " & strCallsign & ": Granted=" & blnGranted.ToString & " Message=" & strMessage)

        If blnGranted = True Then
            Globals.DisplayMessage(strMessage, "Sync request granted by " & strCallsign, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
        Else
            Globals.DisplayMessage(strMessage, "Sync request denied by " & strCallsign, MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
        End If

    End Sub

    Public Sub AddMessage(ByVal stcRegisterEntry As RegisterEntry, ByVal stcDestinations() As DestinationEntry, ByVal blnLocal As Boolean, ByVal blnLocalOnly As Boolean, ByVal strMime As String)
        ' Build outgoing AddMessage command
        Dim xmlMsg As XMLlib.XMLclass
        Dim strXML As String
        Dim strTransactionID As String
        Dim strDestinations As String

        If blnPoSyncEnable = False Then Exit Sub    ' Do not process

        xmlMsg = New XMLlib.XMLclass
        xmlMsg.BeginRecord(2)
        xmlMsg.BeginBlock("sync_record")
        xmlMsg.BeginBlock("po_sync")
        xmlMsg.AddElement("transaction_type", "add_message")
        xmlMsg.AddElement("timestamp", Globals.FormatNetTime)
        xmlMsg.AddElement("originating_station", strSiteCallsign.Replace("-"c, "_"c))
        xmlMsg.EndBlock()
        xmlMsg.BeginBlock("add_message")

        ' Register entry
        xmlMsg.BeginBlock("register_entry")
        xmlMsg.AddElement("MessageId", stcRegisterEntry.MessageId)
        xmlMsg.AddElement("Time", stcRegisterEntry.Time)
        xmlMsg.AddElement("Sender", stcRegisterEntry.Sender)
        xmlMsg.AddElement("Source", stcRegisterEntry.Source)
        xmlMsg.AddElement("Precedence", stcRegisterEntry.Precedence)
        xmlMsg.AddElement("Attachment", stcRegisterEntry.Attachment)
        xmlMsg.AddElement("CSize", stcRegisterEntry.CSize)
        xmlMsg.AddElement("Subject", stcRegisterEntry.Subject)
        xmlMsg.AddElement("RMSOriginator", stcRegisterEntry.RMSOriginator)
        xmlMsg.AddElement("RMSDestination", stcRegisterEntry.RMSDestination)
        xmlMsg.EndBlock()

        ' Destinations block
        strDestinations = ""
        xmlMsg.BeginBlock("destinations")
        For Each stcDest As DestinationEntry In stcDestinations
            xmlMsg.BeginBlock("destination")
            xmlMsg.AddElement("MessageId", stcDest.MessageId)
            xmlMsg.AddElement("Priority", stcDest.Priority)
            xmlMsg.AddElement("Destination", stcDest.Destination)
            xmlMsg.AddElement("ForwardedTo", stcDest.ForwardedTo)
            xmlMsg.AddElement("DeliveredVia", CInt(stcDest.DeliveredVia).ToString)

            ' Add some additional data to the xml to support older versions
            xmlMsg.AddElement("SentToCMS", (stcDest.DeliveredVia = MessageDeliveryMethod.CMS).ToString)
            xmlMsg.AddElement("SentViaRadio", (stcDest.DeliveredVia = MessageDeliveryMethod.Radio).ToString)
            xmlMsg.AddElement("SentViaTelnet", (stcDest.DeliveredVia = MessageDeliveryMethod.Telnet Or stcDest.DeliveredVia = MessageDeliveryMethod.Email).ToString)

            xmlMsg.AddElement("LocalOnly", stcDest.blnLocalOnly.ToString)
            xmlMsg.EndBlock()

            ' Build destination list for display
            strDestinations = strDestinations & " " & stcDest.Destination
            If stcDest.ForwardedTo <> "" Then strDestinations = strDestinations & "/" & stcDest.ForwardedTo

        Next
        xmlMsg.EndBlock()

        ' Misc block
        xmlMsg.BeginBlock("misc")
        xmlMsg.AddElement("Local", blnLocal.ToString)
        xmlMsg.AddElement("LocalOnly", blnLocalOnly.ToString)
        xmlMsg.EndBlock()

        xmlMsg.EndBlock()   ' End AddMessage
        xmlMsg.EndBlock()   ' End PoSync
        strXML = xmlMsg.EndRecord

        strTransactionID = "AddMessage_" & stcRegisterEntry.MessageId

        If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Queueing to send AddMessage " & strTransactionID & " Destinations = " & strDestinations)

        ' Queue the send
        QueueForStations(strTransactionID, strXML, StringToByteArray(strMime))
    End Sub

    Public Sub Delivered(ByVal strMessageId As String, ByVal strDestination As String, ByVal strForwardedTo As String, ByVal enmDeliveredVia As MessageDeliveryMethod)
        ' Message delivered

        If blnPoSyncEnable = False Then Exit Sub    ' Do not process

        ' ***********************************************************************************************************************
        ' This notification is VERY important. If this did not make it, the duplicate post office could re-deliver the message if 
        ' a winlink system contacted the other post office for a message delivery.
        ' ***********************************************************************************************************************

        ' Build outgoing delivered command
        Dim xmlMsg As New XMLlib.XMLclass
        Dim strXML As String
        Dim strTransactionID As String

        xmlMsg.BeginRecord(2)
        xmlMsg.BeginBlock("sync_record")
        xmlMsg.BeginBlock("po_sync")
        xmlMsg.AddElement("transaction_type", "delivered")
        xmlMsg.AddElement("timestamp", Globals.FormatNetTime)
        xmlMsg.AddElement("originating_station", Globals.PoSyncCallsign)
        xmlMsg.EndBlock()
        xmlMsg.BeginBlock("delivered")
        xmlMsg.AddElement("MessageId", strMessageId)
        xmlMsg.AddElement("Destination", strDestination)
        xmlMsg.AddElement("ForwardedTo", strForwardedTo)
        xmlMsg.AddElement("DeliveredVia", CInt(enmDeliveredVia).ToString)
        xmlMsg.EndBlock()
        xmlMsg.EndBlock()
        strXML = xmlMsg.EndRecord


        strTransactionID = "Delivered_" & strMessageId & "_" & strDestination & "_" & strForwardedTo

        ' All parsed.  Now add the message
        QueueForStations(strTransactionID, strXML, Nothing)

    End Sub

    Public Sub ReachedRMS(ByVal strMessageId As String, ByVal strRMS As String, ByVal strMPS As String)
        ' Message reached RMS

        If blnPoSyncEnable = False Then Exit Sub    ' Do not process

        ' Build outgoing delivered command
        Dim xmlMsg As New XMLlib.XMLclass
        Dim strXML As String
        Dim strTransactionID As String

        xmlMsg.BeginRecord(2)
        xmlMsg.BeginBlock("sync_record")
        xmlMsg.BeginBlock("po_sync")
        xmlMsg.AddElement("transaction_type", "reached_rms")
        xmlMsg.AddElement("timestamp", Globals.FormatNetTime)
        xmlMsg.AddElement("originating_station", Globals.PoSyncCallsign)
        xmlMsg.EndBlock()
        xmlMsg.BeginBlock("reached_rms")
        xmlMsg.AddElement("MessageId", strMessageId)
        xmlMsg.AddElement("RMS", strRMS)
        xmlMsg.AddElement("MPS", strMPS)
        xmlMsg.EndBlock()
        xmlMsg.EndBlock()
        strXML = xmlMsg.EndRecord

        strTransactionID = "Reached_RMS_" & strMessageId & "_" & strRMS

        If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Notify peers that message " & strMessageId & " has reached RMS " & strRMS)

        ' All parsed.  Now add the message
        QueueForStations(strTransactionID, strXML, Nothing, 1)

    End Sub

    Public Sub RMSLocation()
        ' Tell our neighbors the location of this RMS
        Dim objCoords As WinlinkInterop.Enumerations.LatitudeLongitude = GridSquareToLatitudeLongitude(strGridSquare)
        Dim strLatitude As String = objCoords.dblLatitude.ToString("00.00000")
        Dim strLongitude As String = objCoords.dblLongitude.ToString("000.00000")
        Dim strCallsign As String = Globals.PoSyncCallsign

        If blnPoSyncEnable = False Then Exit Sub    ' Do not process


        ' Build outgoing delivered command
        Dim xmlMsg As New XMLlib.XMLclass
        Dim strXML As String
        Dim strTransactionID As String

        xmlMsg.BeginRecord(2)
        xmlMsg.BeginBlock("sync_record")
        xmlMsg.BeginBlock("po_sync")
        xmlMsg.AddElement("transaction_type", "rms_location")
        xmlMsg.AddElement("timestamp", Globals.FormatNetTime)
        xmlMsg.AddElement("originating_station", Globals.PoSyncCallsign)
        xmlMsg.EndBlock()
        xmlMsg.BeginBlock("rms_location")
        xmlMsg.AddElement("RMS", strCallsign)
        xmlMsg.AddElement("latitude", strLatitude)
        xmlMsg.AddElement("longitude", strLongitude)
        xmlMsg.EndBlock()
        xmlMsg.EndBlock()
        strXML = xmlMsg.EndRecord

        strTransactionID = "RMS_Location_" & strCallsign & "_" & GetNewRandomMid()

        If blnPoSyncTrace = True Then Globals.PoSyncLog("Outgoing: Notify peers that location of " & strCallsign & " is " & strLatitude & ", " & strLongitude)

        ' All parsed.  Now add the message
        QueueForStations(strTransactionID, strXML, Nothing)

    End Sub

    Public Sub RemoveMessage(ByVal strMessageId As String)
        ' Queue for sending all stations
        If blnPoSyncEnable = False Then Exit Sub    ' Do not process


        ' Build outgoing delivered command
        Dim xmlMsg As New XMLlib.XMLclass
        Dim strXML As String
        Dim strTransactionID As String

        xmlMsg.BeginRecord(2)
        xmlMsg.BeginBlock("sync_record")
        xmlMsg.BeginBlock("po_sync")
        xmlMsg.AddElement("transaction_type", "remove_message")
        xmlMsg.AddElement("timestamp", Globals.FormatNetTime)
        xmlMsg.AddElement("originating_station", Globals.PoSyncCallsign)
        xmlMsg.EndBlock()
        xmlMsg.BeginBlock("remove_message")
        xmlMsg.AddElement("MessageId", strMessageId)
        xmlMsg.EndBlock()
        xmlMsg.EndBlock()
        strXML = xmlMsg.EndRecord

        strTransactionID = "Remove_" & strMessageId

        QueueForStations(strTransactionID, strXML, Nothing)

    End Sub

    Public Sub ImapPropertyWrite(ByVal strPropertyName As String, ByVal strUser As String, ByVal strItem As String, ByVal strValue As String)
        ' Queue for sending all stations
        If blnPoSyncEnable = False Then Exit Sub    ' Do not process


        ' Build outgoing delivered command
        Dim xmlMsg As New XMLlib.XMLclass
        Dim strXML As String
        Dim strTransactionID As String

        xmlMsg.BeginRecord(2)
        xmlMsg.BeginBlock("sync_record")
        xmlMsg.BeginBlock("po_sync")
        xmlMsg.AddElement("transaction_type", "imap_property_update")
        xmlMsg.AddElement("timestamp", Globals.FormatNetTime)
        xmlMsg.AddElement("originating_station", Globals.PoSyncCallsign)
        xmlMsg.EndBlock()
        xmlMsg.BeginBlock("imap_property_update")
        xmlMsg.AddElement("PropertyName", strPropertyName)
        xmlMsg.AddElement("User", strUser)
        xmlMsg.AddElement("Item", strItem)
        xmlMsg.AddElement("Value", strValue)

        xmlMsg.EndBlock()
        xmlMsg.EndBlock()
        strXML = xmlMsg.EndRecord

        strTransactionID = "Imap_Update_" & GetNewRandomMid()

        QueueForStations(strTransactionID, strXML, Nothing)

    End Sub

    Private Sub QueueForStations(ByVal strTransactionID As String, ByVal strXml As String, ByVal bytMIME As Byte(), Optional ByVal intSyncDelay As Integer = 2)
        ' Queue for sending to all stations
        If blnPoSyncEnable = False Then Exit Sub

        For Each objStation As KeyValuePair(Of String, RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) In dicPoSyncStations
            QueueForOneStation(objStation.Key, strTransactionID, strXml, bytMIME, intSyncDelay)
        Next

    End Sub

    Private Sub QueueForOneStation(ByVal strCallsign As String, ByVal strTransactionID As String, ByVal strXml As String, ByVal bytMIME As Byte(), Optional ByVal intSyncDelay As Integer = 2)
        ' Queue for sending to a specific peer
        If dicPoSyncStations.ContainsKey(strCallsign) = False Then Exit Sub
        Dim objInfo As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = dicPoSyncStations(strCallsign)

        ' If this guy is not enabled, just toss it
        If objInfo.blnEnable = False Then Exit Sub

        ' Check if he has already seen this (This can happen when doing initial sync)
        If objSQLdatabase.PoSyncKnownTransaction(strCallsign, strTransactionID) Then Exit Sub

        If blnPoSyncTrace = True Then Globals.PoSyncLog("Main: Queue outgoing message for " & objInfo.strCallsign & "  " & strTransactionID)

        ' Queue the outgoing blob
        If objSQLdatabase.QueueOutgoingTransaction(objInfo.strCallsign, strTransactionID, strXml, bytMIME) = False Then
            Globals.PoSyncLog("Main: Error queueing outgoing message for " & objInfo.strCallsign & "  " & strTransactionID)
        End If

        ' dirty the record so we send this as soon as the heart beat occurs
        PoScheduleSend(strCallsign, intSyncDelay)

    End Sub

    Public Function TestConnection(ByVal objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) As String
        ' Test out a connection 

        If Not IsNothing(objStation.thrOutgoingThread) Then
            Return "Cannot test now. An outgoing connection is active."
        End If

        Dim objInfo As New Globals.PoSyncOutgoingInfo

        objInfo.objPoStation = objStation
        objInfo.enmAction = Globals.PoOutgoingActionStates.TestConnection

        Globals.PoSyncLog("Main: Starting to test connection from " & PoSyncCallsign & " to " & objStation.strCallsign)

        ' Convert to a delimited list and add to the database
        Dim objPoOutgoing As New PostOfficeSyncOutgoing(objStation, objInfo.enmAction)

        Do Until objPoOutgoing.Finished = True Or blnMainClosing = True
            Thread.Sleep(100)
        Loop

        If objPoOutgoing.Successful = True Then
            Globals.objSQLdatabase.PoSyncSuccess(objStation.strCallsign)
            Globals.objUsageStats.CountConnectionPoSyncOutgoing()
            Return ""
        End If

        ' Error outgoing.  Tell global updater that there is no success
        Globals.objSQLdatabase.PoSyncFailed(objStation.strCallsign)
        Return objPoOutgoing.FinalResult
    End Function

    Public Sub ExpirePostOfficeEntries()
        Globals.PoSyncLog("Main: Deleting expired entries")

        Try
            ' Delete expired new entries - In post office queue
            Globals.objSQLdatabase.ExpireOurEntries()

            ' Expire entries that we last sent from each peer didn't receive - Pending send queue
            For Each objStation As KeyValuePair(Of String, RMSDatabaseLib.RMSDatabaseLib.PoSyncStation) In dicPoSyncStations
                Globals.objSQLdatabase.ExpireServerEntries(objStation.Key)
            Next

        Catch
            Globals.Exception("[ExpirePostOfficeEntries] Exception: " & Err.Description)
            Globals.PoSyncLog("Main: ExpirePostOfficeEntries exception: " & Err.Description)
        End Try

        Globals.PoSyncLog("Main: Finished deleting expired entries")

    End Sub

    Public Function ProcessDataBlock(ByVal strConnectingCallsign As String, ByVal strClientIP As String, ByVal strTransactionID As String, ByVal bytDataBlock() As Byte, ByVal intLengthPacket As Integer, ByVal intLengthXml As Integer, ByVal intLengthMIME As Integer, ByVal blnCompressed As Boolean) As String
        ' Process a received datablock and add into the incoming queue

        ' We received this data on the Post office port.  Decode it, and add it into the Post Office database.
        Dim bytXmlData() As Byte
        Dim bytMIMEData() As Byte


        ' Decompress it if it is compressed
        If blnCompressed = True Then
            Dim bytUncompressed() As Byte

            If Compression.Decode(bytDataBlock, bytUncompressed, False, 2 * intLengthPacket + 1000) <= 0 Then
                Globals.PoSyncLog("Incoming: Error decompressing transaction " & strTransactionID)
                Return "ERROR Error decompressing transaction"
            End If

            bytDataBlock = bytUncompressed
        End If

        If intLengthMIME > 0 Then
            ReDim bytXmlData(intLengthXml - 1)
            Dim y As Integer = 0

            For I As Integer = 0 To intLengthXml - 1
                bytXmlData(I) = bytDataBlock(y)
                y += 1
            Next

            ReDim bytMIMEData(intLengthMIME - 1)
            For I = 0 To intLengthMIME - 1
                bytMIMEData(I) = bytDataBlock(y)
                y += 1
            Next

        Else
            bytXmlData = bytDataBlock

        End If

        ' Lookup the callsign if the call is not ""
        strConnectingCallsign = Globals.LookupPoSyncCallsign(strConnectingCallsign, strClientIP)

        ' Store this in the database queue

        If objSQLdatabase.PoSyncQueueIncomingTransaction(strConnectingCallsign, strTransactionID, strClientIP, GetString(bytXmlData), bytMIMEData) Then
            If blnPoSyncTrace = True Then Globals.PoSyncLog("Incoming: Queued received transaction for processing " & strTransactionID)

            ' Inform the population tracker of this station if the call is not ""
            If dicPoSyncStations.ContainsKey(strConnectingCallsign) = True Then
                objSQLdatabase.PoSyncSentTransaction(strConnectingCallsign, strTransactionID)
            End If

            Return "OK"
        End If
        Globals.PoSyncLog("Incoming: Error queueing transaction for processing " & strTransactionID)

        Return "ERROR Error queueing transaction for processing"
    End Function

End Class
