Option Compare Text

Imports System.IO
Imports System.Threading
Imports Ionic
Imports XMLlib

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a PoSyncStation from an XML attribute string, or returns Nothing when the text does
    ''' not parse. Missing text elements become empty strings, and a missing enable element counts
    ''' as enabled. The port must be numeric, because Convert.ToInt32 throws on an empty or
    ''' non-numeric value and that exception reaches the caller.
    ''' </summary>
    Private Function PoSyncUnpackAttributes(strAttributes As String, ByRef blnLegacyPassword As Boolean) As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation
        Dim objXML As XMLlib.XMLelement
        Dim objXMLDoc As XMLlib.XMLclass
        Dim objStation As RMSDatabaseLib.RMSDatabaseLib.PoSyncStation
        Dim strPW As String

        ' Cleared first so the flag is False on every return path, including the Nothing return
        ' for unparsable input.
        blnLegacyPassword = False

        objXMLDoc = New XMLlib.XMLclass
        objXML = objXMLDoc.Parse(strAttributes, True)
        If objXML Is Nothing Then Return Nothing

        objStation = New RMSDatabaseLib.RMSDatabaseLib.PoSyncStation
        objStation.strCallsign = objXML.ValueOf("callsign", "")
        objStation.strAddress = objXML.ValueOf("address", "")
        strPW = objXML.ValueOf("password", "")
        If Not String.IsNullOrEmpty(strPW) Then
            ' An ordinal comparison makes this prefix test case-sensitive, even though the file
            ' uses Option Compare Text. An empty password is never flagged as legacy.
            If Not strPW.StartsWith("WLENC", StringComparison.Ordinal) Then blnLegacyPassword = True
        End If
        ' Prefixed and legacy values both go through the same decryption call. The ByRef flag only
        ' tells the caller which form was stored.
        objStation.strPassword = Globals.DecryptRelayStoredString(strPW)
        objStation.strNote = objXML.ValueOf("note", "")
        objStation.intPort = Convert.ToInt32(objXML.ValueOf("port", ""))
        objStation.strLatitude = objXML.ValueOf("latitude", "")
        objStation.strLongitude = objXML.ValueOf("longitude", "")
        ' The default of "1" means an absent enable element leaves the station enabled. Any other
        ' value disables it.
        If objXML.ValueOf("enable", "1") = "1" Then objStation.blnEnable = True Else objStation.blnEnable = False

        Return objStation
    End Function

    ''' <summary>
    ''' Returns 1 when the station may run, 0 when CMS rejected the callsign, password or gateway
    ''' access, and -1 or -2 for other failures. Checks run from cheapest to costliest: site
    ''' properties, then the local registration key, then stored authorization, then an online CMS
    ''' check that is retried while Internet is unreachable.
    ''' </summary>
    Private Function CheckAuthorization() As Integer
        Dim strError As String
        Dim intCheckStatus As Integer

        ' Post office mode skips registration entirely.
        If Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Then
            Return 1
        End If

        ' Keeps reopening the site properties dialog while IsValidProperties returns a message. A
        ' cancelled dialog ends the method only if the properties are still invalid; otherwise the
        ' loop condition lets execution continue.
        Do While Globals.IsValidProperties() <> ""
            If SiteProperties.ShowDialog() <> DialogResult.OK Then
                If Globals.IsValidProperties() <> "" Then
                    Me.Text = strAppName & "- " & Application.ProductVersion
                    Return -1
                End If
            End If
        Loop

        'Try the local registration key first
        intCheckStatus = Globals.CheckLocalAuthorization(Globals.strBaseCallsign)
        ' A local key result of 1 is final. A result of -1 means a key exists but does not match
        ' the callsign, and any other value falls through to the later checks.
        If intCheckStatus = 1 Then Return 1

        If intCheckStatus = -1 Then
            MsgBox("Your registration key is incorrect for this call sign.", MsgBoxStyle.Critical, MsgBoxStyle.OkOnly)
            ' When the operator confirms this dialog, the key is not tested again here; control
            ' goes on to the stored and CMS checks.
            If SiteProperties.ShowDialog() <> DialogResult.OK Then
                Me.Text = strAppName & "- " & Application.ProductVersion
                Return -1
            End If
        End If

        'Now check the immediate stored information
        If Globals.CheckStoredAuthorization(Globals.strBaseCallsign) = True Then Return 1

        'Is Internet available?
        If Globals.InternetAvailable(10) = False Then
            If Globals.CheckStoredAuthorization(Globals.strBaseCallsign) Then
                'Callsign was previously registered with CMS
                Return 1
            End If
            ' Reached only with no Internet and no stored authorization, so no way is left to
            ' validate the station.
            Globals.Exception("Account not validated by CMS, and Internet is not available", False)
            MsgBox("An Internet connection is not available to validate your registration, and you have not entered an off-line registration key.", MsgBoxStyle.Critical, MsgBoxStyle.OkOnly)
            Return -1
        End If

        'Try have CMS authenticate and determine our registration privileges
        For intX As Integer = 1 To 3
            ' Only a -3 result (Internet unavailable inside CheckAuthorizationCMS) causes another
            ' attempt. After three -3 results, intCheckStatus is still -3 and no Case below
            ' matches it.
            intCheckStatus = CheckAuthorizationCMS(intX > 1, strError)
            If intCheckStatus <> -3 Then Exit For
        Next

        If intCheckStatus <> 1 Then
            ' Every result other than success is written to the routing log before the operator
            ' sees a message.
            Globals.RoutingLog("CheckAuthorizationCMS = " & intCheckStatus.ToString, False)
        End If

        Select Case intCheckStatus
            Case -2
                Globals.Exception("Unable to authenticate account with CMS (" & intCheckStatus.ToString & ")", False)
                MsgBox(strError, MsgBoxStyle.Critical)
                Return -2
            Case -1
                Globals.Exception("Unable to authenticate account with CMS (-1)", False)
                MsgBox(strError, MsgBoxStyle.Critical)
                Return -1
            Case 0
                Globals.Exception("CMS reported callsign or password is incorrect", False)
                MsgBox(strError, MsgBoxStyle.Critical)
                Return 0
            Case 1
                Return 1
        End Select

        ' Reached only when all three attempts returned -3. A previously stored authorization
        ' still lets the station run; otherwise the method returns -2.
        If Globals.CheckStoredAuthorization(Globals.strBaseCallsign) = True Then
            Return 1
        Else
            Globals.Exception("Internet access is not available, and your callsign has not been previously authenticated.", False)
            MsgBox("Internet access is not available, and your callsign has not been previously authenticated.", MsgBoxStyle.Critical)
            Return -2
        End If

    End Function

    ''' <summary>
    ''' Validates the base callsign and password with CMS and, when they are accepted, stores the
    ''' registry privileges. Returns 1 on success, 0 when CMS rejects the account or gateway access,
    ''' -3 when Internet is unavailable and -1 on an exception. strError carries the operator
    ''' message for the 0 and -1 results.
    ''' </summary>
    Private Function CheckAuthorizationCMS(blnSkipCMS As Boolean, ByRef strError As String) As Integer
        ' Updated before each stage so the exception message names the stage that failed.
        Dim strLastStep As String = "starting"
        Dim blnCMSAuthenticated As Boolean

        blnCMSAuthenticated = False
        strError = ""

        ' In post office mode without post office passwords there is nothing to validate.
        If Globals.enmOperatingMode = Globals.OperatingMode.PostOffice And Globals.blnPostOfficePasswords = False Then
            Return 1
        End If

        strLastStep = "Check Internet"
        If Not Globals.InternetAvailable(15) Then Return -3

        Try
            strLastStep = "Try CMS authentication"
            Dim objResponse As WinlinkInterop.Enumerations.AccountValidationCodes = Globals.objWL2KInterop.ValidateWinlinkLogon(Globals.strBaseCallsign, Globals.strBaseCallsign, Globals.strPassword)

            ' Only these three codes reject the account. Any other code is treated as a correct
            ' callsign and password.
            Select Case objResponse
                Case WinlinkInterop.Enumerations.AccountValidationCodes.CallsignNotRegistered
                    strError = "The callsign " & Globals.strBaseCallsign & " has not been registered with the Winlink system."
                    Return 0
                Case WinlinkInterop.Enumerations.AccountValidationCodes.CallsignLockedOut
                    strError = "The callsign " & Globals.strBaseCallsign & " has been locked out by the Winlink system administrator."
                    Return 0
                Case WinlinkInterop.Enumerations.AccountValidationCodes.PasswordIncorrect
                    strError = "The specified password is incorrect for this callsign."
                    Return 0
            End Select

            'At this point, the callsign and password are correct
            strLastStep = "Check gateway access privilege"
            ' Gateway access is required in every mode except post office.
            If Globals.enmOperatingMode <> Globals.OperatingMode.PostOffice Then
                If Not Globals.objWL2KInterop.CheckGatewayAccess(Globals.strBaseCallsign, False).GatewayAccess Then
                    'Not available if not already authenticated (can be authenticated through polling, though)
                    strError = "Callsign does not have gateway access privilege"
                    Return 0
                End If
            End If

            ' Records that CMS has accepted the account. An exception in the storage steps below
            ' then still returns 1 from the Catch block.
            blnCMSAuthenticated = True
            strLastStep = "Update registry hash"
            ' Stores a hash of the callsign plus a fixed suffix under the Auth Check key of the
            ' INI file's Properties section.
            Globals.objINIFile.WriteString("Properties", "Auth Check", Globals.GenerateHash(Globals.strBaseCallsign & " RMS Relay"))

            strLastStep = "Get registry privileges"
            Dim objPrivileges As Globals.classRegistryPrivileges = Globals.GetRegistryPrivileges()
            ' When no privileges are stored yet, a new record is built from the current global
            ' flags.
            If objPrivileges Is Nothing Then
                objPrivileges = New Globals.classRegistryPrivileges()
                objPrivileges.strCallsign = Globals.strBaseCallsign
                objPrivileges.blnAutoForward = True
                objPrivileges.blnAllowCMS = Not Globals.blnNoInternetAllowed
                objPrivileges.blnManualForward = Globals.blnAllowManualForward
                objPrivileges.blnAutoForward = Globals.blnAllowAutoForward
                objPrivileges.blnMasterRMS = Globals.blnAllowMasterRMS
                objPrivileges.blnSecondaryRMS = Globals.blnIsSecondaryRMS
                objPrivileges.blnMARSOnly = Globals.blnMARSonly
            End If
            ' The callsign and authenticated flag are stamped on both fetched and newly built
            ' records before they are stored.
            objPrivileges.strCallsign = Globals.strBaseCallsign
            objPrivileges.blnAuthenticated = True

            strLastStep = "Store registry privileges"
            Globals.StoreRegistryPrivileges(objPrivileges)
            Return 1
        Catch
            ' A failure after CMS acceptance, or any failure for a callsign that has stored
            ' authorization, still counts as authorized.
            If blnCMSAuthenticated = True OrElse Globals.CheckStoredAuthorization(Globals.strBaseCallsign) = True Then Return 1
            strError = "Your callsign could not be authenticated (" & strLastStep & ") " & Err.Description
            Return -1
        End Try
    End Function

    Private Sub UploadMessagesToCMSThread()
        'Uploads ready-to-send messages to the CMS when access is available.

        If objCMSUpload Is Nothing Then
            ' objCMSUpload is non-Nothing only while an upload runs. A second call during an
            ' upload therefore skips straight to clearing the thread reference.
            objCMSUpload = New CMSUpload
            objCMSUpload.UploadMessagesToCMS()
            objCMSUpload = Nothing
        End If

        ' Cleared on both paths so the global thread reference does not outlive this thread.
        Globals.thrUpload = Nothing
    End Sub

    ''' <summary>
    ''' Starts the version report on a background thread and blocks the caller until the report
    ''' finishes or intMaxWaitSeconds pass. It polls every 200 ms and then sleeps one more second,
    ''' so with the default of 5 the caller waits at most about 6 seconds. It returns at once when
    ''' neither the fast Internet check nor the SQL database is available.
    ''' </summary>
    Public Sub ReportVersionWait(blnReportClosing As Boolean, Optional intMaxWaitSeconds As Integer = 5)

        'Report the current version number to CMS and/or MQTT
        If Globals.FastInternetCheck(True) = False And Globals.UseSQLdatabase() = False Then Return
        ' Set before the thread starts so the wait loop cannot see a stale False and exit at once.
        blnReportingVersion = True
        Try
            Globals.thrPostVersion = New Thread(AddressOf PostVersionRecordThread)
            ' A background thread does not keep the process alive if the application exits during
            ' reporting.
            Globals.thrPostVersion.IsBackground = True
            Globals.thrPostVersion.Start(blnReportClosing)
            Dim dttStart As Date = Now
            Do While blnReportingVersion = True And (Now.Subtract(dttStart).TotalSeconds < intMaxWaitSeconds)
                Thread.Sleep(200)
            Loop
            Thread.Sleep(1000)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Non-blocking variant: starts the same worker with the closing flag off and returns without
    ''' waiting.
    ''' </summary>
    Public Sub BeginReportingVersion()

        'Report the current version number to CMS and/or MQTT
        If Globals.InternetAvailable(15) = False And Globals.UseSQLdatabase() = False Then Return
        blnReportingVersion = True
        Globals.thrPostVersion = New Thread(AddressOf PostVersionRecordThread)
        Globals.thrPostVersion.IsBackground = True
        Globals.thrPostVersion.Start(False)
    End Sub

    ''' <summary>
    ''' Thread entry point. The closing flag arrives boxed as Object because Thread.Start passes a
    ''' single object argument.
    ''' </summary>
    Private Sub PostVersionRecordThread(objReportClosing As Object)

        'Report the current version number to CMS and/or MQTT
        Dim blnClosing As Boolean = CBool(objReportClosing)

        ' Clears the global request flag before posting.
        Globals.blnPostVersionRecord = False
        blnReportingVersion = True
        PostVersionRecord(blnClosing)
        Globals.objUsageStats.ReportStatistics()
        Globals.objUsageStats.WriteStats()
        ' Clears the global reference once the worker has finished.
        Globals.thrPostVersion = Nothing
    End Sub

    ''' <summary>
    ''' Registers the relay with the routing object, posts the version to CMS and, unless the
    ''' application is closing, also to MQTT. Every path ends with blnReportingVersion False, which
    ''' is the signal ReportVersionWait polls for.
    ''' </summary>
    Private Sub PostVersionRecord(Optional blnReportClosing As Boolean = False)

        If Globals.InternetAvailable(15) = False And Globals.UseSQLdatabase() = False Then
            blnReportingVersion = False
            Return
        End If

        'Report the current version number to CMS and MQTT
        Try
            Dim strOptions As String = Globals.GetRmsRelayOptions(blnReportClosing)
            ' Registration happens only when a routing object exists and either CMS sending or the
            ' SQL database is in use.
            If Globals.objRouting IsNot Nothing And (Globals.blnSendToCMS Or Globals.UseSQLdatabase()) Then Globals.objRouting.RegisterRMSRelay(Globals.strSiteCallsign, Globals.strPassword, Application.ProductVersion, strOptions, Globals.strServiceCodes, Globals.strGridSquare)

            'Report to CMS?
            If Globals.InternetAvailable(15) Then
                Dim strResult As String = Globals.objWL2KInterop.PostVersionRecord(Globals.strSiteCallsign, Application.ProductName, Application.ProductVersion, strOptions)
                ' An empty result string means the post succeeded; any other text is logged as the
                ' error.
                If strResult = "" Then
                    Globals.RoutingLog("Successfully posted RMS Relay version for " & Globals.strSiteCallsign & ": " & Application.ProductVersion & "  " & strOptions, False)
                Else
                    Globals.RoutingLog("Error reporting RMS Relay version: " & strResult, False)
                End If
            End If

            If Not blnReportClosing Then
                Globals.ReportVersionMQTT(Application.ProductName, Application.ProductVersion, strOptions)
            End If

            ' Set only when every step above completed without an exception.
            Globals.blnReportedVersion = True

            'Update statistics
            Globals.objUsageStats.ReportStatistics()
        Catch
            ' Exceptions are logged rather than rethrown, so the flag below is always cleared.
            Globals.Exception("[PostVersionRecord] exception: " & Err.Description, False)
        End Try

        blnReportingVersion = False
    End Sub

    Private Sub mnuSetOperatingMode_Click(sender As Object, e As EventArgs) Handles mnuSetOperatingMode.Click
        Dim objDialog As New DialogAutoForward()

        objDialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' Applies the current operating mode. LocalStore and PostOffice post a blank status line and
    ''' disable the radio-network menus. Other modes, while Internet is up, switch uploads to go
    ''' through the Internet and allow inbound TCP connections.
    ''' </summary>
    Public Sub SetOperatingMode()
        'Set the operating mode of the RMS system, specifically inbound connections, and control UI features

        If Globals.enmOperatingMode = Globals.OperatingMode.LocalStore Or Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Then
            Globals.queStatusDisplay.Enqueue(" ")
        ElseIf Globals.InternetAvailable(0) Then
            'Global upload through Internet?
            If Globals.blnUploadThroughInternet = False Then
                ' The upload tick count and CMS check time are reset only on the change from False
                ' to True. Repeated calls while Internet stays up leave those counters alone.
                Globals.blnUploadThroughInternet = True
                Globals.intUploadTicks = 10
                intCMSCheckTime = 999
            End If

            If Globals.objTCPInbound IsNot Nothing Then Globals.objTCPInbound.EnableConnections(True) 'Allow inbound connections
        End If

        'Set user interface details
        If Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Or Globals.enmOperatingMode = Globals.OperatingMode.LocalStore Then
            mnuRMSStatus.Enabled = False
            mnuSimulateRoute.Enabled = False
            mnuViewMessagesForwardedViaHF.Enabled = False
            mnuRadioNetworkSettings.Enabled = False
            btnNetworkRoutingParameters.Enabled = False
            mnuPropagationOverride.Enabled = False
            mnuRadioReports.Enabled = False
            mnuCoLocatedRMS.Enabled = False
            mnuMessageSettings.Enabled = False
        Else
            mnuRMSStatus.Enabled = True
            mnuSimulateRoute.Enabled = True
            mnuViewMessagesForwardedViaHF.Enabled = True
            mnuRadioNetworkSettings.Enabled = True
            btnNetworkRoutingParameters.Enabled = True
            mnuPropagationOverride.Enabled = True
            mnuRadioReports.Enabled = True
            mnuCoLocatedRMS.Enabled = True
            mnuMessageSettings.Enabled = True
        End If

        'Specific operating modes
        If Globals.enmOperatingMode <> Globals.OperatingMode.Normal Then
            ' Any mode other than Normal allows inbound connections whatever the Internet state.
            ' In Normal mode, InternetStateChange turns them on and off.
            If Globals.objTCPInbound IsNot Nothing Then Globals.objTCPInbound.EnableConnections(True)
        End If

    End Sub

    ''' <summary>
    ''' Background check of Internet reachability that does nothing unless blnCheckCMS is set. A
    ''' changed result is passed to InternetStateChange. The Finally block always releases the
    ''' guard, marks the check finished and clears the thread reference.
    ''' </summary>
    Private Sub CheckCMSThread()
        'Used to check the internet connection status
        If Not blnCheckCMS Then
            Globals.thrCheckCMS = Nothing
            Return
        End If

        ' CompareExchange sets intDoingCheck to 1 only if it was 0 and returns the old value. A
        ' non-zero result therefore means another check is already running.
        If System.Threading.Interlocked.CompareExchange(intDoingCheck, 1, 0) <> 0 Then
            Globals.thrCheckCMS = Nothing
            Return
        End If
        Try
            Dim blnOnline As Boolean = False

            Globals.DebugLog("CheckCMSThread starting")

            ' A no-Internet or simulated-outage setting forces the offline result without testing
            ' the network.
            If Globals.blnNoInternetAllowed Or Globals.blnSimulateInternetOutage Then
                blnOnline = False
                Globals.strLastFailedInternetSite = "(Simulate outage)"
            Else
                Globals.DebugLog("CheckCMSThread: Calling TestInternet")

                If Globals.FastInternetCheck(True) Then
                    blnOnline = True
                    Globals.strLastFailedInternetSite = ""
                Else
                    blnOnline = False
                    ' Records which site failed so InternetStateChange can include it in the log.
                    Globals.strLastFailedInternetSite = Globals.objWL2KInterop.LastFailedInternetSite()
                End If
            End If

            Globals.DebugLog("CheckCMSThread: Finished GetCMSHost -- InternetCheck = " & blnOnline.ToString)

            ' Only a change from the stored state is passed on, so steady online or offline
            ' results cause no logging or mode change.
            If blnOnline <> Globals.blnInternetAvailable Then
                InternetStateChange(blnOnline, "CheckCMSThread")
                Globals.blnFinishedInternetCheck = True
            End If
        Catch ex As Exception
            Globals.Exception("[CheckCMSThread] : " & ex.Message, False)
        Finally
            If Not Globals.blnFinishedInternetCheck Then Globals.DebugLog("Setting blnFinishedInternetCheck = True")
            Globals.blnFinishedInternetCheck = True
            Globals.DebugLog("CMSCheckThread finished")
            System.Threading.Interlocked.Exchange(intDoingCheck, 0)
            Globals.thrCheckCMS = Nothing
        End Try
    End Sub

    Public Sub EventInternetState(blnNetworkUp As Boolean)
        'This is set if a (remote) network event was detected
        If Globals.objWL2KInterop IsNot Nothing Then Globals.objWL2KInterop.ClearInternetCheckTime()
        Exit Sub
    End Sub

    ''' <summary>
    ''' Records a new Internet state reported by CheckCMSThread or a timer. It logs the change,
    ''' matches inbound TCP to the new state in Normal mode, stamps the outage time and turns off
    ''' Internet uploads when connectivity is lost. It ends by setting Globals.blnSetOperatingMode
    ''' rather than calling SetOperatingMode itself.
    ''' </summary>
    Public Sub InternetStateChange(blnInternetCheck As Boolean, strCalledFrom As String)

        'Set operating mode when Internet status changes
        'Invoked from timer or from CheckCMSThread
        Globals.DebugLog("CMSCheckThread: InternetAvailable = " & blnInternetCheck.ToString)
        ' The failing site is added to the log line only when going offline with a known failing
        ' site.
        If blnInternetCheck = True Or Globals.strLastFailedInternetSite = "" Then
            Globals.RoutingLog("Internet connectivity to a CMS = " & blnInternetCheck.ToString, False)
        Else
            Globals.RoutingLog("Internet connectivity to a CMS = " & blnInternetCheck.ToString & ".  Failing Internet site = " & Globals.strLastFailedInternetSite, False)
        End If

        'Allow or disallow inbound connections
        If Globals.enmOperatingMode = Globals.OperatingMode.Normal Then
            If Globals.objTCPInbound IsNot Nothing Then Globals.objTCPInbound.EnableConnections(blnInternetCheck)
        End If

        'At this moment, Internet access is not available
        If blnInternetCheck = False And Globals.blnInternetAvailable Then Globals.dttInternetOutageTime = DateTime.UtcNow

        ' The outage stamp above must run before this assignment because it reads the old value.
        ' Only a change from up to down records the UTC time, so a repeated down report keeps the
        ' original start of the outage.
        Globals.blnInternetAvailable = blnInternetCheck

        If Globals.blnFinishedInternetCheck = False Then Globals.DebugLog("Setting blnFinishedInternetCheck = True")
        Globals.blnFinishedInternetCheck = True

        'If Internet access is cut off, then disable uploads through Internet
        If Globals.blnInternetAvailable = False Then Globals.blnUploadThroughInternet = False

        Globals.blnSetOperatingMode = True

    End Sub

    Private Sub mnuRadioNetworkSettings_Click(sender As Object, e As EventArgs) Handles mnuRadioNetworkSettings.Click
        Dim dlgNetwork As DialogRadioNetworkSettings

        dlgNetwork = New DialogRadioNetworkSettings
        dlgNetwork.ShowDialog()
    End Sub

    Private Sub NetworkRoutingParametersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles btnNetworkRoutingParameters.Click
        Dim objDlgRoute As New RoutingParameters()
        objDlgRoute.ShowDialog()

    End Sub

    ''' <summary>
    ''' Opens a manual forwarding session unless one is already open. The selected channel is
    ''' cleared first, and afterwards the e-mail flag is reset.
    ''' </summary>
    Private Sub mnuManual_Click_1(sender As Object, e As EventArgs)
        'Manually begin a forwarding session
        If Globals.dlgHFForwarding IsNot Nothing Then Return
        Globals.RoutingLog("Start HF session due to manual request (button click)", False)
        Globals.strSelectedChannel = ""
        Globals.dlgHFForwarding = New HFSession(HFSession.HFSessionType.ManualForward)
        Globals.dlgHFForwarding.Show()
        blnSentForwardingEmail = False
    End Sub

    Private Sub mnuConnectionControl_Click(sender As Object, e As EventArgs) Handles mnuConnectionControl.Click
        Dim objConnControl As New DialogConnectionControl()

        objConnControl.ShowDialog()
    End Sub

    ''' <summary>
    ''' Starts a forwarding session of the type in enmSessionTypeNeeded unless one is already open.
    ''' Before opening it, it clears the pending indicator and the sound flag; afterwards it clears
    ''' the e-mail flag, so the next pending message alerts again.
    ''' </summary>
    Private Sub mnuBeginForwarding_Click(sender As Object, e As EventArgs) Handles mnuBeginForwarding.Click

        'Begin manual forwarding when ready
        If Globals.dlgHFForwarding IsNot Nothing Then Return
        ' Nothing in this method re-enables the menu item after the session starts.
        mnuBeginForwarding.Enabled = False
        lblForwardingNeeded.Text = ""
        lblForwardingNeeded.BackColor = Color.White
        ReportForwardingNeeded(lblForwardingNeeded.Text)

        ResetPendingNotification()

        Globals.strSelectedChannel = ""
        Globals.RoutingLog("Start HF session due to Begin Forwarding clicked", False)
        Globals.dlgHFForwarding = New HFSession(enmSessionTypeNeeded)
        Globals.dlgHFForwarding.Show()
        blnSentForwardingEmail = False
    End Sub

    ''' <summary>
    ''' Plays the configured pending-forwarding sound. The played flag is set first, so a setting of
    ''' (none) still counts as played. Names compare case-insensitively under Option Compare Text,
    ''' Stop maps to the Hand sound, and unknown names fall back to Beep.
    ''' </summary>
    Private Sub PlayForwardingNotification()
        blnPlayedForwardingNotificationSound = True
        If Globals.strForwardingPendingSound = "(none)" Then Return

        Dim objSound As System.Media.SystemSound

        Select Case Globals.strForwardingPendingSound
            Case "Asterisk"
                objSound = Media.SystemSounds.Asterisk
            Case "Beep"
                objSound = Media.SystemSounds.Beep
            Case "Exclamation"
                objSound = Media.SystemSounds.Exclamation
            Case "Stop"
                objSound = Media.SystemSounds.Hand
            Case "Question"
                objSound = Media.SystemSounds.Question
            Case Else
                objSound = Media.SystemSounds.Beep
        End Select

        My.Computer.Audio.PlaySystemSound(objSound)

    End Sub
    ''' <summary>
    ''' Sends one e-mail to the configured forwarding address about a message waiting for radio
    ''' forwarding. Nothing is sent if one was already sent since the last menu-started session, if
    ''' no address is configured, or if Internet is down.
    ''' </summary>
    Private Sub SendForwardingEmail()

        If blnSentForwardingEmail Or Globals.strForwardingEmail = "" Or Globals.blnInternetAvailable = False Then Return

        ' Allows at most one attempt per 60 minutes, timed from the previous attempt. The
        ' timestamp below is updated whether or not the send succeeds, so an attempt at minute 0
        ' that fails blocks the next one until minute 60.
        If (Date.UtcNow - dttLastForwardingEmail).TotalMinutes < 60 Then Return

        Dim strSubject As String
        Dim strBody As String
        Dim strResult As String

        strSubject = "//WL2K Message needs to be forwarded by " & Globals.strBaseCallsign
        strBody = "There is a pending message on the " & Globals.strBaseCallsign & " RMS that needs to be forwarded." & vbCrLf

        strResult = Globals.objWL2KInterop.SendEmailMessage(Globals.strBaseCallsign, Globals.strPassword, Globals.strBaseCallsign, Globals.strForwardingEmail, strSubject, strBody)

        dttLastForwardingEmail = Date.UtcNow

        ' An empty result means success. Only then is the sent flag set and the trace entry
        ' written, so a failed send can be retried once the throttle period has passed.
        If strResult = "" Then
            blnSentForwardingEmail = True
            Globals.objMessageTrace.TraceEvent("", "SentFwdEmail", "Sent forwarding e-mail to " & Globals.strForwardingEmail, "", "", "", "", "", 0, 0)
        End If
    End Sub
    Private Sub ResetPendingNotification()
        blnPlayedForwardingNotificationSound = False
    End Sub

    ''' <summary>
    ''' Flashes a form's title bar, taskbar button or both through the Win32 FlashWindowEx call and
    ''' returns its result. It returns False for a missing, disposed or handle-less form, or on any
    ''' exception.
    ''' </summary>
    Public Function FlashWindow(ByRef frm As Form, FlashTitleBar As Boolean, FlashTray As Boolean, FlashCount As Integer) As Boolean

        If frm Is Nothing Then Return False
        If frm.IsDisposed Then Return False
        If frm.Handle = IntPtr.Zero Then Return False

        Try

            Dim InputFW As FLASHWINFO = New FLASHWINFO

            InputFW.hwnd = frm.Handle
            If FlashTitleBar Then InputFW.dwFlags = InputFW.dwFlags Or FlashWindowFlags.FLASHW_CAPTION
            If FlashTray Then InputFW.dwFlags = InputFW.dwFlags Or FlashWindowFlags.FLASHW_TRAY
            ' uCount is the number of flashes. A FlashCount of 0 adds FLASHW_TIMERNOFG, which
            ' keeps the window flashing until it comes to the foreground.
            InputFW.uCount = CUInt(FlashCount)
            If FlashCount = 0 Then InputFW.dwFlags = InputFW.dwFlags Or FlashWindowFlags.FLASHW_TIMERNOFG
            ' Flash rate in milliseconds.
            InputFW.dwTimeout = 500
            ' FlashWindowEx requires cbSize to hold the marshalled size of the structure.
            InputFW.cbSize = CUInt(System.Runtime.InteropServices.Marshal.SizeOf(InputFW))

            Return FlashWindowEx(InputFW)

        Catch
            Return False
        End Try

    End Function
    ''' <summary>
    ''' All message views share one ViewMessages dialog. The view type is chosen only when that
    ''' dialog is created, so if it already exists with another view, it is shown unchanged.
    ''' </summary>
    Private Sub mnuViewMessagesWaitingToBeSent_Click(sender As Object, e As EventArgs) Handles mnuViewMessagesWaitingToBeSent.Click
        'Display list of messages (messages that need to be forwarded)

        If Globals.dlgViewMessages Is Nothing Then
            Globals.dlgViewMessages = New ViewMessages(Globals.ViewType.MessagesWaitingToBeSent)
        End If
        ' A minimized dialog is restored before it is shown and brought to the front.
        If Globals.dlgViewMessages.WindowState = FormWindowState.Minimized Then
            Globals.dlgViewMessages.WindowState = FormWindowState.Normal
        End If
        Globals.dlgViewMessages.Show()
        Globals.dlgViewMessages.BringToFront()
    End Sub

    Private Sub mnuMessagesWaitingForLocalPickup_Click(sender As Object, e As EventArgs) Handles mnuMessagesWaitingForLocalPickup.Click
        'Display list of messages (messages waiting for local pickup)

        If Globals.dlgViewMessages Is Nothing Then
            Globals.dlgViewMessages = New ViewMessages(Globals.ViewType.MessagesWaitingToBePickedUp)
        End If
        If Globals.dlgViewMessages.WindowState = FormWindowState.Minimized Then
            Globals.dlgViewMessages.WindowState = FormWindowState.Normal
        End If
        Globals.dlgViewMessages.Show()
        Globals.dlgViewMessages.BringToFront()
    End Sub

    Private Sub mnuViewMessagesForwardedViaHF_Click(sender As Object, e As EventArgs) Handles mnuViewMessagesForwardedViaHF.Click

        If Globals.dlgViewMessages Is Nothing Then
            Globals.dlgViewMessages = New ViewMessages(Globals.ViewType.MessagesForwardedViaHF)
        End If
        If Globals.dlgViewMessages.WindowState = FormWindowState.Minimized Then
            Globals.dlgViewMessages.WindowState = FormWindowState.Normal
        End If
        Globals.dlgViewMessages.Show()
        Globals.dlgViewMessages.BringToFront()
    End Sub

    ''' <summary>
    ''' ViewRMSstatus and SimulateRoute open modelessly with Show, so several can be open at once.
    ''' The other dialogs here use ShowDialog and block the main window.
    ''' </summary>
    Private Sub mnuRMSStatus_Click(sender As Object, e As EventArgs) Handles mnuRMSStatus.Click
        Dim objRMSStatus As New ViewRMSstatus()
        objRMSStatus.Show()
    End Sub

    Private Sub mnuSimulateRoute_Click(sender As Object, e As EventArgs) Handles mnuSimulateRoute.Click
        Dim objUpload As New SimulateRoute()

        objUpload.Show()
    End Sub

    Private Sub mnuAutoForwardToCMS_Click(sender As Object, e As EventArgs) Handles mnuAutoForwardToCMS.Click
        Dim dlgSendAuto As New DialogAutoForwardToCMS

        dlgSendAuto.ShowDialog()
    End Sub

    ''' <summary>
    ''' Returns True when a forwarding dialog exists or HFconnectionsActive reports active
    ''' connections.
    ''' </summary>
    Public Function HFSessionActive() As Boolean
        'A HF connection or session is active (can't send emails in these cases)

        If Not Globals.dlgHFForwarding Is Nothing Or HFconnectionsActive() Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Reports active HF connections. Because it reads lstConnectedCalls, a call from another
    ''' thread is marshalled onto the UI thread.
    ''' </summary>
    Public Function HFconnectionsActive() As Boolean
        'We used to check the list of HF connections, but the latest method is to directly increment/decrement a shared integer
        If Me.IsDisposed Then Return False
        If Not Me.IsHandleCreated Then Return False
        If Me.InvokeRequired Then
            Dim blnResult As Boolean = False
            ' Invoke blocks until the recursive call has finished on the UI thread, where
            ' InvokeRequired is False.
            Me.Invoke(New MethodInvoker(Sub() blnResult = HFconnectionsActive()))
            Return blnResult
        Else
            ' Caller can safely use Me as the Control directly

            If lstConnectedCalls.Items.Count = 0 Then 'New version also uses this list
                Return False
            Else
                ' With blnFlagHFcalls set, the shared connection counter decides the result;
                ' otherwise a non-empty list alone counts as active.
                If Globals.blnFlagHFcalls Then
                    If Globals.intHFconnections > 0 Then Return True
                Else
                    If lstConnectedCalls.Items.Count > 0 Then Return True
                End If

                Return False
            End If
        End If

    End Function

    Private Sub mnuRadioReports_Click(sender As Object, e As EventArgs) Handles mnuRadioReports.Click
        Dim objDlgRemoteHybrid As New DialogRemoteHybrid()
        objDlgRemoteHybrid.ShowDialog()
    End Sub

    Private Sub mnuCoLocatedRMS_Click(sender As Object, e As EventArgs) Handles mnuCoLocatedRMS.Click
        Dim dlgPropagation As New DialogCoLocatedRMS()
        dlgPropagation.ShowDialog()

    End Sub

    Private Sub mnuPropagationOverride_Click(sender As Object, e As EventArgs) Handles mnuPropagationOverride.Click
        Dim objPropagation As New DialogPropagationMatrix()

        objPropagation.ShowDialog()
    End Sub

    Private Sub mnuSMTPPop_Click(sender As Object, e As EventArgs) Handles mnuSMTPPop.Click
        Dim objDlgSmtp As New DialogSmtpPopSettings()
        objDlgSmtp.ShowDialog()
    End Sub

    Private Sub mnuMasterStationControl_Click(sender As Object, e As EventArgs)
        Dim objMasterStation As New DialogMasterRMS()
        objMasterStation.ShowDialog()
    End Sub

    Private Sub mnuUsageStatistics_Click(sender As Object, e As EventArgs) Handles mnuUsageStatistics.Click
        Dim dlgStats As New ViewUsageStats()

        dlgStats.ShowDialog()
    End Sub

    Private Sub mnuFrequencyRestrictions_Click(sender As Object, e As EventArgs) Handles mnuFrequencyRestrictions.Click
        Dim objDialog As New DialogFrequencyRanges()
        objDialog.ShowDialog()
    End Sub

    Private Sub mnuPoSync_Click(sender As Object, e As EventArgs) Handles mnuPoSync.Click
        Dim objPoSync As New DialogPostOficeSync()

        objPoSync.ShowDialog()
    End Sub

    ''' <summary>
    ''' Lets the operator pick a PoSync log from the logs directory and opens it with its associated
    ''' program. Several files can be selected, and each is opened.
    ''' </summary>
    Private Sub mnuSyncLogs_Click(sender As Object, e As EventArgs) Handles mnuSyncLogs.Click
        Try

            Dim openFile As New OpenFileDialog
            openFile.Title = "Select a Log File to View..."
            openFile.InitialDirectory = Globals.strLogsDirectory
            openFile.Filter = "Log File(*.log)|PoSync*.log"
            openFile.RestoreDirectory = True
            openFile.Multiselect = True
            If openFile.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                ' A failure to launch the file is reported in its own message box, apart from the
                ' outer handler.
                Try
                    For Each strFile As String In openFile.FileNames
                        Process.Start(strFile)
                    Next
                Catch
                    MsgBox(Err.Description, MsgBoxStyle.Information)

                End Try
            End If

        Catch
            MsgBox("[Main.mnuView_Click] " & Err.Description)
        End Try


    End Sub

    Private Sub mnuHybridRMSInfo_Click(sender As Object, e As EventArgs) Handles mnuHybridRMSInfo.Click
        Dim dlgHybrid As New ViewHybridRMSStatus()

        dlgHybrid.ShowDialog()
    End Sub

    Private Sub mnuLocalUsersControl_Click(sender As Object, e As EventArgs) Handles mnuLocalUsersControl.Click
        Dim dlgLocalUsers As New DialogLocalUsers()

        dlgLocalUsers.ShowDialog()
    End Sub

    ''' <summary>
    ''' Deletes every message record from the local database, but only after a Yes answer. A wait
    ''' cursor is shown during the delete.
    ''' </summary>
    Private Sub mnuDbDeleteAllMessages_Click(sender As Object, e As EventArgs) Handles mnuDbDeleteAllMessages.Click
        If MsgBox("Delete ALL message information from database?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Return

        Cursor = Cursors.WaitCursor
        Globals.objLocalDatabase.DeleteAllMessages()
        Cursor = Cursors.Default

        MsgBox("All message entries have been deleted.")
    End Sub

End Class
