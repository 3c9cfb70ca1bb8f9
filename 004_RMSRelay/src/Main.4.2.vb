' Runs the relay's periodic housekeeping from a form timer. Each tick stops the timer, works
' through a fixed sequence of checks and restarts the timer at the end, so ticks never overlap.
' Static locals keep this handler's own memory between ticks, while module-level flags, counters
' and queues filled elsewhere are read and cleared here. Slow work such as CMS reachability
' checks, uploads, SFI downloads and version posts is started on new threads, so the tick itself
' only decides and launches. Option Compare Text makes string comparisons such as the status-label
' checks case-insensitive.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.IO
Imports System.Net.Mail
Imports System.Threading
Imports System.Web

Imports nsoftware.IPWorks

Imports WinlinkMQTT

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    Private Sub tmrPoll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrPoll.Tick
        ' Static locals keep their values between ticks. intLastHour and intLastDayDailyProcessing
        ' start at -1, which no real hour or day can equal, so the first tick always runs the
        ' hourly block and the daily block.
        Static intPasswordScanCounter As Integer = 99
        Static intLastHour As Integer = -1
        Static intLastDayDailyProcessing As Integer = -1
        Static dttLastHourlyProcessing As DateTime
        Static blnLastNetworkOnlyMode As Boolean = False
        Static objReceivingHFm1LastChangeTime As Object = Nothing
        Static objReceivingHFm2LastChangeTime As DateTime = Now
        ' dttLastPurge and dttLastPostVersion start at the first tick's time. The first
        ' stuck-connection purge therefore waits 30 seconds, and the first timed version post
        ' waits 12 hours unless blnPostVersionRecord is already set.
        Static dttLastPurge As DateTime = Now
        Static dttLastPostVersion As DateTime = Now

        ' strStep is reassigned before each section so that every catch block and
        ' CheckObjReferences call can name the step that failed.
        Dim strStep As String = "Starting"
        Dim intQueuedConnectionNumber As Integer

        ' Stopping the timer keeps a slow tick from being re-entered. It starts again only at the
        ' bottom of the handler; the Exit Sub paths for closing, Windows shutdown and auto-update
        ' restart return with it still stopped.
        tmrPoll.Stop()

        ' This routine runs every 1 second.
        ' Purpose of this routine:
        ' 1. Find out if this station is using HF and has pending outbound messages for other stations
        ' 2. Update the "internet seen recently" variable
        ' 3. Update the connections display
        ' 4. Uploading outbound messages when Internet is present
        ' 5. Update the new network message status if needed

        Try

            ' ============================
            ' *** Check shutting down ***
            ' ============================

            strStep = "Check shutting down"

            If blnMainClosing Then Exit Sub

            ' A non-empty strSessionEnding holds the reason the Windows session is ending. The
            ' handler logs it and closes the form instead of doing any of the remaining work.
            If strSessionEnding <> "" Then
                RoutingLog("Windows shutdown: " & strSessionEnding & ".  Stopping program.", False)
                Me.Close()
                Exit Sub
            End If

            ' ===========================================
            ' *** General function - check references ***
            ' ===========================================

            CheckObjReferences("tmrMain " & strStep)

            ' =========================================
            ' *** Check if operating mode was changed ***
            ' =========================================

            strStep = "Check operating mode change"

            If blnSetOperatingMode Then
                ' The request flag is cleared before SetOperatingMode runs, so a new request
                ' raised during that call stays set and is handled on the next tick.
                blnSetOperatingMode = False
                SetOperatingMode()
            End If

            ' ====================================
            ' *** On-going CMS connection check ***
            ' ====================================

            strStep = "Check CMS connection"

            Try
                ' This counts towards doing a CMS check.
                intCMSCheckTime += 1

                ' intCMSCheckTime counts ticks since the last check. With intInternetPollTime =
                ' 60, for example, the check starts on the 61st tick after a reset, or at once
                ' when blnForceCMSCheck is set.
                If (intCMSCheckTime > intInternetPollTime) Or blnForceCMSCheck Then
                    ' On a forced check, dttLastCheckCanReachCMS is moved back one day so that the
                    ' previous reachability result looks a day old before the thread starts.
                    If blnForceCMSCheck Then dttLastCheckCanReachCMS = System.DateTime.UtcNow.AddDays(-1)
                    blnForceCMSCheck = False
                    intCMSCheckTime = 0
                    Try
                        ' The reachability check runs on its own thread so this tick does not wait
                        ' on the network. thrCheckCMS is simply overwritten with the new thread
                        ' each time.
                        thrCheckCMS = New Thread(AddressOf CheckCMSThread)
                        thrCheckCMS.Start()
                    Catch ex As Exception
                        Exception("[Main.trmPoll_tick] starting CheckCMSThread: " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strStep)

                    End Try
                End If

                WaitForInternetCheck(15)

            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' =================================
            ' *** Update field day passwords ***
            ' =================================

            strStep = "Check update passwords"

            Try
                ' VB's And/Or do not short-circuit, so FastInternetCheck and UseSQLdatabase are
                ' both called on every tick. A record update starts once UTC time passes
                ' dttNextUpdateRecords and either Internet access or the SQL database is
                ' available.
                If (FastInternetCheck(True) Or UseSQLdatabase()) And (System.DateTime.UtcNow > dttNextUpdateRecords) Then
                    objLocalDatabase.BeginUpdatingRecords()
                End If

            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' =================================================================================
            ' *** Hour changed.  Do everything in here at intervals > 1 hour. Could be days ***
            ' =================================================================================

            strStep = "See if hour changed"

            Try
                lblUptime.Text = "Run: " & GetUptime()

                ' This block runs whenever the UTC hour differs from the stored one, which
                ' includes the first tick after start-up.
                If intLastHour <> System.DateTime.UtcNow.Hour Then
                    intLastHour = System.DateTime.UtcNow.Hour

                    ' Purge all the connection logons that are expired
                    If Not objLocalDatabase Is Nothing Then
                        ' While records are being updated, all the purges are skipped for this
                        ' hour and are tried again only at the next hour change.
                        If Not objLocalDatabase.UpdatingRecords() Then
                            strStep = "Purge local users"
                            objLocalDatabase.PurgeLocalUsersTable()

                            strStep = "Purge MIDs"
                            objLocalDatabase.PurgeMidsSeenTable()

                            strStep = "Purge delivered messages"
                            objLocalDatabase.PurgeMessageRegister()

                            strStep = "Purge expired messages"
                            objLocalDatabase.ExpireOldMessages()

                            strStep = "Purge partial messages"
                            PurgeOldPartialInboundFiles()

                        End If
                    End If

                    ' Daily check the inifile
                    strStep = "Check backup ini file"
                    objINIFile.CheckBackupIni()

                    ' Once per day checks
                    strStep = "Do daily processing"
                    ' The daily block is keyed on the local day of the month, while the enclosing
                    ' block is keyed on the UTC hour. Daily work therefore runs on the first UTC
                    ' hour change after the local date rolls over.
                    If Not intLastDayDailyProcessing = Date.Now.Day Then
                        intLastDayDailyProcessing = Date.Now.Day

                        ' Check if it is time to expire post office queue entries
                        strStep = "Expire PO synch"
                        ' Post-office expiry runs only when sync is enabled and the sync object
                        ' exists. IsNothing is safe here even though And evaluates both operands.
                        If blnPoSyncEnable And Not IsNothing(objPostOfficeSync) Then
                            strStep = "PO - Tell peer stations the location of this RMS"
                            objPostOfficeSync.RMSLocation()

                            strStep = "PO - Expire old database entries"
                            objPostOfficeSync.ExpirePostOfficeEntries()
                        End If

                        ' Post office
                        strStep = "PO - ExpireCallHistory"
                        ' Call-history expiry runs before the reload, so the reload happens after
                        ' the expiry pass in the same daily run.
                        objRouting.ExpireCallHistory()

                        ' Once per day, reload the call history file.
                        strStep = "PO - LoadCallHistory"
                        objRouting.LoadCallHistory()

                        ' Check if it is time to expire log files
                        strStep = "Expire log files"
                        ExpireOldLogFiles("Logs")
                        ExpireOldLogFiles("Exceptions")
                        ' Partials and Temp share the intPartialsExpiration age limit, while
                        ' Messages uses its own intMessagesExpiration.
                        ExpireOldFiles("Partials", intPartialsExpiration)
                        ExpireOldFiles("Temp", intPartialsExpiration)
                        ExpireOldFiles("Messages", intMessagesExpiration)
                    End If

                    ' Note the midnight UTC time.
                    If intLastHour = 0 Then 'UTC time

                        dttLastHourlyProcessing = Now

                    End If

                    Try
                        ' The 11.9-hour threshold lets a download fire on the twelfth hourly check
                        ' instead of slipping to the thirteenth. If the last download was at
                        ' 00:00:30 and the hour-change check runs at 12:00:05, 11.99 hours have
                        ' passed, which exceeds 11.9; a plain 12 would have delayed it until
                        ' 13:00.
                        If FastInternetCheck(True) And (System.DateTime.UtcNow - dttLastSFIDownload).TotalHours > 11.9 Then
                            ' The timestamp is set before the thread starts, so a failed download
                            ' still waits about 12 hours before the next attempt. Exceptions in
                            ' this block are discarded without logging.
                            dttLastSFIDownload = System.DateTime.UtcNow

                            strStep = "Start SFI update"
                            thrSFIupdate = New Thread(AddressOf ThreadUpdateSFI)
                            thrSFIupdate.Start()

                        End If

                    Catch ex As Exception

                    End Try

                    strStep = "Send pending message notifications"
                    ' When notifications are sent, the local day is saved under Properties in the
                    ' INI file so that it persists across restarts.
                    If objLocalDatabase.SendPendingMessageNotifications() Then
                        intLastPendingMessageNotifcationDay = System.DateTime.Now.Day
                        objINIFile.WriteInteger("Properties", "Pending Message Notification", intLastPendingMessageNotifcationDay)
                    End If

                    strStep = "Force CMS check"
                    ' Every UTC hour change also forces an RMS-to-CMS reachability check.
                    ForceRMStoCMSCheck()

                End If

            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' ========================================================
            ' *** Purge any connections hung from a telnet timeout ***
            ' ========================================================

            strStep = "Purge stuck connections"

            Try
                ' Stuck telnet connections are purged at most once every 30 seconds, and only when
                ' the inbound TCP object exists.
                If Now.Subtract(dttLastPurge).TotalSeconds >= 30 And Not objTCPInbound Is Nothing Then
                    dttLastPurge = Now
                    objTCPInbound.PurgeStuckConnections()
                End If

            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' =============================================
            ' *** Should send messages to CMS thorugh IP ***
            ' =============================================

            strStep = "Check if need CMS upload"

            Try
                If Not enmOperatingMode = OperatingMode.LocalStore And Not enmOperatingMode = OperatingMode.PostOffice Then   ' Do not automatically upload if in local store or post office mode.

                    ' intUploadTicks counts down once per tick and is reset to
                    ' intCMSUploadCheckSeconds whenever an upload attempt is due.
                    intUploadTicks -= 1
                    ' blnNewSMTPMessage comes from a program thread (which sets the bit when a new message comes),
                    ' and intUploadTicks comes from a timer tick, so must allow for a race condition when forcing a fast upload
                    If (intUploadTicks <= 0) Or (blnNewSMTPMessage And (intUploadTicks < (intCMSUploadCheckSeconds - 30))) Then
                        ' The countdown is reset even when UploadThroughInternet returns False, so
                        ' the next attempt waits a full interval.
                        intUploadTicks = intCMSUploadCheckSeconds

                        strStep = "Do upload thorugh internet"

                        If UploadThroughInternet() Then
                            Try
                                thrUpload = New Thread(AddressOf UploadMessagesToCMSThread)
                                thrUpload.Start()
                            Catch ex As Exception
                                Exception("[Main.tmrPoll_tick] Starting UploadToCMSThread: " & Err.Description, False)
                                CheckObjReferences("tmrMain " & strStep)

                            End Try
                        End If

                    End If
                End If
            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' ===========================================
            ' *** Post version number record if needed ***
            ' ===========================================

            strStep = "Post program version record"

            Try
                ' Every 12 hours a version post is requested. The request flag remains set until
                ' Internet or SQL access is available, and the post is retried on each tick until
                ' then.
                If Now.Subtract(dttLastPostVersion).TotalHours >= 12 Then
                    blnPostVersionRecord = True
                    dttLastPostVersion = Now
                End If

                If blnPostVersionRecord And (FastInternetCheck(True) Or UseSQLdatabase()) Then
                    blnPostVersionRecord = False
                    ' The 12-hour clock restarts when the post actually begins, not only when it
                    ' was requested.
                    dttLastPostVersion = Now
                    Try
                        thrPostVersion = New Thread(AddressOf PostVersionRecordThread)
                        thrPostVersion.Start()
                    Catch ex As Exception
                        Exception("[Main.tmrPoll_tick] Starting PostVersionRecordThread: " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strStep)

                    End Try
                End If

            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' ===========================================
            ' *** Heartbeat file to check if I am on ***
            ' ===========================================

            strStep = "Do watch ping"

            DoWatchPing()

            ' ======================================================
            ' *** Restart program if it was downloaded recently ***
            ' ======================================================

            strStep = "Check autoupdate restart"

            Try

                ' An auto-update restart waits until no propagation matrix or file build is
                ' running, the connection list is empty and no HF forwarding dialog is open.
                ' Otherwise it is retried on the next tick. AndAlso skips the objRouting calls
                ' entirely when no restart is pending.
                If blnAutoupdateRestart AndAlso (Not blnMakingPropagationMatrix And Not objRouting.MakingPropagationMatrix() And Not objRouting.MakingPropagationFiles() And (lstConnectedCalls.Items.Count = 0) And dlgHFForwarding Is Nothing) Then

                    ' blnMainClosing is set before Application.Restart, so any tick that still
                    ' fires during shutdown exits at the first check.
                    blnMainClosing = True
                    Application.Restart()
                    Exit Sub
                End If

            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' ================================================================
            ' *** Update connection list if need to add a list to display ***
            ' ================================================================

            strStep = "Update connection display"

            Try
                ' The add queue is drained completely on each tick. If a dequeue or cast fails,
                ' draining stops for this tick and the remaining items stay queued for the next
                ' one.
                While queAddToConnectionsDisplay.Count > 0
                    Dim x As ListViewItem

                    Try
                        x = CType(queAddToConnectionsDisplay.Dequeue, ListViewItem)
                    Catch ex As Exception
                        Exception("[tmrMain_Tick F] " & Err.Description, False)
                        Exit While
                    End Try
                    ' A Nothing entry adds no row, but the counters and label below are still
                    ' refreshed.
                    If Not x Is Nothing Then lstConnectedCalls.Items.Add(x)

                    ' Update connection counter
                    If intPeakConnectionCount < lstConnectedCalls.Items.Count Then intPeakConnectionCount = lstConnectedCalls.Items.Count

                    ' When find 0 items in connection list, reset HF connection counter...
                    If lstConnectedCalls.Items.Count = 0 Then intHFconnections = 0

                    ' Count "users" being the sum of telnet calls and HF connections.
                    lblCount.Text = "Users: " & lstConnectedCalls.Items.Count.ToString & " / " & intHFconnections.ToString & " / " & intPeakConnectionCount.ToString & " / " & intTotalConnectionCount.ToString
                End While

            Catch ex As Exception
                Exception("[tmrMain_Tick A] " & Err.Description, False)

            End Try

            ' ==========================================================
            ' *** Terminate end connection list if need to remove one ***
            ' ==========================================================

            strStep = "Delete entry from connection display"

            Try
                Dim blnNeedToCheck As Boolean = False

                ' Each queued value is a connection number that is matched against the numeric Tag
                ' of the rows in the list. blnNeedToCheck records that at least one removal was
                ' requested during this tick.
                While queDeleteFromConnectionsDisplay.Count > 0
                    blnNeedToCheck = True
                    Try
                        intQueuedConnectionNumber = CInt(queDeleteFromConnectionsDisplay.Dequeue)
                    Catch ex As Exception
                        Exception("[tmrMain_Tick G] " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strStep)

                    End Try

                    Try

                        For Each item As ListViewItem In lstConnectedCalls.Items
                            Try
                                ' A row whose Tag cannot be converted to an integer throws, is
                                ' skipped by the inner catch, and the search continues with the
                                ' next row.
                                If CInt(item.Tag) = intQueuedConnectionNumber Then
                                    ' Rows still showing "<Pending>" are removed without an
                                    ' end-of-session log line.
                                    If Not (item.Text = "<Pending>") Then RoutingLog("End session " & intQueuedConnectionNumber & " for " & item.Text, False)
                                    item.Remove()
                                    ' Exit For stops at the first matching row, so the loop does
                                    ' not keep enumerating the collection it has just changed.
                                    Exit For
                                End If

                            Catch ex2 As Exception

                            End Try
                        Next
                    Catch ex As Exception
                        Exception("[tmrMain_tick end session] " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strStep)

                    End Try

                    ' Count "users" being the sum of telnet calls and HF connections.
                    If lstConnectedCalls.Items.Count = 0 Then intHFconnections = 0
                    lblCount.Text = "Users: " & lstConnectedCalls.Items.Count.ToString & " / " & intHFconnections.ToString & " / " & intPeakConnectionCount.ToString & " / " & intTotalConnectionCount.ToString

                End While

                ' If I ended a connection, update the time until I can end HF forwarding...
                If blnNeedToCheck And Not HFconnectionsActive() Then dttLastReceiveTime = System.DateTime.UtcNow

            Catch ex As Exception
                Exception("[tmrMain_Tick B] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' ======================================================
            ' *** Update callsign of a connection display entry ***
            ' ======================================================

            strStep = "Update callsign of a connection display entry"

            Try
                While queUpdateConnectionsDisplay.Count > 0
                    Dim stringOutOfQueue As String
                    Dim strSplit() As String

                    Try
                        stringOutOfQueue = CStr(queUpdateConnectionsDisplay.Dequeue)
                        ' Each update entry has the form "number|callsign", for example
                        ' "17|N0CALL", which renames the row whose Tag is 17. An entry without a
                        ' "|" makes strSplit(1) throw for each compared row, the inner catch
                        ' swallows it, and the entry has no effect.
                        strSplit = stringOutOfQueue.Split(CChar("|"))
                    Catch ex As Exception
                        Exception("[tmrMain_Tick H] " & Err.Description, False)
                        Exit While

                    End Try

                    For Each item As ListViewItem In lstConnectedCalls.Items
                        Try
                            If CInt(item.Tag) = CInt(strSplit(0)) Then
                                item.Text = strSplit(1)
                            End If
                        Catch ex As Exception

                        End Try

                    Next

                End While

            Catch ex As Exception
                Exception("[tmrMain_Tick C] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' ====================================
            ' *** Update the status link window ***
            ' ====================================

            strStep = "Update the status display"

            Try
                Try
                    While queStatusDisplay.Count > 0
                        Try
                            Dim strStatus As String = CStr(queStatusDisplay.Dequeue)

                        Catch ex As Exception
                            Exception("[tmrMain_Tick I] " & Err.Description, False)
                            Exit While

                        End Try

                    End While

                Catch ex As Exception
                    Exception("[tmrMain_Tick I2] " & Err.Description, False)
                    CheckObjReferences("tmrMain " & strStep)

                End Try

                ' Post office mode gets precedence
                If enmOperatingMode = OperatingMode.PostOffice Then
                    lblStatus.Text = "Post Office"
                    lblStatus.BackColor = Color.Aquamarine

                ElseIf enmHFForwardMode = HFForwardMode.RadioNetwork Then
                    Try
                        If UploadThroughInternet() Then
                            ' The current label text is used to detect a change, so the label is
                            ' rewritten and a switch is logged only on a transition between hybrid
                            ' and radio. Changing from any other label sets the text without
                            ' logging.
                            If Not lblStatus.Text = "Hybrid network" Then
                                If lblStatus.Text = "Radio network" Then RoutingLog("Switching automatically to hybrid-mode mode due to Internet connection being restored", False)
                                lblStatus.Text = "Hybrid network"
                                lblStatus.BackColor = Color.DeepSkyBlue
                            End If
                        Else
                            If Not lblStatus.Text = "Radio network" Then
                                If lblStatus.Text = "Hybrid network" Then RoutingLog("Switching automatically to Radio-only mode due to loss of Internet connection", False)
                                lblStatus.Text = "Radio network"
                                lblStatus.BackColor = Color.DeepSkyBlue
                            End If
                        End If

                    Catch ex As Exception
                        Exception("[tmrMain_Tick I3] " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strStep)

                    End Try

                ElseIf Not enmOperatingMode = OperatingMode.LocalStore And enmHFForwardMode = HFForwardMode.ForwardToCMS Then
                    ' CMS mode gets precendence over local store
                    Try
                        If UploadThroughInternet() Then
                            lblStatus.Text = "CMS upload enabled"
                            lblStatus.BackColor = Color.White
                        Else
                            lblStatus.Text = "Using local database"
                            lblStatus.BackColor = Color.Yellow
                        End If

                    Catch ex As Exception
                        Exception("[tmrMain_Tick I4] " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strStep)

                    End Try

                Else

                    Try
                        ' This branch covers every combination not matched above, including
                        ' local-store mode and HF forwarding modes other than radio network and
                        ' CMS.
                        If UploadThroughInternet() Then
                            lblStatus.Text = "CMS upload enabled"
                            lblStatus.BackColor = Color.White
                        ElseIf enmOperatingMode = OperatingMode.LocalStore Then
                            lblStatus.Text = "Using local database"
                            lblStatus.BackColor = Color.Yellow
                        ElseIf enmOperatingMode = OperatingMode.PostOffice Then
                            lblStatus.Text = "Post Office"
                            lblStatus.BackColor = Color.Aquamarine
                        Else
                            lblStatus.Text = "No Internet connection"
                            lblStatus.BackColor = Color.HotPink
                        End If

                    Catch ex As Exception
                        Exception("[tmrMain_Tick I5] " & Err.Description, False)
                        CheckObjReferences("tmrMain " & strStep)

                    End Try
                End If

                Try
                    sbrMain.Refresh()

                Catch ex As Exception
                    Exception("[tmrMain_Tick I6] " & Err.Description, False)
                    CheckObjReferences("tmrMain " & strStep)

                End Try

            Catch ex As Exception
                Exception("[tmrMain_Tick D] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' =================================================
            ' *** Update CMS uploading state display window ***
            ' =================================================

            strStep = "Update CMS uploading state display"

            Try
                While queForwardingDisplay.Count > 0
                    Try
                        ' Each queued forwarding text replaces the previous one and the status bar
                        ' is refreshed after each, so after the loop the label shows the last
                        ' entry.
                        lblForwarding.Text = CStr(queForwardingDisplay.Dequeue)
                    Catch ex As Exception
                        Exception("[tmrMain_Tick J] " & Err.Description, False)
                        Exit While

                    End Try

                    sbrMain.Refresh()
                End While

            Catch ex As Exception
                Exception("[tmrMain_Tick E] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' ===============================================================
            ' *** See if network connection to the Internet has changed ***
            ' ===============================================================

            Try
                ' The Internet state is sampled at most every 20 seconds and compared with
                ' blnLastInternetStatus, so events and log lines are produced only when the state
                ' changes.
                If (System.DateTime.UtcNow - dttLastInternetChangeCheck).TotalSeconds > 20 Then
                    strStep = "See if Internet status changed"
                    dttLastInternetChangeCheck = System.DateTime.UtcNow
                    WaitForInternetCheck(15)
                    Dim blnInternetAvailable As Boolean = FastInternetCheck(True)
                    If Not blnInternetAvailable = blnLastInternetStatus Then
                        blnLastInternetStatus = blnInternetAvailable

                        If Not enmOperatingMode = RMS_Relay.OperatingMode.LocalStore And
                                Not enmOperatingMode = RMS_Relay.OperatingMode.PostOffice Then   ' If operating mode is local store, don't report loss of Internet because not dependent on it for forwarding.
                            If blnInternetAvailable Then
                                RoutingLog("Internet connection available", False)
                                ReportEvent("InternetUp", "", "", "", "", "")

                            Else
                                ReportEvent("InternetDown", "", "", "", "", "")
                                ' The failing site is added to the log line only when one was
                                ' recorded.
                                If strLastFailedInternetSite = "" Then
                                    RoutingLog("Internet connection lost.  Timeout=" & intInternetTimeout.ToString, False)
                                Else
                                    RoutingLog("Internet connection lost.  Timeout=" & intInternetTimeout.ToString & " Failing site=" & strLastFailedInternetSite, False)
                                End If
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                Exception("[tmrMain_Tick check Internet state] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' ===============================================================
            ' *** Check if need to start new automatic radio forward cycle ***
            ' ===============================================================

            strStep = "Check start automatic radio cycle"

            Try
                ' In post-office mode the forwarding-needed text is cleared and reported without
                ' checking for an automatic send. Local store runs the check and then clears the
                ' text. Other modes run the check and leave lblForwardingNeeded as it is here.
                If enmOperatingMode = OperatingMode.PostOffice Then
                    lblForwardingNeeded.Text = ""
                    ReportForwardingNeeded(lblForwardingNeeded.Text)

                ElseIf enmOperatingMode = OperatingMode.LocalStore Then
                    CheckRadioNetworkAutomaticSend()
                    lblForwardingNeeded.Text = ""
                    ReportForwardingNeeded(lblForwardingNeeded.Text)

                Else
                    CheckRadioNetworkAutomaticSend()

                End If
            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' ======================================================================
            ' *** Check if need to automatically check for CMS telnet messages ***
            ' ======================================================================

            strStep = "Check telnet polling needed"

            Try
                ' Because And does not short-circuit, NeedTelnetCmsMailCheck is called even while
                ' the program is closing. Only the automatic check itself is suppressed.
                If NeedTelnetCmsMailCheck() And Not blnProgramClosing Then
                    DebugRouting("A Telnet check for incoming messages is needed.")
                    DoAutomaticTelnetCmsCheck()
                End If

            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' =========================================
            ' *** Check if need to do an auto-update ***
            ' =========================================

            Try
                strStep = "Check if propagation matrix update needed"

                CheckObjReferences("tmrMain " & strStep)

                strStep = "Check matrix update, check scheduled 1"

                ' Propagation matrix handling happens only in radio-network or CMS HF forwarding
                ' mode.
                If enmHFForwardMode = HFForwardMode.RadioNetwork Or enmHFForwardMode = HFForwardMode.ForwardToCMS Then

                    strStep = "Check matrix update, check scheduled 2"
                    ' A Nothing value in dttSchedulePropagationUpdate means no update is
                    ' scheduled. Once the scheduled time has passed, the schedule is turned into
                    ' the same request flag used for forced updates.
                    If (Not (dttSchedulePropagationUpdate = Nothing)) AndAlso (dttSchedulePropagationUpdate < System.DateTime.UtcNow) Then
                        ' A propagation matrix update was scheduled.
                        dttSchedulePropagationUpdate = Nothing
                        blnUpdatePropogationAndMPS = True
                    End If


                    strStep = "Check matrix update, check requested 1"
                    ' A forced update waits until initialization has finished, no HF session is
                    ' active and no matrix build is running. It also needs the version to have
                    ' been reported, or Internet to be absent, or the SQL database to be in use.
                    ' Until then the request stays pending, and the ElseIf branches below can
                    ' still run.
                    If blnUpdatePropogationAndMPS And
                        blnFinishedInitialization And
                        Not HFSessionActive() And
                        Not blnMakingPropagationMatrix And
                        Not objRouting.MakingPropagationMatrix() And
                        Not objRouting.MakingPropagationFiles() And
                            (blnReportedVersion Or Not FastInternetCheck(True) Or UseSQLdatabase()) Then

                        strStep = "Check matrix update, check requested 2"

                        blnUpdatePropogationAndMPS = False
                        dttSchedulePropagationUpdate = Nothing
                        ' Starting a full matrix build also drops any pending plain-reload request
                        ' and any leftover schedule.
                        blnLoadPropagationMatrix = False
                        RoutingLog("Queue request to do forced propagation matrix update", False)
                        QueueMakePropagationMatrix(False, False)

                        ' Don't trigger the auto update again in the next check interval because of the time skew.
                        intAutoNetFileLastDay = Now.Day
                        objINIFile.WriteInteger("Properties", "Auto generate network files last day", intAutoNetFileLastDay)

                    ElseIf CheckDailyPropagationUpdate() Then

                        ' A daily propagation matrix update to get new catalog entries
                        strStep = "Check matrix update, check daily 1"

                        RoutingLog("Queue request to do daily propagation matrix update", False)
                        QueueMakePropagationMatrix(False, False)

                        ' Don't trigger the auto update again in the next check interval because of the time skew.
                        intAutoNetFileLastDay = Now.Day
                        objINIFile.WriteInteger("Properties", "Auto generate network files last day", intAutoNetFileLastDay)

                    ElseIf blnLoadPropagationMatrix And
                        blnFinishedInitialization And
                        Not objRouting.MakingPropagationMatrix() And
                        Not objRouting.MakingPropagationFiles() And
                        Not HFSessionActive() And
                        Not blnMakingPropagationMatrix And
                        (blnReportedVersion Or Not FastInternetCheck(True)) Then

                        ' Reload the propagation matrix without updating the catalog import
                        strStep = "Check matrix update, force matrix load"
                        blnLoadPropagationMatrix = False
                        RoutingLog("Forced propagation matrix load", False)
                        BeginLoadingPropagationMatrix()
                    End If
                End If

            Catch ex As Exception
                Exception("Main_timertick Check matrix update (" & strStep & ") " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' =====================================
            ' *** Check if need to update logins ***
            ' =====================================

            strStep = "Check Master RMS actions"

            Try

            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' ============================================================
            ' *** Check if need to automatically send parameters to master
            ' ============================================================

            strStep = "Check non-Internet station report"

            Try
                ' Radio station reports apply only in local-store mode with radio or CMS
                ' forwarding, after initialization, when no matrix is being built. AndAlso ensures
                ' HavePropagationMatrix is called only when all the preceding conditions hold.
                If enmOperatingMode = OperatingMode.LocalStore And
                    (enmHFForwardMode = HFForwardMode.RadioNetwork Or enmHFForwardMode = HFForwardMode.ForwardToCMS) And
                    blnFinishedInitialization And
                    Not blnMakingPropagationMatrix AndAlso objRouting.HavePropagationMatrix() Then

                    If blnSendStationReportViaRadio Then
                        blnSendStationReportViaRadio = False
                        RoutingLog("Queue forced radio-only send of station parameters", False)
                        ' A forced report takes priority over the daily report and clears its flag
                        ' immediately, so it is queued once.
                        QueueSendSiteParameters("Main - Station report flag set", True)    ' I set the force send flag to true.  It will be false when executed or ignored if it won't be executed.

                    ElseIf Not blnIsMasterRMS And
                            Not Now.Day = intSiteRadioReportLastDay Then

                        ' Send regular station report over radio

                        If SendStationReportsViaRadio() Then
                            ' intRadioReportTime is in minutes after local midnight. With 390,
                            ' meaning 06:30, a tick at 06:29 computes 389 and waits, while a tick
                            ' at 06:30 or later queues the report.
                            If ((Date.Now.Hour * 60) + Now.Minute) >= intRadioReportTime Then
                                blnSendStationReportViaRadio = False
                                QueueSendSiteParameters("Send daily station report", True)
                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                Exception("[tmrMain_Tick - " & strStep & "] " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

            ' =======================================
            ' *** Check if switch into RO mode ***
            ' =======================================

            strStep = "Check switched into radio-only mode"

            Try
                ' This detects the change into radio-only operation. blnCheckNetworkMessages is
                ' set once per switch, not on every tick spent in that mode.
                If RadioNetwork() And Not blnLastNetworkOnlyMode Then
                    blnCheckNetworkMessages = True
                End If

                blnLastNetworkOnlyMode = RadioNetwork()

            Catch ex As Exception
                Exception("[Main_timertick Check RO switch " & Err.Description, False)
                CheckObjReferences("tmrMain " & strStep)

            End Try

        Catch ex As Exception
            ' The outer catch handles failures in code outside the per-section Try blocks, such as
            ' CheckObjReferences and DoWatchPing, so the timer still restarts afterwards.
            Exception("[main_timertick exception] (" & strStep & ") " & Err.Description, False)
            CheckObjReferences("tmrTick " & strStep)

        End Try

        ' Restarting the timer here means the next interval is counted from the end of this tick
        ' rather than its start.
        tmrPoll.Start()

    End Sub

End Class
