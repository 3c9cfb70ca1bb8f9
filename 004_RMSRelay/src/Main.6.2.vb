' Runs the relay's one-time startup sequence and its recurring outbound-queue scan, plus two small
' helpers that load Post Office sync stations and watch for Internet access. tmrStartup_Tick fires
' once: it reads settings from the properties store and INI file, checks authorization, and builds
' the SQL database, routing, local database and listeners in that order, then starts the
' background threads. It sets blnFinishedInitialization and starts tmrPoll last. ScanMessageQueue
' clears the shared pending-message flags and recomputes them from the local database, depending
' on which CMS, Master or hybrid paths are currently reachable. SetupPoSyncStations depends on
' objSQLdatabase, so it must run after InitializeSQLdatabase. Option Compare Text makes = and <>
' string comparisons in this file case-insensitive, but it does not affect .NET methods such as
' Contains.
Option Compare Text

Imports System.IO
Imports System.Threading
Imports WinlinkInterop
Imports RMSDatabaseLib.RMSDatabaseLib
Imports Syslog
Imports WinlinkMQTT
Imports XMLlib

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Recomputes the shared pending flags. The CMS and hybrid reachability probes run at most once
    ''' every 10 minutes unless an incoming mail check is forced. Between probes, the earlier
    ''' results in blnCanReachCMSviaRMS and blnCanReachHybrid are reused to decide which database
    ''' checks run.
    ''' </summary>
    Public Sub ScanMessageQueue()

        ' strStep is updated before each phase so the catch handler can report where a failure
        ' happened.
        Dim strStep As String = "Starting"
        Try

            ' This check comes before the flags are reset, so returning here leaves every pending
            ' flag and blnNeedMessageQueueScan as they were.
            If objRouting Is Nothing Then
                Exception("ScanMessageQueue objRouting is null", False)
                Exit Sub
            End If
            DebugRouting("--- Starting message scan ---")

            ' Every flag starts False so it reflects only this scan; a flag left True from an
            ' earlier pass cannot survive here. blnNeedMessageQueueScan is cleared at the start,
            ' so a value set after this line stays set for the next pass.
            blnPendingRadioOnlyMessages = False
            blnPendingCMSMessages = False
            blnPendingTelnetHybridMessages = False
            blnPendingTelnetCMSMessages = False
            blnNeedMessageQueueScan = False

            '  Check if any messages are waiting to go to CMS.  If messages for CMS are pending and we can't reach a CMS now, don't ask again for 10 minutes
            strStep = "Check If can reach CMS"
            Dim blnDoCheckCanReachCMS = False
            ' Example: if the last probe was 7 minutes ago and nothing forces it, 7 < 10 and the
            ' probes are skipped. At 12 minutes they run. The timestamp is written before probing,
            ' so a failed probe still waits another 10 minutes.
            Dim tsCheckCMS As TimeSpan = Date.UtcNow.Subtract(dttLastCheckCanReachCMS)
            If tsCheckCMS.TotalMinutes >= 10 Or blnForceIncomingMailCheck Then
                blnDoCheckCanReachCMS = True
                dttLastCheckCanReachCMS = Date.UtcNow
            End If

            If blnDoCheckCanReachCMS Then
                If ForwardToCMS() Then blnCanReachCMSviaRMS = CanReachCMSviaRMS(True)
            End If

            Dim blnPendingCMS As Boolean

            If blnDoCheckCanReachCMS Then
                strStep = "Check can reach hybrid"
                '  Check if can reach a Hybrid RMS via a radio message
                Dim blnCheckHybrid = False

                strStep = "Call CanReachHybridNow"
                ' Hybrid reachability is refreshed on the same 10-minute cadence as the CMS probe.
                blnCanReachHybrid = CanReachHybridNow(5)

                If Not blnCanReachHybrid Then
                    ' The bootstrap fallback needs all three conditions. The plain And evaluates
                    ' every call even when an earlier one is False. Example: if the bootstrap was
                    ' last used 30 hours ago, 30 > 24 passes; at 5 hours the fallback is skipped.
                    If Not CanReachHybridEver(2000) And NeedPathToHybrid() And Date.UtcNow.Subtract(dttUsedBootstrapFile).TotalHours > 24 Then
                        blnCheckHybrid = True
                    End If
                End If

                If blnCheckHybrid Then
                    strStep = "Set up info from bootstrap file"
                    ' The timestamp is set before SetupBootstrapFile runs, so a failing setup is
                    ' retried no sooner than 24 hours later.
                    dttUsedBootstrapFile = Date.UtcNow
                    RoutingLog("Unable to reach any Hybrid RMS.  Using information from bootstrap file", False)
                    objMessageTrace.ak("", "NoHybridPath", "No path to Hybrid RMS.  Setting up bootstrap information.", "", "", "", "", "", 0, 0)
                    '  Need to try the bootstrap file, it might have some hybrid message that would route here
                    Dim strResult As String = SetupBootstrapFile(True)
                    ' An empty result means success. Any other text is an error message, which is
                    ' logged both to routing debug and to the exception log. On success a
                    ' propagation matrix rebuild is queued so routing can use the bootstrap data.
                    If strResult = "" Then
                        strStep = "Success using bootstrap file"
                        RoutingLog("Successfully set up bootstrap information.  Rebuilding propagation matrix", False)
                        DebugRouting("Successfully set up bootstrap information.  Rebuilding propagation matrix")
                        QueueMakePropagationMatrix(True, False)
                    Else
                        DebugRouting("Unable to setup from Bootstrap file: " + strResult)
                        Exception("Unable to setup from Bootstrap file: " + strResult, False)
                    End If
                End If
                ' This runs whenever the probes ran, whether or not the bootstrap path was taken.
                ForceMessageQueueScan()

            End If

            strStep = "Check pending messages to send to CMS"
            '  Then check if there are messages for anyone to go to CMS
            If blnCanReachCMSviaRMS AndAlso ForwardToCMS() Then
                blnPendingCMSMessages = objLocalDatabase.CheckPendingOutboundCMS
                DebugRouting("Pending messages to be sent to a CMS via HF = " + blnPendingCMSMessages.ToString)
            End If

            strStep = "Check pending messages for a specific RMS"
            '  Now check if there are messages addressed to specific RMS stations, -radio-only ones first-
            blnPendingCMS = objLocalDatabase.CheckPendingOutboundRMS(ConnectionType.RadioNetwork, False, False, False, blnHoldLocalUserMail)
            blnPendingRadioOnlyMessages = blnPendingRadioOnlyMessages Or blnPendingCMS

            '  Check for messages that are only addressed to the Master RMS 
            If Not blnPendingCMS And blnCanReachMaster Then
                blnPendingCMS = objLocalDatabase.CheckPendingOutboundRMS(ConnectionType.RadioNetwork, True, False, False, blnHoldLocalUserMail)
                blnPendingRadioOnlyMessages = blnPendingRadioOnlyMessages Or blnPendingCMS
            End If

            '  Then hybrid messages
            strStep = "Check pending messages for hybrid RMS"
            If Not blnPendingCMS And blnCanReachHybrid Then
                blnPendingCMS = objLocalDatabase.CheckPendingOutboundRMS(ConnectionType.RadioNetwork, False, True, False, blnHoldLocalUserMail)
                blnPendingRadioOnlyMessages = blnPendingRadioOnlyMessages Or blnPendingCMS
            End If

            DebugRouting("Pending radio-only messages to send = " + blnPendingRadioOnlyMessages.ToString)

            strStep = "Check messages for co-located RMS"
            ' Inside this block, non-hybrid co-located messages are checked first. Hybrid
            ' co-located messages are checked only when none were found and a hybrid is reachable.
            If Not blnEnableCoLocatedRMS Or dicCoLocatedRMS.Count > 0 Then
                '  Non-hybrid messages for co-located RMS next.  If waiting for hybrid and there is no listening node for some hybrid messages (like this one) they can be missed
                blnPendingTelnetHybridMessages = objLocalDatabase.CheckPendingOutboundRMS(ConnectionType.RadioNetwork, False, False, True, blnHoldLocalUserMail)
                If Not blnPendingTelnetHybridMessages And blnCanReachHybrid Then
                    blnPendingTelnetHybridMessages = objLocalDatabase.CheckPendingOutboundRMS(ConnectionType.RadioNetwork, False, True, True, blnHoldLocalUserMail)
                End If

            End If

            ' Only a scan that reaches this line records a completion time; an exception skips it.
            dttLastMessageQueueScan = Date.UtcNow

            DebugRouting("- Ending message scan -")
        Catch ex As Exception
            ' Err.Description is the VB runtime's text for the exception just caught, prefixed
            ' with the step that was running.
            Exception("Main_ScanMessageQueue (" + strStep + ") " + Err.Description, False)
        End Try

    End Sub

    ''' <summary>
    ''' The timer is stopped first so the long initialization, which can show modal dialogs, is not
    ''' entered again by further ticks.
    ''' </summary>
    Private Sub tmrStartup_Tick(sender As Object, e As EventArgs) Handles tmrStartup.Tick

        Dim intStatus As Integer = -2
        tmrStartup.Stop()

        Me.Focus()
        Me.Cursor = Cursors.WaitCursor

        RoutingLog("Starting timer-driven program initialization", False)

        If Not (lblStatus Is Nothing) Then
            lblStatus.Text = "Initializing RMS Relay properties"
        End If
        sbrMain.Refresh()

        ' Records the running version in the INI file at each start.
        objINIFile.WriteString("Main", "Program Version", Application.ProductVersion)

        '  Get and set up saved Windows Registry values stored for RMS Relay
        strChannelNames = GetPropertiesDataString("Channel Names", "")

        strBaseCallsign = GetPropertiesDataString("Base Callsign", "")
        strSiteCallsign = GetPropertiesDataString("Site Callsign", "")
        strServiceCodes = GetPropertiesDataString("ServiceCodes", "PUBLIC")
        strGridSquare = GetPropertiesDataString("Grid Square", "")
        ' Without a saved value, the HF message size limit is 120000.
        intHFMessageSizeLimit = GetPropertiesDataInteger("HF Message Size", 120000)

        blnHFInboundRestricted = GetPropertiesDataBoolean("HF Inbound Restrictions", False)
        blnHFOutboundRestricted = GetPropertiesDataBoolean("HF Outbound Restrictions", False)

        ' Passing the current field as the default keeps its existing value when the property was
        ' never saved.
        intSFI = GetPropertiesDataInteger("SFI", intSFI)
        intMaxConnectionTime = GetPropertiesDataInteger("Max connection time", intMaxConnectionTime)
        intMaxIdleTime = GetPropertiesDataInteger("Max idle time", intMaxIdleTime)
        blnOverridePropagation = objINIFile.GetBoolean("Properties", "Override Propagation", False)

        intHopDelayExtra = GetPropertiesDataInteger("Hop Delay", 0)

        blnSendDiagnosticInfo = GetPropertiesDataBoolean("Allow diagnostic sends", blnSendDiagnosticInfo)

        strSmtpIPAddress = objINIFile.GetString("SMTP POP", "IP ADDRESS", "127.0.0.1")
        intPOP3PortNumber = objINIFile.GetInteger("SMTP POP", "POP Port", intPOP3PortNumber)

        intImapPort = objINIFile.GetInteger("SMTP POP", "IMAP Port", intImapPort)

        strSmtpIPRestriction = objINIFile.GetString("SMTP POP", "IP Restriction", "*.*.*.*")

        intSMTPPortNumber = objINIFile.GetInteger("SMTP POP", "SMTP Port", intSMTPPortNumber)
        blnEnableSmtp = objINIFile.GetBoolean("SMTP POP", "Enable", False)

        blnEnableXmlConnections = objINIFile.GetBoolean("XML Messages", "Enable", False)
        strXmlIPAddress = objINIFile.GetString("XML Messages", "IP ADDRESS", "127.0.0.1")
        intXmlPortNumber = objINIFile.GetInteger("XML Messages", "XML Port", intXmlPortNumber)
        strXmlIPRestriction = objINIFile.GetString("XML Messages", "IP Restriction", "*.*.*.*")

        blnEmailRequirePasswords = objINIFile.GetBoolean("SMTP POP", "Require passwords", True)
        blnEmailRequirePasswords = True

        ' The INI integer is stored straight into the enum. Whatever value is read, AllowAll is
        ' replaced with AllowRegistered.
        enmSmtpCallsignsAllowed = objINIFile.GetInteger("SMTP POP", "Callsigns Allowed", 2)
        If enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowAll Then enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowRegistered

        blnEmailForceRadioOnly = objINIFile.GetBoolean("SMTP POP", "Force Radio-only", False)

        blnHamUser = HamUser()

        ' For ham users whose base callsign fails IsWDTcallsign, busy checking is switched on and
        ' intIgnoreBusyMin is raised to a floor of 60 for US hams and 15 otherwise. Example: a
        ' value of 30 becomes 60 for a US ham but stays 30 elsewhere.
        If blnHamUser And Not IsWDTcallsign(strBaseCallsign) Then
            blnAutoCheckBusy = True
            If Not blnAllowPactorBusy Then blnPactorBusy = False
            If IsUSham(strSiteCallsign) Then
                '  US hams may use -R only on robust packet if people are not paying attention.  Ignore busy unless XRouter says otherwise
                blnPactorBusy = False
                If intIgnoreBusyMin < 60 Then intIgnoreBusyMin = 60
            Else
                If intIgnoreBusyMin < 15 Then intIgnoreBusyMin = 15
            End If

        End If

        Dim strDelayInfo = objINIFile.GetString("Properties", "Hop Delay", "")
        If strDelayInfo <> "" Then
            '  Get information on hop delay and where no CMS forwarding can take place
            Dim arrDelayInfo() As String = strDelayInfo.Split(";"c)
            If arrDelayInfo.Count >= 3 Then
                intHopDelayExtra = Convert.ToInt32(arrDelayInfo(0))
                blnRadioOnlyEndpoint = Convert.ToBoolean(arrDelayInfo(1))
                blnNoCMSForwarding = Convert.ToBoolean(arrDelayInfo(2))
            End If
        End If

        ' Auto network stays off whenever auto forwarding is not allowed, whatever was saved.
        If Not blnAllowAutoForward Then blnAutoNetworkEnable = False

        blnForwardingProtocolAvailable = IsForwardingProtocolAvailable()

        ' The HF restriction flags are kept only if their list files exist in the data directory.
        If Not File.Exists(strDataDirectory + "HF Inbound.txt") Then
            blnHFInboundRestricted = False
        End If

        If Not File.Exists(strDataDirectory + "HF Outbound.txt") Then
            blnHFOutboundRestricted = False
        End If

        '  Remove obsolete help file if it exists
        Try
            If File.Exists(strExecutionDirectory + "RMS Relay Revision History.txt") Then
                File.Delete(strExecutionDirectory + "RMS Relay Revision History.txt")
            End If

        Catch
        End Try

        objWL2KInterop.SetCallsign(strBaseCallsign)

        If strDNSServer <> "" Then
            RoutingLog("Using DNS server " + strDNSServer, False)
            objWL2KInterop.SetDNSServer(strDNSServer)
        End If

        objWL2KInterop.SetTimeoutSeconds(intInternetTimeout)
        intCMSCheckTime = 0     '  Check CMS each time through loop right away

        Try
            ' The CMS check thread starts early. If it fails to start, the error is only logged
            ' and startup continues.
            thrCheckCMS = New Thread(AddressOf CheckCMSThread)
            thrCheckCMS.Start()
        Catch
            Exception("[Main.tmrStartup_tick] Starting CheckCMSThread: " + Err.Description, False)
        End Try

        StartLogEntryThread()

        If Not (lblStatus Is Nothing) Then
            lblStatus.Text = "Checking authorization"
        End If
        sbrMain.Refresh()

        '  This will fix keys when the call sign is not provided and the data file was corrupted as a result of a write issue
        If strBaseCallsign = "" Then
            ' Both dialogs are modal. If the callsign is still empty afterwards, the account
            ' status check below is skipped.
            Dim DialogStartupMode As New DialogGetStartupMode
            DialogStartupMode.ShowDialog()
            SiteProperties.ShowDialog()
        End If

        If strBaseCallsign <> "" Then
            Dim strAccountStatus = objWL2KInterop.CheckAccountStatus(strBaseCallsign)
            ' A non-empty result is a message for the user; startup continues after it is shown.
            If strAccountStatus <> "" Then
                System.Windows.Forms.MessageBox.Show(strAccountStatus, "Account problem", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If

        blnPostOfficePasswords = objINIFile.GetBoolean("Properties", "Post Office Passwords", False)

        ' A result of -1 allows one retry after the properties dialog; a second -1 ends the
        ' process through End. Any other value continues, and 0 triggers the gateway check later
        ' on.
        If enmOperatingMode <> OperatingMode.PostOffice Then
            intStatus = CheckLocalAuthorization(strBaseCallsign)
            '  Check if we can start with a local authorization
            If intStatus = -1 Then
                MsgBox("Your registration key is not correct", MsgBoxStyle.Exclamation)
                SiteProperties.ShowDialog()
                intStatus = CheckLocalAuthorization(strBaseCallsign)
                If intStatus = -1 Then End
            End If
        End If

        If Not (lblStatus Is Nothing) Then
            lblStatus.Text = "Initializing"
        End If
        sbrMain.Refresh()

        ' The Master station menu is shown and enabled only when Master operation is allowed.
        mnuMasterStationControl.Visible = blnAllowMasterRMS
        mnuMasterStationControl.Enabled = blnAllowMasterRMS

        objWL2KInterop.SetCallsign(strBaseCallsign)
        objUsageStats.ReadStatistics()

        If enmOperatingMode = OperatingMode.PostOffice Then
            blnTrimodeInstalled = False
        Else
            If Not (lblStatus Is Nothing) Then
                lblStatus.Text = "Checking Trimode"
            End If
            sbrMain.Refresh()

            blnTrimodeInstalled = IsTrimodeAvailable()
            If Not blnTrimodeInstalled Then RoutingLog("Trimode is not installed", False)

        End If

        If IsUSham(strSiteCallsign) Then
            Dim blnUpdatedUShham3 = objINIFile.GetBoolean("Properties", "Updated US Ham 3", False)
            If Not blnUpdatedUShham3 And enmOperatingMode <> OperatingMode.PostOffice Then
                If IsTrimodeAvailable() Then
                    '  Force the hybrid node message on re-install
                    objINIFile.WriteBoolean("Properties", "Configured Hybrid Node", False)
                End If
            End If
        End If

        ' This runs until "Configured Hybrid Node" is set. A site callsign containing a hyphen or
        ' longer than six characters, or having no forwarding protocol, gets the RMS Relay Trimode
        ' setup; otherwise it is configured as a hybrid node. Flush saves the flag immediately.
        If Not objINIFile.GetBoolean("Properties", "Configured Hybrid Node", False) And enmOperatingMode <> OperatingMode.PostOffice Then
            If Not IsForwardingProtocolAvailable() Or strSiteCallsign.Contains("-") Or strSiteCallsign.Length > 6 Then
                ConfigureTrimodeForRMSRelay(strTrimodeFolder, True)
            Else
                ConfigureAsHybridNode()
                objMain.ReportVersionWait(False, 5)
            End If
            objINIFile.WriteBoolean("Properties", "Configured Hybrid Node", True)
            objINIFile.Flush()
        End If

        ' Without Pactor or Vara, HF forwarding mode is set to None and RadioOnlyIfNoInternet is
        ' downgraded to HoldForInternet.
        If Not blnForwardingProtocolAvailable Then
            RoutingLog("Neither Pactor or Vara is available", False)
            enmHFForwardMode = HFForwardMode.None
            If enmOperatingMode = OperatingMode.RadioOnlyIfNoInternet Then enmOperatingMode = OperatingMode.HoldForInternet
        End If

        '  Set new operating mode when release updates
        If Not objINIFile.GetBoolean("Properties", "Def OM change", False) Then
            ' The flag is written before the test, so this mode migration is considered only once.
            ' Contains is case-sensitive even under Option Compare Text, so the service codes must
            ' be in upper case to match.
            objINIFile.WriteBoolean("Properties", "Def OM change", True)
            If enmOperatingMode = OperatingMode.HoldForInternet And blnForwardingProtocolAvailable AndAlso (strServiceCodes.Contains("PUBLIC") Or strServiceCodes.Contains("EMCOMM") Or Not blnAutoNetworkEnable) Then
                enmOperatingMode = OperatingMode.RadioOnlyIfNoInternet
            End If
        End If

        UserSessionLog("")
        UserSessionLog("RMS Relay version " + Application.ProductVersion + " started.  Callsign is " + strBaseCallsign)
        RoutingLog("", False)
        RoutingLog("----  RMS Relay version " + Application.ProductVersion + " started.  Callsign is " + strBaseCallsign + "  ----", True)

        EventLog("", "StartUp", "RMS Relay started", "", "", "", "", "", 0, 0)

        RoutingLog("Service code " + strServiceCodes, False)

        InitializeLocalIPAddresses()

        blnIsMasterRMS = objINIFile.GetBoolean("Properties", "Master RMS", False)

        ' A saved Master setting is cleared through SetMasterRMS when Master operation is not
        ' allowed.
        If Not blnAllowMasterRMS And blnIsMasterRMS Then SetMasterRMS(False)

        RoutingLog("Initialize local SQL database", False)

        If Not (lblStatus Is Nothing) Then
            lblStatus.Text = "Initialize local SQL database"
        End If
        sbrMain.Refresh()

        ' The SQL database must exist before SetupPoSyncStations reads station records from it and
        ' before the routing setup below.
        InitializeSQLdatabase(True)

        SetupPoSyncStations()

        If strForceRmsRouting <> "" Then
            RoutingLog("Force RMS routing to " + strForceRmsRouting, False)
            objRouting.ForceRmsRouting(strForceRmsRouting)
        End If

        objRouting.SetOverridePropagation(blnOverridePropagation)

        If NeedRoutingInformation() Then

            If Not (lblStatus Is Nothing) Then
                lblStatus.Text = "Set up routing info"
            End If
            sbrMain.Refresh()

            If Not (lblStatus Is Nothing) Then
                lblStatus.Text = "Load propagation matrix"
            End If
            sbrMain.Refresh()

            '  Create files with information to be used by routing DLL.  This might be called even if there is no need for routing information
            Dim strError As String = SetUpRoutingInformation()

            ' A routing setup error is logged, and an update is flagged, only when no propagation
            ' matrix build is already in progress.
            If strError <> "" And blnMakingPropagationMatrix = False Then
                RoutingLog("Error setting up routing info: " + strError, HybridOperatingMode())
                blnUpdatePropogationAndMPS = True
            End If

            Dim intRegisteredNetworkParameters As Integer = objINIFile.GetInteger("Properties", "RegisteredNetworkParameters", 0)

            If Not (lblStatus Is Nothing) Then
                lblStatus.Text = "Registering net parameters"
            End If
            sbrMain.Refresh()

            BeginRegisteringNetworkParameters()

            ' The parameter is marked as registered once registration has begun.
            objINIFile.WriteInteger("Properties", "RegisteredNetworkParameters", 1)
        End If

        SetupTooCloseRMS()

        objRouting.SetUseLocalDatabase(UseSQLdatabase())

        Try
            ' If LocalDatabase creation fails, the error is only logged and startup continues.
            objLocalDatabase = New LocalDatabase
        Catch
            Exception("[Main.tmrStartup_Tick] Exception creating LocalDatabase: " + Err.Description, False)
        End Try

        ' An expired version closes the form before the listeners, message scan thread and poll
        ' timer are started.
        If Not CheckRMSRelayExpiration() Then
            MsgBox("This version of RMS Relay has expired.  Please update to a new version.", MsgBoxStyle.Exclamation)
            Me.Close()
            Exit Sub
        End If

        Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign

        RoutingLog("Simulate Internet outage = " + blnSimulateInternetOutage.ToString, False)
        RoutingLog("Internet available = " + InternetAvailable(15).ToString, False)

        '  If intStatus = 0 we got a limited authorization.  Check status of account
        If intStatus = 0 And enmOperatingMode <> OperatingMode.PostOffice Then
            If Not (lblStatus Is Nothing) Then
                lblStatus.Text = "Checking gateway authorization"
            End If
            sbrMain.Refresh()
            Dim intReturn As Integer = -2

            For intPass = 1 To 2
                '  Check authorization twice in case after-hours pause is just starting.  If after-hours pause is just starting, try again
                intReturn = CheckAuthorization()

                Select Case intReturn
                    Case -2
                        '  Not accepted
                        End
                    Case -1
                        '  If no authorization, key might be corrupted.  Allow re-entry of key here
                        MsgBox("Your registration is not correct.", MsgBoxStyle.Exclamation)
                        SiteProperties.ShowDialog()
                        If CheckAuthorization() <> 1 Then
                            Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
                            End
                        End If
                    Case 0
                        '  Valid callsign in during-hours pause.  Continue into program and re-check
                        SiteProperties.ShowDialog()
                        Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
                    Case 1
                        '  OK during hours
                        Me.Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
                        Exit For
                End Select
            Next

            If intReturn <> 1 Then
                Me.Close()
                Exit Sub
            End If
        End If

        If Not (lblStatus Is Nothing) Then
            lblStatus.Text = "Ready"
        End If

        If Not (lblCount Is Nothing) Then
            lblCount.Text = "Users: 0 / 0 / 0 / 0"
        End If

        sbrMain.Refresh()

        '  Connection from Trimode and others
        Try
            RoutingLog("Listening for incoming connections on " + strIncomingConnectionIP + ":" + intIncomingConnectionPort.ToString, False)
            ' Creating TCPInbound binds the listener. A bind failure is logged and shown to the
            ' user, but startup continues without the listener.
            objTCPInbound = New TCPInbound
        Catch
            Exception("Error binding to " + strIncomingConnectionIP + ":" + intIncomingConnectionPort.ToString + ": " + Err.Description, False)
            MessageBox.Show("Unable to bind to " + strIncomingConnectionIP + ":" + intIncomingConnectionPort.ToString + " to accept connections from Trimode: " + Err.Description)
        End Try

        Me.Cursor = Cursors.Default

        '  Warn user if VOACAP is not installed and IONOPRop.exe is included in the quick launch folder
        If NeedRoutingInformation() Then
            WarnIfVoacapNotInstalled()
        End If

        '  Add information for diagnosing problems at sites with multiple versions of Windows

        objMessageTrace.ak("", "RelayStart", "RMS Relay started. Operating mode = " + GetRmsRelayOptions(False) + _
                           "  Windows = " + GetWindowsVersion(), "", "", "", "", "", 0, 0)

        ReportEvent("RelayStart", "", "", "", "", "RMS Relay starting")

        objAutoupdate = New Autoupdate()
        ' Version reporting and the event upload happen only when the Internet is reachable.
        ' blnLastInternetStatus records a fresh check as the baseline for later comparisons.
        If InternetAvailable(15) Then
            blnReportedVersion = False
            BeginReportingVersion()
            objMessageTrace.UploadEvents()
        End If
        blnLastInternetStatus = InternetAvailable(15)

        ReportMode()

        StartOfflineWatch()

        ' Message scanning runs on its own thread below normal priority so it does not compete
        ' with the UI.
        thrMessageScan = New Thread(AddressOf MessageScanThread)
        thrMessageScan.Priority = ThreadPriority.BelowNormal
        thrMessageScan.Start()

        If blnEnableSmtp Then StartSMTPandPOP()

        ' Post Office sync defaults to enabled only in Post Office mode. The value is written back
        ' so the key exists in the INI file, and listening starts only if the sync object exists.
        Dim blnEnablePoSyncDefault As Boolean = False
        If enmOperatingMode = OperatingMode.PostOffice Then blnEnablePoSyncDefault = True
        blnPoSyncEnable = objINIFile.GetBoolean("Post Office Sync", "Enable", blnEnablePoSyncDefault)
        objINIFile.WriteBoolean("Post Office Sync", "Enable", blnPoSyncEnable)
        If blnPoSyncEnable And Not IsNothing(objPostOfficeSync) Then objPostOfficeSync.StartListening()

        objLogRadioOnly = New LogRadioOnlyMessages()

        objLogRadioOnly.StartLogging()

        RoutingLog("--- Finished timer-driven program initialization. Starting regular operation. ---", False)

        ' These are the last steps so polling begins only after a full startup. The early exits
        ' above never start tmrPoll.
        blnFinishedInitialization = True
        tmrPoll.Start()

    End Sub


    ''' <summary>
    ''' Starts the Internet watch on a below-normal background thread instead of the UI thread.
    ''' </summary>
    Private Sub StartOfflineWatch()

        thrOfflineWatch = New Thread(AddressOf SetOfflineWatch)
        thrOfflineWatch.Priority = ThreadPriority.BelowNormal
        thrOfflineWatch.Start()

    End Sub
    ''' <summary>
    ''' Loops until one check succeeds or the program closes. Between checks it waits 5 seconds in
    ''' 1-second steps, testing blnMainClosing each time so shutdown is delayed by about one second
    ''' at most. Example: if the Internet returns after 12 seconds, about three checks run.
    ''' </summary>
    Private Sub SetOfflineWatch()
        '  Checking internet too slow when synchronous.  Completely hangs program... 
        While Not blnMainClosing
            If FastInternetCheck(True) Then
                SetOfflineWatchInformation("")
                Exit While
            Else
                For i = 1 To 5
                    If blnMainClosing Then Exit For
                    Thread.Sleep(1000)
                Next

            End If
        End While
        ' The thread clears its own reference on exit, whether it succeeded or the program was
        ' closing.
        thrOfflineWatch = Nothing
    End Sub

    Private Sub SetupPoSyncStations()

        ' The list is rebuilt from scratch each time. If objSQLdatabase is Nothing, it stays
        ' empty.
        dicPoSyncStations.Clear()

        '  Note no locking controls used, assume Post Office Sync station table is filled before program starts POLL routing or a POSync session
        If Not IsNothing(objSQLdatabase) Then
            Dim lstPoSyncEntries = objSQLdatabase.PoSyncGetAllStations
            For Each strAttributes In lstPoSyncEntries
                ' Records that fail to parse come back as Nothing and are skipped; the rest are
                ' keyed by callsign.
                Dim objStation As PoSyncStation = PoSyncUnpackAttributes(strAttributes)
                If Not IsNothing(objStation) Then
                    dicPoSyncStations.Add(objStation.strCallsign, objStation)
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Turns one stored XML attribute string into a station object, or returns Nothing if parsing
    ''' yields no element. Missing text fields come back as empty strings.
    ''' </summary>
    Private Function PoSyncUnpackAttributes(strAttributes As String) As PoSyncStation

        Dim objXML As New XMLclass
        Dim xEntry As XMLelement = objXML.Parse(strAttributes, True)
        If Not IsNothing(xEntry) Then
            Dim objStation As New PoSyncStation
            objStation.strCallsign = xEntry.ValueOf("callsign", "")
            objStation.strAddress = xEntry.ValueOf("address", "")
            objStation.strPassword = xEntry.ValueOf("password", "")
            objStation.strNote = xEntry.ValueOf("note", "")
            objStation.intPort = Convert.ToInt32(xEntry.ValueOf("port", ""))
            objStation.strLatitude = xEntry.ValueOf("latitude", "")
            objStation.strLongitude = xEntry.ValueOf("longitude", "")

            '  Default value for a record from before a enable was saved will be enabled
            Dim blnEnableRecord As String = xEntry.ValueOf("enable", "1")
            If blnEnableRecord = "1" Then
                objStation.blnEnable = True
            Else
                objStation.blnEnable = False
            End If

            PoSyncUnpackAttributes = objStation
        Else
            PoSyncUnpackAttributes = Nothing
        End If

    End Function

End Class
