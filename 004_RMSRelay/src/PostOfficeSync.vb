Option Compare Text

Imports System.Threading
Imports WinlinkInterop.Enumerations
Imports RMSDatabaseLib.RMSDatabaseLib
Imports XMLlib

Public Class PostOfficeSync
    Private WithEvents objTCPPort As nsoftware.IPWorks.Ipdaemon = Nothing
    Private tmrTimeout As Timers.Timer

    Private aryPoIncomingSessions(50) As PostOfficeSyncIncoming
    Private aryPoOutoingSessions(50) As PostOfficeSyncOutgoing
    Private Const intMaxIncomingConnectionsPerIP As Integer = 10
    Friend Const intMaxIncomingTransactionSize As Integer = 20971520  ' 20 MB

    Private intSessionTimeout As Integer = 30
    Private intStationSyncScanTime As Integer = 30  ' How often to check for sync server send scheduling

    Private dttLastDebugReport As DateTime = DateTime.MinValue

    Private objPoSessionsLock As New Object

    Private intStopThread As Integer = 0
    Private hshStopThreads As New HashSet(Of Thread)

    Private Function StopRequestedForThisThread() As Boolean
        SyncLock hshStopThreads
            Return hshStopThreads.Contains(Thread.CurrentThread)
        End SyncLock
    End Function
    Private Property blnStopThread() As Boolean
        Get
            Return ReadInterlockedBoolean(intStopThread)
        End Get
        Set(ByVal value As Boolean)
            WriteInterlockedBoolean(intStopThread, value)
        End Set
    End Property

    Public Sub New()

        '  Define our timer
        tmrTimeout = New System.Timers.Timer()
        tmrTimeout.Interval = 1000
        tmrTimeout.AutoReset = False
        AddHandler tmrTimeout.Elapsed, AddressOf CheckTimeouts

    End Sub

    Public Sub StartListening()

        objTCPPort = New nsoftware.IPWorks.Ipdaemon()
        objTCPPort.Linger = False
        objTCPPort.Listening = False

        PoSyncLog("", False)
        PoSyncLog("----  Starting synchronization server on " & PoSyncCallsign("") & "  ----", False)

        With objTCPPort
            .ConnectionBacklog = 30
            .Linger = True
            If strPoSyncIPAddress <> "" And strPoSyncIPAddress <> "Default" Then
                .LocalHost = strPoSyncIPAddress
            End If
            .LocalPort = intPoSyncPort
            If strPoSyncIPAddress <> "" Then
                PoSyncLog("Main: Post office synchronization starting to listen on " & strPoSyncIPAddress & ":" & intPoSyncPort.ToString, False)
            Else
                PoSyncLog("Main: Post office synchronization starting to listen on port " & intPoSyncPort.ToString, False)
            End If
            Try
                .Listening = True
            Catch
                PoSyncLog("Main: Error trying to listen on port " & strPoSyncIPAddress & ":" & intPoSyncPort.ToString & " " & Err.Description, False)
                Exception("[PostOffice.StartListening] Error trying to listen on port " & strPoSyncIPAddress & ":" & intPoSyncPort.ToString & " " & Err.Description, False)
            End Try
        End With

        '  Start our timer
        tmrTimeout.Start()

    End Sub

    Public Sub Close()

        If Not IsNothing(tmrTimeout) Then
            Try
                tmrTimeout.Stop()
            Catch
            End Try
        End If


        If Not objTCPPort Is Nothing Then

            If blnPoSyncTrace Then PoSyncLog("Main: Shut down all connections", False)

            Try

                objTCPPort.Linger = False
                objTCPPort.Listening = False

                '  Close all sessions together with their underlying connection
                SyncLock objPoSessionsLock
                    For intIndex As Integer = 0 To aryPoIncomingSessions.GetUpperBound(0)
                        Try
                            If Not aryPoIncomingSessions(intIndex) Is Nothing Then
                                objTCPPort.Disconnect(aryPoIncomingSessions(intIndex).strConnectionId)
                                aryPoIncomingSessions(intIndex).TerminateSession()
                                aryPoIncomingSessions(intIndex) = Nothing
                            End If
                        Catch
                        End Try
                    Next
                End SyncLock

                objTCPPort.Shutdown()
                Try
                    objTCPPort.Dispose()
                Catch
                End Try

            Catch
                Exception("[PoSync.Close]: " & Err.Description, False)
            End Try

            objTCPPort = Nothing

        End If

        '  Stop all outgoing sessions
        SyncLock objDicPoSyncStationsLock
            For Each objStationEntry As KeyValuePair(Of String, PoSyncStation) In dicPoSyncStations
                Dim objStation As PoSyncStation = objStationEntry.Value
                If Not IsNothing(objStation.thrOutgoingThread) Then
                    blnStopThread = True
                    Thread.Sleep(100)
                    objStation.thrOutgoingThread = Nothing
                End If
            Next
        End SyncLock

    End Sub

    Private Sub CheckTimeouts(ByVal s As Object, ByVal e As Timers.ElapsedEventArgs)

        Static dttLastSendCheck As DateTime = Nothing
        Static dttLastIncomingCheck As DateTime = Nothing

        If blnPoSyncEnable Then

            Try

                '  Temporarily disable our timer
                tmrTimeout.Stop()

            Catch

            End Try

            Try

                '  Check for session timeouts
                '  First Incoming sessions.  Normally they are cleaned up when
                '  they finish.  If they are sitting around too long then something
                '  has failed.

                SyncLock objPoSessionsLock
                    For intIndex As Integer = 0 To aryPoIncomingSessions.GetUpperBound(0)
                        Try
                            If Not aryPoIncomingSessions(intIndex) Is Nothing Then
                                If aryPoIncomingSessions(intIndex).Timestamp < DateTime.UtcNow.AddMinutes(-intSessionTimeout) Then
                                    With aryPoIncomingSessions(intIndex)
                                        PoSyncLog("Main: Incoming session timeout.  Forcing a disconnection.", False)
                                        objTCPPort.Disconnect(.strConnectionId)
                                        .TerminateSession()
                                    End With
                                End If
                            End If
                        Catch
                        End Try
                    Next
                End SyncLock

                '  Check for outgoing session timeouts
                SyncLock objDicPoSyncStationsLock
                    For Each objStationEntry As KeyValuePair(Of String, PoSyncStation) In dicPoSyncStations
                        Dim objStation As PoSyncStation = objStationEntry.Value
                        If Not IsNothing(objStation.thrOutgoingThread) Then
                            If objStation.dttOutgoingSessionStart < DateTime.UtcNow.AddMinutes(-intSessionTimeout) Then
                                PoSyncLog("Main: Outgoing session timeout sending to " & objStation.strCallsign, False)
                                SyncLock hshStopThreads
                                    hshStopThreads.Add(objStation.thrOutgoingThread)
                                End SyncLock
                                Thread.Sleep(100)
                                objStation.thrOutgoingThread = Nothing
                            End If
                        End If
                    Next
                End SyncLock

                If (DateTime.UtcNow - dttLastSendCheck).TotalSeconds >= 3 Then

                    '  Check for transactions waiting to be sent
                    CheckForPendingSends()

                    dttLastSendCheck = DateTime.UtcNow

                End If

                If (DateTime.UtcNow - dttLastIncomingCheck).TotalSeconds >= 3 Then

                    '  Check for incoming transactions to process
                    CheckForPendingIncoming()
                    dttLastIncomingCheck = DateTime.UtcNow

                End If

            Finally

                '  Restart our timer
                tmrTimeout.Start()

            End Try

        End If

    End Sub

    '  Originally just for start up:  Check for incoming queued messages
    Public Sub CheckForPendingIncoming()

        If Not IsNothing(objSQLdatabase) Then
            If objSQLdatabase.PoSyncCountPendingRecords("") > 0 Then
                ProcessPendingMessages()
            End If
        End If
    End Sub

    '  Check for outgoing messages to send
    Private Sub CheckForPendingSends()

        Dim dttNow As DateTime = DateTime.UtcNow
        Dim blnDebug As Boolean = False
        If blnPoSyncDebug And (dttNow - dttLastDebugReport).TotalSeconds >= 120 Then
            blnDebug = True
            dttLastDebugReport = dttNow
        End If

        '  Go through list of known stations and check for transactions
        '  that we need to send.  Any that are found will spawn an outgoing
        '  session (in a separate thread) to send them.

        SyncLock objDicPoSyncStationsLock

            For Each objStationEntry As KeyValuePair(Of String, PoSyncStation) In dicPoSyncStations

                Dim objStation As PoSyncStation = objStationEntry.Value

                If blnDebug Then
                    Dim strDebug As String = "Debug: Scanning " & objStation.strCallsign & " Enabled=" & objStation.blnEnable.ToString
                    Dim dblSeconds As Double = (objStation.dttNextSend - dttNow).TotalSeconds
                    If dblSeconds < 0 Then dblSeconds = 0
                    strDebug &= " Seconds till check=" & dblSeconds.ToString
                    strDebug &= " Num pending=" & objSQLdatabase.PoSyncCountPendingRecords(objStation.strCallsign).ToString
                    If Not IsNothing(objStation.thrOutgoingThread) Then strDebug &= " Outgoing session is active"
                    PoSyncLog(strDebug, False)
                End If

                If objStation.blnEnable And dttNow >= objStation.dttNextSend Then

                    Dim intNumPending As Long = objSQLdatabase.PoSyncCountPendingRecords(objStation.strCallsign)
                    If blnPoSyncDebug Then PoSyncLog("Debug: Checking " & objStation.strCallsign & " Num pending=" & intNumPending.ToString, False)

                    If intNumPending > 0 Then

                        If IsNothing(objStation.thrOutgoingThread) Then
                            '  There is nothing currently happening with this station
                            BeginSendingToStation(objStation)
                        Else
                            If blnPoSyncTrace Then PoSyncLog("Main: There are " & intNumPending.ToString & " pending transations for " & objStation.strCallsign & " but an outgoing session is already active.", False)
                        End If

                    End If

                    '  Just in case we miss a single threshold, which probably would not happen.
                    objStation.dttNextSend = DateTime.UtcNow.AddSeconds(intStationSyncScanTime)

                End If

            Next

        End SyncLock

    End Sub

    '  Insure that there isn't already an active outgoing session
    '  for a particular station
    Public Function CheckActiveOutgoing(ByVal strCallsign As String) As Boolean

        SyncLock objDicPoSyncStationsLock
            For Each objStationEntry As KeyValuePair(Of String, PoSyncStation) In dicPoSyncStations
                Dim objStation As PoSyncStation = objStationEntry.Value
                If objStation.strCallsign = strCallsign Then
                    If IsNothing(objStation.thrOutgoingThread) Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            Next
        End SyncLock

        Return False

    End Function

    '  There is no formal protection or check preventing connections from
    '  one callsign more than once, but in practice this never happens.
    '  I'm putting a check in just in case.  We may cap the maximum number
    '  of connections from one callsign in between two stations to keep the
    '  entire pipe from being consumed by transfers in one direction in the
    '  future.

    Public Function CheckActiveIncoming(ByVal strCallsign As String) As Boolean

        SyncLock objDicPoSyncStationsLock
            For Each objStationEntry As KeyValuePair(Of String, PoSyncStation) In dicPoSyncStations
                Dim objStation As PoSyncStation = objStationEntry.Value
                If objStation.strCallsign = strCallsign Then
                    If IsNothing(objStation.objIncomingStation) Then
                        Return False
                    Else
                        Return True
                    End If
                End If
            Next
        End SyncLock

        Return False

    End Function

    '  Initiate a sync from us to a remote server
    Public Sub BeginSendingToStation(ByVal objStation As PoSyncStation)

        If blnPoSyncTrace Then PoSyncLog("Main: Starting outgoing session for " & objStation.strCallsign, False)

        '   We use the ByVal structure to share state info with the thread
        Dim objInfo As New PoSyncOutgoingInfo
        objInfo.objPoStation = objStation
        objInfo.enmAction = PoOutgoingActionStates.SendTransactions

        '  Set this in our control thread to avoid a race where the control
        '  thread will see memory from previous sends
        objStation.dttOutgoingSessionStart = DateTime.UtcNow

        '  Start a thread
        objStation.thrOutgoingThread = New Thread(AddressOf OutgoingSendThread)
        objStation.thrOutgoingThread.IsBackground = True
        objStation.thrOutgoingThread.Start(objInfo)

    End Sub

    '  This thread performs the front-end functions of sending the queued transactions
    '  to another server.  If there are multiple transactions then it can
    '  send multiple using a single connection.

    Private Sub OutgoingSendThread(ByVal objArg As Object)

        '  Get our state info through the ByVal parameter
        Dim objInfo As PoSyncOutgoingInfo = CType(objArg, PoSyncOutgoingInfo)
        Dim objStation As PoSyncStation = objInfo.objPoStation

        '  Dsiable our scanner to keep it from creating another thread
        '  until we are finally done.  If our thread gets stuck for an
        '  unknown reason we don't want pending transactions lying around
        '  forever.  But setting the timeout to very far into the future
        '  we can keep our our scanner from creating an endless number of
        '  sending threads for the same destination.
        objStation.dttNextSend = DateTime.MaxValue

        '  Reset our stop flag
        blnStopThread = False

        Try

            '  Create and start an instance of the outgoing session.
            '  It should start doing its thing in the background.

            Dim objOutSession As New PostOfficeSyncOutgoing(objStation, objInfo.enmAction)

            '  Wait for the session to finish
            Do Until objOutSession.Finished Or blnMainClosing Or blnStopThread Or StopRequestedForThisThread()
                Thread.Sleep(100)
            Loop

            Dim strResult As String = objOutSession.FinalResult()

            If objStation.blnOutgoingSuccessful Then
                objSQLdatabase.PoSyncSuccess(objStation.strCallsign)
                objUsageStats.CountConnectionPoSyncOutgoing()
                objStation.dttNextSend = DateTime.UtcNow.AddSeconds(intStationSyncScanTime)
                If blnPoSyncTrace Then PoSyncLog("Main: Successfully finished outgoing session for " & objStation.strCallsign, False)
            Else
                objSQLdatabase.PoSyncFailed(objStation.strCallsign)
                objStation.dttNextSend = DateTime.UtcNow.AddMinutes(intPoSyncRetryTime)
                If blnPoSyncTrace Then PoSyncLog("Main: Failure on outgoing session to " & objStation.strCallsign & " -- " & strResult & "  Retry in " & intPoSyncRetryTime.ToString & " minutes.", False)
            End If

            objInfo.strFinalResult = objOutSession.FinalResult()
            objInfo.blnFinished = True

            If blnPoSyncTrace Then PoSyncLog("Main: Finished outgoing session for " & objStation.strCallsign, False)

        Finally

            SyncLock hshStopThreads
                hshStopThreads.Remove(Thread.CurrentThread)
            End SyncLock
            objStation.thrOutgoingThread = Nothing

        End Try

    End Sub

    '  Begin incoming processing

    Private Sub OnConnectionRequest(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonConnectionRequestEventArgs) Handles objTCPPort.OnConnectionRequest

        If ConnectionCount() >= aryPoIncomingSessions.Length Then
            e.Accept = False
        ElseIf ConnectionCountFromIP(e.Address) >= intMaxIncomingConnectionsPerIP Then
            e.Accept = False
        End If

    End Sub

    Private Sub OnConnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonConnectedEventArgs) Handles objTCPPort.OnConnected

        '  Temporary but not unique up yet

        Dim strConnectingCallsign As String = objTCPPort.Connections.Item(e.ConnectionId).RemoteHost
        If blnPoSyncTrace Then PoSyncLog("Main: Received incoming connection from " & strConnectingCallsign, False)

        SyncLock objPoSessionsLock
            For intIndex As Integer = 0 To aryPoIncomingSessions.GetUpperBound(0)
                If IsNothing(aryPoIncomingSessions(intIndex)) Then
                    '  Connection objects will save themselves into the list so they
                    '  can get DataIn events, etc.
                    aryPoIncomingSessions(intIndex) = New PostOfficeSyncIncoming(Me, objTCPPort, e.ConnectionId, strConnectingCallsign)
                    Exit For
                End If
            Next
        End SyncLock

    End Sub

    '  Delete a particular session

    Public Sub EndIncomingSession(ByVal strConnectionId As String)

        SyncLock objPoSessionsLock
            For intIndex As Integer = 0 To aryPoIncomingSessions.GetUpperBound(0)
                If Not IsNothing(aryPoIncomingSessions(intIndex)) Then
                    If aryPoIncomingSessions(intIndex).strConnectionId = strConnectionId Then
                        If blnPoSyncTrace Then PoSyncLog("Main: End session. Id = " & strConnectionId, False)
                        aryPoIncomingSessions(intIndex).TerminateSession()
                        aryPoIncomingSessions(intIndex) = Nothing
                        Exit For
                    End If
                End If
            Next
        End SyncLock

    End Sub

    Private Sub OnReadyToSend(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonReadyToSendEventArgs) Handles objTCPPort.OnReadyToSend
        '  We have vast upload capacity compared to the sum of our
        '  downloaders.  We don't need flow control.
    End Sub

    Private Sub OnDataIn(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonDataInEventArgs) Handles objTCPPort.OnDataIn

        '  We are only concerned with lines of Text for this server

        If Not e Is Nothing AndAlso e.TextB IsNot Nothing AndAlso e.TextB.Length > 0 Then

            '  Locate the correct session and send the line to it

            SyncLock objPoSessionsLock
                For Each objSession As PostOfficeSyncIncoming In aryPoIncomingSessions
                    Try
                        If objSession.strConnectionId = e.ConnectionId Then
                            objSession.DataIn(e.TextB)
                            Exit For
                        End If
                    Catch
                    End Try
                Next
            End SyncLock

        End If

    End Sub

    Private Sub OnError(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonErrorEventArgs) Handles objTCPPort.OnError

        PoSyncLog("Main: Error reported by connection: " & e.Description, False)

    End Sub

    Private Sub OnDisconnected(ByVal s As Object, ByVal e As nsoftware.IPWorks.IpdaemonDisconnectedEventArgs) Handles objTCPPort.OnDisconnected
        If blnPoSyncTrace Then PoSyncLog("Main: Disconnection occurred", False)
        EndIncomingSession(e.ConnectionId)
    End Sub

    Public Function ConnectionCount() As Integer

        Dim intConnections As Integer

        SyncLock objPoSessionsLock
            For intIndex As Integer = 0 To aryPoIncomingSessions.GetUpperBound(0)
                If Not IsNothing(aryPoIncomingSessions(intIndex)) Then intConnections = intConnections + 1
            Next
        End SyncLock

        Return intConnections

    End Function

    Private Function ConnectionCountFromIP(ByVal strIP As String) As Integer

        Dim intConnections As Integer = 0

        SyncLock objPoSessionsLock
            For Each objSession As PostOfficeSyncIncoming In aryPoIncomingSessions
                If Not objSession Is Nothing Then
                    If objSession.ClientIP = strIP Then intConnections = intConnections + 1
                End If
            Next
        End SyncLock

        Return intConnections

    End Function

    '  End Incoming processing

    '  Shut down an open connection

    Public Overloads Sub Disconnect(ByVal strConnectionId As String)

        objTCPPort.Disconnect(strConnectionId)

        SyncLock objPoSessionsLock
            For intIndex As Integer = 0 To aryPoIncomingSessions.GetUpperBound(0)
                If Not IsNothing(aryPoIncomingSessions(intIndex)) Then
                    If aryPoIncomingSessions(intIndex).strConnectionId = strConnectionId Then
                        aryPoIncomingSessions(intIndex).TerminateSession()
                        aryPoIncomingSessions(intIndex) = Nothing
                    End If
                End If
            Next
        End SyncLock

    End Sub

    '  Check for and handle incoming queued messages

    Public Sub ProcessPendingMessages()

        Dim lstPendingIncoming As List(Of String) = objSQLdatabase.GetPendingIncomingTransactions()

        For Each strTransactionID As String In lstPendingIncoming

            '  Fetch the Xml
            Dim strXml As String = objSQLdatabase.GetTransactionXml("", strTransactionID)
            If IsNothing(strXml) OrElse strXml.Length = 0 Then
                PoSyncLog("Main: Unable to fetch incoming transaction XML " & strTransactionID, False)
            Else

                Dim bytMIME As Byte() = objSQLdatabase.GetTransactionMIME("", strTransactionID)
                Dim strReceivedFrom As String = objSQLdatabase.GetReceivedFrom(strTransactionID)

                Try
                    ProcessTransaction(strTransactionID, strXml, bytMIME, strReceivedFrom)
                Catch
                    PoSyncLog("Main: Error processing incoming transaction " & strTransactionID & " -- " & Err.Description, False)
                    '  Mark it processed so we won't keep hitting the problem
                    objSQLdatabase.DeleteTransaction("", strTransactionID)
                    Continue For
                End Try

                '  Mark this as the last transaction that this receiver processed
                '  This prevents an echo since the station won't know that it
                '  has produced it when the echo comes back.
                '  We don't do this for the fake IDs pr RMS locations

                If strReceivedFrom <> "" Then
                    SyncLock objDicPoSyncStationsLock
                        If dicPoSyncStations.ContainsKey(strReceivedFrom) Then
                            objSQLdatabase.PoSyncSentTransaction(strReceivedFrom, strTransactionID)
                        End If
                    End SyncLock
                End If

                '  At this point the transaction should be queued for the sender
                '  to any other stations that are enabled (except the one that
                '  originated this transaction)
                If blnPoSyncDistributor Then
                    DistributeTransaction(strTransactionID, strXml, bytMIME)
                End If

            End If

        Next

    End Sub

    Private Sub DistributeTransaction(ByVal strTransactionID As String, ByVal strXml As String, ByVal bytMIME As Byte())

        Dim strOriginatingStation As String = ""
        Dim objXml As New XMLclass
        Dim objHead As XMLelement = objXml.Parse(strXml, True)

        If objHead Is Nothing Then
            PoSyncLog("Main: Unable to find head of transaction XML " & strTransactionID, False)
            Return
        End If

        Dim objBlock As XMLelement = objHead.Find("po_sync")

        If objBlock Is Nothing Then
            PoSyncLog("Main: DistributeTransaction The XML does not have a po_sync section " & strTransactionID, False)
            Return
        End If

        strOriginatingStation = objBlock.ValueOf("originating_station", "")
        Dim strTransactionType As String = objBlock.ValueOf("transaction_type", "")
        Dim strTimestamp As String = objBlock.ValueOf("timestamp", "")

        '  We don't distribute sync type transactions.
        '  They should happen one server to one other at a time
        Select Case strTransactionType
            Case "request_sync", "request_sync_reply"
                Return
        End Select

        Dim strReceivedFrom As String = objSQLdatabase.GetReceivedFrom(strTransactionID)

        SyncLock objDicPoSyncStationsLock
            For Each objStationEntry As KeyValuePair(Of String, PoSyncStation) In dicPoSyncStations
                Dim strCallsign As String = objStationEntry.Key
                Dim objStation As PoSyncStation = objStationEntry.Value
                If objStation.blnEnable And strCallsign <> strReceivedFrom And strCallsign <> strOriginatingStation Then
                    '  Good candidate.  Queue it.
                    If blnPoSyncTrace Then PoSyncLog("Main: Queue message " & strTransactionID & " to be sent to " & strCallsign, False)
                    If Not objSQLdatabase.QueueOutgoingTransaction(strCallsign, strTransactionID, strXml, bytMIME) Then
                        PoSyncLog("Main: Error queueing transaction to be sent to " & strCallsign & ". Transaction ID = " & strTransactionID, False)
                    Else
                        '  Wake up future scanning to send it because there may not be other
                        '  new transactions to send for a while.
                        PoScheduleSend(strCallsign, 2)
                    End If
                End If
            Next
        End SyncLock

    End Sub

    Private Sub ProcessTransaction(ByVal strTransactionID As String, ByVal strXml As String,
                                   ByVal bytMIME As Byte(), ByVal strReceivedFrom As String)

        Dim objXml As New XMLclass
        Dim objHead As XMLelement = objXml.Parse(strXml, True)

        If objHead Is Nothing Then
            PoSyncLog("Main: Unable to find head of transaction XML " & strTransactionID, False)
            '  Mark it processed so we won't keep hitting the problem
            objSQLdatabase.DeleteTransaction("", strTransactionID)
            Return
        End If

        Dim objBlock As XMLelement = objHead.Find("po_sync")
        If objBlock Is Nothing Then
            PoSyncLog("Main: The XML does not have a po_sync section " & strTransactionID, False)
            '  Mark it processed so we won't keep hitting the problem
            objSQLdatabase.DeleteTransaction("", strTransactionID)
            Return
        End If

        Dim strTransactionType As String = objBlock.ValueOf("transaction_type", "")
        Dim strTimestamp As String = objBlock.ValueOf("timestamp", "")
        Dim strOriginatingStation As String = objBlock.ValueOf("originating_station", "")

        If blnPoSyncTrace Then PoSyncLog("Main: Processing transaction " & strTransactionID & " Type=" & strTransactionType & " Originator=" & strOriginatingStation, False)

        '  Handle the transaction

        Select Case strTransactionType

            Case "add_message"

                ProcessAddMessage(strTransactionID, objHead, bytMIME)

            Case "delivered"

                ProcessDeliveredMessage(strTransactionID, objHead)

            Case "remove_message"

                ProcessRemoveMessage(strTransactionID, objHead)

            Case "request_sync"

                ProcessRequestSync(strTransactionID, objHead)

            Case "request_sync_reply"

                ProcessRequestSyncReply(strTransactionID, objHead)

            Case "imap_property_update"

                ProcessImapUpdate(strTransactionID, objHead)

            Case "reached_rms"

                ProcessReachedRMS(strTransactionID, objHead, strReceivedFrom)

            Case "rms_location"

                ProcessRMSLocation(strTransactionID, objHead, strReceivedFrom)

            Case Else
                PoSyncLog("Main: Unknown incoming transaction type: " & strTransactionType & "  ID = " & strTransactionID, False)

        End Select

        '  After these are processed and queued they can be deleted
        '  In other servers they are forwarded and queued and then deleted
        objSQLdatabase.DeleteTransaction("", strTransactionID)

    End Sub

    Private Sub ProcessAddMessage(ByVal strTransactionID As String, ByVal objHead As XMLelement, ByVal bytMIME As Byte())

        Dim objBlock As XMLelement = objHead.Find("add_message")

        If objBlock Is Nothing Then
            PoSyncLog("Main: Unable to find add_message XML block", False)
            Return
        End If

        '  First deal with the registry entry

        Dim objSubBlock As XMLelement = objBlock.Find("register_entry")

        If objSubBlock Is Nothing Then
            PoSyncLog("Main: add_message xml is missing register block " & strTransactionID, False)
            Return
        End If

        Dim stcRegisterEntry As New RegisterEntry
        stcRegisterEntry.MessageId = objSubBlock.ValueOf("MessageId", "")
        stcRegisterEntry.Time = objSubBlock.ValueOf("Time", "")
        stcRegisterEntry.Sender = objSubBlock.ValueOf("Sender", "")
        stcRegisterEntry.Source = objSubBlock.ValueOf("Source", "")
        stcRegisterEntry.Precedence = objSubBlock.ValueOf("Precedence", "")
        stcRegisterEntry.Attachment = objSubBlock.ValueOf("Attachment", "")
        stcRegisterEntry.CSize = objSubBlock.ValueOf("CSize", "")
        stcRegisterEntry.Subject = objSubBlock.ValueOf("Subject", "")
        stcRegisterEntry.RMSOriginator = objSubBlock.ValueOf("RMSOriginator", "")
        stcRegisterEntry.RMSDestination = objSubBlock.ValueOf("RMSDestination", "")

        '  Now the destinations

        objSubBlock = objBlock.Find("destinations")
        If objSubBlock Is Nothing Then
            PoSyncLog("Main: add_message xml is missing destinations block " & strTransactionID, False)
            Return
        End If

        Dim strDestinations As String = ""

        Dim aryDestinations(objSubBlock.Elements("").Count - 1) As DestinationEntry
        Dim intDestinations As Integer = 0
        For Each objNext As XMLelement In objSubBlock.Elements("")
            Dim stcDestination As New DestinationEntry
            stcDestination.MessageId = objNext.ValueOf("MessageId", "")
            stcDestination.Priority = objNext.ValueOf("Priority", "")
            stcDestination.Destination = objNext.ValueOf("Destination", "")
            stcDestination.ForwardedTo = objNext.ValueOf("ForwardedTo", "")
            stcDestination.DeliveredVia = CType(objNext.ValueOf("DeliveredVia", "-1"), MessageDeliveryMethod)
            If stcDestination.DeliveredVia = MessageDeliveryMethod.Unspecified Then
                '  Might be from an older version of the Xml
                Dim blnCMS As Boolean = Convert.ToBoolean(objNext.ValueOf("SentToCMS", ""))
                Dim blnRadio As Boolean = Convert.ToBoolean(objNext.ValueOf("SentViaRadio", ""))
                If blnCMS Then
                    stcDestination.DeliveredVia = MessageDeliveryMethod.CMS
                ElseIf blnRadio Then
                    stcDestination.DeliveredVia = MessageDeliveryMethod.Radio
                End If
            End If
            stcDestination.blnLocalOnly = Convert.ToBoolean(objNext.ValueOf("LocalOnly", ""))
            aryDestinations(intDestinations) = stcDestination
            intDestinations = intDestinations + 1
            strDestinations &= " " & stcDestination.Destination
            If stcDestination.ForwardedTo <> "" Then
                strDestinations &= "/" & stcDestination.ForwardedTo
            End If
        Next

        '  And the misc
        objSubBlock = objBlock.Find("misc")
        If objSubBlock Is Nothing Then
            PoSyncLog("Main: add_message xml is missing misc block " & strTransactionID, False)
            Return
        End If

        Dim blnLocal As Boolean = Convert.ToBoolean(objSubBlock.ValueOf("Local", ""))
        Dim blnLocalOnly As Boolean = Convert.ToBoolean(objSubBlock.ValueOf("LocalOnly", ""))

        Dim strMIME As String = ""
        If Not IsNothing(bytMIME) AndAlso bytMIME.Length > 0 Then
            strMIME = ByteArrayToString(bytMIME)
        End If

        If blnPoSyncTrace Then PoSyncLog("Main: Processing AddMessage " & strTransactionID & " Destinations = " & strDestinations, False)

        objLocalDatabase.AddMessage(stcRegisterEntry, aryDestinations, blnLocal, blnLocalOnly, strMIME, True)

    End Sub

    Private Sub ProcessDeliveredMessage(ByVal strTransactionID As String, ByVal objHead As XMLelement)

        Dim objBlock As XMLelement = objHead.Find("delivered")
        If objBlock Is Nothing Then
            PoSyncLog("Main: Unable to find delivered XML block", False)
            Return
        End If

        Dim strMessageId As String = objBlock.ValueOf("MessageId", "")
        Dim strDestination As String = objBlock.ValueOf("Destination", "")
        Dim strForwardedTo As String = objBlock.ValueOf("ForwardedTo", "")
        Dim enmDeliveredVia As MessageDeliveryMethod = CType(objBlock.ValueOf("DeliveredVia", "-1"), MessageDeliveryMethod)
        If enmDeliveredVia = MessageDeliveryMethod.Unspecified Then
            '  Might be from an older version of the Xml
            Dim blnCMS As Boolean = Convert.ToBoolean(objBlock.ValueOf("SentToCMS", ""))
            Dim blnRadio As Boolean = Convert.ToBoolean(objBlock.ValueOf("SentViaRadio", ""))
            Dim blnTelnet As Boolean = Convert.ToBoolean(objBlock.ValueOf("SentViaTelnet", ""))
            If blnCMS Then
                enmDeliveredVia = MessageDeliveryMethod.CMS
            ElseIf blnRadio Then
                enmDeliveredVia = MessageDeliveryMethod.Radio
            ElseIf blnTelnet Then
                enmDeliveredVia = MessageDeliveryMethod.Telnet
            End If
        End If

        '  Don't queue this transaction
        objLocalDatabase.Delivered(strMessageId, strDestination, strForwardedTo, enmDeliveredVia, True, "", "")

    End Sub

    Private Sub ProcessReachedRMS(ByVal strTransactionID As String, ByVal objHead As XMLelement, ByVal strReceivedFrom As String)

        Dim objBlock As XMLelement = objHead.Find("reached_rms")
        If objBlock Is Nothing Then
            PoSyncLog("Main: Unable to find reached_rms XML block", False)
            Return
        End If

        Dim strMessageId As String = objBlock.ValueOf("MessageId", "")
        Dim strRMS As String = objBlock.ValueOf("RMS", "")
        Dim strMPS As String = objBlock.ValueOf("MPS", "")

        If strReceivedFrom <> "" Then strRMS = strReceivedFrom

        objLocalDatabase.ReachedRMS(strMessageId, strRMS, strMPS)
        objSQLdatabase.PoSyncReachedRMS(strMessageId, strRMS, strMPS)

    End Sub

    Private Sub ProcessRMSLocation(ByVal strTransactionID As String, ByVal objHead As XMLelement, ByVal strReceivedFrom As String)

        Dim objBlock As XMLelement = objHead.Find("rms_location")
        If objBlock Is Nothing Then
            PoSyncLog("Main: Unable to find rms_location XML block", False)
            Return
        End If

        Dim strRMS As String = objBlock.ValueOf("RMS", "")
        Dim strLatitude As String = objBlock.ValueOf("latitude", "")
        Dim strLongitude As String = objBlock.ValueOf("longitude", "")

        If strReceivedFrom <> "" Then strRMS = strReceivedFrom

        PoSyncLog("Incoming: RMS " & strRMS & " reports its location is " & strLatitude & ", " & strLongitude, False)

        '  Update our database so we don't lose the information on restarts, etc.
        '  This will also express call process triggers that were waiting
        '  for this and will automatically send the entry to the origininating
        '  station

        SyncLock objDicPoSyncStationsLock

            If dicPoSyncStations.ContainsKey(strRMS) Then

                Dim objStation As PoSyncStation = dicPoSyncStations(strRMS)
                objStation.strLatitude = strLatitude
                objStation.strLongitude = strLongitude
                Dim strData As String = PackPoSyncStation(objStation)
                objSQLdatabase.PoSyncUpdateStation(objStation.strCallsign, objStation.blnEnable, strData)

                '  Queue this to be sent ot any other post office servers
                PoScheduleSend(strRMS, 2)

            End If

        End SyncLock

    End Sub

    Private Sub ProcessRemoveMessage(ByVal strTransactionID As String, ByVal objHead As XMLelement)

        Dim objBlock As XMLelement = objHead.Find("remove_message")
        If objBlock Is Nothing Then
            PoSyncLog("Main: Unable to find remove_message XML block", False)
            Return
        End If

        Dim strMessageId As String = objBlock.ValueOf("MessageId", "")

        '  Don't queue this to be sent to other servers (yet anyway)
        objLocalDatabase.RemoveMessage(strMessageId, True)

    End Sub

    Private Sub ProcessImapUpdate(ByVal strTransactionID As String, ByVal objHead As XMLelement)

        Dim objBlock As XMLelement = objHead.Find("imap_property_update")
        If objBlock Is Nothing Then
            PoSyncLog("Main: Unable to find imap_property_update XML block", False)
            Return
        End If

        Dim strPropertyName As String = objBlock.ValueOf("PropertyName", "")
        Dim strUser As String = objBlock.ValueOf("User", "")
        Dim strItem As String = objBlock.ValueOf("Item", "")
        Dim strValue As String = objBlock.ValueOf("Value", "")

        If strValue = "" Then
            objSQLdatabase.ImapPropertyDelete(strUser, strPropertyName, strItem)
        Else
            objSQLdatabase.ImapPropertyWrite(strUser, strPropertyName, strItem, strValue)
        End If

        '  We do not forwward this, just use it locally

    End Sub

    Private Sub ProcessRequestSync(ByVal strTransactionID As String, ByVal objHead As XMLelement)

        Dim blnInitiateSync As Boolean = False

        Dim objBlock As XMLelement = objHead.Find("request_sync")
        If objBlock Is Nothing Then
            PoSyncLog("Main: Unable to find request_sync XML block", False)
            Return
        End If

        Dim strCallsignOfRequester As String = objBlock.ValueOf("callsign", "")
        Dim strPassword As String = objBlock.ValueOf("password", "")
        Dim strIPAddress As String = objBlock.ValueOf("ip_address", "")
        Dim intIPPort As Integer = Convert.ToInt32(objBlock.ValueOf("ip_port", "0"))
        Dim strLatitude As String = objBlock.ValueOf("latitude", "")
        Dim strLongitude As String = objBlock.ValueOf("longitude", "")
        Dim strNote As String = objBlock.ValueOf("note", "")

        PoSyncLog("Main: Received request to sync from " & strCallsignOfRequester & " IP=" & strIPAddress & " Port=" & intIPPort.ToString &
                  " Latitude=" & strLatitude & " Longitude=" & strLongitude & " Note=" & strNote, False)

        '  First test whether this is already on the list (maybe under a different
        '  name).  A server can easily ID their existance on the server list
        '  under a new name if they change their server callsign.  It identifies
        '  itself with the server callsign rather than the last callsign it
        '  connects to us as.

        Dim strExistingCallsign As String = LookupPoStationByIP(strIPAddress, intIPPort)
        If strExistingCallsign <> "" And strExistingCallsign <> strCallsignOfRequester And enmPoSyncRequestAction = PoSyncRequestAction.Allow Then
            '  It's the same IP and Port but different callsigns.
            '  Use general principle that we believe the last lookup
            '  Delete the whole old entry
            objSQLdatabase.PoSyncRemoveStation(strExistingCallsign)
            '  Delete from our dictionary
            SyncLock objDicPoSyncStationsLock
                If dicPoSyncStations.ContainsKey(strExistingCallsign) Then
                    dicPoSyncStations.Remove(strExistingCallsign)
                End If
            End SyncLock
            '  Flag that we need to communicate with the requester
            blnInitiateSync = True
        End If

        Dim objStation As PoSyncStation = Nothing
        Dim blnStationExists As Boolean = False

        '  On the list?
        SyncLock objDicPoSyncStationsLock
            If dicPoSyncStations.ContainsKey(strCallsignOfRequester) Then
                objStation = dicPoSyncStations(strCallsignOfRequester)
                blnStationExists = True
            End If
        End SyncLock

        If blnStationExists Then

            If strIPAddress <> "" Then objStation.strAddress = strIPAddress
            objStation.intPort = intIPPort
            objStation.strPassword = strPassword
            objStation.strLatitude = strLatitude
            objStation.strLongitude = strLongitude
            If objStation.strNote = "" Then objStation.strNote = strNote

            Dim strData As String = PackPoSyncStation(objStation)
            Dim strError As String = objSQLdatabase.PoSyncUpdateStation(objStation.strCallsign, objStation.blnEnable, strData)
            If strError <> "" Then
                PoSyncLog("Main: Error updating entry for " & objStation.strCallsign & " -- " & strError, False)

                '  Queue a message to the requester notifying them
                '  that we were unable to add their entry
                QueueSyncRequestReply(objStation, False, "Error occurred updating your sync station information on " & PoSyncCallsign(""))

                Return
            End If

            objSQLdatabase.UpdateLastIncoming(strCallsignOfRequester, DateTime.UtcNow)

            '  Queue a message to the requester notifying them
            '  that we have verified their entry
            QueueSyncRequestReply(objStation, True, "Request to synchronize with " & strCallsignOfRequester & " has been granted.  You were already being synced.")
        Else
            If enmPoSyncRequestAction = PoSyncRequestAction.Allow Or blnInitiateSync Then
                '  We allow unserviced requests and the request callsign is new to us
                objStation = New PoSyncStation
                objStation.strCallsign = strCallsignOfRequester
                objStation.strAddress = strIPAddress
                objStation.intPort = intIPPort
                objStation.strPassword = strPassword
                objStation.strLatitude = strLatitude
                objStation.strLongitude = strLongitude
                objStation.strNote = strNote
                objStation.blnEnable = True       '  Post office synchronization is now enabled for them
                Dim strData As String = PackPoSyncStation(objStation)
                Dim strError As String = objSQLdatabase.PoSyncAddStation(objStation.strCallsign, objStation.blnEnable, strData)
                If strError = "" Then
                    PoSyncLog("Add sync station entry for " & objStation.strCallsign & " address " & strIPAddress & ":" & intIPPort.ToString, False)
                Else
                    PoSyncLog("Main: Error adding sync station entry for " & objStation.strCallsign & " -- " & strError, False)
                    Return
                End If

                '  Add them to our session list in memory
                SyncLock objDicPoSyncStationsLock
                    dicPoSyncStations.Add(strCallsignOfRequester, objStation)
                End SyncLock

                objSQLdatabase.UpdateLastIncoming(strCallsignOfRequester, DateTime.UtcNow)

                '  Queue a message to the requester notifying them
                '  that we have added their entry to our master list
                QueueSyncRequestReply(objStation, True, "Request to synchronize with " & strCallsignOfRequester & " has been granted.")
            Else
                '  A request that is off our list and we don't allow
                If Not objStation Is Nothing Then
                    QueueSyncRequestReply(objStation, False, "Request to synchronize with " & strCallsignOfRequester & " from " & PoSyncCallsign("") & " has been denied.")
                Else
                    PoSyncLog("Main: Denied sync request from " & strCallsignOfRequester & " (station not in our sync list)", False)
                End If
                Return
            End If
        End If

    End Sub

    Private Sub QueueSyncRequestReply(ByVal objStation As PoSyncStation, ByVal blnGrant As Boolean, ByVal strMessage As String)

        Dim objXml As New XMLclass

        objXml.BeginRecord(2)
        objXml.BeginBlock("sync_record", "", "")

        objXml.BeginBlock("po_sync", "", "")
        objXml.AddElement("transaction_type", "request_sync_reply")
        objXml.AddElement("timestamp", FormatNetTime())
        objXml.AddElement("originating_station", PoSyncCallsign(""))
        objXml.EndBlock()

        objXml.BeginBlock("request_sync_reply", "", "")
        objXml.AddElement("callsign", strSiteCallsign.Replace("-"c, "_"c))  ' My callsign
        objXml.AddElement("granted", blnGrant.ToString)
        objXml.AddElement("message", strMessage)
        objXml.EndBlock()

        objXml.EndBlock()

        Dim strXml As String = objXml.EndRecord

        Dim strID As String = "RequestSyncReply_" & strSiteCallsign.Replace("-"c, "_"c) & "_" & objSQLdatabase.GetNextTransactionNumber.ToString

        If objSQLdatabase.QueueOutgoingTransaction(objStation.strCallsign, strID, strXml, Nothing) Then

            '  Wake up future scanning to send it because there may not be other
            '  new transactions to send for a while.
            PoScheduleSend(objStation.strCallsign, 2)
            PoSyncLog("Main: Reply to sync request from " & objStation.strCallsign & ": Granted=" & blnGrant.ToString & " Message=" & strMessage, False)

        Else
            PoSyncLog("Main: Error queueing reply to sync request form " & objStation.strCallsign, False)
        End If

    End Sub

    Private Sub ProcessRequestSyncReply(ByVal strTransactionID As String, ByVal objHead As XMLelement)

        Dim objBlock As XMLelement = objHead.Find("request_sync_reply")
        If objBlock Is Nothing Then
            PoSyncLog("Main: Unable to find request_sync_reply XML block", False)
            Return
        End If

        Dim strCallsignSource As String = objBlock.ValueOf("callsign", "")
        Dim blnGranted As Boolean = Convert.ToBoolean(objBlock.ValueOf("granted", ""))
        Dim strMessage As String = objBlock.ValueOf("message", "")

        PoSyncLog("Main: Reply from sync request from " & strCallsignSource & ": Granted=" & blnGranted.ToString & " Message=" & strMessage, False)

        '  Alert the operator to the reply outcome

        If blnGranted Then
            DisplayMessage(strMessage, "Sync request granted by " & strCallsignSource, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
        Else
            DisplayMessage(strMessage, "Sync request denied by " & strCallsignSource, MessageBoxButtons.OK, MessageBoxIcon.Stop, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
        End If

    End Sub

    Public Sub AddMessage(ByVal stcRegisterEntry As RegisterEntry, ByVal stcDestinations() As DestinationEntry,
                          ByVal blnLocal As Boolean, ByVal blnLocalOnly As Boolean, ByVal strMime As String)

        If Not blnPoSyncEnable Then Return

        Dim objXml As New XMLclass

        objXml.BeginRecord(2)
        objXml.BeginBlock("sync_record", "", "")

        objXml.BeginBlock("po_sync", "", "")
        objXml.AddElement("transaction_type", "add_message")
        objXml.AddElement("timestamp", FormatNetTime())
        objXml.AddElement("originating_station", strSiteCallsign.Replace("-"c, "_"c))  ' My callsign
        objXml.EndBlock()

        objXml.BeginBlock("add_message", "", "")

        '  Register entry
        objXml.BeginBlock("register_entry", "", "")
        objXml.AddElement("MessageId", stcRegisterEntry.MessageId)
        objXml.AddElement("Time", stcRegisterEntry.Time)
        objXml.AddElement("Sender", stcRegisterEntry.Sender)
        objXml.AddElement("Source", stcRegisterEntry.Source)
        objXml.AddElement("Precedence", stcRegisterEntry.Precedence)
        objXml.AddElement("Attachment", stcRegisterEntry.Attachment)
        objXml.AddElement("CSize", stcRegisterEntry.CSize)
        objXml.AddElement("Subject", stcRegisterEntry.Subject)
        objXml.AddElement("RMSOriginator", stcRegisterEntry.RMSOriginator)
        objXml.AddElement("RMSDestination", stcRegisterEntry.RMSDestination)
        objXml.EndBlock()

        '  Destinations
        Dim strDestinations As String = ""
        objXml.BeginBlock("destinations", "", "")
        For Each objEntry As DestinationEntry In stcDestinations
            objXml.BeginBlock("destination", "", "")
            objXml.AddElement("MessageId", objEntry.MessageId)
            objXml.AddElement("Priority", objEntry.Priority)
            objXml.AddElement("Destination", objEntry.Destination)
            objXml.AddElement("ForwardedTo", objEntry.ForwardedTo)
            objXml.AddElement("DeliveredVia", CInt(objEntry.DeliveredVia).ToString)
            '  We no longer need this, but send it out for backwards compatibilticy
            objXml.AddElement("SentToCMS", (objEntry.DeliveredVia = MessageDeliveryMethod.CMS).ToString)
            objXml.AddElement("SentViaRadio", (objEntry.DeliveredVia = MessageDeliveryMethod.Radio).ToString)
            objXml.AddElement("SentViaTelnet", (objEntry.DeliveredVia = MessageDeliveryMethod.Telnet Or
                                                objEntry.DeliveredVia = MessageDeliveryMethod.Email).ToString)
            objXml.AddElement("LocalOnly", objEntry.blnLocalOnly.ToString)
            objXml.EndBlock()
            strDestinations &= " " & objEntry.Destination
            If objEntry.ForwardedTo <> "" Then
                strDestinations &= "/" & objEntry.ForwardedTo
            End If
        Next
        objXml.EndBlock()

        '  Misc stuff
        objXml.BeginBlock("misc", "", "")
        objXml.AddElement("Local", blnLocal.ToString)
        objXml.AddElement("LocalOnly", blnLocalOnly.ToString)
        objXml.EndBlock()

        objXml.EndBlock()
        objXml.EndBlock()

        Dim strXml As String = objXml.EndRecord()
        Dim strID As String = "AddMessage_" & stcRegisterEntry.MessageId

        If blnPoSyncTrace Then PoSyncLog("Main: Queueing to send AddMessage " & strID & " Destinations = " & strDestinations, False)

        QueueForStations(strID, strXml, StringToByteArray(strMime), 2)

    End Sub

    Public Sub Delivered(ByVal strMessageId As String, ByVal strDestination As String, ByVal strForwardedTo As String, ByVal enmDeliveredVia As MessageDeliveryMethod)

        If Not blnPoSyncEnable Then Return

        Dim objXml As New XMLclass

        objXml.BeginRecord(2)
        objXml.BeginBlock("sync_record", "", "")

        objXml.BeginBlock("po_sync", "", "")
        objXml.AddElement("transaction_type", "delivered")
        objXml.AddElement("timestamp", FormatNetTime())
        objXml.AddElement("originating_station", PoSyncCallsign(""))  ' My callsign
        objXml.EndBlock()

        objXml.BeginBlock("delivered", "", "")
        objXml.AddElement("MessageId", strMessageId)
        objXml.AddElement("Destination", strDestination)
        objXml.AddElement("ForwardedTo", strForwardedTo)
        objXml.AddElement("DeliveredVia", CInt(enmDeliveredVia).ToString)
        objXml.EndBlock()

        objXml.EndBlock()

        Dim strXml As String = objXml.EndRecord()
        Dim strID As String = "Delivered_" & strMessageId & "_" & strDestination & "_" & strForwardedTo

        QueueForStations(strID, strXml, Nothing, 2)

    End Sub

    Public Sub ReachedRMS(ByVal strMessageId As String, ByVal strRMS As String, ByVal strMPS As String)

        If Not blnPoSyncEnable Then Return

        Dim objXml As New XMLclass

        objXml.BeginRecord(2)
        objXml.BeginBlock("sync_record", "", "")

        objXml.BeginBlock("po_sync", "", "")
        objXml.AddElement("transaction_type", "reached_rms")
        objXml.AddElement("timestamp", FormatNetTime())
        objXml.AddElement("originating_station", PoSyncCallsign(""))  ' My callsign
        objXml.EndBlock()

        objXml.BeginBlock("reached_rms", "", "")
        objXml.AddElement("MessageId", strMessageId)
        objXml.AddElement("RMS", strRMS)
        objXml.AddElement("MPS", strMPS)
        objXml.EndBlock()

        objXml.EndBlock()

        Dim strXml As String = objXml.EndRecord()
        Dim strID As String = "Reached_RMS_" & strMessageId & "_" & strRMS

        If blnPoSyncTrace Then PoSyncLog("Main: Notify peers that message " & strMessageId & " has reached RMS " & strRMS, False)

        QueueForStations(strID, strXml, Nothing, 1)

    End Sub

    '  Broadcast the location of the RMS Relay for the RMS side map

    Public Sub RMSLocation()

        Dim objLatLon As LatitudeLongitude = GridSquareToLatitudeLongitude(strGridSquare)
        Dim strLatitude As String = objLatLon.dblLatitude.ToString("00.00000")
        Dim strLongitude As String = objLatLon.dblLongitude.ToString("000.00000")
        Dim strCallsign As String = PoSyncCallsign("")

        '  Broadcast it to post office servers

        If Not blnPoSyncEnable Then Return

        Dim objXml As New XMLclass

        objXml.BeginRecord(2)
        objXml.BeginBlock("sync_record", "", "")

        objXml.BeginBlock("po_sync", "", "")
        objXml.AddElement("transaction_type", "rms_location")
        objXml.AddElement("timestamp", FormatNetTime())
        objXml.AddElement("originating_station", PoSyncCallsign(""))  ' My callsign
        objXml.EndBlock()

        objXml.BeginBlock("rms_location", "", "")
        objXml.AddElement("RMS", strCallsign)
        objXml.AddElement("latitude", strLatitude)
        objXml.AddElement("longitude", strLongitude)
        objXml.EndBlock()

        objXml.EndBlock()

        Dim strXml As String = objXml.EndRecord()
        Dim strID As String = "RMS_Location_" & strCallsign & "_" & GetNewRandomMid()

        If blnPoSyncTrace Then PoSyncLog("Outgoing: Notify peers that location of " & strCallsign & " is " & strLatitude & ", " & strLongitude, False)

        QueueForStations(strID, strXml, Nothing, 2)

    End Sub

    Public Sub RemoveMessage(ByVal strMessageId As String)

        If Not blnPoSyncEnable Then Return

        Dim objXml As New XMLclass

        objXml.BeginRecord(2)
        objXml.BeginBlock("sync_record", "", "")

        objXml.BeginBlock("po_sync", "", "")
        objXml.AddElement("transaction_type", "remove_message")
        objXml.AddElement("timestamp", FormatNetTime())
        objXml.AddElement("originating_station", PoSyncCallsign(""))  ' My callsign
        objXml.EndBlock()

        objXml.BeginBlock("remove_message", "", "")
        objXml.AddElement("MessageId", strMessageId)
        objXml.EndBlock()

        objXml.EndBlock()

        Dim strXml As String = objXml.EndRecord()
        Dim strID As String = "Remove_" & strMessageId

        QueueForStations(strID, strXml, Nothing, 2)

    End Sub

    '  Copy the IMAP property update to the other servers

    Public Sub ImapPropertyWrite(ByVal strPropertyName As String, ByVal strUser As String, ByVal strItem As String, ByVal strValue As String)

        If Not blnPoSyncEnable Then Return

        Dim objXml As New XMLclass

        objXml.BeginRecord(2)
        objXml.BeginBlock("sync_record", "", "")

        objXml.BeginBlock("po_sync", "", "")
        objXml.AddElement("transaction_type", "imap_property_update")
        objXml.AddElement("timestamp", FormatNetTime())
        objXml.AddElement("originating_station", PoSyncCallsign(""))  ' My callsign
        objXml.EndBlock()

        objXml.BeginBlock("imap_property_update", "", "")
        objXml.AddElement("PropertyName", strPropertyName)
        objXml.AddElement("User", strUser)
        objXml.AddElement("Item", strItem)
        objXml.AddElement("Value", strValue)
        objXml.EndBlock()

        objXml.EndBlock()

        Dim strXml As String = objXml.EndRecord()
        Dim strID As String = "Imap_Update_" & GetNewRandomMid()

        QueueForStations(strID, strXml, Nothing, 2)

    End Sub

    Private Sub QueueForStations(ByVal strTransactionID As String, ByVal strXml As String, ByVal bytMIME As Byte(), Optional ByVal intSyncDelay As Integer = 2)

        If blnPoSyncEnable Then

            SyncLock objDicPoSyncStationsLock
                For Each objStationEntry As KeyValuePair(Of String, PoSyncStation) In dicPoSyncStations
                    QueueForOneStation(objStationEntry.Key, strTransactionID, strXml, bytMIME, intSyncDelay)
                Next
            End SyncLock

        End If

    End Sub

    Private Sub QueueForOneStation(ByVal strCallsign As String, ByVal strTransactionID As String, ByVal strXml As String, ByVal bytMIME As Byte(), Optional ByVal intSyncDelay As Integer = 2)

        Dim objStation As PoSyncStation = Nothing

        SyncLock objDicPoSyncStationsLock
            If dicPoSyncStations.ContainsKey(strCallsign) Then
                objStation = dicPoSyncStations(strCallsign)
            Else
                Return
            End If
        End SyncLock

        If objStation.blnEnable Then

            '  If we already have a record of having sent it then don't try
            '  to queue it again.

            If Not objSQLdatabase.PoSyncKnownTransaction(strCallsign, strTransactionID) Then
                If blnPoSyncTrace Then PoSyncLog("Main: Queue outgoing message for " & objStation.strCallsign & "  " & strTransactionID, False)
                If Not objSQLdatabase.QueueOutgoingTransaction(objStation.strCallsign, strTransactionID, strXml, bytMIME) Then
                    PoSyncLog("Main: Error queueing outgoing message for " & objStation.strCallsign & "  " & strTransactionID, False)
                End If
                PoScheduleSend(strCallsign, intSyncDelay)
            End If

        End If

    End Sub

    Public Function TestConnection(ByVal objStation As PoSyncStation) As String

        '  Return empty string if successful

        '  First, make sure there isn't already an outgoing session active
        If Not IsNothing(objStation.thrOutgoingThread) Then
            Return "Cannot test now. An outgoing connection is active."
        End If

        '  Create an outgoing spec with a special action
        Dim objInfo As New PoSyncOutgoingInfo
        objInfo.objPoStation = objStation
        objInfo.enmAction = PoOutgoingActionStates.TestConnection

        PoSyncLog("Main: Starting to test connection from " & PoSyncCallsign("") & " to " & objStation.strCallsign, False)

        '  Create and start an instance of the outgoing session.
        '  When it finishes the objStation.blnOutgoingSuccessful flag will
        '  tell the outcome of the test.

        Dim objOutSession As New PostOfficeSyncOutgoing(objStation, objInfo.enmAction)

        '  Wait for the session to finish
        Do Until objOutSession.Finished Or blnMainClosing
            Thread.Sleep(100)
        Loop

        '  Have the results
        If objOutSession.Successful Then
            objSQLdatabase.PoSyncSuccess(objStation.strCallsign)
            objUsageStats.CountConnectionPoSyncOutgoing()
            Return ""
        Else
            objSQLdatabase.PoSyncFailed(objStation.strCallsign)
            Return objOutSession.FinalResult()
        End If

    End Function

    '  Periodically go through our post office database and
    '  delete entries that have expired.  Nothing keeps us
    '  from doing it more than once in parallel since
    '  they cannot create active conflicting transactions.

    Public Sub ExpirePostOfficeEntries()

        PoSyncLog("Main: Deleting expired entries", False)

        Try

            '  First our local entries that were never successfully
            '  synced to another server
            objSQLdatabase.ExpireOurEntries()

            '  And the ones that were sent to other known servers
            '  that have not provided confirmation of receipt.
            SyncLock objDicPoSyncStationsLock
                For Each objStationEntry As KeyValuePair(Of String, PoSyncStation) In dicPoSyncStations
                    objSQLdatabase.ExpireServerEntries(objStationEntry.Key)
                Next
            End SyncLock

        Catch
            Exception("[ExpirePostOfficeEntries] Exception: " & Err.Description, False)
            PoSyncLog("Main: ExpirePostOfficeEntries exception: " & Err.Description, False)
        End Try

        PoSyncLog("Main: Finished deleting expired entries", False)

    End Sub

    Public Function ProcessDataBlock(ByVal strConnectingCallsign As String, ByVal strClientIP As String,
                                     ByVal strTransactionID As String, ByVal bytDataBlock As Byte(),
                                     ByVal intLengthPacket As Integer, ByVal intLengthXml As Integer,
                                     ByVal intLengthMIME As Integer, ByVal blnCompressed As Boolean) As String

        '  Validate lengths
        Dim lngDeclaredLength As Long = CLng(intLengthXml) + CLng(intLengthMIME)
        If intLengthXml < 0 OrElse intLengthMIME < 0 OrElse lngDeclaredLength > intMaxIncomingTransactionSize Then

            PoSyncLog("Incoming: Invalid declared transaction data length for " & strTransactionID &
                      " (Xml=" & intLengthXml.ToString & ", MIME=" & intLengthMIME.ToString & ")", False)

            Return "ERROR Invalid transaction data lengths"

        End If

        '  If the transaction's Xml and MIME are compressed in the delivered packet then pull out
        '  the block that contains them and decompress

        If blnCompressed Then

            If bytDataBlock Is Nothing OrElse bytDataBlock.Length < 4 Then

                PoSyncLog("Incoming: Compressed transaction " & strTransactionID & " does not contain a valid size header", False)

                Return "ERROR Invalid compressed transaction length"

            End If

            Dim lngEmbeddedLength As Long = CLng(bytDataBlock(0)) Or
                                            (CLng(bytDataBlock(1)) << 8) Or
                                            (CLng(bytDataBlock(2)) << 16) Or
                                            (CLng(bytDataBlock(3)) << 24)

            If lngEmbeddedLength <> lngDeclaredLength OrElse lngEmbeddedLength > intMaxIncomingTransactionSize Then

                PoSyncLog("Incoming: Compressed transaction length mismatch for " & strTransactionID &
                          " (Declared=" & lngDeclaredLength.ToString & ", Embedded=" & lngEmbeddedLength.ToString & ")", False)

                Return "ERROR Invalid compressed transaction length"

            End If

            Dim bytUncompressed As Byte() = Nothing
            Const intCompationCodeUnSpecified As Integer = 0
            If Compression.Decode(bytDataBlock, bytUncompressed, False, CInt(lngDeclaredLength)) <= intCompationCodeUnSpecified Then

                PoSyncLog("Incoming: Error decompressing transaction " & strTransactionID, False)

                Return "ERROR Error decompressing transaction"

            End If

            bytDataBlock = bytUncompressed

        End If

        If lngDeclaredLength > bytDataBlock.Length Then

            PoSyncLog("Incoming: Invalid transaction data lengths for " & strTransactionID &
                      " (Xml=" & intLengthXml.ToString & ", MIME=" & intLengthMIME.ToString &
                      ", Received=" & bytDataBlock.Length.ToString & ")", False)

            Return "ERROR Invalid transaction data lengths"

        End If

        '  Break the transaction into the Xml and MIME parts

        Dim bytMIME() As Byte
        Dim bytXml() As Byte

        If intLengthMIME > 0 Then

            ReDim bytXml(intLengthXml - 1)
            Dim intPos As Integer = 0
            For I As Integer = 0 To intLengthXml - 1
                bytXml(I) = bytDataBlock(intPos)
                intPos += 1
            Next

            ReDim bytMIME(intLengthMIME - 1)
            For I As Integer = 0 To intLengthMIME - 1
                bytMIME(I) = bytDataBlock(intPos)
                intPos += 1
            Next

        Else

            bytXml = bytDataBlock

        End If

        '  If we know the caller by a different Callsign than what they reported (because of new experimental
        '  techniques) then find it now.  Its entry name will be their server id and we look it up by
        '  what we know to be their actual outgoing final IP address.  Using the last one we received
        '  from them has next to 0 chance of failing.

        strConnectingCallsign = LookupPoSyncCallsign(strConnectingCallsign, strClientIP)

        If objSQLdatabase.PoSyncQueueIncomingTransaction(strConnectingCallsign, strTransactionID, strClientIP, GetString(bytXml, 0, -1), bytMIME) Then
            If blnPoSyncTrace Then PoSyncLog("Incoming: Queued received transaction for processing " & strTransactionID, False)

            '  Mark this as the last transaction that this receiver processed
            '  This prevents an echo since the station won't know that it
            '  has produced it when the echo comes back.

            SyncLock objDicPoSyncStationsLock
                If dicPoSyncStations.ContainsKey(strConnectingCallsign) Then
                    objSQLdatabase.PoSyncSentTransaction(strConnectingCallsign, strTransactionID)
                End If
            End SyncLock

            Return "OK"

        Else
            PoSyncLog("Incoming: Error queueing transaction for processing " & strTransactionID, False)
            Return "ERROR Error queueing transaction for processing"
        End If

    End Function

End Class
