Imports System.Threading

Partial Public Module Globals
    Public strChannelNames As String
    Public strConnectedGridSquare As String
    Public strExceptionsDirectory As String
    Public strImapDirectory As String
    Public strPartialsDirectory As String
    Public strMessageDirectory As String
    Public strSelectedChannel As String
    Public strNewAUVersion As String
    Private Const strPrivKey As String = "PRIVATE_KEY"
    Public Const strHybridRMS As String = "HYBRID"
    Public Const strMasterRMS As String = "MASTER"
    Public Const strCmsRMS As String = "CMS"
    Public strLocalIPAddresses() As String
    Public strOfflineWatchEmails As String
    Public strOfflineWatchSiteID As String
    Public intPeakConnectionCount As Integer
    Public intTotalConnectionCount As Integer
    Public intOfflineWatchHours As Integer
    Public blnAutoupdateRestart As Boolean
    Public blnFECID As Boolean
    Public blnHFInboundRestricted As Boolean
    Public blnHFOutboundRestricted As Boolean
    Public dlgHFForwarding As HFSession
    Public dlgTelnetForwarding As TelnetSession
    Public dlgTelnetCmsForwarding As TelnetCmsSession
    Public dlgViewMessages As ViewMessages
    Public objAutoupdate As Autoupdate
    Public objTCPInbound As TCPInbound
    Public stcSelectedChannel As Channel
    Public objUserStations As UserStations
    Private WithEvents objIPPortCommands As nsoftware.IPWorks.Ipport
    Private strCommandReply As String
    Private strStatus As String
    Private strRemoteCallsign As String
    Private blnCmdSuccess As Boolean
    Public objPostOfficeSync As PostOfficeSync

    Public ChanMode_P12 As Integer = 1
    Public ChanMode_P34 As Integer = 2
    Public ChanMode_Pactor As Integer = ChanMode_P12 Or ChanMode_P34
    Public ChanMode_Winmor As Integer = 4
    Public ChanMode_ARDOP As Integer = 8
    Public ChanMode_RP As Integer = 16
    Public ChanMode_Vara As Integer = 32
    Public ChanMode_Any As Integer = 16777215
    Public ChanMode_BitFlags As Integer = 268435456

    Public queAddToConnectionsDisplay As Queue = Queue.Synchronized(New Queue)
    Public queByteCountDisplay As Queue = Queue.Synchronized(New Queue)
    Public queDeleteFromConnectionsDisplay As Queue = Queue.Synchronized(New Queue)
    Public queForwardingDisplay As Queue = Queue.Synchronized(New Queue)
    Public queSessionDisplay As Queue = Queue.Synchronized(New Queue)
    Public queTelnetDisplay As Queue = Queue.Synchronized(New Queue)
    Public queStatusDisplay As Queue = Queue.Synchronized(New Queue)
    Public queUpdateConnectionsDisplay As Queue = Queue.Synchronized(New Queue)
    Public queNetworkUpdateMsg As Queue = Queue.Synchronized(New Queue)
    Public queLogEntry As Queue = Queue.Synchronized(New Queue)
    Public queSMTPDisplay As Queue = Queue.Synchronized(New Queue)
    Public queSMTPStatus As Queue = Queue.Synchronized(New Queue)

    Public thrLoadProp As Thread = Nothing
    Public thrLogEntry As Thread = Nothing
    Public thrMessageScan As Thread = Nothing
    Public thrUpdate As Thread = Nothing
    Public thrProcessIncomingRMS As Thread = Nothing
    Public thrRegisterParameters As Thread = Nothing
    Public thrSendSiteParameters As Thread = Nothing
    Public thrSendTransactionUpdate As Thread = Nothing
    Public thrProcessIncomingTransactionUpdate As Thread = Nothing
    Public thrProcessIncomingNetUpdate As Thread = Nothing
    Public thrSendNetParam As Thread = Nothing
    Public thrProcessIncomingNetParameterRequest As Thread = Nothing
    Public thrAddSupplementalMPS As Thread = Nothing
    Public thrLocalDatabase As Thread = Nothing
    Public thrChannelRequest As Thread = Nothing
    Public thrCheckCMS As Thread = Nothing
    Public thrSFIupdate As Thread = Nothing
    Public thrUpload As Thread = Nothing
    Public thrPostVersion As Thread = Nothing
    Public thrMessageTrace As Thread = Nothing
    Public thrEventUpload As Thread = Nothing

    Public strHamPassword As String = "HAM_PASSWORD"
    Public strKeyboardCommands As String = "H HE L LM R RM K KM B BY SP "
    Public strMARSPassword As String = "MARS_PASSWORD"
    Public strProductVersion As String = Application.ProductVersion
    Public strServiceCodes As String = "PUBLIC"
    Public strMARSServiceCode As String = "MARS_SERVICE_CODE"
    Public strCFARSServiceCode As String = "CFARS_SERVICE_CODE"
    Public strSHARESServiceCode As String = "SHARES_SERVICE_CODE"
    Public strSHARESBackboneServiceCode As String = "SHARES_BACKBONE_SERVICE_CODE"
    Public strHamServiceCode As String = "PUBLIC"
    Public strRadioUpdateServiceCode As String = "RADIOUPDATE"
    Public strTrimodeFolder As String = "C:\RMS\RMS Trimode\"
    Public strLastFailedInternetSite As String = ""
    Public strIPaction As String = "Initialization"
    Public strTrimodeAddress As String = "127.0.0.1"
    Public strHFOnlyFlag As String = "R"
    Public strForwardingPendingSound As String = "(none)"
    Public strForwardingEmail As String = ""

    'must define decimal separator so 7 does not become 700
    Public strDecimalSeparator As String = _
                            System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

    Public strSmtpIPAddress As String = "127.0.0.1"
    Public strSmtpIPRestriction As String = "*.*.*.*"
    Public strXmlIPAddress As String = "127.0.0.1"
    Public strXmlIPRestriction As String = "*.*.*.*"
    Public strIMAPinbox As String = "Inbox"
    Public strForceRmsRouting As String = ""
    Public strFavoredApiServer As String = ""
    Public strCoLocatedRMS As String = ""
    Private strPasswordKey As String = "PASSWORD_KEY"
    Public strDNSServer As String = ""
    Public strLastNetworkUpdateFrom As String = ""
    Public strCurrentChallenge As String = ""
    Public strRadioForwardingHours As String = "111111111111111111111111"
    Public strPropagationOverride As String = ""
    Public strAutoupdateStatus As String = ""

    Public intHFMessageSizeLimit As Integer = 120000
    Public intMessageExpiration As Integer = 21
    Public intLocalUserLifetime As Integer = 30
    Public intLogFileExpiration As Integer = 14
    Public intMessagesExpiration As Integer = 180
    Public intPartialsExpiration As Integer = 14
    Public intLoggingLevel As Integer = 0
    Public intHFconnections As Integer = 0
    Public intCMSConnectionCount As Integer = 0
    Public intRadioForwardingConnectionCount As Integer = 0
    Public intUserStationExpirationHours As Integer = 24
    Public intTrimodeProcessID As Integer = -1
    Public intAutoNetFileGenTime As Integer = 150
    Public intRadioReportTime As Integer = 60
    Public intAutoNetFileLastDay As Integer = Now.Day
    Public intSiteRadioReportLastDay As Integer = Now.Day
    Public intTransactionUpdateLastDay As Integer = Now.Day
    Public intRadioNetStartDelay As Integer = 15
    Public intIncomingConnectionPort As Integer = 8772
    Public strIncomingConnectionIP As String = "127.0.0.1"
    Public intTrimodeCommandPort As Integer = 8510
    Public intTrimodeDataPort As Integer = 8511
    Public intUploadTicks As Integer = 10
    Public intSFI As Integer = 100       'default to good propagation
    Public intMaxConnectionTime As Integer = 40
    Public intMaxIdleTime As Integer = 10
    Public intPropagationBuildDelaySeconds As Integer = 160
    Public intInternetPollTime As Integer = 300
    Public intInternetTimeout As Integer = 45
    Public intPOP3PortNumber As Integer = 110
    Public intSMTPPortNumber As Integer = 25
    Public intXmlPortNumber As Integer = 8515
    Public intB2BlockSize As Integer = 250    'put back to 250 byte chunks
    Public intHopDelayExtra As Integer = 0                  'add an additional seconds of hop delay for each try
    Public intNumHashSections As Integer = 500
    Public intImapPort As Integer = 143
    Public intCMSUploadCheckSeconds As Integer = 120
    Public intAutoupdateDelay As Integer = 0
    Public intExcludeNearKm As Integer = 0
    Private intEventSequence As Integer = 0

    Public blnIsMasterRMS As Boolean = False
    Public blnIsSecondaryRMS As Boolean = False
    Public blnAutoUpdateMasterDatabase As Boolean = True
    Public blnEnableFECID As Boolean = True
    Public blnRestart As Boolean = False
    ''' <summary>is EXECUTABLE running with nogui?</summary>
    Public blnRunningInTestMode As Boolean = False
    Public blnAutoupdateTest As Boolean = False
    Public blnForceAutoupdate As Boolean = False
    Public blnSpecialTestAutoupdate As Boolean = False
    Public blnUpdateNotify As Boolean = False
    Public blnUpdatePropogationAndMPS As Boolean = False
    Public blnLoadPropagationMatrix As Boolean = False
    Public blnSendStationReportViaRadio As Boolean = False
    Public blnSendTransactionUpdateNow As Boolean = False
    Public blnFinishedInternetCheck As Boolean = False
    Public blnInternetAvailable As Boolean = True
    Public blnUploadThroughInternet As Boolean = True
    Public blnFinishedInitialization As Boolean = False
    Public blnForceCMSCheck As Boolean = False
    Public blnNetwork As Boolean = False                'network outage occurred
    Public blnMARSonly As Boolean = False
    Public blnNoInternetAllowed As Boolean = False
    Public blnNoHFforward As Boolean = False
    Public blnPactorBusy As Boolean = False
    Public blnAllowPactorBusy As Boolean = False
    Public blnFlagHFcalls As Boolean = False
    Public blnHaveRoutingTable As Boolean = False
    Public blnHaveMPS As Boolean = False
    Public blnAllowManualForward As Boolean = True
    Public blnAllowAutoForward As Boolean = True
    ''' <summary>May a RMS Relay act as the Master</summary>
    Public blnAllowMasterRMS As Boolean = False
    Public blnAutoNetworkEnable As Boolean = True
    Public blnAutoCheckBusy As Boolean = True
    Public blnForwardViaPactor As Boolean = True
    Public blnForwardViaVara As Boolean = True
    Public blnTrimodeInstalled As Boolean = True
    Public blnTrimodeAutoControl As Boolean = True
    Public blnTrimodeMinimize As Boolean = False
    Public blnPostVersionRecord As Boolean = False
    Public blnAutoNetFileGen As Boolean = True
    Public blnMainClosing As Boolean = False
    Public blnCheckNetworkMessages As Boolean = False
    Public blnPactorEnabled As Boolean = False
    Public blnVaraEnabled As Boolean = False
    Public blnForwardingProtocolAvailable As Boolean = False
    Public blnSimulateInternetOutage As Boolean = False             'used to simulate internet outage
    Public blnDebugLog As Boolean = False
    Public blnDebugRouting As Boolean = False
    Public blnEnableInternet As Boolean = True
    Public blnSetOperatingMode As Boolean = False
    Public blnSendDiagnosticInfo As Boolean = True
    Public blnReportedVersion As Boolean = False
    Public blnMakingPropagationMatrix As Boolean = False
    Public blnRepeatForwardingSound As Boolean = False
    Public blnEnableForwardToCMS As Boolean = True
    Public blnAutoForwardToCMS As Boolean = True
    ''' <summary>should we check for incoming at CMS periodically (by ip or hid)</summary>
    Public blnEnableIncomingMailCheck As Boolean = False
    ''' <summary>enable background checking for mail at CMS</summary>
    Public blnEnableAutoMailCheck As Boolean = False
    Public blnForceIncomingMailCheck As Boolean = False
    Public blnForwardToSelectedRMS As Boolean = False
    Public blnRoForwardToSelectedRMS As Boolean = False
    Public blnAutoAddLocalUsers As Boolean = False
    Public blnHoldLocalUserMail As Boolean = False
    Public blnKeepLocalCopy As Boolean = False
    Public blnEnableRadioReports As Boolean = False
    Public blnCanReachCMSviaRMS As Boolean = False
    Public blnCanReachMaster As Boolean = False
    Public blnCanReachHybrid As Boolean = False
    Public blnForceAutoupdateCheck As Boolean = False
    Public blnFirstHFSend As Boolean = True             'set false in ProcessSessionState after first SB
    Public blnStorePartialMessages As Boolean = True
    Public blnDebugPartialMessages As Boolean = False
    ''' <summary>are there pending message that can be sent via CMS Telnet?</summary>
    Public blnPendingTelnetHybridMessages As Boolean = False
    Public blnPendingTelnetCMSMessages As Boolean = False
    Public blnNeedMessageQueueScan As Boolean = False
    Public blnEnableCoLocatedRMS As Boolean = False
    Public blnReportedTrimodeFailure As Boolean = False
    Public blnEnableSmtp As Boolean = False
    Public blnEnableXmlConnections As Boolean = False
    Public blnEmailRequirePasswords As Boolean = True
    Public blnHamUser As Boolean = False
    Public blnEmailForceRadioOnly As Boolean = False
    Public blnSuppressEcho As Boolean = False
    Public blnSendToCMS As Boolean = True
    Public blnCheckFWpasswords As Boolean = False
    Public blnAbortAU As Boolean = False
    Public blnInhibitAutoupdate As Boolean = False
    Public blnRadioOnlyEndpoint As Boolean = False
    Public blnNoCMSForwarding As Boolean = False
    Public blnDoIoTrace As Boolean = False
    Public blnImapTrace As Boolean = True
    Public blnNewSMTPMessage As Boolean = False
    ''' <summary>Should we fail message if submitted from unregistered user</summary>
    Public blnRequireLocalUserPassword As Boolean = False
    Public blnOfflineNotifyActive As Boolean = False
    Public blnNeedRadioOnlyMessageLogging As Boolean = False
    Public blnDoCompression As Boolean = True
    Public blnFastPolling As Boolean = False
    Public blnMessageScanRunning As Boolean = False
    Public blnMessageScanFinished As Boolean = False
    Public blnPendingRadioOnlyMessages As Boolean = False
    Public blnPendingCMSMessages As Boolean = False
    Public blnOverridePropagation As Boolean = False
    Public blnLogViaMQTT As Boolean = True

    Public Const dttRMSRelayExpirationDate As Date = #6/1/2015#
    Public dttTrimodeStartTime As Date = Date.MinValue
    Public dttLastSendTime As Date = Date.UtcNow.AddHours(-24)
    Public dttLastMailTryTime As Date = Date.UtcNow.AddHours(-24)
    Public dttLastMailCheckTime As Date = Date.UtcNow.AddHours(-24)
    Public dttLastReceiveTime As Date = Date.MinValue
    Public dttLastRMStoCMSTime As Date = Date.UtcNow.AddMinutes(-(intIncomingMailMinutes - 1))  'default to one minute after start so there is 1 minute
    '   before first check
    Public dttLastNetworkUpdate As Date = Date.MinValue
    Public dttUsedBootstrapFile As Date = Date.MinValue
    Public dttManualStopTime As Date = Date.UtcNow.AddHours(-24)
    Public dttInternetOutageTime As Date = Date.MaxValue
    Public dttLastSFIDownload As Date = Date.UtcNow.AddHours(-24)
    Public dttHFDisconnectTime As Date = Date.UtcNow            'defaults to now so HF is not hanging up immediately when connected at startup
    Public dttLastCheckCanReachCMS As Date = Date.UtcNow.AddMinutes(-100)
    Public dttNextUpdateRecords As Date = Date.UtcNow
    Public dttTelnetStopTime As Date = Date.UtcNow.AddDays(-1)
    Public dttTelnetFailTime As Date = Date.UtcNow.AddDays(-1)
    Public dttLastRadioForwardToCMS As Date = Date.MaxValue
    Public dttNextWatchPing As Date = Date.MaxValue
    Public dttLastMessageQueueScan As Date = Date.UtcNow.AddSeconds(-100)
    Public dttLastIniBackup As Date = Date.MinValue

    Public objUsageStats As New UsageStats
    Public objCompressionLock As New Object
    Public objDatabaseLock As New Object
    Public objPropagationLock As New Object
    Public objStationReportLock As New Object
    Public objLogLock As New Object
    Public objMessageTraceLock As New Object
    Public objMessageTraceFileLock As New Object
    Public objExceptionLock As New Object
    Public objNetParametersFile As New INIFile("", True, False)
    Public objSavePropertiesLock As New Object
    Public objScramble As New Scramble
    Public objUpTime As Date = Date.UtcNow
    Public objUserStationsLock As New Object
    Public objMessageTrace As New MessageTrace
    Public objLogging As New SyslogLib.Syslog
    Public objSMTPPort As SMTPPort = Nothing
    Public objPOP3Port As POP3Port = Nothing
    Public objImapServer As MailIMAPMain = Nothing
    Public objLogRadioOnly As SendPendingMQTTEvents = Nothing

    Public lstTooCloseRMS As New List(Of String)
    Public objCurrentMainMessage As MessageEntry = Nothing
    Public dicUnreachableRMS As New Dictionary(Of String, structUnreachableRMS)
    Public dicBusyRMS As New Dictionary(Of String, structBusyRMS)
    Public dicHoldMessage As New Dictionary(Of String, structHoldMessage)
    Public dicMessageFailure As New Dictionary(Of String, structHoldMessage)
    Public dicCoLocatedRMS As New Dictionary(Of String, clsCoLocatedRMS)
    Public lstExcludedRMS As New List(Of String)
    Public dicTempBlockRMS As New Dictionary(Of String, Date)
    Public lstRMStoCMS As New List(Of String)

    Public enmOperatingMode As OperatingMode = OperatingMode.Normal
    Public enmHFForwardMode As HFForwardMode = HFForwardMode.None
    Public enmHFConnectionType As ConnectionType = ConnectionType.Normal
    Public enmLocalConnectionType As ConnectionType = ConnectionType.Normal
    Public enmSmtpCallsignsAllowed As SmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowAll

    Private strCmdReply As String = ""
    Private blnCmdPending As Boolean = False
    Private blnCmdNotRecognized As Boolean = False
    Private blnDidInternetWait As Boolean = False

    Public intBestChanChannelSettleTime As Integer = 3
    Public intBestChanFreeSeconds As Integer = 4
    Public intAutoSendTime As Integer = 15
    Public intAutoMaxSendTime As Integer = 20
    Public intIgnoreBusyMin As Integer = 30
    Public intBusyBaseTimeout As Integer = 60
    Public intBusyIncTimeout As Integer = 15
    Public intBusyFreqTimeout As Integer = 120
    Public intUnreachableBaseTimeout As Integer = 240
    Public intUnreachableIncTimeout As Integer = 20
    Public dblMaxRetryHoldTime As Double = 2700
    Public intStartupDelay As Integer = 20
    Public intDelayAfterSendOrReceive As Integer = 8
    Public intManualStopTime As Integer = 60
    Public intIncomingMailMinutes As Integer = 60
    Public intMinCMSPollingMinutes As Integer = 15
    Public intTempPollMinutes As Integer = 0
    Public intTelnetPollMinutes As Integer = -1
    Public intCurTelnetPollMinutes As Integer = 0
    Public intMinPactorLevel As Integer = 2
    Public intMaxPactorLevel As Integer = 4
    Public intDefMinPathQuality As Integer = 40
    Public intDefMinPathReliability As Integer = 30
    Public intDefMaxCallHistoryBias As Integer = 3
    Public intMinPathQuality As Integer = intDefMinPathQuality
    Public intMinPathReliability As Integer = intDefMinPathReliability
    Public intMaxCallHistoryBias As Integer = intDefMaxCallHistoryBias
    Public intPropagationSleep As Integer = 0
    Public dblVaraSpeedFactor As Double = 1.2

    Public dicPoSyncStations As New SortedDictionary(Of String, RMSDatabaseLib.RMSDatabaseLib.PoSyncStation)
    Public strPoSyncIPAddress As String = ""
    Public intPoSyncPort As Integer = 8780
    Public intPoSyncRetryTime As Integer = 10
    Public blnPoSyncEnable As Boolean = False
    Public blnPostOfficePasswords As Boolean = False
    Public blnPoSyncDistributor As Boolean = False
    Public strPoSynPassword As String = ""
    Public blnPoSyncTrace As Boolean = False
    Public blnPoSyncDebug As Boolean = False
    Public blnPoSyncOnlyKnown As Boolean = False
    Public enmPoSyncRequestAction As PoSyncRequestAction = PoSyncRequestAction.Allow

    Public strMessageAccessCode As String = "MESSAGE_ACCESS_CODE"
    Public strMPSAccessCode As String = "MPS_ACCESS_CODE"
    Public strAccountAccessCode As String = "ACCOUNT_ACCESS_CODE"
    Public strPasswordAccessCode As String = "PASSWORD_ACCESS_CODE"
    Public strWebServiceKey As String = "WEB_SERVICE_KEY"

    Private strUSHamDigitalBands As String = "50100-54000" & vbCrLf & "28000-28500" & vbCrLf & "24890-24930" & vbCrLf & "21025-21200" & vbCrLf & "18068-18110" & vbCrLf & "14025-14150" & vbCrLf & "10100-10150" & vbCrLf & "7025-7125" & vbCrLf & "3525-3600" & vbCrLf & "1800-2000"
    Private strAutoTransmitBands As String = "28120-28189" & vbCrLf & "24925-24930" & vbCrLf & "21090-21100" & vbCrLf & "18105-18110" & vbCrLf & "14095.0-14099.5" & vbCrLf & "14100.5-14112.0" & vbCrLf & "10140-10150" & vbCrLf & "7100-7105" & vbCrLf & "3585-3600"

    Public Function SendStationReportsViaRadio() As Boolean
        If enmOperatingMode <> OperatingMode.Normal And enmOperatingMode <> OperatingMode.PostOffice And enmOperatingMode <> OperatingMode.LocalStore And (enmHFForwardMode = HFForwardMode.RadioNetwork Or enmHFForwardMode = HFForwardMode.ForwardToCMS) And blnFinishedInitialization And Not UploadThroughInternet() And blnEnableRadioReports AndAlso (CanReachHybridEver(2000) Or UseSQLdatabase()) Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function FastInternetCheck(Optional blnWaitForFirst As Boolean = True) As Boolean
        If blnSimulateInternetOutage Then
            Return False
        End If
        If blnWaitForFirst Then
            WaitForInternetCheck(15)
        End If
        Dim blnResult As Boolean = objWL2KInterop.CheckInternetKnownStatus("Relay:FastInternetCheck")
        If blnResult Then
            dttInternetOutageTime = Date.MaxValue
        ElseIf dttInternetOutageTime = Date.MaxValue Then
            dttInternetOutageTime = Date.UtcNow
        End If
        Return blnResult
    End Function

    Public Function NeedPathToHybrid() As Boolean
        If enmOperatingMode <> OperatingMode.Normal And enmHFForwardMode = HFForwardMode.RadioNetwork And Not UseSQLdatabase() And blnFinishedInitialization And Not UploadThroughInternet() And blnEnableRadioReports Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Sub WaitForInternetCheck(Optional dblMaxWaitSeconds As Double = 15)
        Dim dttStart As Date = Date.UtcNow
        Try
            While Not blnFinishedInternetCheck And Not objWL2KInterop.MonitoringCompleted("Relay:WaitForInternetCheck") And Date.UtcNow < dttStart.AddSeconds(dblMaxWaitSeconds)
                Thread.Sleep(500)
            End While
        Catch
            Exception("[WaitForInternetCheck] " & Err.Description, False)
        End Try
    End Sub

    Public Function InternetAvailable(Optional dblMaxWaitSeconds As Double = 15) As Boolean
        Try
            If dblMaxWaitSeconds > 0 And Not blnDidInternetWait Then
                blnDidInternetWait = True
                WaitForInternetCheck(dblMaxWaitSeconds)
            End If
            If blnSimulateInternetOutage Or blnNoInternetAllowed Then
                strLastFailedInternetSite = "Simulate Internet outage"
                Return False
            End If
            If blnInternetAvailable Then
                Return True
            End If
            If objWL2KInterop.TestInternet("Relay:InternetAvailable", False) Then
                objMain.InternetStateChange(True, "InternetAvailable test success")
                strLastFailedInternetSite = ""
                Return True
            End If
            strLastFailedInternetSite = objWL2KInterop.LastFailedInternetSite()
            Return False
        Catch
            Exception("[InternetAvailable] " & Err.Description, False)
            Return True
        End Try
    End Function

    Public Function UploadThroughInternet() As Boolean
        Try
            If enmOperatingMode <> OperatingMode.LocalStore And enmOperatingMode <> OperatingMode.PostOffice AndAlso FastInternetCheck(True) Then
                Return True
            End If
            Return False
        Catch
            Exception("[UploadThroughInternet] " & Err.Description, False)
            Return True
        End Try
    End Function

    Public Function SendDataThroughInternet() As Boolean
        Try
            If enmOperatingMode = OperatingMode.PostOffice Or enmOperatingMode = OperatingMode.LocalStore Then
                Return False
            End If
            If FastInternetCheck(True) Then
                If enmOperatingMode = OperatingMode.LocalStore AndAlso (RadioNetworkNode() And blnEnableRadioReports And blnAutoNetworkEnable) Then
                    Return False
                End If
                Return True
            End If
            Return False
        Catch
            Exception("[SendDataThroughInternet] " & Err.Description, False)
            Return True
        End Try
    End Function
End Module
