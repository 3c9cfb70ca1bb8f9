Option Compare Text

Public Class TelnetSession

    Private objTelnetInterface As TelnetInterface
    Private arySelectedMBOs() As String
    Private lstPendingRMS As List(Of PendingRMSEntry)               '  A temporary session list of pending RMS connections for outgoing messages
    ''' <summary>
    ''' Counted down once per tick after BeginShutdown sets it; the window closes when it reaches
    ''' zero.
    ''' </summary>
    Private intShutdownTicks As Integer = 0                         '  Number of ticks before shutting down the session
    Private intStartupInitializationTicks As Integer = 3            '  Number of ticks before starting intialization
    Private intConnectionCount As Integer = 0                       '  Number of consecutive connection attempts to the same RMS
    ''' <summary>
    ''' Attempts across all RMSs in this session, capped at 5.
    ''' </summary>
    Private intTotalConnectionTries As Integer = 0
    Private intSuccessfulConnections As Integer = 0
    Private intMessageCheckCycleCount As Integer = 0
    Private strConnectionCallsign As String = ""
    Private strRMSCallsign As String = ""
    Private blnStarted As Boolean                       '  True if the start sequence has been initiated
    Private blnInitializedRMSlist As Boolean = False
    Private blnShutdown As Boolean = False
    Private blnManualStop As Boolean = False
    Private blnLinkFailed As Boolean = False
    Private blnRadioNetworkConnection As Boolean
    Private blnConnected As Boolean = False
    Private blnDisplayedRMSlist As Boolean = False                  '  Flag indicating that RMS pending list was displayed
    Private blnCheckIncomingMail As Boolean = False                 '  Flag indicating that incoming mail from the CMS should be rechecked
    ''' <summary>
    ''' True when the next call delivers radio network messages to an RMS. False when the call goes
    ''' through an RMS to a CMS.
    ''' </summary>
    Private blnNextCallHybrid As Boolean = False                    '  Flag indicating that the RMS calkl in i ts the RMS side of a Hybrid Network connection
    Private blnDisplayedRelayingToCMS As Boolean = False            '  Flag indicating the telnet session is relaying messages to a CMS
    Private blnDisplayedCheckingForIncoming As Boolean = False      '  Flag indicating the telnet session is checking a CMS for incoming mail
    Private dttSessionStartTime As Date
    Private enmTelnetSessionType As TelnetSessionType

    Public Sub New(enmType As TelnetSessionType)
        Me.enmTelnetSessionType = enmType
        If enmType = TelnetSessionType.AutomaticRadioNetwork Or enmType = TelnetSessionType.ManualRadioNetwork Then
            blnRadioNetworkConnection = True
        Else
            blnRadioNetworkConnection = False
        End If

        ' Incoming mail is checked only when enabled and not uploading through the Internet. CMS
        ' forwarding and manual forwarding sessions always check; other types only when
        ' NeedPactorCmsMailCheck returns true.
        If blnEnableIncomingMailCheck And Not UploadThroughInternet() Then
            '  If we should check for incoming when sending outgoing messages
            If enmType = TelnetSessionType.AutomaticCMSForward Or enmType = TelnetSessionType.ManualForward Then
                blnCheckIncomingMail = True
            ElseIf NeedPactorCmsMailCheck() Then
                blnCheckIncomingMail = True
            End If
        End If

        InitializeComponent()
    End Sub

    Private Sub TelnetSession_Load_1(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Top = objINIFile.GetInteger("Telnet Progress Display", "Top", 100)
        Me.Left = objINIFile.GetInteger("Telnet Progress Display", "Left", 100)
        Me.Width = objINIFile.GetInteger("Telnet Progress Display", "Width", 640)
        Me.Height = objINIFile.GetInteger("Telnet Progress Display", "Height", 400)
        ' Clamp the stored bounds so the window opens on screen at a usable size. A width or
        ' height under 100 becomes 400, not 100.
        If Me.Top < 0 Then Me.Top = 0
        If Me.Left < 0 Then Me.Left = 0
        If Me.Width < 100 Then Me.Width = 400
        If Me.Height < 100 Then Me.Height = 400
        mnuStop.Visible = False
        Me.Cursor = Cursors.WaitCursor
        txtTelnetProgress.AppendText("---  RMS Relay Telnet message session  ---" & vbCrLf & vbCrLf)
        txtTelnetProgress.AppendText("***  Initializing" & vbCrLf)
        dttSessionStartTime = Date.UtcNow
        blnManualStop = False
        If blnRadioNetworkConnection Then
            RoutingLog("--- Starting Telnet session ---", False)
            EventLog("", "TelnetSendSession", "Starting Telnet sending session", "", "", "", "", "", 0, 0)
        End If
        objTelnetInterface = New TelnetInterface(Me, Nothing, blnRadioNetworkConnection)
    End Sub

    '  Process the timer tick event
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        ' Guards against a tick starting while another is still running. Every exit from this
        ' routine must clear it, or no later tick is ever processed. The Catch falls through to
        ' the reset at the end, so an exception does not leave it set.
        Static blnProcessing As Boolean = False
        Static enmLastLinkState As ELinkStates
        Dim strRMS As String
        Dim strTask As String = ""
        Dim enmLinkState As ELinkStates
        Dim blnCanConnect As Boolean
        Dim enmResult As HFSession.ConnectionResult

        If blnShutdown Or blnProcessing Then Exit Sub
        blnProcessing = True

        '  Stop processing if we are waiting to initialize
        intStartupInitializationTicks -= 1
        ' The first two ticks are skipped and processing begins on the third. The counter keeps
        ' falling after that, so this never delays again.
        If intStartupInitializationTicks > 0 Then
            blnProcessing = False
            Exit Sub
        End If

        '  Check the shutdown flag
        If intShutdownTicks > 0 Then
            intShutdownTicks -= 1
            If intShutdownTicks = 0 Then
                blnShutdown = True
                Me.Close()
            End If
            blnProcessing = False
            Exit Sub
        End If

        Try

            '  Perform any required StartUp tasks
            If Not blnStarted Then
                blnStarted = True
                SessionLog("")    '  Start a new Telnet session log
                '  Determine our next call
                If enmTelnetSessionType = TelnetSessionType.AutomaticCMSForward Then
                    strTask = "Calling BestRMStoCMS"
                    '  Select the next RMS to use for connecting to a CMS
                    '  We are requesting to select an RMS that is not "Busy"
                    '  I f no such RMS is available, the best "Busy" call will be returned
                    Dim objRoute As RouteHop = BestRMStoCMS(True)
                    strTask = "Returned from BestRMStoCMS"
                    ' An empty destination means no RMS was found, and a start delay over 30 is
                    ' treated the same way.
                    If objRoute.m_strDest = "" Or objRoute.m_dblStartDelay > 30 Then
                        txtTelnetProgress.AppendText("*** There is no avaiable RMS to use to connect to a CMS" & vbCrLf)
                        BeginShutdown()
                        blnProcessing = False
                        Exit Sub
                    End If
                    strRMS = objRoute.m_strDest
                    blnNextCallHybrid = False
                End If
                If strRMSCallsign <> strRMS Then
                    strRMSCallsign = strRMS
                End If
                blnInitializedRMSlist = False
                strTask = "Allocate objTelnetInterface"
            End If

            ' Copy entries from the queues to the display
strTask = "ref queTelnetDisplay"
            UpdateSessionDisplay()

            '  Process updates to the 3 interface objects
            If objTelnetInterface IsNot Nothing Then
strTask = "call TelnetInterface poll"
                objTelnetInterface.Poll()
strTask = "Ref TelnetInterface 3"
                If objTelnetInterface IsNot Nothing Then
                    enmLinkState = objTelnetInterface.GetLinkState()
                Else
                    enmLinkState = ELinkStates.LinkFailed
                End If
                If enmLinkState = ELinkStates.LinkFailed Then
                    blnLinkFailed = True
                End If

                ' Disconnect handling runs only after the link has been seen Connecting or
                ' Connected, so the idle Initialized or Disconnected states before the first call
                ' are not taken for an ended session.
                If enmLinkState = ELinkStates.Connected Or enmLinkState = ELinkStates.Connecting Then
                    blnConnected = True
                End If
                If blnConnected And (enmLinkState = ELinkStates.Disconnected Or enmLinkState = ELinkStates.LinkFailed) Then

                    '  We have disconnected
                    enmResult = objTelnetInterface.SuccessfulConnection()
                    ' Only a non-hybrid connection, which goes through an RMS to a CMS, counts as
                    ' a mail check, clearing the recheck flag and stamping both times. A failure
                    ' stamps only the try time.
                    If enmResult = HFSession.ConnectionResult.CONNECTION_SUCCESS Then
                        intSuccessfulConnections += 1
                        If Not blnNextCallHybrid Then
                            blnCheckIncomingMail = False
                            dttLastMailCheckTime = Date.UtcNow
                            dttLastMailTryTime = Date.UtcNow
                        End If
                        ' The state is rewritten so the checks below see one outcome per session:
                        ' Disconnected for success, LinkFailed for failure even if the interface
                        ' reported a plain disconnect.
                        enmLinkState = ELinkStates.Disconnected
                    Else
                        dttLastMailTryTime = Date.UtcNow
                        enmLinkState = ELinkStates.LinkFailed
                        blnLinkFailed = True
                    End If
                    RoutingLog("Telnet session disconnected. Successful connection = " & enmResult.ToString() & _
                                             ", Connection count = " & intConnectionCount.ToString() & ", LinkState = " & enmLinkState.ToString(), False)
                    blnConnected = False
                    txtTelnetProgress.AppendText("***  Disconnected." & vbCrLf)
                End If

                If blnRadioNetworkConnection Then
                    '  Keep track of multiple rapid connection failures while sending
                    If strRMSCallsign <> "" AndAlso enmLinkState = ELinkStates.LinkFailed Then
                        blnLinkFailed = True
                        ' intConnectionCount counts consecutive attempts to this callsign and is
                        ' incremented before each Connect. A failure on the first attempt leaves
                        ' it at 1. A failure on the second or any later attempt is recorded as max
                        ' tries and skips the hybrid hold.
                        If intConnectionCount >= 2 Then
                            '  More than 2 connection failures 
                            RecordUnreachableRMS(strRMSCallsign, 0, "Connect failure and max tries")
                        Else
                            RecordUnreachableRMS(strRMSCallsign, 0, "Connect failure")
                            If blnNextCallHybrid Then
                                '  The next call was setup as a connection through a Hybrid Network to the CMS servers
                                '  Put the RMS on hold for messages that were queued to be sent to the RMS being used to connect to a CMS
                                '  This should leave the first message to go out with just the current message
                                HoldMessagesForRMS(strRMSCallsign, "ConnectFail")
                            End If
                        End If
                    End If
                Else
                    If enmTelnetSessionType = TelnetSessionType.AutomaticCMSForward Then
                        '  Keep track of multiple rapid connection failures while forwarding to CMS
                        If enmLinkState = ELinkStates.LinkFailed Then
                            RecordUnreachableRMS(strRMSCallsign, 0, "Connect failure while forwarding to CMS")
                            blnLinkFailed = True
                        End If
                    End If
                End If
                If enmLastLinkState <> enmLinkState Then
                    enmLastLinkState = enmLinkState
                End If

                '  Check the link status
                strTask = "Check enmLinkState"
                If enmLinkState = ELinkStates.Disconnected Or _
                    enmLinkState = ELinkStates.LinkFailed Or _
                    enmLinkState = ELinkStates.NoSerialPort Then

                    '  Prepare to try another call
                    '  Avoid excessive calls to the RMS
                    If intTotalConnectionTries >= 5 Then
                        '  We have hit the limit on number of tries per session
                        txtTelnetProgress.AppendText("*** Maximum connection attempts per session limit reached (" & intTotalConnectionTries.ToString & ")" & vbCrLf)
                        BeginShutdown()
                        blnProcessing = False
                        Exit Sub
                    End If
                    If blnRadioNetworkConnection Then
                        Dim strStatus As String = ""

                        '  Display pending Telnet outgoing messages to the relay alert window
                        If blnManualStop Then
                            strTask = "Clear lstPendingRMS"
                            lstPendingRMS.Clear()
                        Else
                            blnInitializedRMSlist = True
                            strTask = "Call SetupRadioNetworkPendingMessages-Telnet"
                            ' The list is rebuilt from the database after every call. Messages
                            ' sent on the previous connection drop out, and the first remaining
                            ' entry becomes the next target.
                            strStatus = SetupRadioNetworkPendingMessages()
                        End If

                        ' StartConnection clears this flag, so the pending report is shown once
                        ' per connection cycle.
                        If Not blnDisplayedRMSlist Then
                            blnDisplayedRMSlist = True
                            strTask = "Set pending messages report"
                            txtTelnetProgress.AppendText(vbCrLf & strStatus)
                        End If

                        If lstPendingRMS.Count = 0 And blnRadioNetworkConnection And blnStarted Then
                            '  No more Telnet messages pending for any RMS
                            BeginShutdown()
                            blnProcessing = False
                            Exit Sub
                        End If
                        If enmTelnetSessionType = TelnetSessionType.AutomaticCMSForward And intSuccessfulConnections > 0 Then
                            '  We have at least one successful connection to a CMS from an RMS
                            BeginShutdown()
                            blnProcessing = False
                            Exit Sub
                        End If
                    Else
                        ' Outside the radio network, the best RMS is chosen again after every
                        ' call, and the session ends after one successful connection.
                        If enmTelnetSessionType = TelnetSessionType.AutomaticCMSForward Then
                            If enmLinkState = ELinkStates.Disconnected And intSuccessfulConnections > 0 Then
                                '  We have at least one successful connection to a CMS from an RMS
                                BeginShutdown()
                                blnProcessing = False
                                Exit Sub
                            End If
                            Dim objRoute As RouteHop = BestRMStoCMS(True)
                            If objRoute.m_strDest = "" Or objRoute.m_dblStartDelay > 30 Then
                                txtTelnetProgress.AppendText("*** There is no RMS avaiable to use to connect to a CMS" & vbCrLf)
                                BeginShutdown()
                                blnProcessing = False
                                Exit Sub
                            End If
                            Dim strNewRMS As String = objRoute.m_strDest
                            blnNextCallHybrid = False
                            If strRMSCallsign <> strNewRMS Then
                                txtTelnetProgress.AppendText("*** Preparing to connect to " & strNewRMS & vbCrLf)
                                RoutingLog("Preparing to connect to " & strNewRMS, False)
                                strRMSCallsign = strNewRMS
                            End If
                        End If
                    End If
                    ' Cleared so the next Initialized state rebuilds the pending list.
                    blnInitializedRMSlist = False
                    mnuStop.Visible = False

                ElseIf enmLinkState = ELinkStates.Initialized Then
strTask = "enmLinkState = ELinkStates.Initialized"
                    If (enmTelnetSessionType = TelnetSessionType.ManualRadioNetwork Or enmTelnetSessionType = TelnetSessionType.AutomaticRadioNetwork) _
                        And (RadioNetwork() Or HfForwardingEnabled()) And Not blnInitializedRMSlist Then
                        '  Setup the list of RMS connections that will be needed for all pending messages
                        Dim tspElapsedTime As TimeSpan = Date.UtcNow.Subtract(dttSessionStartTime)
                        ' intAutoMaxSendTime is in minutes from dttSessionStartTime and applies
                        ' only to automatic radio network sessions.
                        If tspElapsedTime.TotalMinutes > intAutoMaxSendTime _
                                And enmTelnetSessionType = TelnetSessionType.AutomaticRadioNetwork Then
                            '  We are past the time when we should end the send cycle
                            txtTelnetProgress.AppendText("Ending send cycle due to max sending time reached: " & intAutoMaxSendTime.ToString & vbCrLf)
                            RoutingLog("Ending send cycle due to max sending time reached: " & intAutoMaxSendTime.ToString, False)
strTask = "Time limit exceeded: BeginShutdown"
                            BeginShutdown()
                            blnProcessing = False
                            Exit Sub
                        End If
                        If Not blnInitializedRMSlist Then
                            '  If we are not in a send cycle, setup a list of targeted RMS connections
strTask = "Initialize pending RMS list"
                            Dim strStatus As String = ""
                            If blnManualStop Then
                                lstPendingRMS.Clear()
                            Else
                                blnInitializedRMSlist = True
                                ' Cleared so the freshly built report is shown below.
                                blnDisplayedRMSlist = False
                                '  We should only auto-connect to RMSs through the radio network (no HF Forwarding)
                                If blnRadioNetworkConnection Then
                                    strStatus = SetupRadioNetworkPendingMessages()
                                Else
                                    strStatus = SetupPendingMessages()
                                End If
                            End If
                            If Not blnDisplayedRMSlist Then
                                blnDisplayedRMSlist = True
                                txtTelnetProgress.AppendText(strStatus)
                            End If
                        End If
                        If lstPendingRMS.Count = 0 And enmTelnetSessionType = TelnetSessionType.AutomaticRadioNetwork And blnStarted Then
                            '  No more messages pending for any RMS
strTask = "No pending messages: BeginShutdown"
                            BeginShutdown()
                            blnProcessing = False
                            Exit Sub
                        End If
                    End If
                End If

                '  Check if we should automatically start a connection
strTask = "Check if we should automatically start a connection"
                Dim blnStartConnection As Boolean = False
                ' A call starts only from an idle link and after startup. For radio network
                ' sessions, some RMS must also still have pending messages.
                If enmTelnetSessionType = TelnetSessionType.AutomaticRadioNetwork And (RadioNetwork() Or HfForwardingEnabled()) And blnStarted _
                        And (enmLinkState = ELinkStates.Initialized Or enmLinkState = ELinkStates.Disconnected) _
                        AndAlso lstPendingRMS.Count > 0 Then
                    blnStartConnection = True

                ElseIf enmTelnetSessionType = TelnetSessionType.AutomaticCMSForward _
                    And blnStarted _
                    And (enmLinkState = ELinkStates.Initialized Or enmLinkState = ELinkStates.Disconnected) Then
                    If Not blnDisplayedRMSlist Then
                        blnDisplayedRMSlist = True
                        txtTelnetProgress.AppendText("*** Connecting to a CMS via " & strRMSCallsign & vbCrLf)
                    End If
                    blnStartConnection = True
                End If

                '  Start a connection if appropriate
                If blnStartConnection And Not blnConnected Then
strTask = "Call startconnection"
                    StartConnection(True)
                End If

            End If

            Me.Cursor = Cursors.Default

        Catch ex As Exception
            ' Err.Description holds the caught exception's message. The shutdown here uses 1
            ' instead of the default 4, about 10 ticks.
            Exception("Exception in TelnetSession timer routine: " & strTask & " : " & Err.Description, False)
            BeginShutdown(1)
        End Try

        blnProcessing = False
    End Sub

    '  Display queued entries onto the screen
    Public Sub UpdateSessionDisplay()
        ' Public and may be called outside the timer, so it keeps its own re-entry guard.
        Static blnProcessing As Boolean = False

        If blnProcessing Then Exit Sub
        blnProcessing = True

        If queTelnetDisplay.Count > 0 Then

            '  Update the Telnet display
            Do While queTelnetDisplay.Count > 0
                ' Each entry is logged before it is removed. If the dequeue or append fails, the
                ' loop stops and the entries still in the queue wait for the next call.
                SessionLog(queTelnetDisplay.Peek.ToString)
                Try
                    txtTelnetProgress.AppendText(queTelnetDisplay.Dequeue.ToString & vbCrLf)
                Catch
                    Exit Do
                End Try
            Loop

            txtTelnetProgress.Refresh()

        End If
        blnProcessing = False
    End Sub

    ''' <summary>
    ''' For each pending entry for this callsign, decides whether its first message waits for the
    ''' RMS or looks for another route. RMSHoldTime is in seconds, as the minute conversion below
    ''' shows. The limit is dblMaxRetryHoldTime, or 10800 seconds (180 minutes) when the message's
    ''' last failure was "Busy" at the same destination.
    ''' </summary>
    Private Sub HoldMessagesForRMS(strCallsign As String, strReason As String)
        '  Put the RMS on hold for messages queued to be sent over the radio network to an RMS 
        '  This should leave the first message to go out with the current message
        Dim dblDelay As Double
        Dim enmTailHoldTime As Double
        Dim strFirstMessageId As String
        Dim strFirstMessageDest As String
        If lstPendingRMS IsNot Nothing Then
            dblDelay = RMSHoldTime(strCallsign)
            For Each objPending In lstPendingRMS
                If objPending.strCallsign = strCallsign Then
                    strFirstMessageId = objPending.strFirstMessageId
                    strFirstMessageDest = objPending.strFirstMessageDest
                    Dim objFailure As structHoldMessage = MessageFailureInfo(strFirstMessageId)
                    enmTailHoldTime = dblMaxRetryHoldTime
                    If Not IsNothing(objFailure) Then
                        If strFirstMessageDest = objFailure.strRMS And objFailure.strReason = "Busy" Then
                            enmTailHoldTime = 10800
                        End If
                    End If

                    ' For example, a hold of 14400 seconds against a 10800 limit releases the
                    ' message and reports a 240 minute hold. At or below the limit the message is
                    ' held on this RMS instead.
                    If dblDelay > enmTailHoldTime Then
                        If Globals.ReleaseHeldMessage(strFirstMessageId) Then
                            Globals.MessageSendFailure(strFirstMessageId, strCallsign, strReason)
                            Globals.RoutingLog("Try to find an alternate route for message " & strFirstMessageId, False)
                            ' Convert.ToInt32 rounds to nearest with halves to even: 90 seconds
                            ' gives 2 minutes, 30 seconds gives 0.
                            Dim intHoldMinutes As Integer = Convert.ToInt32(dblDelay / 60)
                            Globals.ReportEvent("LookForAlternate", strFirstMessageId, strCallsign, "", "", "Holding for " & intHoldMinutes.ToString & " minutes")
                            objMessageTrace.TraceEvent(strFirstMessageId, "LookForAlternate", _
                                     "Look for alternate route for message, because " & strCallsign & " is being held for " & _
                                     intHoldMinutes.ToString & " minutes.", "", "", strCallsign, "", "", 0, 0)
                        End If
                    Else
                        Globals.HoldMessage(strFirstMessageId, strCallsign, "(Telnet)", strReason)
                        Globals.MessageSendFailure(strFirstMessageId, strCallsign, strReason)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' blnShutdown is set first so a pending tick does nothing while the interface is closed and
    ''' released.
    ''' </summary>
    Private Sub TelnetSession_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        blnShutdown = True
        tmrPoll.Stop()
        tmrPoll.Dispose()
        If objTelnetInterface IsNot Nothing Then
            RoutingLog("Closing Telnet session.", False)
            objTelnetInterface.Close()
            objTelnetInterface = Nothing
        End If
        ' Bounds are saved only in the Normal state, so maximized or minimized bounds are not
        ' stored for the next Load.
        If Me.WindowState = FormWindowState.Normal Then
            objINIFile.WriteInteger("Telnet Progress Display", "Top", Me.Top)
            objINIFile.WriteInteger("Telnet Progress Display", "Left", Me.Left)
            objINIFile.WriteInteger("Telnet Progress Display", "Width", Me.Width)
            objINIFile.WriteInteger("Telnet Progress Display", "Height", Me.Height)
        End If
        dttTelnetStopTime = Date.UtcNow
        blnPendingTelnetHybridMessages = False
        blnPendingTelnetCMSMessages = False
        If blnLinkFailed Then dttTelnetFailTime = Date.UtcNow
        ' Clearing the global dialog references and the pending flags lets a new session window be
        ' opened later.
        dlgTelnetForwarding = Nothing
        dlgTelnetCmsForwarding = Nothing
    End Sub

    Private Sub TelnetSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If mnuStop.Visible AndAlso Not blnShutdown Then
            MsgBox("Connection must be closed first...", MsgBoxStyle.Information)
            e.Cancel = True

        End If
    End Sub


    Public Sub StartConnection(blnAutomaticTry As Boolean)

        Dim objRMS As clsCoLocatedRMS = Globals.FindCoLocatedRMS(strRMSCallsign)
        ' Setting blnShutdown stops all later tick processing; this routine does not close the
        ' window.
        If objRMS Is Nothing Then
            Globals.Exception("Cannot find object for co-located RMS " + strRMSCallsign, False)
            Me.blnShutdown = True
            Exit Sub
        End If

        objTelnetInterface.SetRMS(objRMS)

        '  Set the connection callsign
        If strRMSCallsign <> Me.strConnectionCallsign Then
            intConnectionCount = 0
            strConnectionCallsign = strRMSCallsign
        End If
        intConnectionCount += 1
        intTotalConnectionTries += 1
        RoutingLog("Attempt to connect to " & objRMS.strCallsign & " at " & objRMS.strIPAddress & " (" & objRMS.intPort.ToString & ")", False)
        txtTelnetProgress.TextAlign = HorizontalAlignment.Left

        mnuStop.Visible = True
        ' Cleared so the report after this connection ends is shown again.
        blnDisplayedRMSlist = False
        objTelnetInterface.SetRadioNetworkConnection(blnNextCallHybrid)
        objTelnetInterface.Connect()

    End Sub

    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click
        '  Manual Cancel of the current Telnet session connection
        blnManualStop = True
        mnuStop.Visible = False
        If objTelnetInterface IsNot Nothing Then
            objTelnetInterface.Abort()
        End If
        dttManualStopTime = Date.UtcNow
        RoutingLog("Manual stop of Telnet session", False)
    End Sub

    Private Sub SessionLog(strText As String)
        '  Log an entry to the current Telnet session log
        QueueLogEntry("Logs\Telnet Forwarding", strText)
    End Sub

    ''' <summary>
    ''' The count is in timer ticks. The timer keeps its default 100 ms interval, so the default of
    ''' 4 gives 40 ticks, about 4 seconds, and the error path's 1 gives 10 ticks, about 1 second. A
    ''' second call restarts the countdown.
    ''' </summary>
    Private Sub BeginShutdown(Optional intShutdownTime As Integer = 4)
        '  Begin shutting down the session
        intShutdownTicks = intShutdownTime * 10
        Try
            If txtTelnetProgress IsNot Nothing Then
                txtTelnetProgress.AppendText(vbCrLf & "---  Shutting down session  ---" & vbCrLf)
            End If
        Catch
        End Try
    End Sub

    Private Function SetupPendingMessages() As String

        '  Display the RMS hosts being used for pending HF message forwarding messages
        '  Return a list of RMS calls required to send the pending messages
        '  Do NOT remove or hold the RMS

        Dim objRoute As RouteHop
        Dim objEntry As PendingRMSEntry

        ' Pending outgoing CMS mail takes priority over an incoming check. The relay branch
        ' accepts any start delay; the check branch only one under 30.
        If blnEnableForwardToCMS And Not UploadThroughInternet() _
                    AndAlso objLocalDatabase.CheckPendingOutboundCMS() Then
            '  We have pending messages that must be relayed to the CMS first (it is a close, so we don't need to hold it)
            objRoute = Globals.BestRMStoCMS(True)
            If objRoute.m_strDest = "" Then
                ' An empty list here means there is nothing to call.
                lstPendingRMS = New List(Of PendingRMSEntry)
                Return "There is no availble RMS to use to connect to a CMS" & vbCrLf
            Else
                objEntry = New PendingRMSEntry
                objEntry.strCallsign = objRoute.m_strDest
                objEntry.strFirstMessageId = "(CMS)"
                objEntry.strFirstMessageDest = ""
                lstPendingRMS.Add(objEntry)
                strRMSCallsign = objEntry.strCallsign
                blnNextCallHybrid = False
                If blnDisplayedRelayingToCMS Then
                    Return ""
                Else
                    blnDisplayedRelayingToCMS = True
                    RoutingLog("Relaying messages to a CMS via " & objEntry.strCallsign, False)
                    Return "Relaying messages to a CMS via " & objEntry.strCallsign & vbCrLf
                End If
            End If
        ElseIf blnEnableIncomingMailCheck And blnCheckIncomingMail Then        '  Not simultaneous upload and download
            '  We are checking the mail server for incmoming messages
            objRoute = Globals.BestRMStoCMS(True)
            If objRoute.m_strDest <> "" And objRoute.m_dblStartDelay < 30 Then
                '  We have a CMS call, validate that calling the CMS is worthwhile
                '  Connect to an RMS that can connect to a CMS
                objEntry = New PendingRMSEntry
                objEntry.strCallsign = objRoute.m_strDest
                objEntry.strFirstMessageId = "(CMS)"
                objEntry.strFirstMessageDest = ""
                lstPendingRMS.Add(objEntry)
                strRMSCallsign = objEntry.strCallsign
                blnNextCallHybrid = False
                If blnDisplayedCheckingForIncoming Then
                    Return Nothing
                Else
                    blnDisplayedCheckingForIncoming = True
                    RoutingLog("Checking a CMS for incoming mail via " & objEntry.strCallsign, False)
                    Return "Checking a CMS for incoming mail via " & objEntry.strCallsign & vbCrLf
                End If
            End If
        End If
        Return Nothing
    End Function

    Private Function SetupRadioNetworkPendingMessages() As String

        '  Display the pending messages and the RMS hosts being used for forwarding messages
        '  Return the previous list of RMS calls required to hold
        '  This routine always actively selects an optimal message by removing it from the queue

        Dim objEntry As PendingRMSEntry, strReport As String = ""
        Dim objRoute As RouteHop = Nothing

        ' The list is replaced on every call, so entries added earlier are dropped.
        lstPendingRMS = objLocalDatabase.GetPendingOutboundRMS(ConnectionType.RadioNetwork, True, True, False)

        ' CMS work is considered only when no RMS has pending messages, so RMS delivery comes
        ' first.
        If lstPendingRMS.Count = 0 Then
            '  There are no pending RMS connections for messages
            If blnEnableForwardToCMS And Not UploadThroughInternet() _
                    AndAlso (blnCheckIncomingMail Or objLocalDatabase.CheckPendingOutboundCMS()) Then
                '  We should check for any pending outgoing CMS messages
                '  Retrieve a radio network RMS to CMS connection (do not call the CMS directly)
                objRoute = Globals.BestRMStoCMS(True)
            End If
        End If

        If lstPendingRMS.Count > 0 Then

            '  We have outgoing messages pending for a non-CMS connection
            '  Send out each pending message
            Dim strRMSMessages As String

            strReport = "List of RMS for pending outgoing messages..." & vbCrLf
            ' The report lists one line per RMS, e.g. "  RMS1 for A, B"; the log form joins them
            ' with "; " on one line.
            strRMSMessages = "RMS for outgoing messages:"
            For Each objEntry In lstPendingRMS
                strReport &= "  " & objEntry.strCallsign & " for "
                strRMSMessages &= (" " & objEntry.strCallsign & " for ")
                ' An entry without recipients is a CMS via RMS entry.
                If objEntry.lstRecipients IsNot Nothing AndAlso objEntry.lstRecipients.Count > 0 Then
                    Dim blnFirst As Boolean = True
                    For Each strDestination In objEntry.lstRecipients
                        If Not blnFirst Then
                            strReport &= ", "
                            strRMSMessages &= ", "
                        End If
                        strReport &= strDestination
                        strRMSMessages &= strDestination
                        blnFirst = False

                    Next
                Else
                    strReport &= "Connect to CMS via RMS"
                    strRMSMessages &= "Connect to CMS via RMS"
                End If
                strReport &= vbCrLf
                strRMSMessages &= "; "
            Next

            RoutingLog(strRMSMessages, False)
            ' The next call goes to the first entry's RMS as a hybrid call, so the order returned
            ' by the database sets the target.
            objEntry = lstPendingRMS(0)
            strRMSCallsign = objEntry.strCallsign
            blnNextCallHybrid = True
        ElseIf objRoute IsNot Nothing AndAlso objRoute.m_strDest <> "" Then

            objEntry = New PendingRMSEntry
            objEntry.strCallsign = objRoute.m_strDest
            objEntry.strFirstMessageId = "(CMS)"
            objEntry.strFirstMessageDest = ""
            lstPendingRMS.Add(objEntry)
            strRMSCallsign = objEntry.strCallsign
            blnNextCallHybrid = False
            ' The message depends on whether outgoing CMS mail is pending; otherwise the call is
            ' only an incoming mail check.
            If objLocalDatabase.CheckPendingOutboundCMS() Then
                If Not blnDisplayedRelayingToCMS Then
                    blnDisplayedRelayingToCMS = True
                    RoutingLog("Relaying messages to a CMS via " & objEntry.strCallsign, False)
                    strReport = "Relaying messages to a CMS via " & objEntry.strCallsign & vbCrLf
                End If
            Else
                If Not blnDisplayedCheckingForIncoming Then
                    blnDisplayedCheckingForIncoming = True
                    RoutingLog("Checking a CMS for incoming mail via " & objEntry.strCallsign, False)
                    strReport = "Checking a CMS for incoming mail via " & objEntry.strCallsign & vbCrLf
                End If
            End If

        Else

            '  Connect via the Best RMS to CMS to check for incoming email
            Dim blnDone As Boolean = False
            ' Reached when no RMS has pending messages and no CMS route was taken above.
            If blnEnableIncomingMailCheck And blnCheckIncomingMail Then        '  Not simultaneous upload and download
                '  We are checking the mail server for incmoming messages
                objRoute = BestRMStoCMS(True)
                ' Only a route with a start delay under 30 is used for a mail check.
                If objRoute.m_strDest <> "" And objRoute.m_dblStartDelay < 30 Then
                    '  We have a CMS call, validate that calling the CMS is worthwhile
                    '  Connect to an RMS that can connect to a CMS
                    objEntry = New PendingRMSEntry
                    objEntry.strCallsign = objRoute.m_strDest
                    objEntry.strFirstMessageId = "(CMS)"
                    objEntry.strFirstMessageDest = ""
                    lstPendingRMS.Add(objEntry)
                    strRMSCallsign = objEntry.strCallsign
                    blnNextCallHybrid = False
                    RoutingLog("Checking for incoming mail by connecting to " & objEntry.strCallsign, False)
                    strReport = "Checking for incoming mail by connecting to " & objEntry.strCallsign & vbCrLf
                    blnDone = True
                End If
            End If
            If Not blnDone Then
                '  We are not checking for incoming mail
                strReport = "There are no pending RMS connections for outgoing messages." & vbCrLf
                RoutingLog("There are no pending RMS connections for outgoing messages.", False)
                ' With no target callsign, a later failure skips the per-RMS failure accounting,
                ' and the empty list ends the session.
                If blnRadioNetworkConnection Then
                    '  There is no reason to call an RMS as an original connection by itself
                    strRMSCallsign = ""
                End If
            End If
        End If
        Return strReport
    End Function

End Class
