Option Compare Text

Imports System.Threading
Imports WinlinkInterop

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    Private Sub DoWatchPing()
        'Checks if we should send a watch ping to WL2K
        Static intErrorCount As Integer = 0
        ' Static, so both counters persist across calls. intWatchPingFailCount resets only on a
        ' successful ping.
        Static intWatchPingFailCount As Integer = 0

        'With one failure, we do a follow-up ping 30 minutes later.
        If Globals.blnOfflineNotifyActive And Globals.intOfflineWatchHours > 0 And Globals.strOfflineWatchEmails <> "" Then
            If Date.UtcNow >= Globals.dttNextWatchPing Then
                Dim blnPostNotification As Boolean = False
                ' After any failure, the Internet check is asked to post its notification.
                If intWatchPingFailCount > 0 Then blnPostNotification = True
                If Globals.objWL2KInterop.HaveInternetConnection("Do watch ping", blnPostNotification) Then
                    Try
                        Dim strResult As String = Globals.objWL2KInterop.WatchPing(Globals.strSiteCallsign, Globals.OfflineWatchProgram())
                        If strResult = "" Then
                            ' Next ping times: success 65 min. A failed ping gives 30 min, or 10
                            ' min after a successful re-registration, or 65 min after a failed
                            ' one. No Internet gives 30 min.
                            Globals.dttNextWatchPing = Date.UtcNow.AddMinutes(65)  'allows for a restart in one hour
                            Globals.RoutingLog("Successful WatchPing report that program is alive", False)
                            intWatchPingFailCount = 0
                            intErrorCount = 0
                        Else
                            intWatchPingFailCount += 1
                            Globals.Exception("Error # " & intWatchPingFailCount.ToString & " on WatchPing reporting program is alive: " & strResult, False)
                            Globals.RoutingLog("Error # " & intWatchPingFailCount.ToString & " on WatchPing reporting program is alive: " & strResult, False)
                            Globals.dttNextWatchPing = Date.UtcNow.AddMinutes(30) 'try again in 30 minutes
                            'There could be an issue with our WatchPing not being registered, so try to refresh it
                            If Globals.objWL2KInterop.HaveInternetConnection("Do watch ping reregister", True) Then
                                strResult = Globals.SetOfflineWatchInformation("")
                                If strResult = "" Then
                                    Globals.RoutingLog("*** Successfully re-registered program watch", False)
                                    Globals.dttNextWatchPing = Date.UtcNow.AddMinutes(10)
                                    intErrorCount = 0
                                Else
                                    intErrorCount += 1
                                    'don't report most Internet problems in the log
                                    If Not strResult.Contains("Internet") Then
                                        Globals.RoutingLog("Error registering program watch: " & strResult, False)
                                    End If
                                    Globals.dttNextWatchPing = Date.UtcNow.AddMinutes(65) 'try again in one hour
                                End If
                            End If
                        End If
                    Catch
                        ' An exception leaves dttNextWatchPing unchanged, so the ping is tried
                        ' again on the next call.
                        Globals.Exception("Exception on WatchPing: " & Err.Description, False)
                    End Try
                Else    'No Internet
                    intWatchPingFailCount = intWatchPingFailCount + 1
                    Globals.RoutingLog("Cannot do WatchPing due to no Internet connection. Try # " & intWatchPingFailCount.ToString, False)
                    Globals.dttNextWatchPing = Date.UtcNow.AddMinutes(30)
                End If
            End If
        End If
    End Sub

    Private Function CheckDailyPropagationUpdate() As Boolean
        'See if we should configure Trimode before updating propagation matrix
        Dim intStage As Integer = 0
        Try
            If Not Globals.FastInternetCheck(True) Then
                Return False
            End If
            intStage = 1
            ' VB And does not short-circuit, so every operand runs on each check, including the
            ' MakingPropagationMatrix and HFSessionActive calls.
            If Globals.blnAutoNetFileGen And Globals.enmOperatingMode <> Globals.OperatingMode.PostOffice And Globals.blnTrimodeInstalled _
                    And (Now.Day <> Globals.intAutoNetFileLastDay Or Globals.blnUpdatePropogationAndMPS) _
                    And Not Globals.objRouting.MakingPropagationMatrix() And Not Globals.objRouting.MakingPropagationFiles _
                    And Not HFSessionActive() And Not Globals.blnMakingPropagationMatrix Then
                intStage = 2
                'this code is to prevent a "cannot make propagation matrix" error before Trimode is running and connected
                If Globals.blnTrimodeAutoControl And (Globals.dttTrimodeStartTime = #12:00:00 AM# OrElse (Date.UtcNow - Globals.dttTrimodeStartTime).TotalSeconds < Globals.intPropagationBuildDelaySeconds) Then
                    Return False
                End If
                intStage = 3
                ' This is minutes since local midnight, e.g. 14:30 gives 870, compared with
                ' intAutoNetFileGenTime in the same unit. Local time is used here, while most
                ' other timings in this class use UTC.
                If ((Date.Now.Hour * 60) + Now.Minute) >= Globals.intAutoNetFileGenTime And Globals.blnFinishedInitialization And Globals.blnReportedVersion Then
                    Return True
                End If
            End If
        Catch
            Globals.Exception("[CheckDailyPropagationUpdate] (" & intStage.ToString & ") exception: " & Err.Description, False)
            Globals.CheckObjReferences("CheckDailyPropagationUpdate")
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Globals.thrSFIupdate is cleared on both normal exits, including PostOffice mode, so a later
    ''' update can be started.
    ''' </summary>
    Private Sub ThreadUpdateSFI()
        Dim strResult As String
        If Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Then
            Globals.thrSFIupdate = Nothing
            Exit Sub
        End If
        'Background thread executed to get SFI value
        objSFIhelper = New SFIhelper
        Dim intTry As Integer = 1
        ' At most two attempts: intTry goes 1, 2, and 3 ends the loop. An empty result means
        ' failure.
        Do
            strResult = objSFIhelper.GetSFI(Globals.strDataDirectory, 60)
            If strResult <> "" Then Exit Do
            intTry += 1
            If intTry > 2 Then Exit Do
        Loop
        If strResult <> "" Then
            ' A non-empty result must be an integer string; Convert.ToInt32 throws on anything
            ' else.
            Globals.intSFI = Convert.ToInt32(strResult)
            Globals.dttLastSFIDownload = Date.UtcNow
            Globals.objINIFile.WriteInteger("Properties", "SFI", Globals.intSFI)
            Globals.objINIFile.WriteString("Properties", "LastSFIdownload", Globals.FormatDate(Globals.dttLastSFIDownload, False))
            Globals.objINIFile.Flush()
            Globals.RoutingLog("Updated SFI value to " & Globals.intSFI.ToString & " From " & objSFIhelper.GetSFIsite(), False)
            If Globals.objRouting IsNot Nothing Then
                Dim boolResult As Boolean
                ' The routing object is shared, and the lock serializes this change with other
                ' holders of objPropagationLock.
                SyncLock Globals.objPropagationLock
                    boolResult = Globals.objRouting.SetIntParameter("SFI", Globals.intSFI)
                End SyncLock
                If boolResult = False Then Globals.RoutingLog("Unrecognized parameter: SFI", True)
            End If
        Else
            Dim strError As String = objSFIhelper.GetErrorMessage()
            Globals.RoutingLog("Unable to update SFI value: " & strError, False)
        End If
        objSFIhelper.Close()
        objSFIhelper = Nothing
        Globals.thrSFIupdate = Nothing
    End Sub

    ''' <summary>
    ''' Thread.Abort can stop the SFI thread before its own cleanup runs, so the helper is closed
    ''' here as well. Errors are ignored because this runs at shutdown.
    ''' </summary>
    Private Sub StopSFIUpdate()
        'Executed just before shutdown to stop any SFI update in progress
        Try
            If Globals.thrSFIupdate IsNot Nothing Then
                If Globals.thrSFIupdate.IsAlive Then
                    Globals.thrSFIupdate.Abort()
                End If
                Globals.thrSFIupdate = Nothing
            End If
            If objSFIhelper IsNot Nothing Then
                objSFIhelper.Close()
                objSFIhelper = Nothing
            End If
        Catch
        End Try
    End Sub

    Private Sub CheckRadioNetworkAutomaticSend()
        'This code is executed every timer tick to see if HF sessions need to be launched
        '...or if there are any connections to be sent. It controls the AutomaticNetwork
        'sessions.
        '
        'We want to make sure that a manually requested HF forwarding session has priority over any pending automatic send
        Dim dblSeconds As Double
        Dim blnSchedule As Boolean = False
        Dim blnScheduling As Boolean = False
        Dim strReason As String = ""
        If Globals.blnMainClosing Then Exit Sub
        If Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Then Exit Sub
        If Globals.objRouting Is Nothing Then Exit Sub

        Dim ts As System.TimeSpan
        Dim dblSecondsSinceStartTime As Double

        ts = Date.UtcNow - dttStartTime
        dblSecondsSinceStartTime = ts.TotalSeconds
        ' First see if the Trimode service needs to be started.
        If Not Globals.blnReportedTrimodeFailure Then
            If Not CheckStartTrimode() Then
                Globals.blnReportedTrimodeFailure = True
            End If
        End If

        ' CheckStartTrimode can block on a message box or a 2 s sleep, so closing is tested again.
        ' LocalStore mode stops here only after the Trimode start attempt.
        If (Globals.blnMainClosing Or Globals.enmOperatingMode = Globals.OperatingMode.LocalStore) Then Exit Sub
        If dblSecondsSinceStartTime < Globals.intStartupDelay Then
            ' The value shown is the seconds left, rounded. With intStartupDelay = 120 and 45.4 s
            ' elapsed it shows 75.
            Dim intMinutes As Integer = Convert.ToInt32(Globals.intStartupDelay - dblSecondsSinceStartTime)
            lblForwardingNeeded.Text = "Waiting for startup delay (" & intMinutes.ToString & ")"
            lblForwardingNeeded.BackColor = Color.Cyan
            ReportForwardingNeeded(lblForwardingNeeded.Text)
            Exit Sub    'Block forwarding until the startup delay has passed
        End If

        Dim strStage As String = "starting"
        Try
            'Check if propagation matrix is being calculated
            strStage = "1"
            If Globals.blnMakingPropagationMatrix Or Globals.objRouting.MakingPropagationMatrix() Or Globals.objRouting.MakingPropagationFiles Then
                strStage = "2"
                If Globals.blnMakingPropagationMatrix Then
                    lblForwardingNeeded.Text = "Creating propagation matrix"
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                ElseIf Globals.objRouting.MakingPropagationMatrix Then
                    lblForwardingNeeded.Text = "Building propagation matrix"
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                Else
                    lblForwardingNeeded.Text = "Creating propagation files"
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                End If
                strStage = "3"
                lblForwardingNeeded.BackColor = Color.Cyan
                ReportForwardingNeeded(lblForwardingNeeded.Text)
                Globals.DebugRouting("Waiting for propagation matrix to be created")
                Exit Sub
            Else
                strStage = "4"
                'Start a new message scan when we are finished updating startup too
                If lblForwardingNeeded.Text.StartsWith("Waiting for startup delay") _
                        Or lblForwardingNeeded.Text = "Creating propagation matrix" _
                        Or lblForwardingNeeded.Text = "Initializing" Then
                    Globals.ForceMessageQueueScan()
                    lblForwardingNeeded.Text = ""
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                End If
            End If
        Catch
            Globals.Exception("[CheckRadioNetworkAutomaticSend 1] Stage " & strStage & " " & Err.Description, False)
        End Try

        Dim ts2 As TimeSpan
        ts2 = Date.UtcNow.Subtract(dttLastAutoCheck)
        ' The 10-second throttle covers only the scheduling below. The Trimode start, the
        ' startup-delay status and the propagation status above run on every call. An unset
        ' dttLastAutoCheck is Date.MinValue, so the first pass is not held back.
        If ts2.TotalSeconds < 10 Then Exit Sub
        dttLastAutoCheck = Date.UtcNow
        CheckCoLocatedRMSforward()

        Try
            If HFconnectionsActive() Then
                mnuBeginForwarding.Enabled = False
                ResetPendingNotification()
                lblForwardingNeeded.Text = "Incoming connection active"
                lblForwardingNeeded.BackColor = Color.Cyan
                ReportForwardingNeeded(lblForwardingNeeded.Text)
                Exit Sub
            Else
                If lblForwardingNeeded.Text = "Incoming connection active" Then
                    lblForwardingNeeded.Text = ""
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                End If
            End If
            'See if we should initiate an outgoing *HF* connection. Priority is given to the request from a dispatcher
            'over our automatic connections
            If Globals.dlgHFForwarding IsNot Nothing Then
                mnuBeginForwarding.Enabled = False
                ResetPendingNotification()
                lblForwardingNeeded.Text = "Send in progress"
                lblForwardingNeeded.BackColor = Color.Cyan
                ReportForwardingNeeded(lblForwardingNeeded.Text)
                Globals.DebugRouting("Not scheduling because an HF forwarding session is active")
                Exit Sub
            Else
                If lblForwardingNeeded.Text = "Send in progress" Then
                    lblForwardingNeeded.Text = ""
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                End If
            End If
        Catch
            Globals.Exception("[CheckRadioNetworkAutomaticSend 2] " & Err.Description, False)
        End Try

        ' Scheduling waits 4 s after an incoming HF connection ends.
        ts = Date.UtcNow.Subtract(Globals.dttHFDisconnectTime)
        dblSeconds = ts.TotalSeconds
        If dblSeconds < 4 Then
            Globals.DebugRouting("Not scheduling because an incoming connection recently ended")
            Exit Sub
        End If
        ts = Date.UtcNow - Globals.dttManualStopTime
        ' The manual-stop hold applies only with automatic networking enabled. Otherwise a
        ' 24-character strRadioForwardingHours, indexed by UTC hour, must hold "1" for the current
        ' hour; e.g. "000000001111111111110000" allows 08:00 to 19:59 UTC. Any other length leaves
        ' every hour open.
        If ts.TotalSeconds < Globals.intManualStopTime And Globals.blnAutoNetworkEnable Then
            Globals.DebugRouting("Not scheduling because an HF session was manually stopped")
            Exit Sub
        ElseIf Globals.strRadioForwardingHours.Length = 24 Then
            'We need a string of 24 "0" or "1" characters to decide whether or not to check mail or send messages
            Dim intHour As Integer
            intHour = Date.UtcNow.Hour
            If CStr(Globals.strRadioForwardingHours(intHour)) <> "1" Then
                Exit Sub
            End If
        End If
        ts = Date.UtcNow - Globals.dttLastReceiveTime
        If ts.TotalSeconds < Globals.intDelayAfterSendOrReceive Then
            Globals.DebugRouting("Not scheduling because an incoming connection needs to clean up")
            Exit Sub
        End If

        'We also need to know that the propagation matrix is not being changed.
        If Globals.blnMakingPropagationMatrix Or Globals.objRouting.MakingPropagationMatrix() Or Globals.objRouting.MakingPropagationFiles Then
            Globals.DebugRouting("Not scheduling because the propagation matrix is being built (2)")
            Exit Sub
        End If
        Globals.WaitForInternetCheck(15)

        'It may be a node here and need to scan the message queue before scheduling
        If Globals.RadioNetworkNode() Then
            ' A finished scan is not restarted on the same tick. The flag is only cleared here, so
            ' the Pending checks below read the fresh results first.
            If Globals.blnMessageScanFinished = False Then
                If Globals.blnAutoNetworkEnable Then
                    'Wait 5 seconds between queue scans for "automatic" HF session
                    dblSeconds = 5
                Else
                    'Wait 10 seconds between queue scans when no automatic session active.
                    dblSeconds = 10
                End If
                ts = Date.UtcNow.Subtract(Globals.dttLastMessageQueueScan)
                ' Scans repeat at most every 5 s with automatic networking on and every 10 s
                ' otherwise, unless a scan was explicitly requested.
                If ts.TotalSeconds >= dblSeconds Or Globals.blnNeedMessageQueueScan Then
                    StartMessageScan()
                End If
            Else
                Globals.blnMessageScanFinished = False
            End If

            'Check if pending network messages to send
            If PendingRadioOnlyMessages() Then
                Globals.DebugRouting("There are pending radio-only messages to be sent")
                strReason = "Pending outgoing radio-only messages"
                blnSchedule = True
                enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticRadioNetwork
                If Globals.blnAutoNetworkEnable Then blnScheduling = True
            End If
            ' Once a check below stores False in blnCanReachCMSviaRMS, this test skips the whole
            ' CMS block on later passes, and nothing in this method sets it back to True.
            If Globals.ForwardToCMS And Globals.blnCanReachCMSviaRMS Then   'This station handles CMS forwarding
                'See if there are CMS messages to forward or time to check for incoming mail.
                If Globals.blnEnableForwardToCMS AndAlso PendingCMSMessages() Then
                    Globals.blnCanReachCMSviaRMS = Globals.CanReachCMSviaRMS(False)
                    Globals.RoutingLog("Forward messages to CMS: Can reach CMS = " & Globals.blnCanReachCMSviaRMS.ToString(), False)
                    If Globals.blnCanReachCMSviaRMS Then
                        Globals.DebugRouting("There are pending messages to forward via HF to a CMS")
                        strReason = "Pending messages to forward to a CMS"
                        blnSchedule = True
                        enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                        If Globals.blnAutoForwardToCMS And Globals.blnAutoNetworkEnable Then
                            blnScheduling = True
                            Globals.dttLastMailTryTime = Date.UtcNow    'To avoid a quick repeat of the CMS check.
                        End If
                    End If   'Can connect to a CMS via the RMS network
                Else
                    Globals.DebugRouting("There are no pending messages to be forwarded to a CMS")
                End If 'Pending messages to forward to a CMS
                If Globals.blnEnableIncomingMailCheck AndAlso Globals.NeedPactorCmsMailCheck() Then
                    Globals.blnCanReachCMSviaRMS = Globals.CanReachCMSviaRMS(False)
                    If Globals.blnCanReachCMSviaRMS Then
                        Globals.DebugRouting("It is time to check a CMS for incoming messages via HF")
                        strReason = "Time for incoming mail check"
                        blnSchedule = True
                        enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                        'If automatic send/receive is enabled, or a check was forced, then check incoming mail.
                        If Globals.blnForceIncomingMailCheck Or (Globals.blnAutoNetworkEnable And Globals.blnEnableAutoMailCheck) Then
                            blnScheduling = True
                            Globals.dttLastMailTryTime = Date.UtcNow  'To avoid a quick repeat of the CMS check.
                        End If
                    End If
                End If
            End If
        ElseIf Globals.ForwardToCMS() Then     'This is for non-radio network nodes
            'Check if there is time to check for mail or if we need to forward messages to a CMS
            If Globals.AutoForwardToCMS() Or Globals.blnForceIncomingMailCheck Then 'AutoMode forwarding gets highest priority
                enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                mnuBeginForwarding.Enabled = True
                ts = Date.UtcNow.Subtract(Globals.dttLastSendTime)
                If Globals.dlgHFForwarding Is Nothing And (ts.TotalSeconds >= Globals.intAutoSendTime Or Globals.blnForceIncomingMailCheck) And Globals.blnEnableForwardToCMS Then
                    If Globals.objLocalDatabase.CheckPendingOutboundCMS() Then
                        Globals.blnCanReachCMSviaRMS = Globals.CanReachCMSviaRMS(False)
                        If Globals.blnCanReachCMSviaRMS Then
                            Globals.DebugRouting("It is time for non-hybrid station to forward messages to a CMS via HF")
                            strReason = "Non-hybrid station needs to forward messages to a CMS"
                            blnSchedule = True
                            enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                            If Globals.blnAutoForwardToCMS Or Globals.blnForceIncomingMailCheck Then
                                blnScheduling = True
                            End If
                        End If
                    Else
                        If Globals.blnEnableIncomingMailCheck Then
                            If Globals.NeedPactorCmsMailCheck() Then
                                Globals.blnCanReachCMSviaRMS = Globals.CanReachCMSviaRMS(False)
                                If Globals.blnCanReachCMSviaRMS Then
                                    Globals.DebugRouting("It is time for a non-hybrid station to check for incoming mail from a CMS via HF")
                                    strReason = "Non-hybrid station needs to check for incoming mail"
                                    blnSchedule = True
                                    enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                                    If Globals.blnEnableAutoMailCheck And Globals.blnAutoNetworkEnable Then
                                        blnScheduling = True
                                    End If
                                End If
                            End If
                        End If
                    End If 'HasPendingOutboundCMStagged
                ElseIf Globals.blnEnableIncomingMailCheck Then
                    If Globals.NeedPactorCmsMailCheck() Then
                        Globals.blnCanReachCMSviaRMS = Globals.CanReachCMSviaRMS(False)
                        If Globals.blnCanReachCMSviaRMS Then
                            Globals.DebugRouting("It is time for a non-hybrid station to check for incoming mail from a CMS via HF")
                            strReason = "Non-hybrid station needs to check for incoming mail"
                            blnSchedule = True
                            enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                            If Globals.blnEnableAutoMailCheck And Globals.blnAutoNetworkEnable Then
                                blnScheduling = True
                            End If
                        End If
                    End If
                End If  'IsTimeForGatewayForwarding
            Else   'Manual only mode
                enmSessionTypeNeeded = HFSession.HFSessionType.ManualForward
                mnuBeginForwarding.Enabled = True
                ts = Date.UtcNow.Subtract(Globals.dttLastSendTime)
                ' VB And and AndAlso share one precedence level and group left to right, so
                ' CheckPendingOutboundCMS runs only when every earlier condition is True.
                If Globals.dlgHFForwarding Is Nothing And (ts.TotalSeconds >= Globals.intAutoSendTime) And Globals.blnEnableForwardToCMS AndAlso Globals.objLocalDatabase.CheckPendingOutboundCMS() Then
                    'Since fowarding is manually enabled, don't schedule...just show "forwarding needed"
                    strReason = "Pending messages need to be sent to a CMS"
                    blnSchedule = True
                    'enmSessionTypeNeeded set earlier
                ElseIf (Globals.blnEnableIncomingMailCheck Or Globals.blnForceIncomingMailCheck) AndAlso Globals.NeedPactorCmsMailCheck() Then
                    'Since receive mail manually is enabled, don't schedule - just show "Forwarding needed"
                    strReason = "Need to check for incoming mail.  ForceIncomingMailCheck=" & Globals.blnForceIncomingMailCheck.ToString
                    blnSchedule = True
                    ' A forced mail check schedules a session even in manual mode, using
                    ' enmSessionTypeNeeded = ManualForward.
                    If Globals.blnForceIncomingMailCheck Then
                        blnScheduling = True
                    End If
                End If
            End If
        End If

        If blnSchedule And Not Globals.blnProgramClosing Then
            lblForwardingNeeded.Text = "Forwarding pending"
            lblForwardingNeeded.BackColor = Color.DeepSkyBlue
            ReportForwardingNeeded(lblForwardingNeeded.Text)
            mnuBeginForwarding.Enabled = True
            If Not blnPlayedForwardingNotificationSound Or Globals.blnRepeatForwardingSound Then
                PlayForwardingNotification()
            End If
            If blnScheduling Then
                'Schedule the session after all the checks above for ability to forward have been completed successfully
                ts = Date.UtcNow.Subtract(Globals.dttLastSendTime)
                ' Even an automatic request waits until intAutoSendTime seconds have passed since
                ' dttLastSendTime, which DoAutomaticSend resets. With intAutoSendTime = 600,
                ' sessions start at most once every 10 minutes unless a mail check is forced.
                If ts.TotalSeconds >= Globals.intAutoSendTime Or Globals.blnForceIncomingMailCheck Then
                    Globals.RoutingLog("An HF session is needed.  Session type = " & enmSessionTypeNeeded.ToString() & ", automatic = " & blnScheduling.ToString(), False)
                    Globals.RoutingLog("Reason for HF session: " & strReason, False)
                    DoAutomaticSend(enmSessionTypeNeeded)
                End If
            Else
                'Not scheduling an HF session, but forwarding is needed
                'Send a notification Email if we have not already done so
                If Not Globals.blnProgramClosing And Not Globals.blnAutoNetworkEnable Then
                    If Globals.dlgHFForwarding Is Nothing Then
                        SendForwardingEmail()
                    End If
                End If
            End If
        Else
            'No forwarding needed now
            Try
                ' An empty label or "Shutting Down" is left as it is.
                If lblForwardingNeeded.Text <> "" And lblForwardingNeeded.Text <> "Shutting Down" Then 'Forwarding was pending but isn't now
                    lblForwardingNeeded.Text = ""
                    lblForwardingNeeded.BackColor = Color.White
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                    mnuBeginForwarding.Enabled = False
                    ResetPendingNotification()
                End If
            Catch
                Globals.Exception("[CheckRadioNetworkAutomaticSend 3] " & Err.Description, False)
            End Try
        End If
    End Sub

    Private Sub ReportForwardingNeeded(strText As String)
    End Sub

    ''' <summary>
    ''' Returns False only when a start attempt fails. It returns True and does nothing during the
    ''' startup delay, when intTrimodeProcessID is not negative, or when automatic control is off.
    ''' </summary>
    Public Function CheckStartTrimode() As Boolean
        CheckStartTrimode = True
        If (Date.UtcNow - dttStartTime).TotalSeconds < Globals.intStartupDelay Then Exit Function
        If Globals.intTrimodeProcessID < 0 Then
            If Globals.blnTrimodeInstalled Then
                If Globals.blnTrimodeAutoControl Then
                    If Not Globals.blnReportedTrimodeFailure Then 'We only do the following once...After that, do not control Trimode automatically
                        If Not (Globals.enmOperatingMode = Globals.OperatingMode.PostOffice) Then
                            Globals.ConfigureTrimodeForRMSRelay(Globals.strTrimodeFolder, False)  'PO mode has no Trimode
                            If Not Globals.StartTrimode() Then
                                CheckStartTrimode = False
                                Globals.Exception("[CheckRadioNetworkAutomaticSend]: Unable to start Trimode for radio network", False)
                                Globals.RoutingLog("Unable to start Trimode", False)
                                MessageBox.Show("Error trying to start Trimode automatically." & vbCr &
                                                vbCr & "Looking for " & Globals.strTrimodeFolder & "RMS Trimode.exe", "Unable to start Trimode.")
                            Else
                                ' This blocks the calling thread for 2 s after a successful start.
                                Thread.Sleep(2000)
                            End If
                        End If
                    End If

                End If
            End If
        End If
    End Function

    Private Sub DoAutomaticSend(enmSessionType As HFSession.HFSessionType)
        'Update the time to avoid session looping, setup the session to begin
        Globals.dttLastSendTime = Date.UtcNow
        Globals.strSelectedChannel = ""    'Only if this was picked explicitly should channel be selected
        Globals.RoutingLog("Launch HF session", False)
        mnuBeginForwarding.Enabled = False
        Globals.blnForceIncomingMailCheck = False 'Now that we are doing it, cancel one-time request
        Globals.dlgHFForwarding = New HFSession(enmSessionType)
        Globals.dlgHFForwarding.Show()
        blnSentForwardingEmail = False
    End Sub

    Public Sub CheckCoLocatedRMSforward()
        ' Static guard against re-entry while a pass is under way. Every normal exit after it is
        ' set clears it again.
        Static blnScheduling As Boolean = False
        Dim ts As TimeSpan
        Dim dblSeconds As Double
        Dim blnSchedule As Boolean = False
        If Not Globals.blnEnableCoLocatedRMS Then Exit Sub
        If Globals.dicCoLocatedRMS.Count = 0 Then Exit Sub
        If Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Then Exit Sub
        If Globals.enmOperatingMode = Globals.OperatingMode.LocalStore Then Exit Sub
        Dim enmSessionType As Globals.TelnetSessionType
        ts = Date.UtcNow - Globals.dttTelnetStopTime
        ' Telnet scheduling waits 60 s after a Telnet session stops and 10 min after one fails.
        If ts.TotalSeconds < 60 Then Exit Sub
        ts = Date.UtcNow - Globals.dttTelnetFailTime
        If ts.TotalMinutes < 10 Then Exit Sub
        If Globals.dlgTelnetForwarding IsNot Nothing Then
            Globals.DebugRouting("Not scheduling because a Telnet forwarding session is active")
            Exit Sub
        End If
        If Not blnScheduling Then
            blnScheduling = True
            If Globals.RadioNetworkNode() Then
                If Globals.blnAutoNetworkEnable Then
                    dblSeconds = 13
                Else
                    dblSeconds = 60
                End If
                ts = Date.UtcNow.Subtract(Globals.dttLastMessageQueueScan)
                ' Starting a scan ends this pass, so pending Telnet messages are checked on a
                ' later call, once the scan has finished. The interval is 13 s with automatic
                ' networking on and 60 s otherwise, unless a scan was requested.
                If ts.TotalSeconds >= dblSeconds Or Globals.blnNeedMessageQueueScan Then
                    StartMessageScan()
                    blnScheduling = False
                    Exit Sub
                Else
                    'Check if there are pending Telnet messages to send
                    If PendingTelnetHybridMessages() Then  'When using co-located RMS, we don't use HF for radio-only messages
                        Globals.DebugRouting("There are pending radio-only messages to be sent to a co-located RMS")
                        blnSchedule = True
                        enmSessionType = Globals.TelnetSessionType.AutomaticRadioNetwork
                    End If
                    If Globals.ForwardToCMS And Globals.blnCanReachCMSviaRMS Then   'This station handles CMS forwarding
                        If Globals.blnEnableForwardToCMS AndAlso PendingTelnetCMSMessages() Then
                            Globals.DebugRouting("There are pending messages to forward via Telnet to a CMS")
                            blnSchedule = True
                            enmSessionType = Globals.TelnetSessionType.AutomaticCMSForward
                        Else
                            Globals.DebugRouting("There are no pending messages to be forwarded to a CMS via Telnet")
                        End If
                    End If
                End If
            ElseIf Globals.ForwardToCMS Then
                'Non-Radio Network nodes do CMS forwarding if possible
                enmSessionType = Globals.TelnetSessionType.AutomaticCMSForward
                ts = Date.UtcNow.Subtract(Globals.dttLastSendTime)
                If (ts.TotalSeconds >= Globals.intAutoSendTime Or Globals.blnForceIncomingMailCheck) Then
                    If Globals.blnEnableForwardToCMS Then
                        If Globals.objLocalDatabase.CheckPendingOutboundCMS() Then
                            Globals.DebugRouting("It is time for non-hybrid station to forward messages to a CMS via Telnet")
                            blnSchedule = True
                            enmSessionType = Globals.TelnetSessionType.AutomaticCMSForward
                        End If
                    End If
                End If
            End If
            If blnSchedule And Not Globals.blnProgramClosing Then
                'Schedule the session after all the checks above for ability to forward have been completed successfully
                Globals.DebugRouting("A Telnet session is needed.  Session type = " & enmSessionType.ToString())
                DoAutomaticTelnetSend(enmSessionType)
            End If
            blnScheduling = False
        End If
    End Sub

    Private Sub DoAutomaticTelnetSend(enmSessionType As Globals.TelnetSessionType)
        ' The pending flags are cleared so the same messages are not scheduled again until a new
        ' scan sets them. The mail timestamps hold off an immediate mail check.
        Globals.blnPendingTelnetHybridMessages = False
        Globals.dttLastMailCheckTime = Date.UtcNow  'Don't check for mail immediately
        Globals.dttLastMailTryTime = Date.UtcNow
        Globals.blnPendingTelnetCMSMessages = False
        Globals.blnNewSMTPMessage = False
        Globals.dlgTelnetForwarding = New TelnetSession(enmSessionType)
        Globals.dlgTelnetForwarding.Show()
    End Sub

    Private Sub DoAutomaticTelnetCmsCheck()
        Globals.blnForceIncomingMailCheck = False
        Globals.blnNewSMTPMessage = False
        Globals.dttLastMailCheckTime = Date.UtcNow  'Don't check for mail immediately
        Globals.dttLastMailTryTime = Date.UtcNow
        Globals.dlgTelnetCmsForwarding = New TelnetCmsSession()
        Globals.dlgTelnetCmsForwarding.Show()
    End Sub

    ''' <summary>
    ''' Each of these returns False while a scan runs, because StartMessageScan clears the flags
    ''' before the scan starts.
    ''' </summary>
    Function PendingRadioOnlyMessages() As Boolean
        Return Not Globals.blnMessageScanRunning And Globals.blnPendingRadioOnlyMessages
    End Function

    Function PendingCMSMessages() As Boolean
        Return Not Globals.blnMessageScanRunning And Globals.blnPendingCMSMessages
    End Function

    Function PendingTelnetHybridMessages() As Boolean
        Return Not Globals.blnMessageScanRunning And Globals.blnPendingTelnetHybridMessages
    End Function

    Function PendingTelnetCMSMessages() As Boolean
        Return Not Globals.blnMessageScanRunning And Globals.blnPendingTelnetCMSMessages
    End Function

    Private Sub StartMessageScan()
        'Initiate a scan of the message queue for outgoing messages
        If Globals.blnMessageScanRunning Then Exit Sub 'Already running
        ' The time is taken when the scan is requested, so scan intervals count from the request,
        ' not from completion.
        Globals.dttLastMessageQueueScan = Date.UtcNow
        Globals.blnPendingRadioOnlyMessages = False
        Globals.blnPendingCMSMessages = False
        Globals.blnPendingTelnetHybridMessages = False
        Globals.blnPendingTelnetCMSMessages = False
        Globals.blnNeedMessageQueueScan = False     'This allows setting up for another scan while this one is still running
        Globals.blnMessageScanRunning = True   'The scan thread picks this up
    End Sub

    Private Sub MessageScanThread()
        'The file and database scan can take a second or two when there is a lot of activity with thousands of messages.
        'We do it in a separate thread.
        While Not Globals.blnProgramClosing
            ' Polled once a second, so a requested scan begins up to 1 s later.
            ' blnMessageScanFinished is set only after Running is cleared.
            If Globals.blnMessageScanRunning Then
                ScanMessageQueue()
                Globals.blnMessageScanRunning = False
                Globals.blnMessageScanFinished = True
            End If
            Thread.Sleep(1000)
        End While
        Globals.thrMessageScan = Nothing
        Exit Sub
    End Sub

End Class
