Option Compare Text
Option Explicit On

Imports RMSDatabaseLib.WinlinkTelnetServer
Imports RMSDatabaseLib.WL2KUsers
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Linq.Expressions
Imports System.Management
Imports System.Net
Imports System.Net.Mail
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32.SystemEvents
Imports System.Net.NetworkInformation
Imports WinlinkInterop
Imports WinlinkMQTT
Imports nsoftware.IPWorks
Imports System.Globalization.CultureInfo
Imports System.Runtime.ExceptionServices
Imports System.Security.Permissions
Imports System.Threading.Thread

Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Startup and shutdown"

    ''' <summary>
    ''' Runs in a fixed order: wire up handlers, build the folder paths, load the INI, restore the
    ''' window, kill a stale instance, check for a restart loop, read every setting and then start
    ''' the startup timer. The restart-loop check can end the load early, so anything placed after
    ''' it is skipped when startup is halted.
    ''' </summary>
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        objMain = Me
        Debug.Listeners.Add(New TextWriterTraceListener(Console.Out))
        AddHandler SessionEnding, AddressOf OnSessionEnding
        ' Must be assigned before any call to MainDisplayMessage, because that method invokes this
        ' delegate on the UI thread.
        DisplayMessageDelegate = AddressOf DisplayMessageMethod

        ' Passes 3 × 60 = 180 to the interop monitor.
        objWL2KInterop.StartMonitoring(60 * 3)

        ' A startup path containing "Source" means a development tree, so a fixed folder on the
        ' Program Files drive is used instead; for example, Program Files on C: gives C:\RMS\RMS
        ' Relay\.
        If Application.StartupPath.IndexOf("Source") = -1 Then
            strExecutionDirectory = Application.StartupPath & "\"
        Else
            strExecutionDirectory = Path.Combine(Path.GetPathRoot(My.Computer.FileSystem.SpecialDirectories.ProgramFiles), "RMS\RMS Relay\")
        End If

        ' Every folder path ends in a backslash, so callers can append file names directly.
        strDataDirectory = strExecutionDirectory & "Data\"
        strLogsDirectory = strExecutionDirectory & "Logs\"
        strPartialsDirectory = strExecutionDirectory & "Partials\"
        strExceptionsDirectory = strExecutionDirectory & "Exceptions\"
        strImapDirectory = strExceptionsDirectory & "Imap\"
        strMessageDirectory = strExecutionDirectory & "Messages\"
        If blnStorePartialMessages AndAlso Not Directory.Exists(strPartialsDirectory) Then Directory.CreateDirectory(strPartialsDirectory)
        If Not Directory.Exists(strDataDirectory) Then Directory.CreateDirectory(strDataDirectory)
        If Not Directory.Exists(strLogsDirectory) Then Directory.CreateDirectory(strLogsDirectory)
        If Not Directory.Exists(strExceptionsDirectory) Then Directory.CreateDirectory(strExceptionsDirectory)
        If Not Directory.Exists(strMessageDirectory) Then Directory.CreateDirectory(strExecutionDirectory & "Messages")
        If Not Directory.Exists(strExecutionDirectory & "Inbound") Then Directory.CreateDirectory(strExecutionDirectory & "Inbound")
        If Not Directory.Exists(strExecutionDirectory & "Temp") Then Directory.CreateDirectory(strExecutionDirectory & "Temp")
        If Not Directory.Exists(strImapDirectory) Then Directory.CreateDirectory(strImapDirectory)

        ' Screen bounds are captured before the saved geometry is applied, so the restored window
        ' can be checked against them.
        Dim aryScreens() As Screen = Screen.AllScreens
        Dim blnRestoreLocation As Boolean = False

        objWL2KInterop.SetLogsFolder(strLogsDirectory)
        If objRouting IsNot Nothing Then
            objRouting.SetProgramFolder(strExecutionDirectory)
            objRouting.SetDataFolder(strDataDirectory)
            objRouting.SetLogsFolder(strLogsDirectory)
        End If

        ' If the primary INI has no Site Callsign, a backup INI is tried; if that leaves no INI
        ' object, a fresh one is opened so that the reads below always have a target.
        CheckNoIniFile()
        objINIFile = New INIFile("", True, False)
        Dim strIniSiteCallsign As String = objINIFile.GetString("Properties", "Site Callsign", "")
        If strIniSiteCallsign = "" Then
            CheckUseBackupIni()
            If objINIFile Is Nothing Then objINIFile = New INIFile("", True, False)
        End If

        If objRouting IsNot Nothing Then objRouting.SetStringParameter("SITE CALLSIGN", strIniSiteCallsign)

        ' Saved geometry is applied first and then validated; the defaults 100, 100, 600 and 120
        ' match the fallback used further down.
        Me.Top = objINIFile.GetInteger("Main Form", "Top", 100)
        Me.Left = objINIFile.GetInteger("Main Form", "Left", 100)
        Me.Width = objINIFile.GetInteger("Main Form", "Width", 600)
        Me.Height = objINIFile.GetInteger("Main Form", "Height", 120)

        ' The saved position is kept only when the whole window fits on a single screen. For
        ' example, on a screen at 0,0 sized 1920×1080, a window with Left 1800 and Width 600
        ' reaches 2400, which is past 1920, so that screen is rejected. A window at 100,100 sized
        ' 600×120 ends at 700,220 and is accepted.
        For intScreenNumber As Integer = 0 To aryScreens.Length - 1
            If aryScreens(intScreenNumber).Bounds.Top <= Me.Top And _
              aryScreens(intScreenNumber).Bounds.Bottom >= Me.Top + Me.Height And _
              aryScreens(intScreenNumber).Bounds.Left <= Me.Left And _
              aryScreens(intScreenNumber).Bounds.Right >= Me.Left + Me.Width Then
                Me.Top = Me.Top
                Me.Left = Me.Left
                Me.Width = Me.Width
                Me.Height = Me.Height
                blnRestoreLocation = True
                Exit For
            End If
        Next intScreenNumber

        ' No screen fully contained the window, so it is reset to the defaults.
        If Not blnRestoreLocation Then
            Me.Top = 100
            Me.Left = 100
            Me.Width = 600
            Me.Height = 120
        End If

        lblForwardingNeeded.Text = "Initializing"
        lblForwardingNeeded.BackColor = Color.Cyan
        ReportForwardingNeeded(lblForwardingNeeded.Text)
        Dim intProcessID As Integer
        Dim intSaveProcessID As Integer

        ' Uses the same "Source" test that chose the fixed execution folder above.
        If Application.StartupPath.Contains("Source") Then blnRunningInTestMode = True

        ' The password is derived from the base callsign, so the base callsign has to be read
        ' first.
        strBaseCallsign = objINIFile.GetString("Properties", "Base Callsign", "")
        strSiteCallsign = objINIFile.GetString("Properties", "Site Callsign", "")
        strPassword = GetPassword(strBaseCallsign)

        ' The challenge phrase is generated only once and written back, so later starts reuse the
        ' same phrase.
        strCurrentChallenge = objINIFile.GetString("Properties", "Challenge", "")
        If strCurrentChallenge = "" Then
            strCurrentChallenge = GetRandomChallengePhrase()
            objINIFile.WriteString("Properties", "Challenge", strCurrentChallenge)
        End If

        ' The INI remembers the process ID of the last instance. A different, non-zero saved ID
        ' points to a copy that may still be running.
        intProcessID = Process.GetCurrentProcess.Id
        intSaveProcessID = objINIFile.GetInteger("Main", "Process ID", 0)

        If intSaveProcessID <> 0 And intSaveProcessID <> intProcessID Then
            Try
                Dim objProcess As Process = Nothing

                Try
                    ' Throws when no process has that ID; the exception is swallowed and
                    ' objProcess stays Nothing.
                    objProcess = Process.GetProcessById(intSaveProcessID)

                Catch
                    'process probably no longer exists
                End Try

                If objProcess IsNot Nothing Then
                    ' The name check stops a reused process ID that now belongs to another program
                    ' from being killed.
                    If objProcess.ProcessName = "RMS Relay" Then
                        RoutingLog("Killing old copy Of RMS Relay.  Process ID = " & objProcess.Id.ToString, False)
                        Try
                            objProcess.Kill()
                        Catch

                        End Try
                    End If
                End If

            Catch

            End Try
        End If
        ' This instance's ID is written and flushed at once, so the next start can find it even if
        ' this copy ends without closing normally.
        objINIFile.WriteInteger("Main", "Process ID", intProcessID)
        objINIFile.Flush()
        ' Returns True only when running non-interactively after at least 50 starts in the window.
        ' In that case every setting below keeps its default and the startup timer is never
        ' started.
        If CheckRestartLoop() Then
            Exit Sub
        End If

        ' Where the current field is passed as the default, a missing key leaves the built-in
        ' value unchanged.
        blnDebugLog = objINIFile.GetBoolean("Main", "DebugLog", False)
        blnDebugRouting = objINIFile.GetBoolean("Main", "DebugRouting", False)
        blnEnableInternet = objINIFile.GetBoolean("Main", "Enabled Internet", True)
        objWL2KInterop.SetEnableInternet(blnEnableInternet)
        blnAutoupdateTest = objINIFile.GetBoolean("Main", "Test Autoupdate", False)
        blnForceAutoupdate = objINIFile.GetBoolean("Main", "Force Autoupdate", False)
        blnEnableFECID = objINIFile.GetBoolean("Properties", "Send FEC ID", True)
        blnUpdateNotify = objINIFile.GetBoolean("Properties", "Update Notify", blnUpdateNotify)
        blnSimulateInternetOutage = objINIFile.GetBoolean("Properties", "Simulate Internet outage", blnSimulateInternetOutage)
        blnKeepLocalCopy = objINIFile.GetBoolean("Properties", "Keep local copy", False)
        blnAutoNetworkEnable = objINIFile.GetBoolean("Properties", "Automatic operation", blnAutoNetworkEnable)
        blnAutoCheckBusy = objINIFile.GetBoolean("Properties", "Automatic busy check", True)
        blnForwardViaPactor = objINIFile.GetBoolean("Properties", "Forward via Pactor", True)
        blnForwardViaVara = objINIFile.GetBoolean("Properties", "Forward via Vara", True)
        intAutoSendTime = objINIFile.GetInteger("Properties", "Automatic send time", intAutoSendTime)
        intAutoMaxSendTime = objINIFile.GetInteger("Properties", "Automatic maximum send time", intAutoMaxSendTime)
        intIgnoreBusyMin = objINIFile.GetInteger("Properties", "Ignore busy minutes", intIgnoreBusyMin)
        intStartupDelay = objINIFile.GetInteger("Properties", "Autosend Startup Delay", intStartupDelay)

        intMinPactorLevel = objINIFile.GetInteger("Properties", "Minimum Pactor Level", intMinPactorLevel)

        intMaxPactorLevel = objINIFile.GetInteger("Properties", "Maximum Pactor Level", intMaxPactorLevel)
        intMinPathQuality = objINIFile.GetInteger("Properties", "Minimum Path Quality", intDefMinPathQuality)
        intMinPathReliability = objINIFile.GetInteger("Properties", "Minimum Path Reliability", intDefMinPathReliability)
        intMaxCallHistoryBias = objINIFile.GetInteger("Properties", "Max call history bias", intDefMaxCallHistoryBias)
        dblVaraSpeedFactor = objINIFile.GetDouble("Properties", "Vara speed factor", dblVaraSpeedFactor)

        blnTrimodeAutoControl = objINIFile.GetBoolean("Properties", "Trimode automatic control", blnTrimodeAutoControl)
        blnTrimodeMinimize = objINIFile.GetBoolean("Properties", "Trimode minimize", blnTrimodeMinimize)
        strTrimodeFolder = objINIFile.GetString("Properties", "Trimode folder", "C:\RMS\RMS Trimode\")
        strTrimodeAddress = objINIFile.GetString("Properties", "Trimode IP Address", "127.0.0.1")
        intIncomingConnectionPort = objINIFile.GetInteger("Properties", "Incoming connection port", 8772)
        strIncomingConnectionIP = objINIFile.GetString("Properties", "Incoming connection IP", "127.0.0.1")
        intTrimodeCommandPort = objINIFile.GetInteger("Properties", "Trimode Command Port", 8510)
        ' The data port is always the command port plus one; for example, 8510 gives 8511.
        intTrimodeDataPort = intTrimodeCommandPort + 1

        strPoSyncIPAddress = objINIFile.GetString("Post Office Sync", "IP Address", "")
        intPoSyncPort = objINIFile.GetInteger("Post Office Sync", "Port", intPoSyncPort)
        intPoSyncRetryTime = objINIFile.GetInteger("Post Office Sync", "Retry Time", intPoSyncRetryTime)
        blnPoSyncDistributor = objINIFile.GetBoolean("Post Office Sync", "Distributor", False)
        blnPoSyncOnlyKnown = objINIFile.GetBoolean("Post Office Sync", "Only accept known stations", False)
        blnPoSyncTrace = objINIFile.GetBoolean("Post Office Sync", "Log details", False)
        blnPoSyncDebug = objINIFile.GetBoolean("Post Office Sync", "Debug Log", False)
        ' The stored integer is used directly as the sync request action; 1 is used when the key
        ' is missing.
        enmPoSyncRequestAction = objINIFile.GetInteger("Post Office Sync", "Sync Request Action", 1)
        strForwardingPendingSound = objINIFile.GetString("Properties", "Forwarding pending sound", "(none)")
        strForwardingEmail = objINIFile.GetString("Properties", "Forwarding Email", "")
        blnRepeatForwardingSound = objINIFile.GetBoolean("Properties", "Repeat forward pending sound", False)
        blnStorePartialMessages = objINIFile.GetBoolean("Properties", "Store partial messages", True)
        blnFlagHFcalls = objINIFile.GetBoolean("Properties", "Flag HF Calls", False)
        blnEnableForwardToCMS = objINIFile.GetBoolean("Properties", "Enable forward to CMS", blnEnableForwardToCMS)
        blnAutoForwardToCMS = objINIFile.GetBoolean("Properties", "Auto forward to a CMS", blnAutoForwardToCMS)
        blnHoldLocalUserMail = objINIFile.GetBoolean("Properties", "Hold local user mail", False)
        blnEnableIncomingMailCheck = objINIFile.GetBoolean("Properties", "Enable incoming mail check", blnEnableIncomingMailCheck)
        blnEnableAutoMailCheck = objINIFile.GetBoolean("Properties", "Enable auto mail check", blnEnableAutoMailCheck)
        blnForwardToSelectedRMS = objINIFile.GetBoolean("Properties", "Forward to selected RMS", blnForwardToSelectedRMS)
        blnRoForwardToSelectedRMS = objINIFile.GetBoolean("Properties", "Radio-only Forward to selected RMS", blnRoForwardToSelectedRMS)
        blnAutoAddLocalUsers = objINIFile.GetBoolean("Properties", "Automatically add users to local users list", blnAutoAddLocalUsers)
        blnEnableRadioReports = objINIFile.GetBoolean("Properties", "Enable radio reports 2", False)

        ' A failed service-code check forces radio reports off even when the INI enables them.
        If Not VerifyServiceCode(strRadioUpdateServiceCode) Then
            blnEnableRadioReports = False
            mnuRadioReports.Enabled = False
        End If

        blnAutoNetFileGen = objINIFile.GetBoolean("Properties", "Auto generate network files", blnAutoNetFileGen)
        intAutoNetFileGenTime = objINIFile.GetInteger("Properties", "Auto generate network files time", intAutoNetFileGenTime)
        ' The configured time is read first and then passed through RandomizeIntegerTime. The
        ' radio report time below is handled the same way.
        intAutoNetFileGenTime = RandomizeIntegerTime(intAutoNetFileGenTime)
        ' The default of two days earlier makes the stored day differ from today on a first run;
        ' on the 1st it gives -1. The next two defaults use today's day number instead.
        intAutoNetFileLastDay = objINIFile.GetInteger("Properties", "Auto generate network files last day", Now.Day - 2)
        intSiteRadioReportLastDay = objINIFile.GetInteger("Properties", "Send station report last day", Now.Day)
        intTransactionUpdateLastDay = objINIFile.GetInteger("Properties", "Send transaction update last day", Now.Day)
        intRadioReportTime = objINIFile.GetInteger("Properties", "Radio report time", intRadioReportTime)
        intRadioReportTime = RandomizeIntegerTime(intRadioReportTime)
        intRadioNetStartDelay = objINIFile.GetInteger("Properties", "Radio network start delay", intRadioNetStartDelay)
        intIncomingMailMinutes = objINIFile.GetInteger("Properties", "Incoming mail minutes", intIncomingMailMinutes)
        intMinCMSPollingMinutes = objINIFile.GetInteger("Properties", "Min CMS polling minutes", intMinCMSPollingMinutes)

        intTelnetPollMinutes = objINIFile.GetInteger("Properties", "Telnet poll minutes", intTelnetPollMinutes)
        ' A value of -1 selects a starting poll interval of 16; any other value is used as it is.
        If intTelnetPollMinutes = -1 Then
            intCurTelnetPollMinutes = 16
        Else
            intCurTelnetPollMinutes = intTelnetPollMinutes
        End If

        blnPactorBusy = objINIFile.GetBoolean("Properties", "Pactor Busy Detection", False)
        blnAllowPactorBusy = objINIFile.GetBoolean("Properties", "Allow Pactor Busy", False)

        Dim strLastSFIDownload As String = objINIFile.GetString("Properties", "LastSFIdownload", "")
        strLastSFIDownload = strLastSFIDownload.Replace(".", ":")
        dttLastSFIDownload = objINIFile.GetIniDate("Properties", "LastSFIdownload")

        dttLastNetworkUpdate = objINIFile.GetIniDate("Properties", "Last Network Update")
        strLastNetworkUpdateFrom = objINIFile.GetString("Properties", "Last Network Update From", "")

        intLocalUserLifetime = objINIFile.GetInteger("Properties", "Local User Expiration", intLocalUserLifetime)
        intMessageExpiration = objINIFile.GetInteger("Properties", "Message Expiration", intMessageExpiration)
        intLogFileExpiration = objINIFile.GetInteger("Properties", "Logfile Expiration", intLogFileExpiration)

        intPropagationSleep = objINIFile.GetInteger("Properties", "Propagation Sleep", intPropagationSleep)
        intInternetTimeout = objINIFile.GetInteger("Properties", "Internet Timeout", intInternetTimeout)
        blnDoCompression = objINIFile.GetBoolean("Properties", "Compression", True)
        blnFastPolling = objINIFile.GetBoolean("Properties", "Fast Polling", False)

        intExcludeNearKm = objINIFile.GetInteger("Properties", "Minimum CMS forwarding km", intExcludeNearKm)

        strDNSServer = objINIFile.GetString("Properties", "DNS", "")
        strForceRmsRouting = objINIFile.GetString("Properties", "ForceRmsRouting", "")
        blnStoreAllCallHistoryReports = objINIFile.GetBoolean("Properties", "All Call History Reports", False)
        blnUseTestCMS = objINIFile.GetBoolean("Properties", "Test CMS", False)
        If blnUseTestCMS Then
            objWL2KInterop.UseTestCMS(blnUseTestCMS)
            RoutingLog("RMS Relay is set to connect to the test CMS", False)
        End If
        ' The string is padded with "1" until it has 24 characters; for example, a 20-character
        ' value gets four "1"s added. Longer strings are left as they are.
        strRadioForwardingHours = objINIFile.GetString("Properties", "Radio forwarding hours", "111111111111111111111111")
        Do While strRadioForwardingHours.Length < 24
            strRadioForwardingHours &= "1"
        Loop
        blnDoIoTrace = objINIFile.GetBoolean("Properties", "IoTrace", False)
        blnInhibitAutoupdate = objINIFile.GetBoolean("Properties", "Inhibit Autoupdate", False)
        ' When non-empty, this setting and the service-fail setting below are passed to the
        ' interop layer and logged.
        Dim strConnectFail As String = objINIFile.GetString("Properties", "Set CMS Connect Fail", "")
        If strConnectFail <> "" Then
            objWL2KInterop.SetCMSConnectFail(strConnectFail)
            RoutingLog("Forcing connection failures for CMS: " & strConnectFail, False)
        End If
        Dim strServiceFail As String = objINIFile.GetString("Properties", "Set CMS Service Fail", "")
        If strServiceFail <> "" Then
            objWL2KInterop.SetCMSServiceOffline(strServiceFail)
            RoutingLog("Forcing service failures for CMS: " & strServiceFail, False)
        End If
        objWL2KInterop.SetApiServer(strFavoredApiServer)
        objRouting.SetApiServer(strFavoredApiServer)

        enmOperatingMode = GetPropertiesDataInteger("OperatingMode", 1)
        enmHFForwardMode = GetPropertiesDataInteger("HF Forwarding Mode", 1)
        ' Normal operating mode cannot be combined with the RadioNetwork HF forwarding mode, so
        ' that combination is lowered to None.
        If enmOperatingMode = OperatingMode.Normal And enmHFForwardMode = HFForwardMode.RadioNetwork Then
            enmHFForwardMode = HFForwardMode.None
        End If
        blnSetOperatingMode = True

        ' When routing debug is on, today's debug routing log (named with yyyyMMdd in UTC) is
        ' deleted, so this run starts a new file.
        If blnDebugRouting Then
            Dim strRoutingLog As String = strLogsDirectory & "DebugRouting " & Format(Date.UtcNow, "yyyyMMdd") & ".log"
            If File.Exists(strRoutingLog) Then File.Delete(strRoutingLog)
        End If
        SetForwardingPrivileges()

        dttStartTime = Date.UtcNow
        tmrStartup.Interval = 100
        tmrStartup.Start()

        ' Applied last, after geometry validation, using the state that FormClosed saved.
        Me.WindowState = objINIFile.GetInteger("Main Form", "On Restart", FormWindowState.Normal)
    End Sub

    ''' <summary>
    ''' Performs any close that was requested before the form became visible.
    ''' </summary>
    Private Sub Main_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        blnMainShown = True
        If blnCloseAfterShown Then CloseMainFromUiTimer()
    End Sub

    ''' <summary>
    ''' Does nothing once the form is disposed or disposing. Before Shown it only records the
    ''' request, and Main_Shown carries it out.
    ''' </summary>
    Private Sub CloseMainFromUiTimer()
        If IsDisposed OrElse Disposing Then Exit Sub
        If Not blnMainShown Then
            blnCloseAfterShown = True
            Exit Sub
        End If

        Close()
    End Sub

    ''' <summary>
    ''' Returns False without logging when a user session is interactive. Otherwise it logs, records
    ''' the reason as an exception, requests a close and returns True, so the caller can stop.
    ''' </summary>
    Private Function HaltNonInteractiveStartup(strReason As String) As Boolean
        If UserInteractive() Then Return False

        RoutingLog("*** " & strReason, False)
        [Exception](strReason, False)
        CloseMainFromUiTimer()
        Return True
    End Function

    ''' <summary>
    ''' Invoke returns once the entry is queued, not when the box is dismissed, because
    ''' DisplayMessageMethod only enqueues an entry and may start a thread.
    ''' </summary>
    Public Sub MainDisplayMessage(objEntry As MessageEntry)
        Invoke(objMain.DisplayMessageDelegate, objEntry)
    End Sub

    Private Sub DisplayMessageMethod(objEntry As MessageEntry)
        ' At most four messages wait at once; further ones are dropped silently.
        SyncLock queDisplayMessage
            If queDisplayMessage.Count >= 4 Then Return
            queDisplayMessage.Enqueue(objEntry)
            ' A running display thread picks up the new entry in its loop, so no second thread is
            ' started.
            If thrDisplayMessage IsNot Nothing Then Return

            thrDisplayMessage = New Thread(AddressOf DisplayMessageThread)
            thrDisplayMessage.IsBackground = True
            thrDisplayMessage.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Shows the boxes modally on this thread. objCurrentMainMessage holds the visible entry so
    ''' that AbortDisplayMessage can locate its window. Clearing the thread reference at the end
    ''' lets the next enqueue start a new thread.
    ''' </summary>
    Private Sub DisplayMessageThread()
        Do
            SyncLock queDisplayMessage
                If queDisplayMessage.Count = 0 Then
                    thrDisplayMessage = Nothing
                    Exit Do
                End If
                objCurrentMainMessage = DirectCast(queDisplayMessage.Dequeue(), MessageEntry)
            End SyncLock
            MessageBox.Show(objCurrentMainMessage.Text, _
                            objCurrentMainMessage.Caption, _
                            objCurrentMainMessage.Buttons, _
                            objCurrentMainMessage.Icon, _
                            objCurrentMainMessage.DefaultButton, _
                            objCurrentMainMessage.Options)
            objCurrentMainMessage = Nothing
        Loop
    End Sub

#Region " WinAPI "

    ''' <summary>
    ''' Kills the display thread first, then finds any box still open by its caption and sends it a
    ''' close message. It returns early when no message is showing or no window is found.
    ''' </summary>
    Private Sub AbortDisplayMessage()
        KillThread(thrDisplayMessage)
        If objCurrentMainMessage Is Nothing Then Exit Sub

        Dim hwndDialog As IntPtr = FindWindow(CStr(Nothing), objCurrentMainMessage.Caption)
        If hwndDialog = Nothing Then Exit Sub

        SendMessageHM(hwndDialog, WM_CLOSE, 0, "")
    End Sub

#End Region

    ''' <summary>
    ''' "Daily starts" holds "time|count". Within 12 hours of the stored time the count goes up;
    ''' otherwise it resets to "now|1". The stored time is never moved forward during a run of
    ''' starts, so the 12 hours are counted from the first start. A value without exactly two fields
    ''' is left unchanged.
    ''' </summary>
    Private Function CheckRestartLoop() As Boolean
        Dim blnStop As Boolean = False

        Dim strDailyStarts As String = objINIFile.GetString("Main", "Daily starts", "")

        If strDailyStarts = "" Then
            objINIFile.WriteString("Main", "Daily starts", FormatNetTime() & "|1")
        Else
            Dim aryFields As String() = strDailyStarts.Split("|"c)
            If aryFields.Length = 2 Then
                ' An unparsable time falls back to 1990, which is more than 12 hours ago, so the
                ' counter resets.
                Dim dttLastDate As DateTime = ParseNetworkDate(aryFields(0), #1/1/1990#, "CheckRestartLoop")
                If (System.DateTime.UtcNow - dttLastDate).TotalHours < 12 Then
                    Dim intStartups As Integer = Convert.ToInt32(aryFields(1))
                    ' Thresholds add up in turn. For example, a stored count of 49 kills other
                    ' copies, defers autoupdates by 24 and writes 50. The next start, at 50, also
                    ' logs the halt and either stops (non-interactive) or shows the warning.
                    If intStartups >= 40 Then
                        KillAnyRMSRelay()
                        If intStartups >= 45 Then
                            intAutoupdateDelay = 24
                            RoutingLog("Possible restart loop.  Defer autoupdates for 24 hours.", False)
                        End If
                    End If

                    If intStartups >= 50 Then
                        Dim strMessage As String = "RMS Relay has been started " & intStartups.ToString &
                                                   " times.  It appears to be in a restart loop.  Startup is halted."
                        [Exception](strMessage, False)
                        RoutingLog("*** " & strMessage, False)
                        ' Only a non-interactive start is halted. An interactive user sees the
                        ' warning, and startup continues after it is dismissed.
                        If Not UserInteractive() Then
                            blnStop = True
                        ElseIf InvokeRequired Then
                            Invoke(Sub() ShowLoopingMessage(intStartups))
                        Else
                            ShowLoopingMessage(intStartups)
                        End If
                    End If

                    objINIFile.WriteString("Main", "Daily starts", aryFields(0) & "|" & (intStartups + 1).ToString)
                Else
                    objINIFile.WriteString("Main", "Daily starts", FormatNetTime() & "|1")
                End If
            End If
        End If

        Return blnStop
    End Function

    Private Sub ShowLoopingMessage(intStartupCount As Integer)
        MessageBox.Show("RMS Relay has been started " & intStartupCount.ToString & " times today." & vbCrLf & vbCrLf &
               "Confirm that you want to restart it again.")
    End Sub

    ''' <summary>
    ''' Returns True while the current UTC time is earlier than the fixed expiration constant.
    ''' </summary>
    Private Function CheckRMSRelayExpiration() As Boolean
        Dim dttExpirationDate As Date = #6/1/2100#
        Return (Date.Compare(Date.UtcNow, dttExpirationDate) < 0)
    End Function

    ''' <summary>
    ''' Registered in Main_Load. Every reason is logged, but only a system shutdown sets
    ''' blnSystemShutdown, which tells FormClosed to leave Trimode running.
    ''' </summary>
    Public Sub OnSessionEnding(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)
        RoutingLog("System shutdown notification: " & e.Reason.ToString, False)
        strSessionEnding = e.Reason.ToString
        If e.Reason = Microsoft.Win32.SessionEndReasons.SystemShutdown Then
            blnSystemShutdown = True
            RoutingLog("Windows shutdown reported", False)
        End If
    End Sub

    ''' <summary>
    ''' Adds the character codes, so order does not matter: "AB" and "BA" both give 65 + 66 = 131,
    ''' and an empty string gives 0.
    ''' </summary>
    Private Function GetCheckSum(strText As String) As Integer
        Dim intTotal As Integer = 0

        For Each objChar As Char In strText
            intTotal += Asc(objChar)
        Next

        Return intTotal
    End Function

    ''' <summary>
    ''' Auto network is switched off and the routing events are detached first, so no new work
    ''' starts while shutting down. Trimode is stopped only when it is under automatic control, the
    ''' station is not a post office, and neither an autoupdate restart nor a system shutdown is in
    ''' progress.
    ''' </summary>
    Private Sub Main_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        blnAutoNetworkEnable = False
        If objRouting IsNot Nothing Then
            RemoveHandler objRouting.StationHealthChanged, AddressOf OnStationHealthChanged
            RemoveHandler objRouting.BandHoldChanged, AddressOf OnBandHoldChanged
        End If
        If blnTrimodeAutoControl And enmOperatingMode <> OperatingMode.PostOffice And Not blnAutoupdateRestart And Not blnSystemShutdown Then
            RoutingLog("Stopping RMS Trimode", False)
            blnTrimodeAutoControl = False
            StopTrimode("", True)
        End If
        If dlgHFForwarding IsNot Nothing Then
            dlgHFForwarding.Close()
        End If

        ' The window state is always saved, but bounds are saved only in the Normal state. For
        ' example, closing while maximized stores Maximized and keeps the earlier Normal bounds.
        objINIFile.WriteInteger("Main Form", "On Restart", Me.WindowState)
        If objTCPInbound IsNot Nothing Then objTCPInbound.Close("Main form closed")

        If Me.WindowState = FormWindowState.Normal Then
            objINIFile.WriteInteger("Main Form", "Top", Me.Top)
            objINIFile.WriteInteger("Main Form", "Left", Me.Left)
            objINIFile.WriteInteger("Main Form", "Width", Me.Width)
            objINIFile.WriteInteger("Main Form", "Height", Me.Height)
        End If

        ' Threads are stopped before the database closes and the INI is flushed, so no worker is
        ' using them during teardown.
        RoutingLog("Aborting threads", False)
        AbortThreads()
        blnPoSyncEnable = False

        CloseSQLdatabase()
        objRouting.SetUseLocalDatabase(False)
        If objUserStations IsNot Nothing Then objUserStations = Nothing
        If objINIFile IsNot Nothing Then objINIFile.Flush()

        RoutingLog("---  RMS Relay closed  ---", False)
        ' Pauses 200 ms between the final log line and stopping the log-entry thread. The interop
        ' layer is closed last, after logging has stopped.
        Sleep(200)

        StopLogEntryThread(5)
        If objWL2KInterop IsNot Nothing Then objWL2KInterop.Close()
    End Sub

#End Region

    ''' <summary>
    ''' Closes the autoupdater, kills each worker, closes any open message box and stops the SFI
    ''' update. One exception anywhere skips every later step and is recorded with Err.Description.
    ''' </summary>
    Private Sub AbortThreads()
        Try
            If objAutoupdate IsNot Nothing Then objAutoupdate.Close()

            KillThread(thrMakeProp)
            KillThread(thrMessageScan)
            KillThread(thrLoadProp)
            KillThread(thrProcessIncomingRMS)
            KillThread(thrRegisterParameters)
            KillThread(thrSendSiteParameters)
            KillThread(thrSendTransactionUpdate)
            KillThread(thrProcessIncomingTransactionUpdate)
            KillThread(thrProcessIncomingNetUpdate)
            KillThread(thrSendNetParam)
            KillThread(thrProcessIncomingNetParameterRequest)
            KillThread(thrAddSupplementalMPS)
            KillThread(thrLocalDatabase)
            KillThread(thrChannelRequest)
            KillThread(thrCheckCMS)
            KillThread(thrUpload)
            KillThread(thrPostVersion)
            KillThread(thrMessageTrace)
            KillThread(thrEventUpload)
            KillThread(thrOfflineWatch)
            AbortDisplayMessage()
            StopSFIUpdate()

        Catch
            [Exception]("[AbortThreads] Exception = " & Err.Description, False)
        End Try
    End Sub


End Class
