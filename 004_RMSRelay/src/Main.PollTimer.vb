Option Compare Text

Imports System.Threading
Imports System.Net.Mail
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net.Sockets
Imports System.IO
Imports System.Security.Permissions
Imports nsoftware.IPWorks
Imports System.Management
Imports System.Drawing.Drawing2D
Imports RMSDatabaseLib
Imports SyslogLib
Imports System.Security.AccessControl
Imports RoutingLib
Imports WinlinkInterop
Imports WinlinkMQTT
Imports WinlinkServiceClasses
Imports XMLlib
Imports MD5lib

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs on every tick of tmrPoll as the window's heartbeat. The timer is stopped on entry and
    ''' started again only at the very end, so a slow pass (purges, waiting on the Internet check,
    ''' starting threads) can never overlap the next tick. Each stage sets strAction first, so a
    ''' logged exception names the stage that failed. Most stages catch their own errors, so one
    ''' failing stage does not skip the ones after it.
    ''' </summary>
    Private Sub tmrPoll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick

        ' This exit comes before the timer is stopped, so the timer keeps ticking and the flag is
        ' tested again on every interval until it is set.
        If blnFinishedInitialization = False Then Exit Sub

        ' These Static locals keep their values between ticks for the life of the form and record
        ' when each periodic job last ran.
        Static intTicksInMinute As Integer = 99
        ' A value of -1 never equals Now.Day (1 to 31), so the daily block runs at the first hour
        ' change seen after startup.
        Static intLastDayChecked As Integer = -1
        ' A value of -1 never equals a UTC hour (0 to 23), so the hourly block runs on the very
        ' first pass after startup.
        Static intLastHourChecked As Integer = -1
        Static blnLastInternetStatus As Boolean
        Static dttLastDBpurgeAttempt As Date = Nothing
        Static dttLastSFIpostCheckTime As Date = Now
        ' Starting at Now, set on the first pass, delays the first stuck-connection purge by a
        ' full 30 seconds instead of running it at once.
        Static dttLastConnPurge As Date = Now
        ' The 12-hour repost of the version record counts from the first pass, not from
        ' Date.MinValue, so the first forced repost comes 12 hours after startup.
        Static dttLastPostVersion As Date = Now
        ' Because this starts False, a station already in radio-network mode on the first pass
        ' counts as a switch and sets blnCheckNetworkMessages.
        Static blnLastRadioNetworkstate As Boolean = False

        Dim strAction As String = "Starting"
        Try
            ' Stopping the timer has its own Try, so a failure here cannot skip the pass. The
            ' early exits for closing, for session ending and for the automatic-update restart
            ' leave the timer stopped, which ends polling for good.
            tmrPoll.Stop()
        Catch ex As Exception

        End Try

        Try

            strAction = "Check shutting down"

            ' The shutdown checks come before any work. A non-empty strSessionEnding is logged,
            ' the form is closed from this UI-thread timer, and the pass stops without restarting
            ' the timer.
            If blnMainClosing Then
                Exit Sub
            ElseIf strSessionEnding <> "" Then
                RoutingLog("Windows shutdown: " & strSessionEnding & ".  Stopping program.", False)
                CloseMainFromUiTimer()
                Exit Sub
            End If

            CheckObjReferences("tmrMain " & strAction)

            strAction = "Check operating mode change"

            ' The flag is cleared before SetOperatingMode runs, so a new request raised during
            ' that call stays set and is handled on the next pass instead of being lost.
            If Globals.blnSetOperatingMode Then
                Globals.blnSetOperatingMode = False
                Call SetOperatingMode()
            End If

            strAction = "Check CMS connection"

            Try

                'Check CMS connection

                intCMSCheckTime += 1

                ' intCMSCheckTime counts passes, and the test is strictly greater. With
                ' intInternetPollTime = 60, the count reaches 61 on the 61st pass, the check runs
                ' and the count goes back to 0. blnForceCMSCheck runs the check on this pass
                ' whatever the count.
                If intCMSCheckTime > intInternetPollTime Or blnForceCMSCheck Then

                    ' For a forced check, dttLastCheckCanReachCMS is moved back one day, so any
                    ' code comparing against it sees a reachability result that is a day old.
                    If blnForceCMSCheck Then dttLastCheckCanReachCMS = Now.ToUniversalTime.AddDays(-1)

                    blnForceCMSCheck = False

                    intCMSCheckTime = 0

                    'Do a lengthy CMS update

                    Try
                        ' The CMS check runs on a background thread so the UI thread is not
                        ' blocked. IsBackground lets the process exit without waiting for the
                        ' thread to finish.
                        thrCheckCMS = New System.Threading.Thread(AddressOf CheckCMSThread)
                        thrCheckCMS.IsBackground = True
                        thrCheckCMS.Start()
                    Catch
                        Exception("[Main.trmPoll_tick] starting CheckCMSThread: " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strAction)
                    End Try

                End If

                ' This wait runs on every pass, not only on passes that just started a check
                ' thread.
                WaitForInternetCheck(15)

            Catch
                Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Check update passwords"

            Try
                ' Record updates begin only when the Internet check passes or a SQL database is in
                ' use, the UTC time in dttNextUpdateRecords has passed, and the local database
                ' object exists. The operator is And, not AndAlso, so FastInternetCheck is
                ' evaluated even when the update is not yet due.
                If (FastInternetCheck(True) Or UseSQLdatabase()) And Now.ToUniversalTime > dttNextUpdateRecords And Not objLocalDatabase Is Nothing Then
                    objLocalDatabase.BeginUpdatingRecords()
                End If
            Catch
                Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Check connection reports"

            Static dttLastConnectionCheck As Date
            ' This stage runs at most once every 5 seconds. The Static Date starts at
            ' Date.MinValue, so the difference on the first pass is huge and the stage always
            ' runs.
            If (Now.ToUniversalTime - dttLastConnectionCheck).TotalSeconds > 5 Then
                dttLastConnectionCheck = Now.ToUniversalTime

                Try

                    ' OrElse keeps IsConnected from being called on Nothing. The client is
                    ' reconnected whenever it is missing or disconnected.
                    If objMQTT Is Nothing OrElse Not objMQTT.IsConnected() Then
                        ConnectMQTTserver()
                    End If

                    ' ConnectMQTTserver may leave objMQTT as Nothing, so the client is tested
                    ' again before reports are checked. With And, both Nothing tests are always
                    ' evaluated.
                    If Not objConnectionTracking Is Nothing And Not objMQTT Is Nothing Then

                        objConnectionTracking.CheckReports()

                    End If

                Catch
                    Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                End Try

            End If


            strAction = "Evaluate station health"

            Static dttLastStationHealthEvaluation As Date
            ' Station health is evaluated every 300 seconds (5 minutes). This stage has no Try of
            ' its own, so an exception from here or from ProcessStationHealthTransitions goes to
            ' the outer Catch and skips every later stage of this pass.
            If (Now.ToUniversalTime - dttLastStationHealthEvaluation).TotalSeconds >= 300 Then  ' periodically evaluate station health
                dttLastStationHealthEvaluation = Now.ToUniversalTime

                objRouting.EvaluateStationHealth(strSiteCallsign)

            End If

            ' This runs on every pass, not only on passes that just ran an evaluation.
            ProcessStationHealthTransitions()

            strAction = "Evaluate band holds"

            Static dttLastBandHoldEvaluation As Date
            ' Band holds are evaluated every 60 seconds. Like the health stage, this is outside
            ' any inner Try, so an exception ends the rest of the pass.
            If (Now.ToUniversalTime - dttLastBandHoldEvaluation).TotalSeconds >= 60 Then  ' periodically evaluate band holds
                dttLastBandHoldEvaluation = Now.ToUniversalTime

                objRouting.EvaluateBandHolds(strSiteCallsign)

            End If

            ProcessBandHoldTransitions()

            strAction = "Check send pending message notifications"

            ' The next due time is moved forward before sending, measured from now and not from
            ' the old due time. A send that throws therefore still waits intNotifyCheckMinutes
            ' before the next attempt: with 5 minutes and a pass at 10:02, the next send is due at
            ' 10:07.
            If Now.ToUniversalTime >= dttNextNotifyMsgCheck Then
                dttNextNotifyMsgCheck = Now.ToUniversalTime.AddMinutes(intNotifyCheckMinutes)
                strAction = "Send pending message notifications"
                objLocalDatabase.SendPendingMessageNotifications()
            End If

            strAction = "See if hour changed"

            Try

                'Show System uptime
                lblUptime.Text = "Run: " & GetUptime()

                ' The hour is compared in UTC, so this block runs once per UTC hour, plus once on
                ' the first pass after startup.
                If intLastHourChecked <> Now.ToUniversalTime.Hour Then

                    'Set this check for next hour
                    intLastHourChecked = Now.ToUniversalTime.Hour

                    ' Purges are skipped while records are being updated. AndAlso keeps
                    ' UpdatingRecords from being called when the database object is Nothing. Only
                    ' the purges depend on this test: the backup ini check and the daily work
                    ' below still run every hour.
                    If Not objLocalDatabase Is Nothing AndAlso Not objLocalDatabase.UpdatingRecords() Then

                        strAction = "Purge local users"
                        objLocalDatabase.PurgeLocalUsersTable()

                        'Purge old MidsSeen
                        strAction = "Purge MIDs"
                        objLocalDatabase.PurgeMidsSeenTable()

                        strAction = "Purge delivered messages"
                        objLocalDatabase.PurgeMessageRegister()

                        'Expire messages
                        strAction = "Purge expired messages"
                        objLocalDatabase.ExpireOldMessages()

                        strAction = "Purge partial messages"
                        PurgeOldPartialInboundFiles()
                    End If

                    strAction = "Check backup ini file"

                    objINIFile.CheckBackupIni()

                    strAction = "Do daily processing"

                    ' The daily test uses the local Now.Day but is only reached when the UTC hour
                    ' changes. Daily processing therefore starts at the first UTC hour change
                    ' after the local date rolls over, at most about an hour later.
                    If intLastDayChecked <> Now.Day Then

                        'Set this check for next day
                        intLastDayChecked = Now.Day

                        strAction = "Expire PO synch"
                        ' Both operands of And are evaluated. The post office calls run only when
                        ' sync is enabled and the object exists.
                        If blnPoSyncEnable And Not IsNothing(objPostOfficeSync) Then
                            strAction = "PO - Tell peer stations the location of this RMS"
                            objPostOfficeSync.RMSLocation()
                            strAction = "PO - Expire old database entries"
                            objPostOfficeSync.ExpirePostOfficeEntries()
                        End If

                        strAction = "PO - ExpireCallHistory"
                        ' Call history is expired before it is reloaded, so the reload and the
                        ' per-channel reports below work from the trimmed set.
                        objRouting.ExpireCallHistory()

                        strAction = "PO - LoadCallHistory"
                        objRouting.LoadCallHistory()

                        strAction = "Report all call history records"

                        ' One history report is sent for each channel in this site's call history,
                        ' keyed by the other station's callsign.
                        For Each channel As ChannelStats In objRouting.GetCallHistory(strSiteCallsign)
                            ReportRmsHistory(channel.strOtherCallsign)
                        Next

                        'Check for old log files and exceptions
                        strAction = "Expire log files"
                        ' Logs and exceptions go through ExpireOldLogFiles. Partials and Temp
                        ' share intPartialsExpiration, and Messages uses intMessagesExpiration.
                        ExpireOldLogFiles("Logs")

                        ExpireOldLogFiles("Exceptions")

                        'Check for old partials
                        ExpireOldFiles("Partials", intPartialsExpiration)
                        ExpireOldFiles("Temp", intPartialsExpiration)
                        'Check for old messages
                        ExpireOldFiles("Messages", intMessagesExpiration)

                    End If

                    ' intLastHourChecked holds the UTC hour, so this fires on the first hourly
                    ' pass of UTC hour 0 and stores local Now in dttPurgeOldDB.
                    If intLastHourChecked = 0 Then
                        dttPurgeOldDB = Now
                    End If

                    'See if need to download the solar flux index table
                    Try
                        ' This is only tested at hour changes, so 11.9 instead of 12 keeps the
                        ' download to twice a day. With a download at 00:00:05 UTC, the pass at
                        ' 12:00:02 sees about 11.999 hours, which is more than 11.9, so it
                        ' downloads again. A threshold of exactly 12 would miss that pass and wait
                        ' until 13:00. The timestamp is set before the thread starts, so a failed
                        ' download is not retried until the next window.
                        If FastInternetCheck(True) And (Now.ToUniversalTime - dttLastSFIDownload).TotalHours > 11.9 Then
                            dttLastSFIDownload = Now.ToUniversalTime

                            strAction = "Start SFI update"
                            thrSFIupdate = New System.Threading.Thread(AddressOf ThreadUpdateSFI)
                            thrSFIupdate.IsBackground = True
                            thrSFIupdate.Start()
                        End If
                    Catch
                        'Ignore errors here
                    End Try

                    strAction = "Force CMS check"
                    ' Requests a CMS check once an hour, as the last step of the hourly block.
                    ForceRMStoCMSCheck()

                End If

            Catch
                Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Purge stuck connections"

            'Purge stuck connections in TCPInbound
            Try
                ' Stuck inbound TCP connections are purged every 30 seconds of local time, but
                ' only when the inbound listener exists.
                If Now.Subtract(dttLastConnPurge).TotalSeconds >= 30 And Not objTCPInbound Is Nothing Then
                    dttLastConnPurge = Now
                    objTCPInbound.PurgeStuckConnections()
                End If
            Catch
                Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try


            strAction = "Check if need CMS upload"

            'Check minimum upload interval
            Try

                ' CMS uploads are never scheduled in LocalStore or PostOffice mode.
                If enmOperatingMode <> OperatingMode.LocalStore And enmOperatingMode <> OperatingMode.PostOffice Then

                    'Check if it is time to upload through the Internet
                    intUploadTicks -= 1
                    ' intUploadTicks counts down by one per pass. An upload starts when it reaches
                    ' 0, or earlier after a new SMTP message once more than 30 passes have gone by
                    ' since the last reset. With intCMSUploadCheckSeconds = 120, the value after n
                    ' passes is 120 minus n, and 120 minus n is below 90 only when n is 31 or
                    ' more.
                    If intUploadTicks <= 0 Or (blnNewSMTPMessage And intUploadTicks < intCMSUploadCheckSeconds - 30) Then
                        'Reset upload ticks with each new CMS upload
                        intUploadTicks = intCMSUploadCheckSeconds

                        strAction = "Do upload thorugh internet"

                        'Upload Winlink messages through Internet
                        If UploadThroughInternet() Then

                            Try
                                ' The lock and the IsAlive test allow only one upload thread at a
                                ' time. If one is still running, this due time is skipped, and the
                                ' counter has already been reset for the next interval.
                                SyncLock objUploadLock
                                    If thrUpload Is Nothing OrElse Not thrUpload.IsAlive Then
                                        thrUpload = New System.Threading.Thread(AddressOf UploadMessagesToCMSThread)
                                        thrUpload.IsBackground = True
                                        thrUpload.Start()
                                    End If
                                End SyncLock
                            Catch
                                Exception("[Main.tmrPoll_tick] Starting UploadToCMSThread: " & Err.Description, False)
                                CheckObjReferences("tmrMain " & strAction)
                            End Try

                        End If

                    End If

                End If

            Catch
                Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Post program version record"

            'Post first initialize, and every 12 hours
            Try

                'Post the program version record
                If Now.Subtract(dttLastPostVersion).TotalHours >= 12 Then
                    ' Sets the post request every 12 hours of local time. blnPostVersionRecord can
                    ' already be set before this point, which gives the initial post.
                    blnPostVersionRecord = True
                    dttLastPostVersion = Now
                End If

                ' The request stays pending until the Internet check passes or SQL is in use.
                ' dttLastPostVersion is reset at the actual post, so the next 12 hours count from
                ' the post itself.
                If blnPostVersionRecord And (FastInternetCheck(True) Or UseSQLdatabase()) Then
                    'Post version record
                    blnPostVersionRecord = False
                    dttLastPostVersion = Now
                    Try
                        thrPostVersion = New System.Threading.Thread(AddressOf PostVersionRecordThread)
                        thrPostVersion.IsBackground = True
                        thrPostVersion.Start()
                    Catch
                        Exception("[Main.tmrPoll_tick] Starting PostVersionRecordThread: " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strAction)
                    End Try
                End If

            Catch
                Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Do watch ping"

            ' The watch ping runs on every pass and has no Try of its own, so an exception here
            ' reaches the outer Catch and skips the stages after it.
            DoWatchPing()

            strAction = "Check autoupdate restart"

            Try

                ' A pending automatic-update restart waits until the station is idle. That means
                ' no propagation matrix is being built locally or by routing, no propagation files
                ' are being written, no connections are listed and no HF forwarding dialog is
                ' open. Until then the test repeats on every pass. AndAlso skips the idle tests
                ' when no restart is pending.
                If blnAutoupdateRestart AndAlso (Not blnMakingPropagationMatrix And Not objRouting.MakingPropagationMatrix() And Not objRouting.MakingPropagationFiles() And lstConnectedCalls.Items.Count = 0 And dlgHFForwarding Is Nothing) Then
                    ' If there are no active connections, no HFForwarding form exists and no propagation matrix generation is taking place, restart the program.

                    ' **Restart the program**
                    blnMainClosing = True
                    ' blnMainClosing is set before the restart, so closing handlers and any later
                    ' pass see the program as closing. Application.Restart shuts the application
                    ' down and starts a new instance, and Return leaves without restarting the
                    ' timer.
                    Application.Restart()

                    ' **Return** after the program is restarted.
                    Return
                End If

            Catch ex As Exception
                ' If the restart throws, both flags are cleared so no further attempt is made, and
                ' the operator is told to restart by hand.
                Exception("[tmrMain_Tick - " & strAction & "] " & ex.Message, False)
                CheckObjReferences("tmrMain " & strAction)
                ' **Reset flags to cancel the restart.**
                blnMainClosing = False
                blnAutoupdateRestart = False

                MessageBox.Show("The application restart was canceled. Please restart RMS Relay manually to apply the update.",
                        "Restart Canceled",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning)

            End Try

            strAction = "Update connection display"

            'Update the connection display
            Try
                ' Items queued from elsewhere are added to the list here on the UI thread. The
                ' peak count and the label are updated after each item. The label shows listed
                ' count / HF connections / peak / total.
                Do While queAddToConnectionsDisplay.Count > 0
                    Dim itmQ As ListViewItem
                    Try
                        itmQ = queAddToConnectionsDisplay.Dequeue
                    Catch
                        Exception("[tmrMain_Tick F] " & Err.Description, False)
                        Exit Do
                    End Try
                    If Not IsNothing(itmQ) Then
                        lstConnectedCalls.Items.Add(itmQ)
                    End If

                    'Update the peak connection count
                    If intPeakConnectionCount < lstConnectedCalls.Items.Count Then
                        intPeakConnectionCount = lstConnectedCalls.Items.Count
                    End If

                    ' An empty list means no HF sessions can remain, so the HF counter is forced
                    ' back to 0 to keep the label consistent.
                    If lstConnectedCalls.Items.Count = 0 Then
                        intHFconnections = 0
                    End If
                    lblCount.Text = "Users: " & lstConnectedCalls.Items.Count.ToString & " / " & intHFconnections.ToString & " / " & intPeakConnectionCount.ToString & " / " & intTotalConnectionCount.ToString
                Loop
            Catch
                Exception("[tmrMain_Tick A] " & Err.Description, False)
            End Try

            strAction = "Delete entry from connection display"

            Try
                Dim blnDid As Boolean = False
                ' Each queued session number removes the first list item whose Tag, converted to
                ' Integer, matches it. Items whose text is still "<Pending>" are removed without
                ' an end-of-session log line. An item whose Tag cannot be converted is passed over
                ' by the inner Catch.
                Do While queDeleteFromConnectionsDisplay.Count > 0
                    blnDid = True
                    Dim sessionNumber As Integer
                    Try
                        sessionNumber = queDeleteFromConnectionsDisplay.Dequeue
                    Catch
                        Exception("[tmrMain_Tick G] " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strAction)
                    End Try
                    Try
                        For Each itmQ As ListViewItem In lstConnectedCalls.Items
                            Try
                                If CInt(itmQ.Tag) = sessionNumber Then
                                    If itmQ.Text <> "<Pending>" Then
                                        RoutingLog("End session " & sessionNumber & " for " & itmQ.Text, False)
                                    End If
                                    itmQ.Remove()
                                    Exit For
                                End If
                            Catch
                            End Try
                        Next
                    Catch
                        Exception("[tmrMain_tick end session] " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strAction)
                    End Try
                    If lstConnectedCalls.Items.Count = 0 Then
                        intHFconnections = 0
                    End If
                    lblCount.Text = "Users: " & lstConnectedCalls.Items.Count.ToString & " / " & intHFconnections.ToString & " / " & intPeakConnectionCount.ToString & " / " & intTotalConnectionCount.ToString
                Loop
                ' After at least one removal, if no HF connections remain active,
                ' dttLastReceiveTime is reset to the current UTC time.
                If blnDid And Not HFconnectionsActive() Then dttLastReceiveTime = Now.ToUniversalTime
            Catch
                Exception("[tmrMain_Tick B] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Update callsign of a connection display entry"

            Try
                Do While queUpdateConnectionsDisplay.Count > 0
                    Dim ss() As String
                    Try
                        ' Each entry has the form "session|callsign". For example, "12|N0CALL"
                        ' sets the text of every item tagged 12 to N0CALL. An item with a bad Tag,
                        ' or an entry without a second field, throws inside the per-item Try and
                        ' is skipped.
                        ss = CStr(queUpdateConnectionsDisplay.Dequeue).Split("|"c)
                    Catch
                        Exception("[tmrMain_Tick H] " & Err.Description, False)
                        Exit Do
                    End Try
                    For Each itmQ As ListViewItem In lstConnectedCalls.Items
                        Try
                            If CInt(itmQ.Tag) = CInt(ss(0)) Then
                                itmQ.Text = ss(1)
                            End If
                        Catch
                        End Try
                    Next
                Loop
            Catch
                Exception("[tmrMain_Tick C] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Update the status display"

            Try
                Try
                    ' Empties queStatusDisplay on each pass. The status label below is chosen from
                    ' the operating and forwarding modes, not from these entries.
                    Do While queStatusDisplay.Count > 0
                        Dim strF As String
                        Try
                            strF = queStatusDisplay.Dequeue
                        Catch
                            Exception("[tmrMain_Tick I] " & Err.Description, False)
                            Exit Do
                        End Try
                    Loop
                Catch
                    Exception("[tmrMain_Tick I2] " & Err.Description, False)
                    CheckObjReferences("tmrMain " & strAction)
                End Try

                If enmOperatingMode = OperatingMode.PostOffice Then
                    lblStatus.Text = "Post Office"
                    lblStatus.BackColor = Color.Aquamarine
                Else
                    If enmHFForwardMode = HFForwardMode.RadioNetwork Then
                        Try
                            If UploadThroughInternet() Then
                                ' The label changes and a log line is written only on a real
                                ' switch between hybrid and radio. The first setting, coming from
                                ' some other text, is not logged.
                                If lblStatus.Text <> "Hybrid network" Then
                                    If lblStatus.Text = "Radio network" Then RoutingLog("Switching automatically to hybrid-mode mode due to Internet connection being restored", False)
                                    lblStatus.Text = "Hybrid network"
                                    lblStatus.BackColor = Color.DeepSkyBlue
                                End If
                            Else
                                If lblStatus.Text <> "Radio network" Then
                                    If lblStatus.Text = "Hybrid network" Then RoutingLog("Switching automatically to Radio-only mode due to loss of Internet connection", False)
                                    lblStatus.Text = "Radio network"
                                    lblStatus.BackColor = Color.DeepSkyBlue
                                End If
                            End If
                        Catch
                            Exception("[tmrMain_Tick I3] " & Err.Description, False)
                            CheckObjReferences("tmrMain " & strAction)
                        End Try
                    Else
                        ' Reached only when the mode is not PostOffice and forwarding is not
                        ' RadioNetwork. This branch covers CMS forwarding outside LocalStore, and
                        ' the Else covers every other combination.
                        If enmOperatingMode <> OperatingMode.LocalStore And enmHFForwardMode = HFForwardMode.ForwardToCMS Then
                            'We are in CMS upload mode
                            Try
                                If UploadThroughInternet() Then
                                    lblStatus.Text = "CMS upload enabled"
                                    lblStatus.BackColor = Color.White
                                Else
                                    lblStatus.Text = "Using local database"
                                    lblStatus.BackColor = Color.Yellow
                                End If
                            Catch
                                Exception("[tmrMain_Tick I4] " & Err.Description, False)
                                CheckObjReferences("tmrMain " & strAction)
                            End Try
                        Else
                            Try
                                'CMS upload is not available, so tell it is in local or PO mode
                                If UploadThroughInternet() Then
                                    lblStatus.Text = "CMS upload enabled"
                                    lblStatus.BackColor = Color.White
                                Else
                                    If enmOperatingMode = OperatingMode.LocalStore Then
                                        lblStatus.Text = "Using local database"
                                        lblStatus.BackColor = Color.Yellow
                                    ElseIf enmOperatingMode = OperatingMode.PostOffice Then
                                        lblStatus.Text = "Post Office"
                                        lblStatus.BackColor = Color.Aquamarine
                                    Else
                                        lblStatus.Text = "No Internet connection"
                                        lblStatus.BackColor = Color.HotPink
                                    End If
                                End If
                            Catch
                                Exception("[tmrMain_Tick I5] " & Err.Description, False)
                                CheckObjReferences("tmrMain " & strAction)
                            End Try
                        End If
                    End If
                End If
                Try
                    sbrMain.Refresh()
                Catch
                    Exception("[tmrMain_Tick I6] " & Err.Description, False)
                    CheckObjReferences("tmrMain " & strAction)
                End Try
            Catch
                Exception("[tmrMain_Tick D] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Update CMS uploading state display"

            Try
                ' Each queued text overwrites the label in turn, with a refresh after each one, so
                ' only the last text stays visible.
                Do While queForwardingDisplay.Count > 0
                    Try
                        lblForwarding.Text = queForwardingDisplay.Dequeue
                    Catch
                        Exception("[tmrMain_Tick J] " & Err.Description, False)
                        Exit Do
                    End Try
                    sbrMain.Refresh()
                Loop
            Catch
                Exception("[tmrMain_Tick E] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            Try

                ' check every 20 seconds for internet connectivity changes
                If (Now.ToUniversalTime - dttLastInternetChangeCheck).TotalSeconds > 20 Then

                    ' dttLastInternetChangeCheck limits this stage to once every 20 seconds.
                    strAction = "See if Internet status changed"

                    dttLastInternetChangeCheck = Now.ToUniversalTime

                    WaitForInternetCheck(15)

                    ' blnLastInternetStatus starts False. If the Internet is up at the first
                    ' check, that counts as a change: it is logged, reported as InternetUp and
                    ' followed by an MQTT connect.
                    Dim blnCurrentInternetStatus As Boolean = FastInternetCheck(True)

                    If blnCurrentInternetStatus <> blnLastInternetStatus Then

                        blnLastInternetStatus = blnCurrentInternetStatus

                        ' The stored status is updated even in LocalStore or PostOffice mode, so a
                        ' later mode change does not report an old transition.
                        If enmOperatingMode <> OperatingMode.LocalStore And enmOperatingMode <> OperatingMode.PostOffice Then

                            If blnCurrentInternetStatus Then
                                RoutingLog("Internet connection available", False)
                                ReportEvent("InternetUp", "", "", "", "", "", "", "", "", "")

                                'Connect to the MQTT server
                                ConnectMQTTserver()
                            Else
                                ReportEvent("InternetDown", "", "", "", "", "", "", "", "", "")
                                If strLastFailedInternetSite = "" Then
                                    RoutingLog("Internet connection lost.  Timeout=" & Globals.intInternetTimeout.ToString(), False)
                                Else
                                    RoutingLog("Internet connection lost.  Timeout=" & Globals.intInternetTimeout.ToString() & " Failing site=" & strLastFailedInternetSite, False)
                                End If

                                If Not objConnectionTracking Is Nothing Then
                                    ' When the Internet is lost, every tracked connection is
                                    ' expired.
                                    objConnectionTracking.ExpireAllConnections()
                                End If

                            End If
                        End If
                    End If

                End If

            Catch
                Exception("[tmrMain_Tick check Internet state] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Check start automatic radio cycle"

            Try
                ' In PostOffice and LocalStore modes the forwarding-needed text is cleared and
                ' reported on every pass. LocalStore still runs the automatic radio send check
                ' first.
                If enmOperatingMode = OperatingMode.PostOffice Then
                    'Remove forwarding needed
                    lblForwardingNeeded.Text = ""
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                ElseIf enmOperatingMode = OperatingMode.LocalStore Then
                    CheckRadioNetworkAutomaticSend()
                    'Remove forwarding needed
                    lblForwardingNeeded.Text = ""
                    ReportForwardingNeeded(lblForwardingNeeded.Text)
                Else
                    CheckRadioNetworkAutomaticSend()
                End If
            Catch
                Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            'Request telnet CMS check
            strAction = "Check telnet polling needed"
            Try
                ' With And, NeedTelnetCmsMailCheck is evaluated even while the program is closing,
                ' but the check is only started when the program is not closing.
                If NeedTelnetCmsMailCheck() And Not Globals.blnProgramClosing Then
                    DebugRouting("A Telnet check for incoming messages is needed.")
                    DoAutomaticTelnetCmsCheck()
                End If
            Catch
                Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try


            strAction = "Check if propagation matrix update needed"

            Try

                CheckObjReferences("tmrMain " & strAction)

                strAction = "Check matrix update, check scheduled 1"

                ' we do not make matrices for Internet-only connections
                If enmHFForwardMode = HFForwardMode.RadioNetwork Or enmHFForwardMode = HFForwardMode.ForwardToCMS Then

                    ' A Nothing date (Date.MinValue) means no update is scheduled. Once the
                    ' scheduled UTC time passes, it is cleared and turned into the update request
                    ' flag.
                    strAction = "Check matrix update, check scheduled 2"
                    'Check for scheduled make matrix
                    If dttSchedulePropagationUpdate <> Nothing AndAlso dttSchedulePropagationUpdate < Now.ToUniversalTime Then
                        dttSchedulePropagationUpdate = Nothing
                        blnUpdatePropogationAndMPS = True
                    End If

                    ' The branches below are tried in order. A pending request whose conditions
                    ' fail does not block the daily test or the forced load. In that case the
                    ' request flag stays set for a later pass.
                    strAction = "Check matrix update, check requested 1"

                    'It is possible that our matrix will be generated before the version
                    'is reported. We don't need to worry about that yet.
                    If blnUpdatePropogationAndMPS And blnFinishedInitialization And Not HFSessionActive() And Not blnMakingPropagationMatrix And Not objRouting.MakingPropagationMatrix() And Not objRouting.MakingPropagationFiles() And (blnReportedVersion Or Not FastInternetCheck(True) Or UseSQLdatabase()) Then


                        ' A requested update needs initialization finished, no HF session active,
                        ' no matrix or files being built, and the version reported, no Internet,
                        ' or a SQL database.
                        strAction = "Check matrix update, check requested 2"

                        ' Both the request and the schedule are cleared. Today's day is saved in
                        ' the INI file so the daily test sees today as done, even after a restart.
                        blnUpdatePropogationAndMPS = False

                        dttSchedulePropagationUpdate = Nothing

                        'Automatically generate network files
                        blnLoadPropagationMatrix = False
                        RoutingLog("Queue request to do forced propagation matrix update", False)
                        QueueMakePropagationMatrix(False, False)
                        intAutoNetFileLastDay = Now.Day
                        objINIFile.WriteInteger("Properties", "Auto generate network files last day", intAutoNetFileLastDay)

                    ElseIf CheckDailyPropagationUpdate() Then

                        ' The daily test runs only when the requested-update branch was not taken.
                        strAction = "Check matrix update, check daily 1"

                        'Automatically generate network files
                        RoutingLog("Queue request to do daily propagation matrix update", False)
                        QueueMakePropagationMatrix(False, False)

                        intAutoNetFileLastDay = Now.Day
                        objINIFile.WriteInteger("Properties", "Auto generate network files last day", intAutoNetFileLastDay)

                    ElseIf blnLoadPropagationMatrix And blnFinishedInitialization And Not objRouting.MakingPropagationMatrix() And Not objRouting.MakingPropagationFiles() And Not HFSessionActive() And Not blnMakingPropagationMatrix And (blnReportedVersion Or Not FastInternetCheck(True)) Then

                        strAction = "Check matrix update, force matrix load"

                        ' The forced load needs the version reported or no Internet. Unlike the
                        ' requested update, a SQL database alone does not allow it.
                        blnLoadPropagationMatrix = False
                        RoutingLog("Forced propagation matrix load", False)
                        BeginLoadingPropagationMatrix()

                    End If

                End If

            Catch
                Exception("Main_timertick Check matrix update (" & strAction & ") " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Check Master RMS actions"

            Try

            Catch
                Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try


            strAction = "Check non-Internet station report"

            Try
                'If in local store mode with radio forwarding, finished initializing, and there is a propagation matrix,
                'send this RMS's station report if requested and due

                If enmOperatingMode = OperatingMode.LocalStore And (enmHFForwardMode = HFForwardMode.RadioNetwork Or enmHFForwardMode = HFForwardMode.ForwardToCMS) And blnFinishedInitialization And
                    Not blnMakingPropagationMatrix AndAlso objRouting.HavePropagationMatrix() Then

                    ' A requested report is sent at once over radio. Otherwise a daily report is
                    ' considered when this station is not the master RMS, the day differs from
                    ' intSiteRadioReportLastDay and SendStationReportsViaRadio allows it.
                    If blnSendStationReportViaRadio Then
                        blnSendStationReportViaRadio = False

                        RoutingLog("Queue forced radio-only send of station parameters", False)
                        QueueSendSiteParameters("Main - Station report flag set", True)

                    ElseIf Not blnIsMasterRMS And Now.Day <> intSiteRadioReportLastDay AndAlso SendStationReportsViaRadio() Then
                        If Now.Hour * 60 + Now.Minute >= intRadioReportTime Then
                            blnSendStationReportViaRadio = False
                            QueueSendSiteParameters("Send daily station report", True)
                        End If
                    End If
                End If
            Catch
                Exception("[tmrMain_Tick - " & strAction & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)
            End Try

            strAction = "Check switched into radio-only mode"

            Try
                ' blnCheckNetworkMessages is set only on the pass where RadioNetwork turns true.
                ' The state is then saved for the next comparison.
                If RadioNetwork() And Not blnLastRadioNetworkstate Then
                    blnCheckNetworkMessages = True
                End If
                blnLastRadioNetworkstate = RadioNetwork()
            Catch
                Exception("[Main_timertick Check RO switch " & Err.Description, False)
                CheckObjReferences("tmrMain " & strAction)

            End Try

        Catch
            ' Any error not handled by a stage is logged, reported and tagged with the current
            ' stage. Execution then falls through to restart the timer, so polling goes on.
            Dim strMsg As String = "[main_timertick exception] (" & strAction & ") " & Err.Description
            Exception(strMsg, False)
            ReportException("Exception", strMsg, "", "")
            CheckObjReferences("tmrTick " & strAction)
        End Try

        'Restart the timer
        tmrPoll.Start()

    End Sub

End Class
