Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Threading
Imports Microsoft.VisualBasic
Imports System.Timers
Imports nsoftware.IPWorks
Imports RMS_Relay.Globals
Imports WinlinkInterop
Imports WinlinkMQTT

''' <summary>
''' Runs one outbound TCP link from the relay to a co-located mail server over an IPWorks Ipport,
''' passing received bytes to an HFConnection protocol object and sending its output back out.
''' Connect opens the socket synchronously and moves the state from Connecting to Connected or
''' LinkFailed. Bytes arrive on the socket's event thread and are queued; a 100 ms input timer
''' drains them into ProcessReceivedData. Poll counts calls, running HalfSecondEvent on every fifth
''' and OneSecondEvent on every tenth, so its timing holds only if the owner calls it at a steady
''' rate. Disconnect, Abort and Close settle the final ELinkStates value and release the socket, and
''' Close(True) also stops the input timer for good.
''' </summary>
Public Class TelnetInterface

    ''' <summary>
    ''' Seconds left before a pending connect is abandoned. OneSecondEvent counts it down, and 0
    ''' means no connect is being timed.
    ''' </summary>
    Dim intConnectTimer As Integer
    ''' <summary>
    ''' Set to zero when a connect starts and whenever data is sent or received.
    ''' </summary>
    Dim intActivityTimer As Integer
    ''' <summary>
    ''' Running total of bytes handed to the socket since the last successful Connect.
    ''' </summary>
    Dim intBytesSentCount As Integer
    Dim intPeakBPM As Integer
    Dim intTotalSessionBytes As Integer
    Dim intPactorLevel As Integer = 3
    Dim strRemoteCallsign As String
    ''' <summary>
    ''' Callsign last built by SetStationCallsign; Connect passes it to HFConnection as our own
    ''' callsign.
    ''' </summary>
    Dim strLastCallsign As String = ""
    Dim strTelemetryConnectionAttemptID As String = ""
    Dim strTelemetryRouteDecisionID As String = ""
    ''' <summary>
    ''' After a forced disconnect, OneSecondEvent reads this to choose between Disconnected and
    ''' LinkFailed. Connect clears it.
    ''' </summary>
    Dim blnNormalDisconnect As Boolean
    Dim blnDisconnectProcessed As Boolean
    ''' <summary>
    ''' When True and more than 12 seconds have passed since dttStartDisconnect, OneSecondEvent
    ''' forces the link down.
    ''' </summary>
    Dim blnPendingDisconnect As Boolean
    Dim blnRadioNetworkConnection As Boolean
    ''' <summary>
    ''' Stays False until Connect succeeds, so both timer events do nothing before a live link
    ''' exists.
    ''' </summary>
    Dim blnFinishedInitialization As Boolean = False
    Dim WithEvents objIPPortData As Ipport
    Dim WithEvents tmrStart As Timers.Timer
    Dim objTelnetSession As TelnetSession
    Dim objTelnetCmsSession As TelnetCmsSession
    Dim objTelnetConnection As HFConnection
    Dim objCoLocatedRMS As Globals.clsCoLocatedRMS

    ''' <summary>
    ''' OnDataIn enqueues on the Ipport event thread and OnInputTimer dequeues on a timer thread, so
    ''' the queue is synchronized. It starts with room for 32000 entries and a growth factor of 2.
    ''' </summary>
    Dim queDataInput As Queue = Queue.Synchronized(New Queue(32000, 2))
    ''' <summary>
    ''' Set to Nothing under objInputTimerLock when closing. The Interlocked flag
    ''' intInputTimerClosing then stops OnInputTimer from restarting it.
    ''' </summary>
    Private tmrInput As Timers.Timer
    Private ReadOnly objInputTimerLock As New Object
    Private intInputTimerClosing As Integer

    Dim dttStartDisconnect As DateTime
    ''' <summary>
    ''' Defaults to ConnectFail, so SuccessfulConnection reports failure until a result is read from
    ''' HFConnection.
    ''' </summary>
    Dim enmConnectionResult As HFSession.ConnectionResult = HFSession.ConnectionResult.ConnectFail
    Dim enmState As ELinkStates = ELinkStates.Undefined

    'this is to start a connection after establishing 
    Public Sub New(ByVal objParent As TelnetSession, ByVal objCmsParent As TelnetCmsSession, ByVal blnRadioNetworkConnectionArg As Boolean)
        ' Connect updates objParent's display if it is given, otherwise objCmsParent's, so at
        ' least one of them must be non-null.
        objTelnetSession = objParent
        objTelnetCmsSession = objCmsParent
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg

        enmState = ELinkStates.Initialized
        blnFinishedInitialization = False

        ' Created but not enabled here. When enabled, its Elapsed handler Start stops it and calls
        ' Connect on a timer thread.
        Me.tmrStart = New Timers.Timer
        Me.tmrStart.AutoReset = True
        Me.tmrStart.Interval = 1

        ' The input timer is one-shot; OnInputTimer restarts it after draining, so two drains
        ' never overlap.
        Me.tmrInput = New Timers.Timer
        AddHandler Me.tmrInput.Elapsed, AddressOf OnInputTimer
        Me.tmrInput.AutoReset = False
        Me.tmrInput.Interval = 100

        ' Enabled at construction, so the queue is polled from now until Close(True).
        Me.tmrInput.Enabled = True

    End Sub

    Public Function SetStationCallsign(ByVal blnBase As Boolean) As String
        ' A radio-network link that is not the base gets its own callsign. Below 7 characters the
        ' suffix is "-R" (K1ABC gives K1ABC-R); at 7 or more it is a bare "R", keeping the hyphen
        ' out of long callsigns.
        If blnRadioNetworkConnection And blnBase = False Then
            If strSiteCallsign.Length < 7 Then
                strLastCallsign = strSiteCallsign + "-R"
            Else
                strLastCallsign = strSiteCallsign + "R"
            End If
        Else
            strLastCallsign = strSiteCallsign
        End If
        Return strLastCallsign
    End Function

    ' Get the state of the link
    Public Function GetLinkState() As ELinkStates
        Return enmState
    End Function

    ' Abort the connection
    Public Sub Abort()
        ' do the dirty work in despicably stages

        ' step 1. If in connected state wait for it to disconnect? And execute step 2
        If (enmState <> ELinkStates.Connected) Then
            ' In any state other than Connected, only the resources are released, and the current
            ' state is left as it is.
            Me.Close()
            Return
        End If

        ' If we get here we have to turf out the other end
        RoutingLog("Sending abort command to TelnetInterface.  New state = LinkFailed", False)
        ' Setting LinkFailed first makes Close's Connected test false, so Close skips
        ' DisconnectImmediate and drops the socket through its own Ipport disconnect.
        enmState = ELinkStates.LinkFailed

        ' Step 2. tidy upd the data structures and slink back into a corner.
        Me.Close()
    End Sub

    ' Close any dangling resources, and clean up the session
    Public Function Close(Optional ByVal blnFinalClose As Boolean = False) As Boolean
        ' Per-instance static flag: a re-entrant call made during cleanup returns True at once,
        ' without touching the socket again.
        Static blnCloseInProgress As Boolean
        ' Only a final close stops the input timer; ordinary closes leave it running so queued
        ' input keeps draining.
        If blnFinalClose Then
            CloseInputTimer()
        End If

        If blnCloseInProgress Then
            Close = True
        Else
            blnCloseInProgress = True
            If enmState = ELinkStates.Connected Then
                DisconnectImmediate()
            End If

            If objIPPortData IsNot Nothing Then
                If objIPPortData.Connected Then
                    objIPPortData.Disconnect()
                End If
                Try
                    objIPPortData.Dispose()
                Catch
                End Try
            End If
            ' The reference is dropped even when the socket was not connected, so a later
            ' DataToSend reports the link as closed.
            objIPPortData = Nothing

            blnCloseInProgress = False
            Close = True
        End If
    End Function
    Private Sub CloseInputTimer()
        ' The flag is raised before the swap, so a handler already running sees it and does not
        ' restart the timer.
        Interlocked.Exchange(intInputTimerClosing, 1)

        Dim objTmr As Timers.Timer = Nothing
        ' Swapping under the lock lets only one caller take the timer and dispose it.
        SyncLock objInputTimerLock
            If tmrInput IsNot Nothing Then
                objTmr = tmrInput
                tmrInput = Nothing
            End If
        End SyncLock

        If objTmr IsNot Nothing Then
            ' Errors from removing the handler or disposing the timer are swallowed so teardown
            ' always finishes.
            Try
                RemoveHandler objTmr.Elapsed, AddressOf OnInputTimer
            Catch
            End Try
            Try
                objTmr.Dispose()
            Catch
            End Try
        End If
    End Sub

    Public Sub SetRMS(ByVal objRMS As Globals.clsCoLocatedRMS)
        objCoLocatedRMS = objRMS
    End Sub

    Public Function BeginTelemetryAttempt(ByVal strRouteDecisionID As String) As String
        ' Each attempt gets a fresh 32-hex-digit ID ("N" format has no hyphens). A Nothing route
        ' ID is stored as an empty string.
        strTelemetryConnectionAttemptID = Guid.NewGuid().ToString("N")
        strTelemetryRouteDecisionID = If(strRouteDecisionID, "")
        Return strTelemetryConnectionAttemptID
    End Function

    Public Function TelemetryConnectionAttemptID() As String
        Return strTelemetryConnectionAttemptID
    End Function

    Public Function TelemetryRouteDecisionID() As String
        Return strTelemetryRouteDecisionID
    End Function

    ' Connect
    Public Function Connect() As Boolean
        ' Needs SetRMS to have been called first, because the address, port and remote callsign
        ' all come from objCoLocatedRMS.
        queTelnetDisplay.Enqueue("*** Telnet connecting to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & "(" & objCoLocatedRMS.intPort.ToString & ")")
        RoutingLog("Telnet connecting to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & "(" & objCoLocatedRMS.intPort.ToString & ")", False)
        If objTelnetSession IsNot Nothing Then
            objTelnetSession.UpdateSessionDisplay()
        Else
            objTelnetCmsSession.UpdateSessionDisplay()
        End If

        ' Cleared so that flags and results from an earlier attempt don't carry over.
        blnNormalDisconnect = False
        blnDisconnectProcessed = False

        enmConnectionResult = HFSession.ConnectionResult.ConnectFail
        intActivityTimer = 0

        ' A 60-second connect allowance, counted down once per second by OneSecondEvent.
        intConnectTimer = 60

        enmState = ELinkStates.Connecting

        ' The protocol object is created before the socket opens, so the first OnDataIn already
        ' has a handler in ProcessReceivedData.
        objTelnetConnection = New HFConnection(Me, blnRadioNetworkConnection)

        SetStationCallsign(False)
        objTelnetConnection.SetOurCallsign(strLastCallsign)
        objTelnetConnection.SetCallsign(objCoLocatedRMS.strCallsign)

        objIPPortData = New Ipport

        Try
            With objIPPortData
                ' With a nonzero Timeout, Connect blocks for up to 10 seconds and throws on
                ' failure, which sends control to the Catch below.
                .Config("AbsoluteTimeout=True")
                .Timeout = 10 ' set a timeout for the connection (seconds)
                .Linger = True
                .KeepAlive = True
                ' AcceptData must be True for OnDataIn to fire.
                .AcceptData = True
                .Connect(objCoLocatedRMS.strIPAddress, objCoLocatedRMS.intPort)
            End With
        Catch
            queTelnetDisplay.Enqueue("")
            queTelnetDisplay.Enqueue("*** Unable to connect to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & " (" & objCoLocatedRMS.intPort.ToString & ")")
            objMessageTrace.TraceEvent("", "TelnetSendFail", ("Unable to connect to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & " (" & objCoLocatedRMS.intPort.ToString & ")"), "", "", "", "", "", 0, 0)
            If objTelnetSession IsNot Nothing Then
                objTelnetSession.UpdateSessionDisplay()
            Else
                objTelnetCmsSession.UpdateSessionDisplay()
            End If
            RoutingLog("Telnet unable to connect to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & " (" & objCoLocatedRMS.intPort.ToString & ")", False)
            ' On failure the protocol object is closed and discarded, the state becomes LinkFailed
            ' and the function returns False.
            objTelnetConnection.Close()
            objTelnetConnection = Nothing
            Try
                objIPPortData.Dispose()
            Catch
            End Try
            objIPPortData = Nothing

            enmState = ELinkStates.LinkFailed

            Connect = False
            Exit Function
        End Try

        strRemoteCallsign = objCoLocatedRMS.strCallsign
        RoutingLog("Telnet successfully connected to " & strRemoteCallsign, False)
        EventLog("", "TelnetSendConnect", "Connect to " & objCoLocatedRMS.strCallsign & " at " & objCoLocatedRMS.strIPAddress & " (" & objCoLocatedRMS.intPort.ToString & ")", "", "", "", "", "", 0, 0)
        queTelnetDisplay.Enqueue("*** Successfully connected to " & strRemoteCallsign)
        If objTelnetSession IsNot Nothing Then
            objTelnetSession.UpdateSessionDisplay()
        Else
            objTelnetCmsSession.UpdateSessionDisplay()
        End If
        enmState = ELinkStates.Connected

        ' We are connected
        intConnectTimer = 0
        intActivityTimer = 0
        intBytesSentCount = 0
        ' Turns on the half-second and one-second checks now that the link is live.
        blnFinishedInitialization = True

        Connect = True

    End Function

    Public Sub DataToSend(ByVal strData As String)
        DataToSend(GetBytes(strData))
    End Sub

    Public Sub DataToSend(ByVal bytData() As Byte)
        ' A closed or never-opened socket logs an exception and drops the data instead of
        ' throwing.
        If objIPPortData Is Nothing OrElse Not objIPPortData.Connected Then
            Exception("[TelnetInterface.DataToSend] - Telnet connection is closed", False)
            Exit Sub
        End If

        ' reset the timer
        intActivityTimer = 0

        Try
            ' An empty array does nothing and does not count toward intBytesSentCount.
            If bytData.Length > 0 Then
                ' Assigning DataToSendB is what sends the bytes on the Ipport.
                objIPPortData.DataToSendB = bytData
                If Not blnSuppressEcho Then
                    UserSessionLog("Out: " & GetString(bytData, 0, -1))
                End If

                intBytesSentCount += bytData.Length
            End If
        Catch
            Exception("[TelnetInterface.DataToSend] - " & Err.Description, False)
        End Try

    End Sub

    ' Disconnect - this means go through the polite disconnect proc the protocol requires
    Public Sub Disconnect()
        If Not IsNothing(objTelnetConnection) Then
            ' The result is read before HFConnection is closed. With no HFConnection, the earlier
            ' value stays (ConnectFail after Connect).
            enmConnectionResult = objTelnetConnection.SuccessfulConnection()
        End If

        ' Only a Connect result from the protocol gives Disconnected; any other result gives
        ' LinkFailed.
        If enmConnectionResult = HFSession.ConnectionResult.Connect Then
            enmState = ELinkStates.Disconnected
        Else
            enmState = ELinkStates.LinkFailed
        End If

        ' close this one down.
        If objTelnetConnection IsNot Nothing Then
            ' The disconnect timer is cancelled before Close so it cannot fire on a closed
            ' protocol object.
            objTelnetConnection.CancelDisconnectTimer()
            objTelnetConnection.Close()
            objTelnetConnection = Nothing
        End If
        ' Cleanup the connection
        DisconnectImmediate()
    End Sub

    ' This DC's immediately - Telnet has no DM/DC sort of protocol
    Private Sub DisconnectImmediate()
        ' Nothing is done unless an RMS has been set with SetRMS.
        If objCoLocatedRMS IsNot Nothing Then
            RoutingLog("Telnet disconnecting from " & objCoLocatedRMS.strCallsign, False)
            If objIPPortData IsNot Nothing Then
                ' The socket is disposed and released only while it is still connected; otherwise
                ' the object is left for Close to drop.
                If objIPPortData.Connected Then
                    objIPPortData.Disconnect()
                    Try
                        objIPPortData.Dispose()
                    Catch
                    End Try
                    objIPPortData = Nothing
                End If
            End If
        End If
    End Sub

    ' Events
    ' incoming data

    Private Sub OnDataIn(ByVal s As System.Object, ByVal e As nsoftware.IPWorks.IpportDataInEventArgs) Handles objIPPortData.OnDataIn
        ' Runs on the IPWorks event thread and only queues the bytes; protocol handling happens
        ' later on the input timer thread.
        queDataInput.Enqueue(e.TextB)
        intActivityTimer = 0
    End Sub

    ' The other relay closed the link (a refused login, or its end of the session): the link ends
    ' as Disconnect ends it, so the owner sees Disconnected or LinkFailed.
    Private Sub OnDisconnected(ByVal s As System.Object, ByVal e As nsoftware.IPWorks.IpportDisconnectedEventArgs) Handles objIPPortData.OnDisconnected
        If enmState = ELinkStates.Connected Then Disconnect()
    End Sub

    Private Sub OnInputTimer(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Dim objTmr As Timers.Timer = Nothing
        SyncLock objInputTimerLock
            ' Under the lock, exit if closing has started or the timer is gone; otherwise take a
            ' local reference to use outside the lock.
            If Interlocked.CompareExchange(intInputTimerClosing, 0, 0) <> 0 Then Exit Sub
            If tmrInput Is Nothing Then Exit Sub
            objTmr = tmrInput
        End SyncLock

        Try
            objTmr.Stop()
        Catch
        End Try

        ' Keeps draining until the queue is empty, including chunks that arrive during the drain.
        Try
            While queDataInput.Count > 0
                Call ProcessReceivedData(CType(queDataInput.Dequeue, Byte()))
            End While
        Finally
            SyncLock objInputTimerLock
                ' Restarts only if no close has begun and the timer has not been swapped out, so a
                ' closed interface never polls again.
                If Interlocked.CompareExchange(intInputTimerClosing, 0, 0) = 0 Then
                    If tmrInput Is objTmr Then
                        objTmr.Start()
                    End If
                End If
            End SyncLock
        End Try
    End Sub

    ' Process data that has arrived at the sevice
    Private Sub ProcessReceivedData(ByVal bytData() As Byte)
        ' Input that arrives while no HFConnection exists, before Connect or after Disconnect, is
        ' logged and dropped.
        If Not objTelnetConnection Is Nothing Then
            objTelnetConnection.ChannelInput(bytData)
            If Not blnSuppressEcho Then
                UserSessionLog("In:  " & GetString(bytData, 0, -1))
            End If
        Else
            UserSessionLog("[ProcessReceivedData] -- objTelnetConnection is null")
        End If
    End Sub

    ' Timer

    Public Sub Poll()
        ' Per-instance static counter. Call 5 runs HalfSecondEvent; call 10 runs both events and
        ' resets the count to 0.
        Static intCounter As Integer
        intCounter += 1
        If intCounter Mod 5 = 0 Then
            'Run the half second timer event
            HalfSecondEvent()
        End If
        If intCounter >= 10 Then
            intCounter = 0

            'Run the one second timer event
            OneSecondEvent()
        End If
    End Sub

    Private Sub HalfSecondEvent()
        If blnFinishedInitialization Then
            'Check if RMS Relay is shutting down
            If blnMainClosing = True Then
                RoutingLog("Aborting telnet sending session because RMS Relay is being closed", False)
                ' Only sets the state. The owner sees LinkFailed through GetLinkState and does the
                ' teardown itself.
                enmState = ELinkStates.LinkFailed
            End If
        End If
    End Sub

    Private Sub OneSecondEvent()
        If blnFinishedInitialization Then

            If intConnectTimer > 0 Then
                ' We are still trying to connect
                intConnectTimer -= 1
                ' Once the count reaches zero, the socket is dropped and the link marked failed.
                If intConnectTimer <= 0 Then
                    intConnectTimer = 0
                    queTelnetDisplay.Enqueue("*** Telnet connection timeout")
                    RoutingLog("Telnet connection timeout", False)
                    DisconnectImmediate()
                    enmState = ELinkStates.LinkFailed
                End If
            Else
                ' We are disconnected - check secondary timers
                If blnPendingDisconnect And Now.Subtract(dttStartDisconnect).TotalSeconds > 12 Then
                    ' Looks like the Packet Disconnect failed, so just shut it down quickly
                    RoutingLog("Telnet timeout while waiting for disconnect acknowledgement, so doing immediate disconnect", False)
                    DisconnectImmediate()
                    ' Blocks the Poll caller for half a second before the final state is chosen.
                    Thread.Sleep(500)
                    If blnNormalDisconnect Then
                        If Not IsNothing(objTelnetConnection) Then
                            enmConnectionResult = objTelnetConnection.SuccessfulConnection()
                        End If
                        enmState = ELinkStates.Disconnected
                    Else
                        enmState = ELinkStates.LinkFailed
                    End If
                End If

            End If
        End If

    End Sub

    'Super routine to set the radio network connection flag prior to a connection being established
    Public Sub SetRadioNetworkConnection(ByVal blnRadioNetworkConnectionArg As Boolean)
        ' Affects only later calls: SetStationCallsign and the HFConnection that Connect creates.
        blnRadioNetworkConnection = blnRadioNetworkConnectionArg
    End Sub

    Public Overloads Function SuccessfulConnection() As HFSession.ConnectionResult
        Return enmConnectionResult
    End Function

    Private Sub Start() Handles tmrStart.Elapsed
        Try
            ' The timer auto-resets, so it is stopped first to make Connect run only once.
            tmrStart.Stop()
        Catch
        End Try

        Connect()

    End Sub

End Class
