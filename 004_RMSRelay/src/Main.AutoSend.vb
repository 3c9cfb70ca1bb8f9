Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Threading
Imports WinlinkInterop

Partial Public Class Main
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' The Static counters keep their values across calls, so consecutive failures are counted
    ''' until a successful ping resets them. Every branch that reaches the ping moves
    ''' dttNextWatchPing forward, so calls made between scheduled times do nothing.
    ''' </summary>
    Private Sub DoWatchPing()
        Static intPingErrors As Integer = 0
        Static intRegisterErrors As Integer = 0
        'Do the periodic watch ping if needed
        If blnOfflineNotifyActive And intOfflineWatchHours > 0 And strOfflineWatchEmails <> "" Then
            ' Nothing happens until the scheduled UTC ping time is reached. While dttNextWatchPing
            ' is still in the past, each call tries again.
            If (DateTime.UtcNow >= dttNextWatchPing) Then
                Dim blnHaveError As Boolean = False
                ' A prior failed ping is passed to the connectivity check as blnHaveError.
                If intPingErrors > 0 Then blnHaveError = True
                If objWL2KInterop.HaveInternetConnection("Do watch ping", blnHaveError) Then
                    Try
                        Dim strResults As String = objWL2KInterop.WatchPing(strSiteCallsign, OfflineWatchProgram)
                        ' An empty result string means the service accepted the ping. Any other
                        ' text is treated as the error description.
                        If strResults = "" Then
                            ' On success the next ping is 65 minutes away, and both failure
                            ' counters go back to zero.
                            dttNextWatchPing = DateTime.UtcNow.AddMinutes(65)
                            Globals.RoutingLog("Successful WatchPing report that program is alive", False)
                            intPingErrors = 0
                            intRegisterErrors = 0
                        Else
                            intPingErrors += 1
                            Exception("Error # " & intPingErrors.ToString & " on WatchPing reporting program is alive: " & strResults, False)
                            Globals.RoutingLog("Error # " & intPingErrors.ToString & " on WatchPing reporting program is alive: " & strResults, False)
                            ' After a failed ping the retry is 30 minutes out, unless the
                            ' re-registration attempt below reschedules it.
                            dttNextWatchPing = DateTime.UtcNow.AddMinutes(30)
                            ' Re-registration is tried only when this second connectivity check
                            ' passes. Otherwise the 30-minute retry stands.
                            If objWL2KInterop.HaveInternetConnection("Do watch ping reregister", True) Then
                                'Failed - Try re-registering
                                strResults = SetOfflineWatchInformation("")
                                If strResults = "" Then
                                    Globals.RoutingLog("*** Successfully re-registered program watch", False)
                                    ' After a successful re-registration, the next ping comes in
                                    ' 10 minutes rather than 65, so the new registration is
                                    ' confirmed soon.
                                    dttNextWatchPing = DateTime.UtcNow.AddMinutes(10)
                                    intRegisterErrors = 0
                                Else
                                    intRegisterErrors += 1
                                    ' Errors whose text contains "Internet" are counted but not
                                    ' written to the routing log.
                                    If Not strResults.Contains("Internet") Then Globals.RoutingLog("Error registering program watch: " & strResults, False)
                                    ' A failed re-registration overrides the 30-minute retry set
                                    ' above and pushes the next ping to 65 minutes.
                                    dttNextWatchPing = DateTime.UtcNow.AddMinutes(65)
                                End If
                            End If
                        End If
                    Catch
                        ' If WatchPing throws, the next attempt is 30 minutes later.
                        Exception("Exception on WatchPing: " & Err.Description, False)
                        dttNextWatchPing = DateTime.UtcNow.AddMinutes(30)
                    End Try
                Else
                    ' No connection counts as a ping error, and the next attempt is 30 minutes
                    ' later.
                    intPingErrors += 1
                    Globals.RoutingLog("Cannot do WatchPing due to no Internet connection. Try # " & intPingErrors.ToString, False)
                    dttNextWatchPing = DateTime.UtcNow.AddMinutes(30)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only answers whether a daily propagation build should start now. It returns True when every
    ''' gate passes and never changes intAutoNetFileLastDay itself.
    ''' </summary>
    Private Function CheckDailyPropagationUpdate() As Boolean
        ' Records how far the checks got, so the exception message shows which stage failed.
        Dim intStage As Integer = 0
        Try
            If Not FastInternetCheck(True) Then Return False
            intStage = 1
            ' Every condition must hold: auto generation is on, the mode is not PostOffice, and
            ' Trimode is installed. Also, the day has changed since the last build or an update
            ' was requested, no matrix or file build is running here or in objRouting, and no HF
            ' session is active.
            If blnAutoNetFileGen And enmOperatingMode <> OperatingMode.PostOffice And blnTrimodeInstalled And
            (Now.Day <> intAutoNetFileLastDay Or blnUpdatePropogationAndMPS) And
            Not objRouting.MakingPropagationMatrix And
            Not objRouting.MakingPropagationFiles And
            Not HFSessionActive() And
            Not blnMakingPropagationMatrix Then
                intStage = 2
                If blnTrimodeAutoControl Then
                    ' Under automatic Trimode control, the build waits until Trimode has run for
                    ' intPropagationBuildDelaySeconds. An unset start time blocks it entirely. For
                    ' example, with a delay of 120 and Trimode started 90 seconds ago, 90 < 120
                    ' gives False.
                    If dttTrimodeStartTime = Nothing OrElse ((DateTime.UtcNow - dttTrimodeStartTime).TotalSeconds < intPropagationBuildDelaySeconds) Then Return False
                End If
                intStage = 3
                'Only build propagation once per day and after startup
                If (DateTime.Now.Hour * 60 + Now.Minute) >= intAutoNetFileGenTime And blnFinishedInitialization And blnReportedVersion Then
                    Return True
                End If
            End If
        Catch
            Exception("[CheckDailyPropagationUpdate] (" & intStage.ToString & ") exception: " & Err.Description, False)
            ' After any exception, CheckObjReferences is called with this method's name, and the
            ' method then falls through to return False.
            CheckObjReferences("CheckDailyPropagationUpdate")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Runs as the body of thrSFIupdate. It sets thrSFIupdate to Nothing on every exit path, so a
    ''' Nothing value tells other code the download has finished.
    ''' </summary>
    Private Sub ThreadUpdateSFI()
        ' PostOffice stations never download SFI, and only the thread reference is cleared.
        If enmOperatingMode = OperatingMode.PostOffice Then
            thrSFIupdate = Nothing
            Exit Sub
        End If
        Try
            Dim strResponse As String
            objSFIhelper = New SFIhelper
            ' At most two download attempts, each passing 60 to GetSFI. The loop stops early on a
            ' non-empty response or when StopSFIUpdate has set blnStopSFIUpdate.
            For intCount As Integer = 1 To 2
                If blnStopSFIUpdate Then Exit For
                strResponse = objSFIhelper.GetSFI(strDataDirectory, 60)
                If strResponse <> "" Then Exit For
            Next
            ' If a stop request ends the loop before any attempt, strResponse is Nothing. VB
            ' compares Nothing equal to "", so that case takes the error branch.
            If strResponse <> "" Then
                ' A non-numeric response makes Convert.ToInt32 throw. The Catch below then reports
                ' it, and nothing is saved or passed to routing.
                intSFI = Convert.ToInt32(strResponse)
                dttLastSFIDownload = DateTime.UtcNow
                ' The value and its UTC download time are written to the INI file and flushed, so
                ' they persist after this update.
                objINIFile.WriteInteger("Properties", "SFI", intSFI)
                objINIFile.WriteString("Properties", "LastSFIdownload", FormatDate(dttLastSFIDownload, False))
                objINIFile.Flush()
                RoutingLog("Updated SFI value to " & intSFI.ToString & " From " & objSFIhelper.GetSFIsite, False)
                If objRouting IsNot Nothing Then
                    Dim blnParamPresent As Boolean
                    ' The routing parameter is set while holding objPropagationLock, so it does
                    ' not change during other code that holds the same lock.
                    SyncLock objPropagationLock
                        blnParamPresent = objRouting.SetIntParameter("SFI", intSFI)
                    End SyncLock
                    ' SetIntParameter returns False when the routing object does not recognize the
                    ' name. That is logged rather than treated as an exception.
                    If Not blnParamPresent Then Globals.RoutingLog("Unrecognized parameter: SFI", True)
                End If
            Else
                Dim strError As String = objSFIhelper.GetErrorMessage()
                RoutingLog("Unable to update SFI value: " & strError, False)
            End If
            objSFIhelper.Close()
        Catch
            Exception("Main.ThreadUpdateSFI exception: " & Err.Description, False)
            Try
                If objSFIhelper IsNot Nothing Then objSFIhelper.Close()
            Catch
            End Try
        End Try
        ' Reached after both the normal path and the Catch, so the helper and thread references
        ' are always released here.
        objSFIhelper = Nothing
        thrSFIupdate = Nothing
    End Sub
    ''' <summary>
    ''' Sets the stop flag first, so the download loop exits after its current attempt. It then
    ''' waits up to 3 seconds for the thread, aborts it if it is still alive, and closes the helper.
    ''' Any errors during shutdown are swallowed.
    ''' </summary>
    Private Sub StopSFIUpdate()
        Try
            blnStopSFIUpdate = True
            If thrSFIupdate IsNot Nothing Then
                If thrSFIupdate.IsAlive Then
                    ' Join returns as soon as the thread ends or after 3000 ms. The Abort below is
                    ' attempted only if the thread was alive before the wait.
                    thrSFIupdate.Join(3000)
                    Try
                        thrSFIupdate.Abort()
                    Catch
                    End Try
                End If
                thrSFIupdate = Nothing
            End If
            If objSFIhelper IsNot Nothing Then
                objSFIhelper.Close()
                objSFIhelper = Nothing
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' One scheduling pass for HF sessions. It is gated in order by: shutdown or mode, Trimode
    ''' start, startup delay, propagation builds, a 10-second throttle, and active connections.
    ''' Further gates are recent disconnects, manual stops, permitted hours, and delays after
    ''' receiving. Only then does it decide from the pending-message flags whether forwarding is
    ''' pending and whether to launch a session now.
    ''' </summary>
    Private Sub CheckRadioNetworkAutomaticSend()
        Dim dblMinScanSeconds As Double
        Dim blnPendingSendSession As Boolean = False
        Dim blnDoAutoSend As Boolean = False
        Dim strReason As String = ""
        Dim strStage As String
        ' Exits before anything else when closing, in PostOffice mode, or with no routing object.
        If blnMainClosing Or enmOperatingMode = OperatingMode.PostOffice Or objRouting Is Nothing Then Exit Sub
        Dim tspDiff As TimeSpan = (DateTime.UtcNow - dttStartTime)
        Dim dblProgramRunningSeconds As Double = tspDiff.TotalSeconds
        'Check for Trimode failure
        If Not blnReportedTrimodeFailure Then
            'Attempt to start Trimode if needed
            If Not CheckStartTrimode() Then blnReportedTrimodeFailure = True
        End If
        'Exit if we're shutting down
        If blnMainClosing Or enmOperatingMode = OperatingMode.LocalStore Then Exit Sub 'Shutting down
        ' During the startup delay only the status label is updated. For example, with
        ' intStartupDelay = 60 and 44.6 seconds elapsed, Convert.ToInt32(15.4) shows "(15)".
        If dblProgramRunningSeconds < intStartupDelay Then
            Dim intDelayLeft As Integer = Convert.ToInt32(intStartupDelay - dblProgramRunningSeconds)
            lblForwardingNeeded.Text = "Waiting for startup delay (" & intDelayLeft.ToString & ")"
            lblForwardingNeeded.BackColor = Color.Cyan
            ReportForwardingNeeded(lblForwardingNeeded.Text)
            Exit Sub
        End If
        strStage = "starting"
        'For now, don't mess with the screen until after the startup delay period
        Try
            strStage = "1"
            ' While any propagation build runs, the label names the build and the pass stops. The
            ' local flag is checked before the routing object's flags.
            If blnMakingPropagationMatrix Or objRouting.MakingPropagationMatrix Or objRouting.MakingPropagationFiles Then
                strStage = "2"
                If blnMakingPropagationMatrix Then
                    lblForwardingNeeded.Text = "Creating propagation matrix"
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                Else
                    If objRouting.MakingPropagationMatrix Then
                        lblForwardingNeeded.Text = "Building propagation matrix"
                        ReportForwardingNeeded(lblForwardingNeeded.Text)
                    Else
                        lblForwardingNeeded.Text = "Creating propagation files"
                        ReportForwardingNeeded(lblForwardingNeeded.Text)
                    End If
                End If
                strStage = "3"
                lblForwardingNeeded.BackColor = Color.Cyan
                ReportForwardingNeeded(lblForwardingNeeded.Text)
                DebugRouting("Waiting for propagation matrix to be created")
                Exit Sub
            Else
                strStage = "4"
                ' Once a build or startup state ends, the leftover label text is cleared and a
                ' message queue scan is forced, so pending flags are refreshed before scheduling
                ' resumes.
                If lblForwardingNeeded.Text.StartsWith("Waiting for startup delay") Or lblForwardingNeeded.Text = "Creating propagation matrix" Or lblForwardingNeeded.Text = "Initializing" Then
                    ForceMessageQueueScan()
                    lblForwardingNeeded.Text = ""
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                End If
            End If
        Catch
            Exception("[CheckRadioNetworkAutomaticSend 1] Stage " & strStage & " " & Err.Description, False)
        End Try
        'Don't do checks too frequently
        Dim tsp As TimeSpan = Date.UtcNow.Subtract(dttLastAutoCheck)
        ' This throttle sits after the label updates, so status text still refreshes on every call
        ' while the heavier checks run at most every 10 seconds.
        If tsp.TotalSeconds < 10 Then
            Exit Sub
        End If
        dttLastAutoCheck = Date.UtcNow
        'Check to see if it is time for a co-located RMS to forward
        CheckCoLocatedRMSforward()
        'See if we have any incoming connections
        Try
            ' Any active incoming HF connection disables manual forwarding, resets the pending
            ' notification, and ends the pass.
            If HFconnectionsActive() Then
                mnuBeginForwarding.Enabled = False
                ResetPendingNotification()
                lblForwardingNeeded.Text = "Incoming connection active"
                lblForwardingNeeded.BackColor = Color.Cyan
                ReportForwardingNeeded(lblForwardingNeeded.Text)
                Exit Sub
            Else
                ' Only text this branch wrote earlier is cleared, so other status messages are
                ' left alone.
                If lblForwardingNeeded.Text = "Incoming connection active" Then
                    lblForwardingNeeded.Text = ""
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                End If
            End If
            'Bail if we have an outgoing connection
            If dlgHFForwarding IsNot Nothing Then
                ' An open dlgHFForwarding means an outgoing session exists, so no second session
                ' is scheduled.
                mnuBeginForwarding.Enabled = False
                ResetPendingNotification()
                lblForwardingNeeded.Text = "Send in progress"
                lblForwardingNeeded.BackColor = Color.Cyan
                ReportForwardingNeeded(lblForwardingNeeded.Text)
                DebugRouting("Not scheduling because an HF forwarding session is active")
                Exit Sub
            Else
                If lblForwardingNeeded.Text = "Send in progress" Then
                    lblForwardingNeeded.Text = ""
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                End If
            End If
        Catch ex As Exception
            Exception("[CheckRadioNetworkAutomaticSend 2] " & Err.Description, False)
        End Try
        'Bail if incoming connection needs time to clean up
        tspDiff = (DateTime.UtcNow - dttHFDisconnectTime)
        ' Waits 4 seconds after an HF disconnect before scheduling anything.
        If tspDiff.TotalSeconds < 4 Then
            DebugRouting("Not scheduling because an incoming connection recently ended")
            Exit Sub
        End If
        'Don't automatically send if user just stopped a session manually
        tspDiff = (DateTime.UtcNow - dttManualStopTime)
        ' The manual-stop hold applies only when automatic networking is enabled. It lasts
        ' intManualStopTime seconds from dttManualStopTime.
        If tspDiff.TotalSeconds < intManualStopTime And blnAutoNetworkEnable Then
            DebugRouting("Not scheduling because an HF session was manually stopped")
            Exit Sub
        End If
        'See if we are in a designated night-owl forwarding hour
        If strRadioForwardingHours.Length = 24 Then
            Dim intHourNow As Integer = DateTime.UtcNow.Hour
            ' strRadioForwardingHours holds one character per UTC hour, and "1" allows that hour.
            ' For example, at 05 UTC a string starting "000001" allows forwarding. Any length
            ' other than 24 disables the hour filter. This exit also skips the label reset at the
            ' end.
            If strRadioForwardingHours(intHourNow) <> "1" Then
                Exit Sub
            End If
        End If
        'Bail if incoming connection needs time to clean up
        tspDiff = (DateTime.UtcNow - dttLastReceiveTime)
        ' Holds off for intDelayAfterSendOrReceive seconds after the last receive.
        If tspDiff.TotalSeconds < intDelayAfterSendOrReceive Then
            DebugRouting("Not scheduling because an incoming connection needs to clean up")
            Exit Sub
        End If
        'BLOCK_10 Start
        If blnMakingPropagationMatrix Or
        objRouting.MakingPropagationMatrix Or
        objRouting.MakingPropagationFiles Then
            ' The propagation check is repeated here because a build may have started since the
            ' first check earlier in the pass.
            DebugRouting("Not scheduling because the propagation matrix is being built (2)")
            Exit Sub
        End If
        WaitForInternetCheck(15)
        'BLOCK_10 END
        'Scan the message queue if needed
        If RadioNetworkNode() Then
            ' A finished scan is acknowledged by clearing the flag, and no new scan starts in that
            ' same pass. Otherwise a scan is requested once its interval has passed or when one is
            ' demanded.
            If Not blnMessageScanFinished Then
                'Scan the message queue when needed for the RMS Express-style sessions
                If blnAutoNetworkEnable Then
                    ' Automatic networking rescans every 5 seconds, otherwise every 10 seconds.
                    dblMinScanSeconds = 5
                Else
                    dblMinScanSeconds = 10
                End If
                tspDiff = (DateTime.UtcNow.Subtract(dttLastMessageQueueScan))
                ' StartMessageScan only sets flags and clears pending results. The Pending* checks
                ' below return False while the scan is running.
                If tspDiff.TotalSeconds >= dblMinScanSeconds Or blnNeedMessageQueueScan Then
                    'Do the scan if it is running, but Not done.
                    StartMessageScan()
                End If
            Else
                blnMessageScanFinished = False
            End If
            'Check flag variables for transmit side, and set flag variables for compressed routes
            If PendingRadioOnlyMessages() Then
                ' Radio-only traffic alone marks forwarding as pending. An immediate session also
                ' needs automatic networking.
                DebugRouting("There are pending radio-only messages to be sent")
                strReason = "Pending outgoing radio-only messages"
                blnDoAutoSend = True
                enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticRadioNetwork
                If blnAutoNetworkEnable Then blnPendingSendSession = True
            End If
            ' The CMS checks run only if the CMS was last known to be reachable. CanReachCMSviaRMS
            ' below may set the flag to False, which skips this block on later passes.
            If ForwardToCMS() And blnCanReachCMSviaRMS Then
                'BLOCK_24 Start
                If blnEnableForwardToCMS AndAlso
            PendingCMSMessages() Then
                    blnCanReachCMSviaRMS = CanReachCMSviaRMS(False)
                    RoutingLog("Forward messages to CMS: Can reach CMS = " & blnCanReachCMSviaRMS.ToString, False)
                    If blnCanReachCMSviaRMS Then
                        DebugRouting("There are pending messages to forward via HF to a CMS")
                        strReason = "Pending messages to forward to a CMS"
                        blnDoAutoSend = True
                        enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                        ' Both flags must be set for an immediate session. Otherwise forwarding is
                        ' only shown as pending. The try time is recorded when a session is
                        ' queued.
                        If blnAutoForwardToCMS And blnAutoNetworkEnable Then
                            blnPendingSendSession = True
                            dttLastMailTryTime = DateTime.UtcNow
                        End If
                    End If
                Else
                    DebugRouting("There are no pending messages to be forwarded to a CMS")
                End If
                ' Runs even if forwarding was already chosen. When both apply, the type stays
                ' AutomaticCMSForward and the reason text becomes the mail check.
                If blnEnableIncomingMailCheck AndAlso
          NeedPactorCmsMailCheck() Then
                    blnCanReachCMSviaRMS = CanReachCMSviaRMS(False)
                    If blnCanReachCMSviaRMS Then
                        DebugRouting("It is time to check a CMS for incoming messages via HF")
                        strReason = "Time for incoming mail check"
                        blnDoAutoSend = True
                        enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                        ' VB's And binds tighter than Or, so this means (automatic networking and
                        ' automatic mail check) or a forced check.
                        If blnAutoNetworkEnable And blnEnableAutoMailCheck Or blnForceIncomingMailCheck Then
                            blnPendingSendSession = True
                            dttLastMailTryTime = DateTime.UtcNow
                        End If
                    End If
                End If
                'BLOCK_24 END
            End If
        Else
            ' Non-radio-network stations only schedule CMS traffic, and only when CMS forwarding
            ' applies.
            If ForwardToCMS() Then
                If AutoForwardToCMS() Or blnForceIncomingMailCheck Then
                    enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                    mnuBeginForwarding.Enabled = True
                    Dim tspDiff2 As TimeSpan = (Date.UtcNow.Subtract(dttLastSendTime))
                    ' And and AndAlso evaluate left to right, so the database is queried only when
                    ' no session is open and intAutoSendTime has elapsed or a check is forced.
                    If dlgHFForwarding Is Nothing And (tspDiff2.TotalSeconds >= intAutoSendTime Or blnForceIncomingMailCheck) And
          blnEnableForwardToCMS AndAlso
          objLocalDatabase.CheckPendingOutboundCMS Then
                        'Post Office needs to forward outbound messages
                        blnCanReachCMSviaRMS = CanReachCMSviaRMS(False)
                        If blnCanReachCMSviaRMS Then
                            DebugRouting("It is time for non-hybrid station to forward messages to a CMS via HF")
                            strReason = "Non-hybrid station needs to forward messages to a CMS"
                            blnDoAutoSend = True
                            enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                            If blnAutoForwardToCMS Or blnForceIncomingMailCheck Then
                                blnPendingSendSession = True 'Do a full-service session for non-hybid forwarding
                            End If
                        End If
                    ElseIf blnEnableIncomingMailCheck AndAlso
           NeedPactorCmsMailCheck() Then
                        'Post Office needs to check for incoming mail
                        blnCanReachCMSviaRMS = CanReachCMSviaRMS(False)
                        If blnCanReachCMSviaRMS Then
                            DebugRouting("It is time for a non-hybrid station to check for incoming mail from a CMS via HF")
                            strReason = "Non-hybrid station needs to check for incoming mail"
                            blnDoAutoSend = True
                            enmSessionTypeNeeded = HFSession.HFSessionType.AutomaticCMSForward
                            If blnEnableAutoMailCheck And blnAutoNetworkEnable Then
                                blnPendingSendSession = True 'Do a full-service session for non-hybid forwarding
                            End If
                        End If
                    End If
                Else
                    ' Without automatic CMS forwarding, the session type is ManualForward, and
                    ' only a forced mail check queues an immediate session.
                    enmSessionTypeNeeded = HFSession.HFSessionType.ManualForward
                    mnuBeginForwarding.Enabled = True
                    Dim tspDiff2 As TimeSpan = (Date.UtcNow.Subtract(dttLastSendTime))
                    If dlgHFForwarding Is Nothing And tspDiff2.TotalSeconds >= intAutoSendTime And
            blnEnableForwardToCMS AndAlso
            objLocalDatabase.CheckPendingOutboundCMS Then
                        strReason = "Pending messages need to be sent to a CMS"
                        blnDoAutoSend = True
                    ElseIf blnEnableIncomingMailCheck Or blnForceIncomingMailCheck Then
                        If NeedPactorCmsMailCheck() Then
                            strReason = "Need to check for incoming mail.  ForceIncomingMailCheck=" & blnForceIncomingMailCheck.ToString
                            blnDoAutoSend = True
                            If blnForceIncomingMailCheck Then
                                blnPendingSendSession = True
                            End If
                        End If
                    End If
                End If
            End If
        End If
        ' blnDoAutoSend means some check found work, and blnPendingSendSession means one of them
        ' allows launching now. Either way, the label and menu show pending forwarding.
        If blnDoAutoSend And Not blnProgramClosing Then
            lblForwardingNeeded.Text = "Forwarding pending"
            lblForwardingNeeded.BackColor = Color.DeepSkyBlue
            ReportForwardingNeeded(lblForwardingNeeded.Text)
            mnuBeginForwarding.Enabled = True
            If Not blnPlayedForwardingNotificationSound Or blnRepeatForwardingSound Then
                PlayForwardingNotification()
            End If
            If blnPendingSendSession Then
                'Do a session right away
                If DateTime.UtcNow.Subtract(dttLastSendTime).TotalSeconds >= intAutoSendTime Or blnForceIncomingMailCheck Then
                    RoutingLog("An HF session is needed.  Session type = " & enmSessionTypeNeeded.ToString & ", automatic = " & blnPendingSendSession.ToString, False)
                    RoutingLog("Reason for HF session: " & strReason, False)
                    DoAutomaticSend(enmSessionTypeNeeded)
                End If
            Else
                'Send an email if there is no send session currently active and if it is allowed
                If Not blnProgramClosing And Not blnAutoNetworkEnable And dlgHFForwarding Is Nothing Then
                    SendForwardingEmail()
                End If
            End If
        Else
            Try
                ' With nothing to send, any status text except "Shutting Down" is cleared, and
                ' manual forwarding is disabled.
                If lblForwardingNeeded.Text <> "" And Not lblForwardingNeeded.Text = "Shutting Down" Then
                    lblForwardingNeeded.Text = ""
                    lblForwardingNeeded.BackColor = Color.White
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                    mnuBeginForwarding.Enabled = False
                    ResetPendingNotification()
                End If
            Catch ex As Exception
                Exception("[CheckRadioNetworkAutomaticSend 3] " & Err.Description, False)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Receives every status text set on lblForwardingNeeded. Its body is empty, so these calls
    ''' have no further effect.
    ''' </summary>
    Private Sub ReportForwardingNeeded(strText As String)
    End Sub
    ''' <summary>
    ''' Returns False only when a start attempt fails. It returns True both when no start is needed
    ''' and when the start succeeds. The caller then sets blnReportedTrimodeFailure, which stops
    ''' further attempts.
    ''' </summary>
    Function CheckStartTrimode() As Boolean
        Dim blnHaveError As Boolean = True
        'Attempt to start Trimode if needed
        If (DateTime.UtcNow - dttStartTime).TotalSeconds >= intStartupDelay And
        intTrimodeProcessID < 0 And
        blnTrimodeInstalled And
        blnTrimodeAutoControl And
        Not blnReportedTrimodeFailure And
        Not enmOperatingMode = OperatingMode.PostOffice Then
            ' Trimode is configured for this relay before every start attempt.
            ConfigureTrimodeForRMSRelay(strTrimodeFolder, False)
            If Not StartTrimode() Then
                blnHaveError = False
                Exception("[CheckRadioNetworkAutomaticSend]: Unable to start Trimode for radio network", False)
                RoutingLog("Unable to start Trimode", False)
                ' MessageBox.Show is modal, so the calling pass waits until the operator dismisses
                ' it.
                MessageBox.Show("Error trying to start Trimode automatically." & vbCr & vbCr _
                  & "Looking for " & strTrimodeFolder & "RMS Trimode.exe", "Unable to start Trimode.")
            Else
                ' Pauses this thread for 2 seconds after a successful start.
                Thread.Sleep(2000)
            End If
        End If
        Return blnHaveError
    End Function
    ''' <summary>
    ''' Stamps dttLastSendTime first, so the intAutoSendTime gates count from this launch. It clears
    ''' the force flag, so one forced request yields one session. The non-Nothing dlgHFForwarding
    ''' then blocks further scheduling until the session ends.
    ''' </summary>
    Private Sub DoAutomaticSend(enmSessionType As HFSession.HFSessionType)
        dttLastSendTime = Date.UtcNow
        strSelectedChannel = ""
        RoutingLog("Launch HF session", False)
        mnuBeginForwarding.Enabled = False
        blnForceIncomingMailCheck = False
        dlgHFForwarding = New HFSession(enmSessionType)
        dlgHFForwarding.Show()
        blnSentForwardingEmail = False
    End Sub
    ''' <summary>
    ''' Decides whether a Telnet session to a co-located RMS is needed and launches it. The timing
    ''' gates run first, then a scan request or a check of the pending Telnet flags.
    ''' </summary>
    Sub CheckCoLocatedRMSforward()
        Dim enmSessionType As TelnetSessionType
        Dim dblMinScanSeconds As Double
        Dim blnDoAutoSend As Boolean = False
        ' Static guard against re-entry. It is set before the scan logic and cleared on both
        ' return paths below.
        Static blnBusy As Boolean = False
        'See if we're at the limit for total number of simultaneous incoming connections
        If Not blnEnableCoLocatedRMS Or dicCoLocatedRMS.Count = 0 Or enmOperatingMode = OperatingMode.PostOffice Or enmOperatingMode = OperatingMode.LocalStore Then Exit Sub
        'Bail if we just finished a telnet forwarding session
        If (DateTime.UtcNow - dttTelnetStopTime).TotalSeconds < 60 Then
            Exit Sub
        End If
        'get here only if there is no active Telnet session and it is more than 60 seconds after the end of one.
        If (DateTime.UtcNow - dttTelnetFailTime).TotalMinutes < 10 Then
            Exit Sub
        End If
        If dlgTelnetForwarding IsNot Nothing Then Globals.DebugRouting("Not scheduling because a Telnet forwarding session is active") : Exit Sub
        If blnBusy Then
            Exit Sub
        End If
        blnBusy = True
        Try
        'Scan the message queue if needed
        If RadioNetworkNode() Then
            If blnAutoNetworkEnable Then
                ' Automatic networking rescans every 13 seconds, otherwise every 60 seconds.
                dblMinScanSeconds = 13
            Else
                dblMinScanSeconds = 60
            End If
            Dim tspDiff As TimeSpan = (DateTime.UtcNow.Subtract(dttLastMessageQueueScan))
            If tspDiff.TotalSeconds >= dblMinScanSeconds Or blnNeedMessageQueueScan Then
                'Do the scan if it is running, but Not done.  Scanning might invole a CMS check
                StartMessageScan()
                blnBusy = False
                Return
            Else
                If PendingTelnetHybridMessages() Then
                    DebugRouting("There are pending radio-only messages to be sent to a co-located RMS")
                    blnDoAutoSend = True
                    enmSessionType = TelnetSessionType.AutomaticRadioNetwork
                End If
                ' Telnet CMS forwarding follows the same reachability flag as the HF path. A later
                ' CMS check replaces the radio-network session type.
                If ForwardToCMS() And blnCanReachCMSviaRMS Then
                    If blnEnableForwardToCMS AndAlso
             PendingTelnetCMSMessages() Then
                        DebugRouting("There are pending messages to forward via Telnet to a CMS")
                        blnDoAutoSend = True
                        enmSessionType = TelnetSessionType.AutomaticCMSForward
                    Else
                        DebugRouting("There are no pending messages to be forwarded to a CMS via Telnet")
                    End If
                End If
            End If
        Else
            'Data transmit side
            If ForwardToCMS() Then
                ' The type is set up front, but a session starts only if the condition below also
                ' sets blnDoAutoSend.
                enmSessionType = TelnetSessionType.AutomaticCMSForward
                Dim tspDiff2 As TimeSpan = DateTime.UtcNow.Subtract(dttLastSendTime)
                ' AndAlso short-circuits, so the outbound CMS query runs only after the send
                ' interval has elapsed or a check is forced.
                If (tspDiff2.TotalSeconds >= intAutoSendTime Or blnForceIncomingMailCheck) AndAlso
           blnEnableForwardToCMS AndAlso
           objLocalDatabase.CheckPendingOutboundCMS Then
                    DebugRouting("It is time for non-hybrid station to forward messages to a CMS via Telnet")
                    blnDoAutoSend = True
                    enmSessionType = TelnetSessionType.AutomaticCMSForward
                End If
            End If
        End If
        If blnDoAutoSend And Not blnProgramClosing Then
            DebugRouting("A Telnet session is needed.  Session type = " & enmSessionType.ToString)
            DoAutomaticTelnetSend(enmSessionType)
        End If
        Finally
            blnBusy = False
        End Try
    End Sub
    ''' <summary>
    ''' Clears the Telnet pending flags, so later passes do not relaunch until a new scan sets them
    ''' again. It also stamps the mail check and try times. dttLastSendTime is left unchanged here.
    ''' </summary>
    Private Sub DoAutomaticTelnetSend(enmSessionType As TelnetSessionType)
        blnPendingTelnetHybridMessages = False
        dttLastMailCheckTime = DateTime.UtcNow
        dttLastMailTryTime = DateTime.UtcNow
        blnPendingTelnetCMSMessages = False
        blnNewSMTPMessage = False
        dlgTelnetForwarding = New TelnetSession(enmSessionType)
        dlgTelnetForwarding.Show()
    End Sub
    ''' <summary>
    ''' Clears the force and new-message flags and stamps both mail times before opening the Telnet
    ''' CMS session.
    ''' </summary>
    Private Sub DoAutomaticTelnetCmsCheck()
        blnForceIncomingMailCheck = False
        blnNewSMTPMessage = False
        dttLastMailCheckTime = DateTime.UtcNow
        dttLastMailTryTime = DateTime.UtcNow
        dlgTelnetCmsForwarding = New TelnetCmsSession()
        dlgTelnetCmsForwarding.Show()
    End Sub
    ''' <summary>
    ''' Each Pending helper returns False while a scan is running, so results from a scan still in
    ''' progress are never acted on.
    ''' </summary>
    Function PendingRadioOnlyMessages() As Boolean
        Return Not blnMessageScanRunning And blnPendingRadioOnlyMessages
    End Function
    Function PendingCMSMessages() As Boolean
        Return Not blnMessageScanRunning And blnPendingCMSMessages
    End Function
    Function PendingTelnetHybridMessages() As Boolean
        Return Not blnMessageScanRunning And blnPendingTelnetHybridMessages
    End Function
    Function PendingTelnetCMSMessages() As Boolean
        Return Not blnMessageScanRunning And blnPendingTelnetCMSMessages
    End Function
    ''' <summary>
    ''' Does nothing if a scan is already running, so the timestamp is not moved. Otherwise it
    ''' records the scan time, clears all pending results and the scan request, and marks the scan
    ''' as running.
    ''' </summary>
    Private Sub StartMessageScan()
        If blnMessageScanRunning Then Exit Sub
        dttLastMessageQueueScan = DateTime.UtcNow
        blnPendingRadioOnlyMessages = False
        blnPendingCMSMessages = False
        blnPendingTelnetHybridMessages = False
        blnPendingTelnetCMSMessages = False
        blnNeedMessageQueueScan = False
        blnMessageScanRunning = True
    End Sub
End Class
