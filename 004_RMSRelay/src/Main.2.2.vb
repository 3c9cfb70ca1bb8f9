' Option Compare Text makes the = and Like string comparisons here case-insensitive, so checks
' such as the process name test ignore letter case. The main form's startup and shutdown logic
' lives here. Load resolves the working folders, opens the INI file, restores the window
' placement, replaces a stale copy whose process ID is stored in the INI file, counts restarts,
' copies many INI settings into shared fields and then starts tmrStartup. Message boxes go through
' a small queue shown by a single background thread. On exit, FormClosing reports the stop and
' shuts down the mail servers, sync and logging, and FormClosed then stops Trimode, saves the
' window geometry, kills the worker threads and closes the database and log thread.
Option Compare Text

Imports System.Threading.Thread
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.FileIO
Imports System.IO
Imports nsoftware.IPWorks
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Threading
Imports System.Text
Imports CleverComponents.InetSuite
Imports WinlinkMQTT
Imports System.Web.HttpUtility
Imports System.Data.SqlClient
Imports WinlinkClient
Imports System.Runtime.InteropServices

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The order of steps matters: the folder paths must exist before logging and INI use, and the
    ''' INI file must be open before any setting, the restart counter or the window geometry is
    ''' read.
    ''' </summary>
    Private Sub Main_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' The form instance is stored in the shared objMain so other code can reach it.
        ' MainDisplayMessage calls through objMain.DisplayMessageDelegate, so that delegate is
        ' created before any message can be shown.
        objMain = Me
        '  Think this is to capture line feeds to save debug files on Windows ME dos box
        Debug.Listeners.Add(New TextWriterTraceListener(Console.Out))

        ' The handler only records why the session is ending. Its blnSystemShutdown flag is later
        ' checked by FormClosed so Trimode is left alone during a Windows shutdown.
        AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf OnSessionEnding
        DisplayMessageDelegate = New DisplayMessageSub(AddressOf DisplayMessageMethod)
        objWL2KInterop.StartMonitoring(180)

        '  Define the working directories based on whether we are running
        '   from the source tree or from the Installed version
        If Application.StartupPath.IndexOf("Source") = -1 Then
            ' The trailing backslash is required because every subfolder path below is built by
            ' plain string concatenation.
            strExecutionDirectory = Application.StartupPath & "\"
        Else
            strExecutionDirectory = System.IO.Path.Combine( _
                System.IO.Path.GetPathRoot(My.Computer.FileSystem.SpecialDirectories.ProgramFiles), "RMS\RMS Relay\")
        End If
        ' Each derived folder also ends in a backslash, so file names can be appended directly.
        strDataDirectory = strExecutionDirectory & "Data\"
        strLogsDirectory = strExecutionDirectory & "Logs\"
        strPartialsDirectory = strExecutionDirectory & "Partials\"
        strExceptionsDirectory = strExecutionDirectory & "Exceptions\"
        strImapDirectory = strExceptionsDirectory & "Imap\"
        strMessageDirectory = strExecutionDirectory & "Messages\"

        '  Create the working directories
        If blnStorePartialMessages Then
            If Not Directory.Exists(strPartialsDirectory) Then Directory.CreateDirectory(strPartialsDirectory)
        End If

        ' Each folder is created only if it is missing, so repeated starts leave existing contents
        ' alone.
        If Not Directory.Exists(strDataDirectory) Then Directory.CreateDirectory(strDataDirectory)
        If Not Directory.Exists(strLogsDirectory) Then Directory.CreateDirectory(strLogsDirectory)
        If Not Directory.Exists(strExceptionsDirectory) Then Directory.CreateDirectory(strExceptionsDirectory)
        If Not Directory.Exists(strMessageDirectory) Then Directory.CreateDirectory(strExecutionDirectory & "Messages")
        If Not Directory.Exists(strExecutionDirectory & "Inbound") Then Directory.CreateDirectory(strExecutionDirectory & "Inbound")
        If Not Directory.Exists(strExecutionDirectory & "Temp") Then Directory.CreateDirectory(strExecutionDirectory & "Temp")
        If Not Directory.Exists(strImapDirectory) Then Directory.CreateDirectory(strImapDirectory)

        '  Check for valid form placement
        Dim scCount As Screen() = Screen.AllScreens
        Dim intTest As Integer
        Dim blnValid As Boolean = False
        ' The Logs folder is handed to the interop object before the INI file is opened, so its
        ' logging goes to the right place from the start.
        objWL2KInterop.SetLogsFolder(strLogsDirectory)
        ' objRouting may be Nothing here, so its folder setup is skipped in that case.
        If objRouting IsNot Nothing Then
            objRouting.SetProgramFolder(strExecutionDirectory)
            objRouting.SetDataFolder(strDataDirectory)
            objRouting.SetLogsFolder(strLogsDirectory)
        End If

        ' CheckNoIniFile runs before the INIFile object is constructed.
        CheckNoIniFile()
        objINIFile = New INIFile("", True, False)
        Dim strIniSiteCallsign As String = objINIFile.GetString("Properties", "Site Callsign", "")
        ' An empty Site Callsign is taken as the sign of a missing or blank INI file, so a backup
        ' is tried. CheckUseBackupIni may leave objINIFile as Nothing, which is why the object is
        ' re-created afterwards.
        If (strIniSiteCallsign = "") Then
            CheckUseBackupIni()
            If objINIFile Is Nothing Then
                objINIFile = New INIFile("", True, False)
            End If
        End If
        If objRouting IsNot Nothing Then
            objRouting.SetStringParameter("SITE CALLSIGN", strIniSiteCallsign)
        End If
        ' The defaults of 100, 100, 600 and 120 apply when the INI file has no saved geometry.
        Me.Top = objINIFile.GetInteger("Main Form", "Top", 100)
        Me.Left = objINIFile.GetInteger("Main Form", "Left", 100)
        Me.Width = objINIFile.GetInteger("Main Form", "Width", 600)
        Me.Height = objINIFile.GetInteger("Main Form", "Height", 120)

        ' A saved placement is accepted only if the whole window rectangle lies inside one single
        ' screen. For example, Top 100, Left 100, Width 600 and Height 120 fit on a 1920x1080
        ' screen at the origin, but a window straddling two monitors fits neither screen and is
        ' reset.
        For intTest = 0 To scCount.Length - 1
            If scCount(intTest).Bounds.Top <= Me.Top And _
               scCount(intTest).Bounds.Bottom >= Me.Top + Me.Height And _
               scCount(intTest).Bounds.Left <= Me.Left And _
               scCount(intTest).Bounds.Right >= Me.Left + Me.Width Then
                Me.Top = Me.Top
                Me.Left = Me.Left
                Me.Width = Me.Width
                Me.Height = Me.Height
                blnValid = True
                Exit For
            End If
        Next
        ' If no screen holds the window, the same defaults used when reading the INI file are
        ' applied.
        If Not blnValid Then
            Me.Top = 100
            Me.Left = 100
            Me.Width = 600
            Me.Height = 120
        End If

        '  Initialize RMS relay status reporting
        lblForwardingNeeded.Text = "Initializing"
        ' The status starts as a cyan "Initializing" and is pushed out through
        ' ReportForwardingNeeded so that its reporting matches the label.
        lblForwardingNeeded.BackColor = Color.Cyan
        ReportForwardingNeeded(lblForwardingNeeded.Text)

        '  Determine if we are running in test mode
        If Application.StartupPath.Contains("Source") Then blnRunningInTestMode = True

        '  Retrieve needed INI file values
        strBaseCallsign = objINIFile.GetString("Properties", "Base Callsign", "")
        strSiteCallsign = objINIFile.GetString("Properties", "Site Callsign", "")
        ' The base callsign is read first because the password lookup is keyed on it.
        strPassword = GetPassword(strBaseCallsign)

        strCurrentChallenge = objINIFile.GetString("Properties", "Challenge", "")
        ' The challenge is generated only once and written back, so every later start reuses the
        ' stored phrase.
        If strCurrentChallenge = "" Then
            strCurrentChallenge = GetRandomChallengePhrase()
            objINIFile.WriteString("Properties", "Challenge", strCurrentChallenge)
        End If

        '  Check for other processes with the same name
        Dim intProcessID As Integer = Process.GetCurrentProcess.Id
        ' The INI file records the process ID of the last run. The previous process is killed only
        ' if it still exists, has a different ID and is named "RMS Relay", so an unrelated program
        ' that reuses the ID is left alone.
        Dim intOtherProcessID As Integer = objINIFile.GetInteger("Main", "Process ID", 0)
        If intOtherProcessID <> 0 And intOtherProcessID <> intProcessID Then
            Try
                Dim procOld As Process = Nothing
                Try
                    ' GetProcessById throws when no such process exists. The exception is
                    ' swallowed and procOld stays Nothing.
                    procOld = Process.GetProcessById(intOtherProcessID)
                Catch
                End Try
                If procOld IsNot Nothing Then
                    If procOld.ProcessName = "RMS Relay" Then
                        RoutingLog("Killing old copy Of RMS Relay.  Process ID = " & procOld.Id.ToString, False)
                        Try
                            procOld.Kill()
                        Catch
                        End Try
                        ' The one-second pause gives the killed process time to exit before this
                        ' instance continues.
                        Thread.Sleep(1000)
                    End If
                End If
            Catch
            End Try
        End If
        ' This instance's ID is written and flushed at once, so the next start can find it even if
        ' this run ends abnormally.
        objINIFile.WriteInteger("Main", "Process ID", intProcessID)
        objINIFile.Flush()

        ' CheckRestartLoop updates the daily start counter and may kill other copies, defer
        ' autoupdates or ask for confirmation.
        CheckRestartLoop()

        '  Get job specific INI file settings
        blnDebugLog = objINIFile.GetBoolean("Main", "DebugLog", False)
        ' Many of the reads below pass the field's current value as the default, so the built-in
        ' initial value survives when a key is absent.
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
        ' The data port is always the command port plus one, so the default 8510 gives 8511.
        intTrimodeDataPort = intTrimodeCommandPort + 1

        strPoSyncIPAddress = objINIFile.GetString("Post Office Sync", "IP Address", "")
        intPoSyncPort = objINIFile.GetInteger("Post Office Sync", "Port", intPoSyncPort)
        intPoSyncRetryTime = objINIFile.GetInteger("Post Office Sync", "Retry Time", intPoSyncRetryTime)
        blnPoSyncDistributor = objINIFile.GetBoolean("Post Office Sync", "Distributor", False)
        blnPoSyncOnlyKnown = objINIFile.GetBoolean("Post Office Sync", "Only accept known stations", False)
        blnPoSyncTrace = objINIFile.GetBoolean("Post Office Sync", "Log details", False)
        blnPoSyncDebug = objINIFile.GetBoolean("Post Office Sync", "Debug Log", False)
        enmPoSyncRequestAction = objINIFile.GetInteger("Post Office Sync", "Sync Request Action", 1)
        strPoSynPassword = objINIFile.GetString("Post Office Sync", "Password", "")

        strForwardingPendingSound = objINIFile.GetString("Properties", "Forwarding pending sound", "(none)")
        strForwardingEmail = objINIFile.GetString("Properties", "Forwarding Email", "")
        blnRepeatForwardingSound = objINIFile.GetBoolean("Properties", "Repeat forward pending sound", False)
        blnStorePartialMessages = objINIFile.GetBoolean("Properties", "Store partial messages", True)
        ' The Partials folder is created here now that the stored setting is known.
        If blnStorePartialMessages AndAlso Not Directory.Exists(strPartialsDirectory) Then Directory.CreateDirectory(strPartialsDirectory)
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
        ' Radio reports are forced off and their menu is disabled whenever the service code fails
        ' verification, whatever the INI file says.
        If Not VerifyServiceCode(strRadioUpdateServiceCode) Then
            blnEnableRadioReports = False
            mnuRadioReports.Enabled = False
        End If

        blnAutoNetFileGen = objINIFile.GetBoolean("Properties", "Auto generate network files", blnAutoNetFileGen)
        intAutoNetFileGenTime = objINIFile.GetInteger("Properties", "Auto generate network files time", intAutoNetFileGenTime)
        ' The configured time goes through RandomizeIntegerTime, and only the in-memory value is
        ' changed, not the INI entry.
        intAutoNetFileGenTime = RandomizeIntegerTime(intAutoNetFileGenTime)
        ' The default is two days before today's day of month, so a missing key never matches
        ' today. On the 1st the default is -1.
        intAutoNetFileLastDay = objINIFile.GetInteger("Properties", "Auto generate network files last day", Now.Day - 2)
        ' These two defaults equal today's day of month, unlike the network file default above.
        intSiteRadioReportLastDay = objINIFile.GetInteger("Properties", "Send station report last day", Now.Day)
        intTransactionUpdateLastDay = objINIFile.GetInteger("Properties", "Send transaction update last day", Now.Day)
        intRadioReportTime = objINIFile.GetInteger("Properties", "Radio report time", intRadioReportTime)
        intRadioReportTime = RandomizeIntegerTime(intRadioReportTime)

        intRadioNetStartDelay = objINIFile.GetInteger("Properties", "Radio network start delay", intRadioNetStartDelay)
        intIncomingMailMinutes = objINIFile.GetInteger("Properties", "Incoming mail minutes", intIncomingMailMinutes)
        intMinCMSPollingMinutes = objINIFile.GetInteger("Properties", "Min CMS polling minutes", intMinCMSPollingMinutes)
        intTelnetPollMinutes = objINIFile.GetInteger("Properties", "Telnet poll minutes", intTelnetPollMinutes)
        ' A stored value of -1 selects 16 minutes as the current poll interval. Any other value is
        ' used as it is.
        If intTelnetPollMinutes = -1 Then
            intCurTelnetPollMinutes = 16
        Else
            intCurTelnetPollMinutes = intTelnetPollMinutes
        End If

        blnPactorBusy = objINIFile.GetBoolean("Properties", "Pactor Busy Detection", False)
        blnAllowPactorBusy = objINIFile.GetBoolean("Properties", "Allow Pactor Busy", False)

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

        ' A short string is padded with "1" until it has at least 24 characters, and a longer one
        ' is kept as it is. For example, "000000" gains eighteen "1"s.
        strRadioForwardingHours = objINIFile.GetString("Properties", "Radio forwarding hours", "111111111111111111111111")
        While strRadioForwardingHours.Length < 24
            strRadioForwardingHours = strRadioForwardingHours & "1"
        End While


        intLastPendingMessageNotifcationDay = objINIFile.GetInteger("Properties", "Pending Message Notification", 0)
        blnDoIoTrace = objINIFile.GetBoolean("Properties", "IoTrace", False)
        blnInhibitAutoupdate = objINIFile.GetBoolean("Properties", "Inhibit Autoupdate", False)

        '  Check for forced fail conditions
        Dim strCMS As String = objINIFile.GetString("Properties", "Set CMS Connect Fail", "")
        If strCMS <> "" Then
            objWL2KInterop.SetCMSConnectFail(strCMS)
            RoutingLog("Forcing connection failures for CMS: " & strCMS, False)
        End If

        strCMS = objINIFile.GetString("Properties", "Set CMS Service Fail", "")
        If strCMS <> "" Then
            objWL2KInterop.SetCMSServiceOffline(strCMS)
            RoutingLog("Forcing service failures for CMS: " & strCMS, False)
        End If


        ' The routing and interop objects both get the same favored API server.
        objWL2KInterop.SetApiServer(strFavoredApiServer)
        objRouting.SetApiServer(strFavoredApiServer)

        enmOperatingMode = GetPropertiesDataInteger("OperatingMode", 1)
        enmHFForwardMode = GetPropertiesDataInteger("HF Forwarding Mode", 1)
        ' In Normal operating mode, a RadioNetwork HF forwarding mode is changed to None. The
        ' change is made only in memory.
        If enmOperatingMode = OperatingMode.Normal And enmHFForwardMode = HFForwardMode.RadioNetwork Then _
            enmHFForwardMode = HFForwardMode.None
        blnSetOperatingMode = True

        '  Delete the debug routing file if it is to long
        If blnDebugRouting Then
            Dim strDebugRoutingName As String = strLogsDirectory & "DebugRouting " & Format(System.DateTime.UtcNow, "yyyyMMdd") & ".log"
            If File.Exists(strDebugRoutingName) Then File.Delete(strDebugRoutingName)
        End If

        '  Set the call sign privileges
        SetForwardingPrivileges()

        ' Startup continues in tmrStartup. Its first tick comes about 100 ms later, once the
        ' message loop is running after Load returns.
        dttStartTime = DateTime.UtcNow
        tmrStartup.Interval = 100
        tmrStartup.Start()

        ' The saved integer is taken as a FormWindowState (0 is Normal, 1 Minimized, 2 Maximized)
        ' and is applied after the geometry has been set.
        WindowState = objINIFile.GetInteger("Main Form", "On Restart", 0)

    End Sub

    ''' <summary>
    ''' Any thread can call this. Invoke runs DisplayMessageMethod on the form's thread and blocks
    ''' the caller until it returns, which is quick because that method only queues the entry.
    ''' </summary>
    Public Sub MainDisplayMessage(ByVal objEntry As MessageEntry)
        Me.Invoke(objMain.DisplayMessageDelegate, New Object() {objEntry})
    End Sub

    ''' <summary>
    ''' No more than four entries wait at a time, and any further entry is dropped without notice. A
    ''' display thread is started only when none is running.
    ''' </summary>
    Private Sub DisplayMessageMethod(ByVal objEntry As MessageEntry)
        SyncLock queDisplayMessage
            If queDisplayMessage.Count < 4 Then
                queDisplayMessage.Enqueue(objEntry)
                ' The thread field is tested here and cleared by the thread under the same lock,
                ' so at most one display thread exists at a time.
                If thrDisplayMessage Is Nothing Then
                    thrDisplayMessage = New Thread(AddressOf DisplayMessageThread)
                    thrDisplayMessage.Start()
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The queue is checked and dequeued under the lock, but the box is shown outside it, so
    ''' callers are not blocked while a modal box waits. When the queue is empty, the thread clears
    ''' its own field inside the lock before ending, and the next message then starts a new thread.
    ''' </summary>
    Private Sub DisplayMessageThread()
        '  This thread displays message boxes

        While True
            SyncLock queDisplayMessage
                If queDisplayMessage.Count = 0 Then
                    thrDisplayMessage = Nothing
                    Exit While
                End If
                objCurrentMainMessage = queDisplayMessage.Dequeue
            End SyncLock
            ' MessageBox.Show blocks until the box is dismissed, so the boxes appear one after
            ' another.
            MessageBox.Show(objCurrentMainMessage.Text, objCurrentMainMessage.Caption, objCurrentMainMessage.Buttons, objCurrentMainMessage.Icon, objCurrentMainMessage.DefaultButton, objCurrentMainMessage.Options)
            ' Clearing the current entry tells AbortDisplayMessage that no box is open.
            objCurrentMainMessage = Nothing
        End While
    End Sub

    ''' <summary>
    ''' Killing the thread does not remove a box that is already on screen. The open box is
    ''' therefore found by its caption, with any window class accepted, and sent WM_CLOSE.
    ''' </summary>
    Private Sub AbortDisplayMessage()

        KillThread(thrDisplayMessage)
        If objCurrentMainMessage IsNot Nothing Then
            Dim lngHwnd As IntPtr
            Dim strReplace As String = Nothing
            lngHwnd = FindWindow(strReplace, objCurrentMainMessage.Caption)
            ' A zero handle means no window with that title was found.
            If lngHwnd <> 0 Then
                Call SendMessageHM(lngHwnd, WM_CLOSE, 0, "")
            End If
        End If
    End Sub


    ''' <summary>
    ''' The "Daily starts" entry holds "firsttime|count". Within 12 hours of the first start, 40 or
    ''' more starts kill other copies, 45 or more also defer autoupdates for 24 hours, and 50 or
    ''' more show a confirmation box, log an exception and return True. For example, "t|45" three
    ''' hours after t kills the others, defers updates and stores "t|46". A value without exactly
    ''' two parts is left unchanged and nothing is counted.
    ''' </summary>
    Private Function CheckRestartLoop() As Boolean

        '  This routine checks for too many restarts
        Dim blnConfirm As Boolean = False
        Dim strDailyStarts As String = objINIFile.GetString("Main", "Daily starts", "")
        If strDailyStarts = "" Then
            objINIFile.WriteString("Main", "Daily starts", FormatNetTime() & "|1")
        Else
            Dim strParts() As String = strDailyStarts.Split("|"c)
            If strParts.Length = 2 Then
                ' A first-start time that cannot be parsed falls back to 1990, so more than 12
                ' hours have passed and the counter restarts at 1.
                Dim dttFirstStartTime As DateTime = ParseNetworkDate(strParts(0), #1/1/1990#, "CheckRestartLoop")
                If (DateTime.UtcNow - dttFirstStartTime).TotalHours < 12 Then
                    '  It's less than 12 hours since the first startup of the day
                    Dim intDailyStarts As Integer = Convert.ToInt32(strParts(1))

                    '  Kill other copies of RMS Relay
                    If intDailyStarts >= 40 Then
                        KillAnyRMSRelay()
                        If intDailyStarts >= 45 Then
                            '  Give time for listener to recycle
                            intAutoupdateDelay = 24
                            RoutingLog("Possible restart loop.  Defer autoupdates for 24 hours.", False)
                        End If
                    End If

                    If intDailyStarts >= 50 Then
                        blnConfirm = True
                        ' The box has only an OK button and stops the load until it is dismissed.
                        MessageBox.Show("RMS Relay has been started " & intDailyStarts.ToString & " times today." & vbCrLf & vbCrLf & "Confirm that you want to restart it again.")
                        Exception("RMS Relay has been started " & intDailyStarts.ToString & " times.  It appears to be in a restart loop.", False)
                    End If
                    ' The original first-start time is kept, so the 12-hour window is measured
                    ' from the first start, not the latest one.
                    objINIFile.WriteString("Main", "Daily starts", strParts(0) & "|" & (intDailyStarts + 1).ToString)
                Else
                    ' Once 12 or more hours have passed, counting starts again from now with a
                    ' count of 1.
                    objINIFile.WriteString("Main", "Daily starts", FormatNetTime() & "|1")
                End If
            End If
        End If
        Return blnConfirm
    End Function

    Private Function CheckRMSRelayExpiration() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' This handler is registered in Main_Load. Only a system shutdown sets blnSystemShutdown,
    ''' while a logoff just records the reason.
    ''' </summary>
    Public Sub OnSessionEnding(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)

        ' This is called when the System session is shutting down.

        RoutingLog("System shutdown notification: " & e.Reason.ToString, False)
        strSessionEnding = e.Reason.ToString
        If e.Reason = Microsoft.Win32.SessionEndReasons.SystemShutdown Then
            blnSystemShutdown = True
            RoutingLog("Windows shutdown reported", False)
        End If
    End Sub

    ''' <summary>
    ''' The result is the sum of the Asc codes of all characters, so "AB" gives 65 + 66 = 131.
    ''' Reordering the characters gives the same sum.
    ''' </summary>
    Private Function GetCheckSum(strText As String) As Integer
        Dim intTotal As Integer = 0
        For Each c As Char In strText
            intTotal += Asc(c)
        Next
        Return intTotal
    End Function


    '===
    '===  Shut down code
    '===


    Private Sub Main_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        '  Finish up closing

        blnAutoNetworkEnable = False
        ' Trimode is stopped only when this program controls it, the mode is not PostOffice, and
        ' neither an autoupdate restart nor a Windows shutdown is under way.
        If blnTrimodeAutoControl And enmOperatingMode <> OperatingMode.PostOffice And Not blnAutoupdateRestart And Not blnSystemShutdown Then
            RoutingLog("Stopping RMS Trimode", False)
            blnTrimodeAutoControl = False
            StopTrimode("", True)
        End If
        If dlgHFForwarding IsNot Nothing Then dlgHFForwarding.Close()

        '  Save the size and location of the main form
        objINIFile.WriteInteger("Main Form", "On Restart", Me.WindowState)
        If objTCPInbound IsNot Nothing Then objTCPInbound.Close("Main form closed")
        If Me.WindowState = 0 Then
            objINIFile.WriteInteger("Main Form", "Top", Me.Top)
            objINIFile.WriteInteger("Main Form", "Left", Me.Left)
            objINIFile.WriteInteger("Main Form", "Width", Me.Width)
            objINIFile.WriteInteger("Main Form", "Height", Me.Height)
        End If
        RoutingLog("Aborting threads", False)
        ' The worker threads are stopped before the SQL database is closed and before the log
        ' thread is stopped at the end.
        AbortThreads()
        blnPoSyncEnable = False
        CloseSQLdatabase()
        objRouting.SetUseLocalDatabase(False)
        If objUserStations IsNot Nothing Then
            objUserStations = Nothing
        End If
        objINIFile.Flush()

        RoutingLog("---  RMS Relay closed  ---", False)

        ' The closing log entry is made before StopLogEntryThread is called, and the interop
        ' object is closed last.
        Thread.Sleep(200)
        StopLogEntryThread(5)
        If objWL2KInterop IsNot Nothing Then
            objWL2KInterop.Close()
        End If
    End Sub

    ''' <summary>
    ''' A single Try covers every call, so an exception in one of them is logged and all the calls
    ''' after it are skipped.
    ''' </summary>
    Private Sub AbortThreads()

        ' This routine kills off any running threads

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
            KillThread(thrLogEntry)

            KillThread(thrOfflineWatch)
            ' The display thread and any open message box are dealt with together, as
            ' AbortDisplayMessage does both.
            AbortDisplayMessage()

            StopSFIUpdate()

        Catch
            Exception("[AbortThreads] Exception = " & Err.Description, False)
        End Try

    End Sub

    ''' <summary>
    ''' FormClosing runs before FormClosed. It sets blnMainClosing, reports the stop, shuts down
    ''' SMTP/POP/IMAP, post office sync and radio-only logging, and sets blnProgramClosing only at
    ''' the very end.
    ''' </summary>
    Private Sub Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        blnMainClosing = True
        lblForwardingNeeded.Text = "Shutting Down"
        lblForwardingNeeded.ForeColor = Color.White
        lblForwardingNeeded.BackColor = Color.Red
        ReportForwardingNeeded(lblForwardingNeeded.Text)
        ' Refresh repaints the red label at once, because the UI thread stays busy for the rest of
        ' closing.
        Me.Refresh()

        objINIFile.Flush()
        ' The scheduled propagation update and its request flag are cleared so that neither starts
        ' while the program is closing.
        dttSchedulePropagationUpdate = Nothing
        blnUpdatePropogationAndMPS = False

        RoutingLog("---  RMS Relay is stopping due to " & e.CloseReason.ToString & "  ---", False)
        objMessageTrace.AddEntry("", "RelayStopping", "RMS Relay is shutting down due to " & e.CloseReason.ToString, "", "", "", "", "", 0, 0)
        ' A Windows shutdown seen here sets the same flag as OnSessionEnding, which keeps
        ' FormClosed from stopping Trimode.
        If e.CloseReason = CloseReason.WindowsShutDown Then
            blnSystemShutdown = True
        End If
        EventLog("", "Stopping", "RMS Relay is stopping due to " & e.CloseReason.ToString, "", "", "", "", "", 0, 0)
        ReportEvent("RelayStopping", "", "", "", "", "Shutting down due to " & e.CloseReason.ToString)
        ReportVersionWait(True, 5)

        RoutingLog("Stopping SMTP, POP, IMAP", False)
        StopSMTP()
        ' Post office sync is closed only when it is enabled and its object exists.
        If blnPoSyncEnable And Not IsNothing(objPostOfficeSync) Then
            RoutingLog("Stopping post office server sync", False)
            objPostOfficeSync.Close()
        End If

        If objLogRadioOnly IsNot Nothing Then
            RoutingLog("Stopping radio-only message logging", False)
            objLogRadioOnly.StopLogging()
        End If

        objINIFile.Flush()

        blnProgramClosing = True
    End Sub

End Class
