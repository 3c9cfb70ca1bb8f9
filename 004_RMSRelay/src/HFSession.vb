Option Compare Text

''' <summary>
''' Progress window of an outgoing HF forwarding session, the radio counterpart of TelnetSession.
''' Its 100 ms poll drives an HFInterface step by step: prepare Trimode and wait until it has stopped
''' scanning, pick the station and frequency of the next call, tune and check the channel for
''' traffic, call, and follow the link until it ends. HFInterface hands the link to an HFConnection,
''' which exchanges the messages. Stations come from the pending lists of LocalDatabase and the
''' routing object; the session ends after 5 calls, after its work is done, on a manual stop or when
''' Trimode cannot be used, and then the window closes itself.
''' </summary>
Public Class HFSession

#Region "Enumerations"

    Public Enum HFSessionType
        AutomaticRadioNetwork
        AutomaticCMSForward
        ManualForward
    End Enum

    ''' <summary>
    ''' Outcome of a connection. The interfaces test success under several names, which all share
    ''' one value.
    ''' </summary>
    Public Enum ConnectionResult
        ConnectFail
        Success
        Connect = Success
        ConnectSuccess = Success
        Completed = Success
        CONNECTION_SUCCESS = Success
        NotHybridNode
    End Enum

    ''' <summary>
    ''' Where the session stands; each tick does the work of the current step.
    ''' </summary>
    Private Enum SessionStep
        PrepareTrimode
        WaitForTrimode
        SelectCall
        CheckChannel
        InCall
    End Enum

#End Region

#Region "Declarations"

    ''' <summary>
    ''' Channel status from HFInterface. Each entry is a colour letter (G green, Y yellow, R red,
    ''' W white) followed by the text; the window shows the newest.
    ''' </summary>
    Public Shared queBusyStatus As Queue = Queue.Synchronized(New Queue)

    Private Const intMaxConnectionTries As Integer = 5
    Private objHFInterface As HFInterface
    Private lstPendingRMS As List(Of PendingRMSEntry)
    Private enmHFSessionType As HFSessionType
    Private enmStep As SessionStep = SessionStep.PrepareTrimode
    Private intShutdownTicks As Integer = 0
    Private intStartupInitializationTicks As Integer = 3
    ''' <summary>
    ''' Consecutive calls to the same station, and calls of the whole session (busy channels
    ''' included).
    ''' </summary>
    Private intConnectionCount As Integer = 0
    Private intTotalConnectionTries As Integer = 0
    Private intSuccessfulConnections As Integer = 0
    ''' <summary>
    ''' The next call: station, centre frequency in Hz, mode (9 = VARA, else the highest Pactor
    ''' level) and the routing decision it came from.
    ''' </summary>
    Private strRMSCallsign As String = ""
    Private strConnectionCallsign As String = ""
    Private intCenterFrequency As Integer = 0
    Private intMode As Integer = 0
    Private strRouteDecisionID As String = ""
    Private blnShutdown As Boolean = False
    Private blnManualStop As Boolean = False
    Private blnRadioNetworkConnection As Boolean
    Private blnCheckIncomingMail As Boolean = False
    ''' <summary>
    ''' True when the call delivers radio network messages to an RMS, False when it goes through an
    ''' RMS to a CMS.
    ''' </summary>
    Private blnNextCallHybrid As Boolean = False
    Private dttSessionStartTime As Date

#End Region

    Public Sub New(enmType As HFSessionType)
        enmHFSessionType = enmType
        blnRadioNetworkConnection = (enmType = HFSessionType.AutomaticRadioNetwork)

        ' As in TelnetSession: CMS and manual sessions always check for incoming mail when checks
        ' are enabled and mail is not uploaded through the Internet; radio network sessions only
        ' when a check is due.
        If blnEnableIncomingMailCheck And Not UploadThroughInternet() Then
            If enmType = HFSessionType.AutomaticCMSForward Or enmType = HFSessionType.ManualForward Then
                blnCheckIncomingMail = True
            ElseIf NeedPactorCmsMailCheck() Then
                blnCheckIncomingMail = True
            End If
        End If

        InitializeComponent()
    End Sub

    Private Sub HFSession_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Top = objINIFile.GetInteger("HF Progress Display", "Top", 100)
        Me.Left = objINIFile.GetInteger("HF Progress Display", "Left", 100)
        Me.Width = objINIFile.GetInteger("HF Progress Display", "Width", 640)
        Me.Height = objINIFile.GetInteger("HF Progress Display", "Height", 400)
        If Me.Top < 0 Then Me.Top = 0
        If Me.Left < 0 Then Me.Left = 0
        If Me.Width < 100 Then Me.Width = 400
        If Me.Height < 100 Then Me.Height = 400
        mnuStop.Visible = False
        queBusyStatus.Clear()
        txtHFProgress.AppendText("---  RMS Relay HF message session (" & enmHFSessionType.ToString & ")  ---" & vbCrLf & vbCrLf)
        txtHFProgress.AppendText("***  Initializing" & vbCrLf)
        dttSessionStartTime = Date.UtcNow
        RoutingLog("--- Starting HF session (" & enmHFSessionType.ToString & ") ---", False)
        EventLog("", "HFSendSession", "Starting HF sending session", "", "", "", "", "", 0, 0)
        objHFInterface = New HFInterface(Me, blnRadioNetworkConnection)
    End Sub

#Region "Poll"

    ''' <summary>
    ''' HFInterface's commands wait for Trimode's replies, so a tick can take a while; the guard
    ''' keeps ticks from overlapping, and every exit clears it.
    ''' </summary>
    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick
        Static blnProcessing As Boolean = False
        Dim strTask As String = ""

        If blnShutdown Or blnProcessing Then Exit Sub
        blnProcessing = True

        ' The first two ticks let the window finish opening.
        intStartupInitializationTicks -= 1
        If intStartupInitializationTicks > 0 Then
            blnProcessing = False
            Exit Sub
        End If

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
            strTask = "Update display"
            UpdateSessionDisplay()
            UpdateBusyStatus()

            If blnManualStop Then
                BeginShutdown()
                blnProcessing = False
                Exit Sub
            End If

            Select Case enmStep
                Case SessionStep.PrepareTrimode
                    strTask = "Prepare Trimode"
                    SessionLog("")
                    If objHFInterface.ConnectToTrimode() AndAlso objHFInterface.SetTrimodeParameters() Then
                        enmStep = SessionStep.WaitForTrimode
                    Else
                        txtHFProgress.AppendText("*** Unable to prepare Trimode for calling" & vbCrLf)
                        BeginShutdown()
                    End If

                Case SessionStep.WaitForTrimode
                    strTask = "Wait for Trimode"
                    objHFInterface.Poll()
                    Select Case objHFInterface.TrimodeReady()
                        Case TrimodeScanState.StoppedScanning
                            mnuStop.Visible = True
                            enmStep = SessionStep.SelectCall
                        Case TrimodeScanState.CannotStopScanning, TrimodeScanState.CannotConnectToTrimode
                            txtHFProgress.AppendText("*** Trimode is not ready for calling" & vbCrLf)
                            BeginShutdown()
                    End Select

                Case SessionStep.SelectCall
                    strTask = "Select next call"
                    If Not SelectNextCall() Then
                        BeginShutdown()
                    Else
                        strTask = "Tune"
                        txtHFProgress.AppendText("*** Preparing to call " & strRMSCallsign & " on " & FormatDouble(intCenterFrequency / 1000, 0, 1, True) & " kHz" & vbCrLf)
                        objHFInterface.SetRadioNetworkConnection(blnNextCallHybrid)
                        If objHFInterface.SetRadioFrequency(intCenterFrequency, intMode) Then
                            objHFInterface.SetCallsign(strRMSCallsign)
                            enmStep = SessionStep.CheckChannel
                        Else
                            txtHFProgress.AppendText("*** Unable to tune Trimode" & vbCrLf)
                            BeginShutdown()
                        End If
                    End If

                Case SessionStep.CheckChannel
                    strTask = "Check channel"
                    objHFInterface.Poll()
                    ' Without the automatic busy check the call goes out at once.
                    If blnAutoCheckBusy AndAlso objHFInterface.CheckingBusy() Then
                        blnProcessing = False
                        Exit Sub
                    End If
                    If blnAutoCheckBusy AndAlso objHFInterface.IsChannelBusy() = 1 Then
                        txtHFProgress.AppendText("*** Channel busy: " & strRMSCallsign & " on " & FormatDouble(intCenterFrequency / 1000, 0, 1, True) & " kHz" & vbCrLf)
                        RecordBusyRMS(strRMSCallsign, FormatDouble(intCenterFrequency / 1000, 0, 1, True), True, "HF session")
                        intTotalConnectionTries += 1
                        enmStep = SessionStep.SelectCall
                    Else
                        strTask = "Start connection"
                        If StartConnection() Then
                            enmStep = SessionStep.InCall
                        Else
                            EndOfCall(ELinkStates.LinkFailed)
                            enmStep = SessionStep.SelectCall
                        End If
                    End If

                Case SessionStep.InCall
                    strTask = "Poll HFInterface"
                    objHFInterface.Poll()
                    Dim enmLinkState As ELinkStates = objHFInterface.GetLinkState()
                    If enmLinkState = ELinkStates.Disconnected Or enmLinkState = ELinkStates.LinkFailed Then
                        strTask = "End of call"
                        EndOfCall(enmLinkState)
                        enmStep = SessionStep.SelectCall
                    End If
            End Select

        Catch ex As Exception
            Exception("[HFSession] Exception in timer routine: " & strTask & " : " & ex.Message, False)
            BeginShutdown(1)
        End Try

        blnProcessing = False
    End Sub

#End Region

#Region "Calls"

    ''' <summary>
    ''' Picks the station and frequency of the next call, or returns False when the session is
    ''' done. Radio network sessions first serve the RMS that pending messages wait for, calling the
    ''' first hop the routing object gives toward each; then, or for CMS and manual sessions, the
    ''' call goes through the best RMS to a CMS when CMS mail is pending or a mail check is due. A
    ''' CMS or manual session ends after one good connection.
    ''' </summary>
    Private Function SelectNextCall() As Boolean
        strRMSCallsign = ""
        strRouteDecisionID = ""
        If intTotalConnectionTries >= intMaxConnectionTries Then
            txtHFProgress.AppendText("*** Maximum connection attempts per session limit reached (" & intTotalConnectionTries.ToString & ")" & vbCrLf)
            Return False
        End If
        If enmHFSessionType = HFSessionType.AutomaticRadioNetwork AndAlso Date.UtcNow.Subtract(dttSessionStartTime).TotalMinutes > intAutoMaxSendTime Then
            txtHFProgress.AppendText("Ending send cycle due to max sending time reached: " & intAutoMaxSendTime.ToString & vbCrLf)
            RoutingLog("Ending HF send cycle due to max sending time reached: " & intAutoMaxSendTime.ToString, False)
            Return False
        End If

        If blnRadioNetworkConnection Then
            If SelectRadioNetworkCall() Then Return True
            If Not (blnEnableForwardToCMS And Not UploadThroughInternet() AndAlso
                    (blnCheckIncomingMail OrElse objLocalDatabase.CheckPendingOutboundCMS())) Then
                txtHFProgress.AppendText("There are no pending RMS connections for outgoing messages." & vbCrLf)
                RoutingLog("There are no pending RMS connections for outgoing HF messages.", False)
                Return False
            End If
        ElseIf intSuccessfulConnections > 0 Then
            Return False
        End If

        Dim objRoute As RouteHop = BestRMStoCMS(True)
        If objRoute.m_strDest = "" Or objRoute.m_dblStartDelay > 30 Or objRoute.m_dblFreq <= 1 Then
            txtHFProgress.AppendText("*** There is no RMS available to use to connect to a CMS" & vbCrLf)
            Return False
        End If
        SetNextCall(objRoute.m_strDest, objRoute.m_dblFreq, objRoute.m_intPactorMode, False)
        RoutingLog("HF connection to a CMS via " & strRMSCallsign, False)
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the pending list from the database before every call, so messages sent on the
    ''' previous connection drop out. Held, busy and unreachable stations are left out of the
    ''' routes, and so are busy frequencies.
    ''' </summary>
    Private Function SelectRadioNetworkCall() As Boolean
        Dim dblRouteTime As Double
        Dim objNode As RMSnode

        lstPendingRMS = objLocalDatabase.GetPendingOutboundRMS(ConnectionType.RadioNetwork, True, True, False)
        For Each objEntry As PendingRMSEntry In lstPendingRMS
            objNode = objRouting.BestFirstHop(strSiteCallsign, objEntry.strCallsign, True, dblRouteTime, 200, -1, Nothing,
                                              UnreachableRMSList(), BusyFrequencyList())
            If objNode.m_strCallsign <> "" AndAlso objNode.m_dblFreq > 1 AndAlso objNode.m_dblStartDelay <= 30 Then
                SetNextCall(objNode.m_strCallsign, objNode.m_dblFreq, objNode.m_intPactorMode, True)
                strRouteDecisionID = objEntry.strRouteDecisionID
                txtHFProgress.AppendText("Messages pending for " & objEntry.strCallsign & " (first " & objEntry.strFirstMessageId & ")" & vbCrLf)
                RoutingLog("HF radio network call to " & strRMSCallsign & " for messages pending for " & objEntry.strCallsign, False)
                Return True
            End If
            RoutingLog("No usable HF path now to " & objEntry.strCallsign, False)
        Next
        Return False
    End Function

    ''' <summary>
    ''' dblFrequency is in kHz, as the routing object gives it; a mode of 0 means the highest
    ''' Pactor level allowed.
    ''' </summary>
    Private Sub SetNextCall(strCallsign As String, dblFrequency As Double, intPactorMode As Integer, blnHybrid As Boolean)
        strRMSCallsign = strCallsign
        intCenterFrequency = Convert.ToInt32(dblFrequency * 1000)
        intMode = If(intPactorMode > 0, intPactorMode, intMaxPactorLevel)
        blnNextCallHybrid = blnHybrid
    End Sub

    ''' <summary>
    ''' False when Trimode refuses the call; the call then counts as a failed link.
    ''' </summary>
    Private Function StartConnection() As Boolean
        If strRMSCallsign <> strConnectionCallsign Then
            intConnectionCount = 0
            strConnectionCallsign = strRMSCallsign
        End If
        intConnectionCount += 1
        intTotalConnectionTries += 1
        objHFInterface.BeginTelemetryAttempt(strRouteDecisionID)
        If objHFInterface.Connect() Then Return True
        RoutingLog("Trimode did not accept the call to " & strRMSCallsign, False)
        Return False
    End Function

    ''' <summary>
    ''' Books the outcome as TelnetSession does. A good connection through an RMS to a CMS counts as
    ''' the mail check. A failure marks the station unreachable and, on the first failure of a
    ''' radio network call, holds its messages or looks for another route.
    ''' </summary>
    Private Sub EndOfCall(enmLinkState As ELinkStates)
        Dim enmResult As ConnectionResult = objHFInterface.SuccessfulConnection()

        If enmResult = ConnectionResult.Success Then
            intSuccessfulConnections += 1
            If Not blnNextCallHybrid Then
                blnCheckIncomingMail = False
                dttLastMailCheckTime = Date.UtcNow
                dttLastMailTryTime = Date.UtcNow
            End If
        Else
            dttLastMailTryTime = Date.UtcNow
            If intConnectionCount >= 2 Then
                RecordUnreachableRMS(strRMSCallsign, 0, "HF connect failure and max tries")
            Else
                RecordUnreachableRMS(strRMSCallsign, 0, "HF connect failure")
                If blnNextCallHybrid Then HoldMessagesForRMS(strRMSCallsign, "ConnectFail")
            End If
        End If
        RoutingLog("HF session disconnected. Successful connection = " & enmResult.ToString() &
                   ", Connection count = " & intConnectionCount.ToString() & ", LinkState = " & enmLinkState.ToString(), False)
        txtHFProgress.AppendText("***  Disconnected." & vbCrLf)
    End Sub

    ''' <summary>
    ''' For each pending entry of this station, its first message either waits for the station or,
    ''' when the hold has grown past dblMaxRetryHoldTime (3 hours after a busy failure at the same
    ''' destination), is released to look for another route.
    ''' </summary>
    Private Sub HoldMessagesForRMS(strCallsign As String, strReason As String)
        Dim dblDelay As Double
        Dim dblTailHoldTime As Double

        If lstPendingRMS Is Nothing Then Exit Sub
        dblDelay = RMSHoldTime(strCallsign)
        For Each objPending As PendingRMSEntry In lstPendingRMS
            If objPending.strCallsign <> strCallsign Then Continue For
            Dim strFirstMessageId As String = objPending.strFirstMessageId
            Dim objFailure As structHoldMessage = MessageFailureInfo(strFirstMessageId)
            dblTailHoldTime = dblMaxRetryHoldTime
            If objPending.strFirstMessageDest = objFailure.strRMS And objFailure.strReason = "Busy" Then dblTailHoldTime = 10800

            If dblDelay > dblTailHoldTime Then
                If Globals.ReleaseHeldMessage(strFirstMessageId) Then
                    Globals.MessageSendFailure(strFirstMessageId, strCallsign, strReason)
                    Globals.RoutingLog("Try to find an alternate route for message " & strFirstMessageId, False)
                    Dim intHoldMinutes As Integer = Convert.ToInt32(dblDelay / 60)
                    Globals.ReportEvent("LookForAlternate", strFirstMessageId, strCallsign, "", "", "Holding for " & intHoldMinutes.ToString & " minutes")
                    objMessageTrace.TraceEvent(strFirstMessageId, "LookForAlternate",
                             "Look for alternate route for message, because " & strCallsign & " is being held for " &
                             intHoldMinutes.ToString & " minutes.", "", "", strCallsign, "", "", 0, 0)
                End If
            Else
                Globals.HoldMessage(strFirstMessageId, strCallsign, FormatDouble(intCenterFrequency / 1000, 0, 1, True), strReason)
                Globals.MessageSendFailure(strFirstMessageId, strCallsign, strReason)
            End If
        Next
    End Sub

#End Region

#Region "Display and Shutdown"

    Private Sub UpdateSessionDisplay()
        If queSessionDisplay.Count = 0 Then Exit Sub
        Do While queSessionDisplay.Count > 0
            SessionLog(queSessionDisplay.Peek.ToString)
            Try
                txtHFProgress.AppendText(queSessionDisplay.Dequeue.ToString & vbCrLf)
            Catch
                Exit Do
            End Try
        Loop
        txtHFProgress.Refresh()
    End Sub

    Private Sub UpdateBusyStatus()
        Dim strStatus As String = ""
        Do While queBusyStatus.Count > 0
            strStatus = queBusyStatus.Dequeue.ToString
        Loop
        If strStatus.Length < 2 Then Exit Sub
        lblBusyStatus.Text = strStatus.Substring(1)
        Select Case strStatus.Substring(0, 1)
            Case "G"
                lblBusyStatus.BackColor = Color.LightGreen
            Case "Y"
                lblBusyStatus.BackColor = Color.Yellow
            Case "R"
                lblBusyStatus.BackColor = Color.LightCoral
            Case Else
                lblBusyStatus.BackColor = Color.White
        End Select
    End Sub

    Private Sub SessionLog(strText As String)
        QueueLogEntry("Logs\HF Forwarding", strText)
    End Sub

    ''' <summary>
    ''' The count is in seconds; the 100 ms timer turns it into ticks.
    ''' </summary>
    Private Sub BeginShutdown(Optional intShutdownTime As Integer = 4)
        intShutdownTicks = intShutdownTime * 10
        Try
            mnuStop.Visible = False
            txtHFProgress.AppendText(vbCrLf & "---  Shutting down session  ---" & vbCrLf)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Ends the link at once, as TelnetSession's Stop does; the next tick shuts the session down.
    ''' </summary>
    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click
        blnManualStop = True
        mnuStop.Visible = False
        If objHFInterface IsNot Nothing Then objHFInterface.Abort()
        dttManualStopTime = Date.UtcNow
        RoutingLog("Manual stop of HF session", False)
    End Sub

    ''' <summary>
    ''' Closing the interface gives Trimode back its own callsign and scanning. Clearing
    ''' dlgHFForwarding lets Main schedule the next session.
    ''' </summary>
    Private Sub HFSession_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        blnShutdown = True
        tmrPoll.Stop()
        tmrPoll.Dispose()
        Try
            If objHFInterface IsNot Nothing Then
                RoutingLog("Closing HF session.", False)
                objHFInterface.Close()
            End If
        Catch ex As Exception
            Exception("[HFSession.FormClosed] " & ex.Message, False)
        End Try
        objHFInterface = Nothing
        If Me.WindowState = FormWindowState.Normal Then
            objINIFile.WriteInteger("HF Progress Display", "Top", Me.Top)
            objINIFile.WriteInteger("HF Progress Display", "Left", Me.Left)
            objINIFile.WriteInteger("HF Progress Display", "Width", Me.Width)
            objINIFile.WriteInteger("HF Progress Display", "Height", Me.Height)
        End If
        dlgHFForwarding = Nothing
    End Sub

#End Region

End Class
