Option Compare Text
Option Explicit On
Imports System.Threading
Imports System.Diagnostics
Imports System.IO
Imports System.Math
Imports System.Management
Imports nsoftware.IPWorks
Imports System.Text

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Polls once a second for as long as blnProgramClosing stays False, so a scan request can wait
    ''' up to a second before it starts. blnMessageScanRunning is cleared only after
    ''' ScanMessageQueue returns, so blnMessageScanFinished going True always means a whole scan has
    ''' completed.
    ''' </summary>
    Private Sub MessageScanThread()
        'Runs in its own thread. Watches blnMessageScanRunning, and when it becomes true, scans the message queue to set flags for message processing
        Do While Not blnProgramClosing
            If blnMessageScanRunning Then
                ScanMessageQueue()
                blnMessageScanRunning = False
                blnMessageScanFinished = True
            End If
            Thread.Sleep(1000)
        Loop
        ' Clears the shared thread reference once the loop ends, so the field is Nothing after
        ' shutdown.
        thrMessageScan = Nothing
    End Sub

    ''' <summary>
    ''' Recomputes the pending-message flags from scratch on each call. It re-checks reachability
    ''' only every ten minutes, or when forced, and otherwise reuses the reachability flags left by
    ''' earlier scans. It then asks objLocalDatabase which outbound queues hold mail. Any failure is
    ''' caught and logged with the step name held in strStep.
    ''' </summary>
    Public Sub ScanMessageQueue()
        'Updates flags on whether there is mail for forwarding.
        'Runs in its own thread called from MessageScanThread
        'Posible states from this function:
        '   blnCanReachCMSviaRMS True, blnPendingCMSMessages True: Send message to the CMS
        '   blnPendingRadioOnlyMessages True: send using pactor. blnCanReachMaster False
        '   blnPendingRadioOnlyMessages True: Send using pactor. blnCanReachMaster True
        Dim strStep As String = "Starting"
        Dim blnPendingHybridMessages As Boolean
        Dim blnCheckReachCMS As Boolean
        Dim sp As TimeSpan

        Try
            ' Without a routing object no flag is reset, so the previous scan's results stay in
            ' place.
            If objRouting Is Nothing Then
                Exception("ScanMessageQueue objRouting is null", False)
                Exit Sub
            End If
            DebugRouting("--- Starting message scan ---")
            ' All four pending flags are cleared before any query runs. If a later step throws,
            ' the flags for steps that were not reached stay False for this scan.
            blnPendingRadioOnlyMessages = False
            blnPendingCMSMessages = False
            blnPendingTelnetHybridMessages = False
            blnPendingTelnetCMSMessages = False
            blnNeedMessageQueueScan = False
            strStep = "Check If can reach CMS"
            blnCheckReachCMS = False
            ' Worked example: with the last check 7 minutes ago and no forced mail check,
            ' TotalMinutes is 7. The reachability block is skipped and blnCanReachCMSviaRMS keeps
            ' its earlier value. At 10 minutes or more, the check runs and the timestamp is moved
            ' to now.
            sp = DateTime.UtcNow.Subtract(dttLastCheckCanReachCMS)
            If sp.TotalMinutes >= 10 Or blnForceIncomingMailCheck Then
                blnCheckReachCMS = True
                dttLastCheckCanReachCMS = DateTime.UtcNow
            End If
            If blnCheckReachCMS Then
                ' blnCanReachCMSviaRMS is only refreshed when ForwardToCMS() is True. Otherwise it
                ' keeps whatever value it already had.
                If ForwardToCMS() Then blnCanReachCMSviaRMS = CanReachCMSviaRMS(True)
            End If
            If blnCheckReachCMS Then
                strStep = "Check can reach hybrid"
                Dim blnSetUpFromBootstrap As Boolean = False
                strStep = "Call CanReachHybridNow"
                ' The path check is cheap and runs first. The bootstrap decision below is only
                ' considered when it finds no path.
                blnCanReachHybrid = CanReachHybridNow(5)    'First check if we have any paths
                If Not blnCanReachHybrid Then
                    ' Bootstrap data is used at most once per 24 hours. For example, if the
                    ' bootstrap file was last used 20 hours ago, no bootstrap setup happens even
                    ' when no Hybrid path exists.
                    If Not CanReachHybridEver(2000) And NeedPathToHybrid() And (DateTime.UtcNow.Subtract(dttUsedBootstrapFile).TotalHours > 24) Then
                        'Haven't used bootstrap file for at least 24 hours
                        'Unable to reach any Hybrid RMS and don't think we have any paths.
                        'Try setting up bootstrap info.
                        blnSetUpFromBootstrap = True
                    End If
                End If
                If blnSetUpFromBootstrap Then
                    strStep = "Set up info from bootstrap file"
                    ' The time is stamped before the setup is tried, so a failed setup also starts
                    ' a new 24-hour wait.
                    dttUsedBootstrapFile = DateTime.UtcNow
                    RoutingLog("Unable to reach any Hybrid RMS.  Using information from bootstrap file", False)
                    objMessageTrace.TraceEvent("", "NoHybridPath", "No path to Hybrid RMS.  Setting up bootstrap information.", "", "", "", "", "", 0, 0)
                    Dim strMsg As String = SetupBootstrapFile(True)
                    ' An empty return string means success. Any other text is the error, which is
                    ' logged through both DebugRouting and Exception.
                    If strMsg = "" Then
                        'Successfully set up from bootstrap file
                        strStep = "Success using bootstrap file"
                        RoutingLog("Successfully set up bootstrap information.  Rebuilding propagation matrix", False)
                        DebugRouting("Successfully set up bootstrap information.  Rebuilding propagation matrix")
                        QueueMakePropagationMatrix(True, False)
                    Else
                        DebugRouting("Unable to setup from Bootstrap file: " & strMsg)
                        Exception("Unable to setup from Bootstrap file: " & strMsg, False)
                    End If
                End If
                ' Runs whenever reachability was re-evaluated, whether or not the bootstrap file
                ' was used.
                ForceMessageQueueScan()
            End If

            strStep = "Check pending messages to send to CMS"
            ' AndAlso skips ForwardToCMS() entirely when the CMS was not judged reachable.
            If blnCanReachCMSviaRMS AndAlso ForwardToCMS() Then
                'Send Pactor message to the CMS
                blnPendingCMSMessages = objLocalDatabase.CheckPendingOutboundCMS()
                DebugRouting("Pending messages to be sent to a CMS via HF = " & blnPendingCMSMessages.ToString)
            End If

            strStep = "Check pending messages for a specific RMS"
            ' The three radio-network queries differ only in their second and third Boolean
            ' arguments. Each later query runs only if the earlier ones found nothing, so the
            ' first True result decides the flag.
            blnPendingHybridMessages = objLocalDatabase.CheckPendingOutboundRMS(ConnectionType.RadioNetwork, False, False, False, blnHoldLocalUserMail)
            ' blnPendingRadioOnlyMessages was reset to False at the start of the scan, so it ends
            ' up True as soon as any of the three radio queries finds mail.
            blnPendingRadioOnlyMessages = blnPendingRadioOnlyMessages Or blnPendingHybridMessages
            ' The Master RMS query is tried only when the specific-RMS query found nothing and
            ' blnCanReachMaster is set.
            If Not blnPendingHybridMessages And blnCanReachMaster Then
                'Send messages from the radio-only to the Master RMS
                blnPendingHybridMessages = objLocalDatabase.CheckPendingOutboundRMS(ConnectionType.RadioNetwork, True, False, False, blnHoldLocalUserMail)
                blnPendingRadioOnlyMessages = blnPendingRadioOnlyMessages Or blnPendingHybridMessages
            End If
            strStep = "Check pending messages for hybrid RMS"
            ' The Hybrid query is tried only after both earlier queries came back empty, and only
            ' when a Hybrid path was found.
            If Not blnPendingHybridMessages And blnCanReachHybrid Then
                'Send message from the radio-only endpoint to a specified Hybrid RMS
                blnPendingHybridMessages = objLocalDatabase.CheckPendingOutboundRMS(ConnectionType.RadioNetwork, False, True, False, blnHoldLocalUserMail)
                blnPendingRadioOnlyMessages = blnPendingRadioOnlyMessages Or blnPendingHybridMessages
            End If
            DebugRouting("Pending radio-only messages to send = " & blnPendingRadioOnlyMessages.ToString)
            strStep = "Check messages for co-located RMS"
            ' When co-located RMS is enabled but none are configured, this block is skipped and
            ' blnPendingTelnetHybridMessages stays False from the reset above.
            If Not blnEnableCoLocatedRMS Or dicCoLocatedRMS.Count > 0 Then
                'If not using co-located RMS or have co-located RMS, check for pending telnet messages
                blnPendingTelnetHybridMessages = objLocalDatabase.CheckPendingOutboundRMS(ConnectionType.RadioNetwork, False, False, True, blnHoldLocalUserMail) ' Sends this directly to the co-located RMS 
                If Not blnPendingTelnetHybridMessages And blnCanReachHybrid Then
                    'Send message from the radio-only endpoint to a specified Hybrid RMS
                    blnPendingTelnetHybridMessages = objLocalDatabase.CheckPendingOutboundRMS(ConnectionType.RadioNetwork, False, True, True, blnHoldLocalUserMail)
                End If
            End If
            ' Only set when the scan reaches its end. A scan that throws leaves the previous time
            ' in place.
            dttLastMessageQueueScan = DateTime.UtcNow
            DebugRouting("- Ending message scan -")
        Catch
            ' strStep names the last stage that was entered, which shows in the log where the scan
            ' stopped.
            Exception("Main_ScanMessageQueue (" & strStep & ") " & Err.Description, False)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole startup sequence once, in order. It loads settings, starts the CMS check
    ''' thread, then checks the callsign, account, key and gateway authorization. After that it
    ''' prepares the databases and routing and starts the listener and background workers. Every
    ''' non-interactive halt exits early, which leaves blnFinishedInitialization False and tmrPoll
    ''' stopped.
    ''' </summary>
    Private Sub tmrStartup_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStartup.Tick
        'Updates status bar and starts program initialization

        Dim intRetVal As Integer = -2

        Try
            ' Stopping the timer first makes the tick run only once. A failure to stop is ignored.
            tmrStartup.Stop()
        Catch
        End Try
        Me.Focus()
        Me.Cursor = Cursors.WaitCursor
        RoutingLog("Starting timer-driven program initialization", False)
        If Not lblStatus Is Nothing Then lblStatus.Text = "Initializing RMS Relay properties"
        sbrMain.Refresh()

        'Set up class-level variables
        objINIFile.WriteString("Main", "Program Version", Application.ProductVersion)
        ' Property values fall back to the given defaults when a key is missing. For example, the
        ' HF message size becomes 120000 if no value is stored.
        strChannelNames = GetPropertiesDataString("Channel Names", "")
        strBaseCallsign = GetPropertiesDataString("Base Callsign", "")
        strSiteCallsign = GetPropertiesDataString("Site Callsign", "")
        strServiceCodes = GetPropertiesDataString("ServiceCodes", "PUBLIC")
        strGridSquare = GetPropertiesDataString("Grid Square", "")
        intHFMessageSizeLimit = GetPropertiesDataInteger("HF Message Size", 120000)
        blnHFInboundRestricted = GetPropertiesDataBoolean("HF Inbound Restrictions", False)
        blnHFOutboundRestricted = GetPropertiesDataBoolean("HF Outbound Restrictions", False)
        intSFI = GetPropertiesDataInteger("SFI", intSFI) 'Saves default or current value
        intMaxConnectionTime = GetPropertiesDataInteger("Max connection time", intMaxConnectionTime)
        intMaxIdleTime = GetPropertiesDataInteger("Max idle time", intMaxIdleTime)
        ' Read directly from the INI "Properties" section, unlike the neighbouring values that go
        ' through GetPropertiesData.
        blnOverridePropagation = objINIFile.GetBoolean("Properties", "Override Propagation", False)
        intHopDelayExtra = CInt(Val(objINIFile.GetString("Properties", "Hop Delay", "0")))   'Delay of "delay;radioOnly;noCMS" or of an older plain number
        blnSendDiagnosticInfo = GetPropertiesDataBoolean("Allow diagnostic sends", blnSendDiagnosticInfo)

        ' Mail-server settings. Port values default to the fields' current contents, so a missing
        ' key keeps the built-in port.
        strSmtpIPAddress = objINIFile.GetString("SMTP POP", "IP ADDRESS", "127.0.0.1")
        intPOP3PortNumber = objINIFile.GetInteger("SMTP POP", "POP Port", intPOP3PortNumber)
        intImapPort = objINIFile.GetInteger("SMTP POP", "IMAP Port", intImapPort)
        strSmtpIPRestriction = objINIFile.GetString("SMTP POP", "IP Restriction", "*.*.*.*")
        intSMTPPortNumber = objINIFile.GetInteger("SMTP POP", "SMTP Port", intSMTPPortNumber)
        blnEnableSmtp = objINIFile.GetBoolean("SMTP POP", "Enable", False)

        ' Settings for the XML message listener, read the same way with the current port as the
        ' fallback.
        blnEnableXmlConnections = objINIFile.GetBoolean("XML Messages", "Enable", False)
        strXmlIPAddress = objINIFile.GetString("XML Messages", "IP ADDRESS", "127.0.0.1")
        intXmlPortNumber = objINIFile.GetInteger("XML Messages", "XML Port", intXmlPortNumber)
        strXmlIPRestriction = objINIFile.GetString("XML Messages", "IP Restriction", "*.*.*.*")

        enmSmtpCallsignsAllowed = objINIFile.GetInteger("SMTP POP", "Callsigns Allowed", 2)
        ' AllowAll never survives startup and is always lowered to AllowRegistered.
        If enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowAll Then
            enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowRegistered
        End If
        blnEmailForceRadioOnly = objINIFile.GetBoolean("SMTP POP", "Force Radio-only", False)

        blnHamUser = HamUser()
        ' Only applies to ham users whose base callsign is not a ZALNOZA callsign. Busy checking
        ' is switched on for them.
        If blnHamUser And Not IsWDTcallsign(strBaseCallsign) Then
            blnAutoCheckBusy = True
            ' blnPactorBusy is cleared when busy Pactor is not allowed, and is always cleared for
            ' US ham sites below.
            If Not blnAllowPactorBusy Then blnPactorBusy = False
            If IsUSham(strSiteCallsign) Then
                blnPactorBusy = False
                ' Raises intIgnoreBusyMin to a floor and never lowers it. For example, 10 becomes
                ' 60 for a US ham site and 15 otherwise, while 90 stays 90.
                If intIgnoreBusyMin < intBandHoldEvaluationSeconds Then intIgnoreBusyMin = intBandHoldEvaluationSeconds
            Else
                If intIgnoreBusyMin < 15 Then intIgnoreBusyMin = 15
            End If
        End If

        'Check if we've changed the hop delay to the new format (hopdelay;radioonly;nocmsforwarding)
        Dim strHopDelay As String = objINIFile.GetString("Properties", "Hop Delay", "")
        ' Worked example: "30;True;False" splits into three parts, giving intHopDelayExtra 30,
        ' blnRadioOnlyEndpoint True and blnNoCMSForwarding False. A single value such as "30" has
        ' one part, so the value read earlier is kept.
        If strHopDelay <> "" Then
            Dim strDelay() As String = strHopDelay.Split(";")
            If strDelay.Count >= 3 Then
                'New format
                intHopDelayExtra = Convert.ToInt32(strDelay(0))
                blnRadioOnlyEndpoint = Convert.ToBoolean(strDelay(1))
                blnNoCMSForwarding = Convert.ToBoolean(strDelay(2))
            End If
        End If

        ' Auto network enable can only stay on when auto-forwarding is allowed.
        If Not blnAllowAutoForward Then blnAutoNetworkEnable = False

        blnForwardingProtocolAvailable = IsForwardingProtocolAvailable()
        ' A restriction setting only takes effect when its list file exists in the data directory.
        ' Otherwise it is switched off.
        If Not File.Exists(strDataDirectory & "HF Inbound.txt") Then
            blnHFInboundRestricted = False
        End If
        If Not File.Exists(strDataDirectory & "HF Outbound.txt") Then blnHFOutboundRestricted = False
        Try
            'Delete the revision history file from the first release of version 3
            If File.Exists(strExecutionDirectory & "RMS Relay Revision History.txt") Then File.Delete(strExecutionDirectory & "RMS Relay Revision History.txt")
        Catch
        End Try

        'Set the base callsign
        objWL2KInterop.SetCallsign(strBaseCallsign)
        ' An empty strDNSServer leaves the interop object on its default resolver.
        If strDNSServer <> "" Then
            RoutingLog("Using DNS server " & strDNSServer, False)
            objWL2KInterop.SetDNSServer(strDNSServer)
        End If
        objWL2KInterop.SetTimeoutSeconds(intInternetTimeout)

        ' Reset before CheckCMSThread starts, so the thread begins with a zero counter.
        intCMSCheckTime = 0

        Try
            thrCheckCMS = New Thread(AddressOf CheckCMSThread)
            ' A background thread does not keep the process alive when the form closes.
            thrCheckCMS.IsBackground = True
            thrCheckCMS.Start()
        Catch
            Exception("[Main.tmrStartup_tick] Starting CheckCMSThread: " & Err.Description, False)
        End Try

        StartLogEntryThread()

        If Not lblStatus Is Nothing Then lblStatus.Text = "Checking authorization"
        sbrMain.Refresh()

        'Make sure we have a base callsign
        If strBaseCallsign = "" Then
            ' When HaltNonInteractiveStartup returns True, startup stops here. When it returns
            ' False, the user is prompted through dialogs instead.
            If HaltNonInteractiveStartup("RMS Relay startup requires initial site setup, but the application is not running in an interactive user session.") Then
                Exit Sub
            Else
                'Get site base callsign from the user
                Dim objSetupPrompt As New DialogGetStartupMode
                objSetupPrompt.ShowDialog()
                SiteProperties.ShowDialog()
            End If
        End If

        'Check for a valid account
        If strBaseCallsign <> "" Then
            ' An empty string means the account is fine. Interactively, the problem is only shown
            ' and startup carries on.
            Dim strAccountStatusMessage As String = objWL2KInterop.CheckAccountStatus(strBaseCallsign)
            If strAccountStatusMessage <> "" Then
                If HaltNonInteractiveStartup("RMS Relay startup account problem: " & strAccountStatusMessage) Then
                    Exit Sub
                Else
                    MessageBox.Show(strAccountStatusMessage, "Account problem", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End If
        End If

        'Check to see if we're using post office passwords
        blnPostOfficePasswords = objINIFile.GetBoolean("Properties", "Post Office Passwords", False)

        'Check for valid registration key
        If enmOperatingMode <> OperatingMode.PostOffice Then
            'Make sure we've set up the key and site callsign
            intRetVal = CheckLocalAuthorization(strBaseCallsign)
            ' -1 means the key check failed. The user gets one chance to correct it in
            ' SiteProperties, and a second -1 ends the process at once through End.
            If intRetVal = -1 Then
                If HaltNonInteractiveStartup("RMS Relay startup requires a valid registration key, but the application is not running in an interactive user session.") Then
                    Exit Sub
                Else
                    'Get registration key from the user
                    MsgBox("Your registration key is not correct", MsgBoxStyle.Exclamation)
                    SiteProperties.ShowDialog()
                    intRetVal = CheckLocalAuthorization(strBaseCallsign)
                    If intRetVal = -1 Then End
                End If
            End If
        End If


        If Not lblStatus Is Nothing Then lblStatus.Text = "Initializing"
        sbrMain.Refresh()

        ' Applied again so the interop object uses the value strBaseCallsign holds after the setup
        ' dialogs above.
        objWL2KInterop.SetCallsign(strBaseCallsign)

        objUsageStats.ReadStatistics()

        ' Post Office mode never uses Trimode, so the availability check is skipped.
        If enmOperatingMode = OperatingMode.PostOffice Then
            blnTrimodeInstalled = False
        Else
            If Not lblStatus Is Nothing Then lblStatus.Text = "Checking Trimode"
            sbrMain.Refresh()
            blnTrimodeInstalled = IsTrimodeAvailable()
            If Not blnTrimodeInstalled Then RoutingLog("Trimode is not installed", False)
        End If


        If IsUSham(strSiteCallsign) Then
            ' For US ham sites that have not set "Updated US Ham 3", outside Post Office mode and
            ' with Trimode present, the configured flag is cleared so the one-time node setup
            ' below runs again.
            If Not objINIFile.GetBoolean("Properties", "Updated US Ham 3", False) And enmOperatingMode <> OperatingMode.PostOffice Then
                If IsTrimodeAvailable() Then
                    objINIFile.WriteBoolean("Properties", "Configured Hybrid Node", False)
                End If
            End If
        End If

        If Not objINIFile.GetBoolean("Properties", "Configured Hybrid Node", False) And enmOperatingMode <> OperatingMode.PostOffice Then
            ' A site callsign containing "-" or longer than six characters, or a missing
            ' forwarding protocol, leads to the Trimode relay configuration. Any other case is
            ' configured as a Hybrid node.
            If IsForwardingProtocolAvailable() = False Or strSiteCallsign.Contains("-") Or strSiteCallsign.Length > 6 Then
                'No forwarding protocol available or have an extender node callsign.  Configure Trimode for RMS Relay
                ConfigureTrimodeForRMSRelay(strTrimodeFolder, True)
            Else
                'Trimode availability helps get listen checkboxes in the proper setting, but it is not
                'critical here.
                ConfigureAsHybridNode()
                objMain.ReportVersionWait(False, 5)
            End If
            ' Written after either branch and flushed at once, so the one-time configuration is
            ' not repeated on the next start.
            objINIFile.WriteBoolean("Properties", "Configured Hybrid Node", True)
            objINIFile.Flush()
        End If

        ' Without Pactor or VARA, HF forwarding is turned off. RadioOnlyIfNoInternet cannot work
        ' then, so it is lowered to HoldForInternet.
        If Not blnForwardingProtocolAvailable Then
            'Have neither Pactor nor VARA available
            RoutingLog("Neither Pactor or Vara is available", False)
            enmHFForwardMode = HFForwardMode.None
            If enmOperatingMode = OperatingMode.RadioOnlyIfNoInternet Then enmOperatingMode = OperatingMode.HoldForInternet
        End If
        'If this is the first time we're going to use the default operating mode, then make sure it is set up correctly
        If Not objINIFile.GetBoolean("Properties", "Def OM change", False) Then
            ' The flag is written before the test, so this default adjustment is considered only
            ' once, even when its conditions are not met.
            objINIFile.WriteBoolean("Properties", "Def OM change", True)
            'If operating mode is "Hold for Internet" then change to "Radio-only if no internet" if HF/Vara is available
            'and either want to do forwarding or do not allow auto-network enable.
            If enmOperatingMode = OperatingMode.HoldForInternet And
                    blnForwardingProtocolAvailable AndAlso
                    (strServiceCodes.Contains("PUBLIC") Or
                     strServiceCodes.Contains("EMCOMM") Or
                     Not blnAutoNetworkEnable) Then
                ' Example: HoldForInternet, a forwarding protocol available and service codes
                ' "PUBLIC" together switch the mode to RadioOnlyIfNoInternet. Without a forwarding
                ' protocol the mode never changes here.
                enmOperatingMode = OperatingMode.RadioOnlyIfNoInternet
            End If
        End If

        UserSessionLog("")
        UserSessionLog("RMS Relay version " & Application.ProductVersion & " started.  Callsign is " & strBaseCallsign)
        RoutingLog("", False)
        RoutingLog("----  RMS Relay version " & Application.ProductVersion & " started.  Callsign is " & strBaseCallsign & "  ----", True)
        EventLog("", "StartUp", "RMS Relay started", "", "", "", "", "", 0, 0)

        RoutingLog("Service code " & strServiceCodes, False)

        InitializeLocalIPAddresses()    'Find out IP address of program

        blnIsMasterRMS = objINIFile.GetBoolean("Properties", "Master RMS", False)
        ' A stored Master RMS setting is cleared when Master RMS is not allowed.
        If Not blnAllowMasterRMS And blnIsMasterRMS Then SetMasterRMS(False)

        'Check for and create the local database
        RoutingLog("Initialize local SQL database", False)
        If Not lblStatus Is Nothing Then lblStatus.Text = "Initialize local SQL database"
        sbrMain.Refresh()
        ' The sync password and call history are loaded only when the SQL database initialized
        ' successfully.
        If InitializeSQLdatabase(True) Then
            objRouting.SetLocalSQLdatabase(objSQLdatabase)
            LoadPostOfficeSyncPassword()
            objRouting.MigrateOldCallHistory()
            objRouting.LoadCallHistory()
        End If

        ' Exits without adding stations if no SQL database object exists.
        SetupPoSyncStations()

        If strForceRmsRouting <> "" Then
            RoutingLog("Force RMS routing to " & strForceRmsRouting, False)
            objRouting.ForceRmsRouting(strForceRmsRouting)
        End If

        'Set up propagation matrix
        objRouting.SetOverridePropagation(blnOverridePropagation)
        ' When setup returns an error text and no propagation matrix is currently being built,
        ' blnUpdatePropogationAndMPS marks routing and MPS for a later update.
        If NeedRoutingInformation() Then
            If Not lblStatus Is Nothing Then lblStatus.Text = "Set up routing info"
            sbrMain.Refresh()
            If Not lblStatus Is Nothing Then lblStatus.Text = "Load propagation matrix"
            sbrMain.Refresh()
            Dim strMsg As String = SetUpRoutingInformation()
            If strMsg <> "" And Not blnMakingPropagationMatrix Then
                RoutingLog("Error setting up routing info: " & strMsg, HybridOperatingMode())
                blnUpdatePropogationAndMPS = True
            End If
            objINIFile.GetInteger("Properties", "RegisteredNetworkParameters", 0) ' Initially 0
            If Not lblStatus Is Nothing Then lblStatus.Text = "Registering net parameters"
            sbrMain.Refresh()
            BeginRegisteringNetworkParameters()
            ' The stored marker is set to 1 right after registration begins. It does not wait for
            ' registration to finish.
            objINIFile.WriteInteger("Properties", "RegisteredNetworkParameters", 1)
        End If

        'Create list of too-close RMS Relay stations if in a low-density location
        SetupTooCloseRMS()

        ' The routing object is told whether to use the SQL database before the local database
        ' object is created.
        objRouting.SetUseLocalDatabase(UseSQLdatabase())
        Try
            ' A failed password migration is only logged. A constructor failure is caught and
            ' logged too, and startup continues in both cases.
            objLocalDatabase = New LocalDatabase
            If Not objLocalDatabase.MigrateEmailAuthorizedPasswords() Then Exception("[Main.tmrStartup_Tick] Unable to encrypt one or more stored email passwords", False)
        Catch
            Exception("[Main.tmrStartup_Tick] Exception creating LocalDatabase: " & Err.Description, False) 'This generates an error in the log when multihomed station is configured with alternatedomains
        End Try
        objUserStations = New UserStations
        objUserStations.ReadUserStations()

        'Make sure we haven't expired
        If Not CheckRMSRelayExpiration() Then
            If HaltNonInteractiveStartup("This version of RMS Relay has expired. Please update to a new version.") Then
                Exit Sub
            End If
            MsgBox("This version of RMS Relay has expired.  Please update to a new version.", MsgBoxStyle.Exclamation)
            CloseMainFromUiTimer()
            Exit Sub
        End If

        Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
        RoutingLog("Simulate Internet outage = " & blnSimulateInternetOutage.ToString, False)
        RoutingLog("Internet available = " & InternetAvailable(15).ToString, False)

        ' Gateway authorization runs only when the local key check returned 0. In Post Office mode
        ' intRetVal stays -2 and this block is skipped.
        If intRetVal = 0 And enmOperatingMode <> OperatingMode.PostOffice Then

            If Not lblStatus Is Nothing Then lblStatus.Text = "Checking gateway authorization"
            sbrMain.Refresh()
            ' At most two passes. For example, 0 on the first pass opens SiteProperties, and 1 on
            ' the second pass leaves the loop. A result still other than 1 after both passes
            ' closes the form.
            For intLoop As Integer = 1 To 2
                'intRetVal = 1 means OK, 0 means need to set up registration, -1 = name/key bad, -2 = Have unknown problem
                intRetVal = CheckAuthorization()
                Select Case intRetVal
                    ' -2 ends the process immediately.
                    Case -2
                        End
                    Case -1
                        If HaltNonInteractiveStartup("RMS Relay startup requires valid gateway authorization, but the application is not running in an interactive user session.") Then
                            Exit Sub
                        Else
                            'Registration is bad, Still need to set up the callsigns
                            MsgBox("Your registration is not correct.", MsgBoxStyle.Exclamation)
                            SiteProperties.ShowDialog()
                            ' The recheck result only decides whether to end. intRetVal keeps -1,
                            ' so the loop still makes its second pass.
                            If CheckAuthorization() <> 1 Then
                                Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
                                End ' End program on second try
                            End If
                        End If
                    Case 0 'Repeat authorization check after setting up gateway.
                        If HaltNonInteractiveStartup("RMS Relay startup requires gateway authorization setup, but the application is not running in an interactive user session.") Then
                            Exit Sub
                        Else
                            SiteProperties.ShowDialog()
                            Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
                        End If
                    Case 1
                        Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
                        Exit For
                End Select
            Next
            If intRetVal <> 1 Then
                CloseMainFromUiTimer()
                Exit Sub
            End If
        End If

        If Not lblStatus Is Nothing Then lblStatus.Text = "Ready"
        'Notification label
        If Not lblCount Is Nothing Then lblCount.Text = "Users: " & "0 / 0 / 0 / 0"
        sbrMain.Refresh()

        'Listen for incoming TCP connections 
        Try
            RoutingLog("Listening for incoming connections on " & strIncomingConnectionIP & ":" & intIncomingConnectionPort.ToString, False)
            ' Creating TCPInbound sets up the listener. Interactively, a bind failure is shown and
            ' startup continues without stopping.
            objTCPInbound = New TCPInbound()
        Catch
            Dim strMsg As String = "Unable to bind to " & strIncomingConnectionIP & ":" & intIncomingConnectionPort.ToString & " to accept connections from Trimode: " & Err.Description
            Exception("Error binding to " & strIncomingConnectionIP & ":" & intIncomingConnectionPort.ToString & ": " & Err.Description, False)
            If HaltNonInteractiveStartup(strMsg) Then
                Exit Sub
            Else
                MessageBox.Show(strMsg)
            End If
        End Try

        Me.Cursor = Cursors.Default
        If NeedRoutingInformation() Then
            WarnIfVoacapNotInstalled()
        End If

        objMessageTrace.TraceEvent("", "RelayStart", "RMS Relay started. Operating mode = " & GetRmsRelayOptions(False) & "  Windows = " & GetWindowsVersion(), "", "", "", "", "", 0, 0)
        ReportEvent("RelayStart", "", "", "", "", "RMS Relay " & Application.ProductVersion & " starting", "", "", "", "")

        objAutoupdate = New Autoupdate
        objConnectionTracking = New ConnectionTracking

        ' Version reporting, event upload and the MQTT connection start only when the Internet is
        ' reachable at startup.
        If InternetAvailable(15) Then
            blnReportedVersion = False
            BeginReportingVersion()
            objMessageTrace.UploadEvents()
            ConnectMQTTserver()
        End If
        ' Keeps the startup Internet state in a field for later comparison.
        blnLastInternetStatus = InternetAvailable(15)

        ReportMode()

        strOfflineWatchSiteID = objINIFile.GetString("Properties", "Notify SiteID", "")
        strOfflineWatchEmails = objINIFile.GetString("Properties", "Notify Email", "")
        intOfflineWatchHours = objINIFile.GetInteger("Properties", "Notify Hours", 0)
        StartOfflineWatch()

        'Start the message scan thread and the POP and SMTP servers if enabled
        thrMessageScan = New Thread(AddressOf MessageScanThread)
        ' Below-normal priority and background mode keep the scan thread from competing with the
        ' UI or blocking exit.
        thrMessageScan.Priority = ThreadPriority.BelowNormal
        thrMessageScan.IsBackground = True
        thrMessageScan.Start()
        If blnEnableSmtp Then StartSMTPandPOP()

        'Set up so that a Post Office starts Post Office Sync automatically
        Dim blnDefault As Boolean = False
        ' Post Office stations default to sync enabled. The value is written back so the INI
        ' always holds an explicit setting.
        If enmOperatingMode = OperatingMode.PostOffice Then blnDefault = True
        blnPoSyncEnable = objINIFile.GetBoolean("Post Office Sync", "Enable", blnDefault)
        objINIFile.WriteBoolean("Post Office Sync", "Enable", blnPoSyncEnable)
        objPostOfficeSync = New PostOfficeSync
        If blnPoSyncEnable And Not IsNothing(objPostOfficeSync) Then
            ' Listening starts only when blnPoSyncPasswordReady is set. Otherwise the skipped
            ' start is logged.
            If blnPoSyncPasswordReady Then
                objPostOfficeSync.StartListening()
            Else
                Exception("Post Office Sync was not started because its password could not be loaded", False)
            End If
        End If

        'Set up to send pending MQTT local_events later
        objSendPendingMQTTEvents = New SendPendingMQTTEvents
        objSendPendingMQTTEvents.StartSendingPendingMQTTEvents()

        RoutingLog("--- Finished timer-driven program initialization. Starting regular operation. ---", False)

        ' Reached only when no step above exited early, and only then does polling begin.
        blnFinishedInitialization = True
        tmrPoll.Start()
    End Sub

    ''' <summary>
    ''' Each call creates a new background thread and stores it in thrOfflineWatch.
    ''' </summary>
    Private Sub StartOfflineWatch()
        thrOfflineWatch = New Thread(AddressOf SetOfflineWatch)
        thrOfflineWatch.Priority = ThreadPriority.BelowNormal
        thrOfflineWatch.IsBackground = True
        thrOfflineWatch.Start()
    End Sub

    ''' <summary>
    ''' Checks the Internet about every five seconds until FastInternetCheck succeeds. It then
    ''' records the offline-watch information once and ends.
    ''' </summary>
    Private Sub SetOfflineWatch()
        'Waits out a "No Internet" situation and sets information to use when viewing routing information once the Internet is reachable.
        Do While Not blnMainClosing
            If FastInternetCheck(True) Then
                SetOfflineWatchInformation("")
                Exit Do
            End If
            ' Sleeps in one-second steps, so blnMainClosing is noticed within about a second
            ' instead of after the full five.
            For intLoop As Integer = 1 To 5
                If blnMainClosing Then Exit For
                Thread.Sleep(1000)
            Next
        Loop
        thrOfflineWatch = Nothing
    End Sub

    ''' <summary>
    ''' Rebuilds dicPoSyncStations from scratch from the SQL station list. Stations that fail to
    ''' unpack are skipped. Stations that unpacking marks for update are repacked and written back.
    ''' </summary>
    Private Sub SetupPoSyncStations()
        dicPoSyncStations.Clear()
        If objSQLdatabase Is Nothing Then Exit Sub
        Dim lstStationRecords As List(Of String) = objSQLdatabase.PoSyncGetAllStations
        For Each strStationInfo As String In lstStationRecords
            Dim blnUpdateStation As Boolean = False
            Dim objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation = PoSyncUnpackAttributes(strStationInfo, blnUpdateStation)
            If objStation Is Nothing Then
                'This got a SQL error, so do nothing
            Else
                'Add to local list
                dicPoSyncStations.Add(objStation.strCallsign, objStation)
                If blnUpdateStation Then
                    ' An empty return string means success. Any other text is logged and the loop
                    ' carries on with the next station.
                    Dim strMsg As String = objSQLdatabase.PoSyncUpdateStation(objStation.strCallsign, objStation.blnEnable, PackPoSyncStation(objStation))
                    If strMsg <> "" Then Exception("[SetupPoSyncStations] Unable to encrypt the stored password for " & objStation.strCallsign & ": " & strMsg, False)
                End If
            End If
        Next
    End Sub

End Class
