' Implements the main form's authorization, version reporting, Internet-state tracking, forwarding
' notification and menu handling. CheckAuthorization runs a fixed chain: properties dialog, local
' key, stored authorization, then up to three CMS validations through CheckAuthorizationCMS.
' Version records are posted on a background thread, and callers use blnReportingVersion to know
' when posting has ended. CheckCMSThread and InternetStateChange keep blnInternetAvailable
' current, gate inbound TCP connections and set blnSetOperatingMode so that SetOperatingMode runs
' later. Option Compare Text makes every string comparison here case-insensitive, so a sound
' setting of "beep" matches "Beep".
Option Compare Text
Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Mail
Imports SysLogLib
Imports System.ComponentModel
Imports Ionic.Zip

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Win32 call used only by FlashWindow, which fills the FLASHWINFO structure and sets its size
    ''' before the call.
    ''' </summary>
    Private Declare Function FlashWindowEx Lib "User32" (ByVal fwInfo As FLASHWINFO) As Boolean

    ''' <summary>
    ''' Returns 1 when the station may run, -1 when properties are missing or no validation was
    ''' possible, 0 when CMS rejected the callsign or password, and -2 when CMS reported -2 or was
    ''' unreachable with no stored authorization. Each check runs only if every earlier one failed
    ''' to grant access.
    ''' </summary>
    Private Function CheckAuthorization() As Integer
        Dim strReason As String
        Dim intCheckAuth As Integer = -1
        Dim intLocalAuth As Integer

        If enmOperatingMode = OperatingMode.PostOffice Then Return 1 'Bypass registration requirement

        ' Keeps showing the properties dialog until IsValidProperties returns an empty string.
        ' Cancelling ends the loop with -1 only if the properties are still invalid, and pressing
        ' OK on invalid properties shows the dialog again.
        While IsValidProperties() <> ""
            If SiteProperties.ShowDialog() <> DialogResult.OK Then
                If IsValidProperties() <> "" Then
                    Me.Text = strAppName & "- " & Application.ProductVersion
                    Return -1  'No properties
                End If
            End If
        End While

        ' A result of 1 grants access at once. After -1 the user may correct the key in the
        ' properties dialog, but the key is not re-checked here, and control falls through to the
        ' stored and CMS checks. Any other value also falls through.
        intLocalAuth = CheckLocalAuthorization(strBaseCallsign)
        Select Case intLocalAuth
            Case 1  'Local, valid authentication indicating paid version
                mnuMasterStationControl.Visible = blnAllowMasterRMS
                mnuMasterStationControl.Enabled = blnAllowMasterRMS
                Return 1  'Not demo mode
            Case -1
                MsgBox("Your registration key is incorrect for this call sign.", MsgBoxStyle.Critical, MsgBoxStyle.OkOnly)
                If SiteProperties.ShowDialog <> DialogResult.OK Then
                    Me.Text = strAppName & "- " & Application.ProductVersion
                    Return -1  'No properties
                End If
        End Select

        If CheckStoredAuthorization(strBaseCallsign) Then
            Return 1
        End If

        ' With no Internet the only remaining route is stored authorization. The CMS loop below is
        ' never reached.
        If InternetAvailable(10) = False Then
            If CheckStoredAuthorization(strBaseCallsign) Then
                Return 1 'Not demo mode
            Else
                Exception("Account not validated by CMS, and Internet is not available", False)
                MsgBox("An Internet connection is not available to validate your registration, and you have not entered an off-line registration key.", MsgBoxStyle.Critical, MsgBoxStyle.OkOnly)
                Return -1  'Fail
            End If
        End If

        Dim blnRetriedAuthentication As Boolean

        ' A result of -3 (no connection) is retried with blnRetriedAuthentication set to True. For
        ' example, -3 then 1 stops after two attempts with 1. Three -3 results leave intCheckAuth
        ' at -3, which drops to the stored-authorization check below.
        For intAttemptsNo As Integer = 1 To 3
            intCheckAuth = CheckAuthorizationCMS(blnRetriedAuthentication, strReason)
            If intCheckAuth <> -3 Then Exit For
            blnRetriedAuthentication = True
        Next

        If intCheckAuth <> 1 Then
            RoutingLog("CheckAuthorizationCMS = " & intCheckAuth.ToString, False)
        End If

        Select Case intCheckAuth
            Case -2
                Exception("Unable to authenticate account with CMS (" & intCheckAuth.ToString & ")", False)
                MsgBox(strReason, MsgBoxStyle.Critical)
                Return intCheckAuth

            Case -1
                Exception("Unable to authenticate account with CMS (-1)", False)
                MsgBox(strReason, MsgBoxStyle.Critical)
                Return -1

            Case 0
                Exception("CMS reported callsign or password is incorrect", False)
                MsgBox(strReason, MsgBoxStyle.Critical)
                Return 0

            Case 1
                Return 1  'Not demo mode
            Case -3
                'No connection to CMS server
        End Select

        ' Reached only after CMS could not be contacted, so a previously stored authorization
        ' still lets the station run.
        If CheckStoredAuthorization(strBaseCallsign) Then
            Return 1
        Else
            Exception("Internet access is not available, and your callsign has not been previously authenticated.", False)
            MsgBox("Internet access is not available, and your callsign has not been previously authenticated.", MsgBoxStyle.Critical)
            Return -2
        End If
    End Function

    ''' <summary>
    ''' Returns 1 when authenticated, 0 when CMS rejects the callsign, password or gateway
    ''' privilege, -3 when the Internet is unavailable, and -1 on an unexpected error. strError
    ''' carries the message shown by CheckAuthorization. strStep records how far the method got, so
    ''' the error text names the step that failed.
    ''' </summary>
    Private Function CheckAuthorizationCMS(blnSkipCMS As Boolean, ByRef strError As String) As Integer
        Dim strStep As String = "starting"
        Dim blnAuthenticated As Boolean = False

        strError = ""

        ' Post office units skip CMS validation unless post office passwords are enabled.
        If enmOperatingMode = OperatingMode.PostOffice And Not blnPostOfficePasswords Then Return 1 'Bypass registration requirement for PostOffice RMS units

        Dim enmValidationCode As WinlinkInterop.Enumerations.AccountValidationCodes

        strStep = "Check Internet"

        If InternetAvailable(15) = False Then
            Return -3 'no connection to CMS server
        End If

        Try
            strStep = "Try CMS authentication"

            ' The base callsign is passed both as the account and as the logon callsign.
            ' Validation codes not listed below continue to the gateway check.
            enmValidationCode = objWL2KInterop.ValidateWinlinkLogon(strBaseCallsign, strBaseCallsign, strPassword)

            Select Case enmValidationCode
                Case WinlinkInterop.Enumerations.AccountValidationCodes.CallsignNotRegistered
                    strError = "The callsign " & strBaseCallsign & " has not been registered with the Winlink system."
                    Return 0
                Case WinlinkInterop.Enumerations.AccountValidationCodes.CallsignLockedOut
                    strError = "The callsign " & strBaseCallsign & " has been locked out by the Winlink system administrator."
                    Return 0
                Case WinlinkInterop.Enumerations.AccountValidationCodes.PasswordError
                    strError = "The specified password is incorrect for this callsign."
                    Return 0
            End Select

            strStep = "Check gateway access privilege"

            ' Gateway access is required only outside post office mode.
            If Not enmOperatingMode = OperatingMode.PostOffice Then
                If objWL2KInterop.CheckGatewayAccess(strBaseCallsign, False).GatewayAccess = False Then
                    strError = "Callsign does not have gateway access privilege"
                    Return 0
                End If
            End If

            ' Set before the hash and privileges are written, so an exception in those later steps
            ' still returns 1 from the Catch block.
            blnAuthenticated = True

            strStep = "Update registry hash"

            ' Stores a hash of the callsign plus a fixed suffix under Properties/Auth Check in the
            ' INI file.
            objINIFile.WriteString("Properties", "Auth Check", GenerateHash(strBaseCallsign & " RMS Relay"))

            strStep = "Get registry privileges"

            Dim classPrivileges As classRegistryPrivileges = GetRegistryPrivileges()

            ' When no privileges are stored yet, a record is built from the current global
            ' settings. The callsign and authenticated flag are then set on either record before
            ' it is stored.
            If classPrivileges Is Nothing Then
                classPrivileges = New Globals.classRegistryPrivileges
                classPrivileges.strCallsign = strBaseCallsign
                classPrivileges.blnAutoForward = True
                classPrivileges.blnAllowCMS = Not blnNoInternetAllowed
                classPrivileges.blnManualForward = blnAllowManualForward
                classPrivileges.blnAutoForward = blnAllowAutoForward
                classPrivileges.blnMasterRMS = blnAllowMasterRMS
                classPrivileges.blnSecondaryRMS = blnIsSecondaryRMS
                classPrivileges.blnMARSOnly = blnMARSonly
            End If

            classPrivileges.strCallsign = strBaseCallsign
            classPrivileges.blnAuthenticated = True

            strStep = "Store registry privileges"

            StoreRegistryPrivileges(classPrivileges)

            Return 1
        Catch ex As Exception
            ' An exception after a successful logon and gateway check is treated as a warning, not
            ' a failure.
            If blnAuthenticated Then Return 1 'on warning

            If CheckStoredAuthorization(strBaseCallsign) Then 'Already authenticated
                Return 1
            End If

            strError = "Your callsign could not be authenticated (" & strStep & ") " & Err.Description
            Return -1

        End Try

    End Function

    ''' <summary>
    ''' Runs on thrUpload. A non-Nothing objCMSUpload means an upload is already running, so this
    ''' pass does nothing. thrUpload is cleared in both cases so a new upload thread can be started.
    ''' </summary>
    Private Sub UploadMessagesToCMSThread()
        If objCMSUpload Is Nothing Then

            objCMSUpload = New CMSUpload

            objCMSUpload.UploadMessagesToCMS()

            objCMSUpload = Nothing

        End If

        thrUpload = Nothing
    End Sub

    ''' <summary>
    ''' Starts the version-posting thread and blocks the caller until posting finishes or
    ''' intMaxWaitSeconds pass. With the default of 5, the wait is at most about 5 seconds of 200 ms
    ''' polls plus the extra second. Any error starting the thread is swallowed.
    ''' </summary>
    Public Sub ReportVersionWait(ByVal blnReportClosing As Boolean, Optional ByVal intMaxWaitSeconds As Integer = 5)
        Dim dttRVstart As DateTime

        If FastInternetCheck(True) = True Or UseSQLdatabase() Then

            ' Set before the thread starts so the wait loop cannot see False before the thread has
            ' begun.
            blnReportingVersion = True

            Try
                thrPostVersion = New Threading.Thread(AddressOf PostVersionRecordThread)
                thrPostVersion.Start(blnReportClosing)

                dttRVstart = Now

                Do Until blnReportingVersion = False Or Now.Subtract(dttRVstart).TotalSeconds >= intMaxWaitSeconds
                    Thread.Sleep(200)
                Loop

                Thread.Sleep(1000)  'Give another second to make sure a password error gets posted
            Catch

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Non-blocking form of ReportVersionWait. It always reports as not closing.
    ''' </summary>
    Public Sub BeginReportingVersion()
        If InternetAvailable(15) Or UseSQLdatabase() Then
            blnReportingVersion = True

            thrPostVersion = New Threading.Thread(AddressOf PostVersionRecordThread)
            thrPostVersion.Start(False)
        End If
    End Sub
    ''' <summary>
    ''' Thread entry point. Thread.Start passes the closing flag as an Object, so it is converted
    ''' back here.
    ''' </summary>
    Private Sub PostVersionRecordThread(ByVal objReportClosing As Object)
        Dim blnReportClosing As Boolean = CBool(objReportClosing)

        blnPostVersionRecord = False

        ' PostVersionRecord clears this flag on every exit path, which ends the wait loop in
        ' ReportVersionWait.
        blnReportingVersion = True  'Set in case exception occurs

        PostVersionRecord(blnReportClosing)

        ' On a successful post ReportStatistics has already run inside PostVersionRecord, so it
        ' runs a second time here before the stats are written.
        objUsageStats.ReportStatistics()
        objUsageStats.WriteStats()

        thrPostVersion = Nothing

    End Sub

    ''' <summary>
    ''' Registers the relay with objRouting, posts the version record through the Winlink interop
    ''' and publishes it over MQTT. Each target has its own condition. blnReportingVersion is
    ''' cleared at the end whether or not an exception occurred.
    ''' </summary>
    Private Sub PostVersionRecord(Optional ByVal blnReportClosing As Boolean = False)

        ' The SQL database path can still register the relay when the Internet is down.
        If InternetAvailable(15) = False And UseSQLdatabase() = False Then
            blnReportingVersion = False
            Exit Sub
        End If

        Try
            Dim strRmsOptions As String = GetRmsRelayOptions(blnReportClosing)

            If Not objRouting Is Nothing And (blnSendToCMS Or UseSQLdatabase()) Then
                objRouting.RegisterRMSRelay(strSiteCallsign, strPassword, Application.ProductVersion, strRmsOptions, strServiceCodes, strGridSquare)
            End If

            ' The Internet is tested again because the earlier check also passes when only the SQL
            ' database is in use.
            If InternetAvailable(15) Then
                Dim strErr As String = objWL2KInterop.PostVersionRecord(strSiteCallsign, Application.ProductName, Application.ProductVersion, strRmsOptions)

                If strErr = "" Then
                    RoutingLog("Successfully posted RMS Relay version for " & strSiteCallsign & ": " & Application.ProductVersion & "  " & strRmsOptions, False)
                Else
                    RoutingLog("Error reporting RMS Relay version: " & strErr, False)
                End If
            End If

            ' The MQTT report is skipped when reporting that the program is closing.
            If Not blnReportClosing Then
                ReportVersionMQTT(Application.ProductName, Application.ProductVersion, strRmsOptions)
            End If

            ' Set whenever no exception occurs, even if PostVersionRecord returned an error
            ' string.
            blnReportedVersion = True

            objUsageStats.ReportStatistics()

        Catch
            Exception("[PostVersionRecord] exception: " & Err.Description, False)
        End Try

        blnReportingVersion = False

    End Sub

    Private Sub mnuSetOperatingMode_Click(sender As Object, e As EventArgs) Handles mnuSetOperatingMode.Click
        Dim dlgAuto As DialogAutoForward

        dlgAuto = New DialogAutoForward
        dlgAuto.ShowDialog()
    End Sub
    ''' <summary>
    ''' Applies the current operating mode and Internet state to uploads, inbound connections and
    ''' menus. LocalStore and PostOffice only clear the status display and skip the Internet branch.
    ''' </summary>
    Public Sub SetOperatingMode()
        If enmOperatingMode = OperatingMode.LocalStore Or enmOperatingMode = OperatingMode.PostOffice Then
            queStatusDisplay.Enqueue(" ")
        ElseIf InternetAvailable(0) = True Then
            ' Upload through the Internet is switched on only on a change from off to on. The tick
            ' count and a CMS check time of 999 make the next upload and CMS check happen soon.
            If blnUploadThroughInternet = False Then
                blnUploadThroughInternet = True
                intUploadTicks = 10 '2 seconds
                intCMSCheckTime = 999  'Force a CMS check
            End If

            If Not objTCPInbound Is Nothing Then objTCPInbound.EnableConnections(True)
        End If

        ' Radio-network and HF routing features are disabled in PostOffice and LocalStore modes
        ' and enabled in every other mode.
        If enmOperatingMode = OperatingMode.PostOffice Or enmOperatingMode = OperatingMode.LocalStore Then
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


        ' Outside Normal mode inbound connections are enabled whatever the Internet state. In
        ' Normal mode InternetStateChange enables or disables them to match connectivity.
        If enmOperatingMode <> OperatingMode.Normal Then
            If Not objTCPInbound Is Nothing Then objTCPInbound.EnableConnections(True)  'Allow all incoming internet connections
        End If

    End Sub
    ''' <summary>
    ''' Background check of CMS reachability. The static blnStartedCheck persists across calls and
    ''' makes a second call return at once while a check is running. blnFinishedInternetCheck is set
    ''' True whatever the result, so code waiting for a first check can continue.
    ''' </summary>
    Private Sub CheckCMSThread()
        Static blnStartedCheck As Boolean
        Dim blnAvailable As Boolean

        If blnCheckCMS = False Then
            thrCheckCMS = Nothing
            Exit Sub
        End If

        blnAvailable = False  'reset on each pass

        ' The early exits only clear thrCheckCMS and leave the running check's guard in place.
        If blnStartedCheck Then
            thrCheckCMS = Nothing
            Exit Sub
        End If

        blnStartedCheck = True

        Try
            DebugLog("CheckCMSThread starting")

            If blnNoInternetAllowed Or blnSimulateInternetOutage Then
                blnAvailable = False        '(note: use blnSimulateInternetOutage for testing in the field)
                strLastFailedInternetSite = "(Simulate outage)"
            Else
                DebugLog("CheckCMSThread: Calling TestInternet")

                If FastInternetCheck(True) Then
                    blnAvailable = True
                    strLastFailedInternetSite = ""
                Else
                    'Couldn't access the Winlink server.  Problem either with the Internet (DNS for example), or Winlink is down
                    blnAvailable = False
                    strLastFailedInternetSite = objWL2KInterop.LastFailedInternetSite()
                End If
            End If

            DebugLog("CheckCMSThread: Finished GetCMSHost -- InternetCheck = " & blnAvailable.ToString)

            ' InternetStateChange is called only when the result differs from the stored state, so
            ' unchanged results produce no log entry.
            If blnAvailable <> blnInternetAvailable Then  'The Internet state has changed
                InternetStateChange(blnAvailable, "CheckCMSThread")
                blnFinishedInternetCheck = True
            End If

        Catch ex As Exception
            Exception("[CheckCMSThread] : " & ex.Message, False)
        End Try

        If blnFinishedInternetCheck = False Then DebugLog("Setting blnFinishedInternetCheck = True")
        blnFinishedInternetCheck = True

        DebugLog("CMSCheckThread finished")

        ' Cleared last so that the next call can start a new check.
        blnStartedCheck = False
        thrCheckCMS = Nothing
    End Sub

    ''' <summary>
    ''' Calls ClearInternetCheckTime on the interop whenever one exists, whatever the value of
    ''' blnNetworkUp.
    ''' </summary>
    Public Sub EventInternetState(ByVal blnNetworkUp As Boolean)
        If Not objWL2KInterop Is Nothing Then
            objWL2KInterop.ClearInternetCheckTime()
        End If
    End Sub

    ''' <summary>
    ''' Records a new Internet state and logs it. The failing site appears in the log only when the
    ''' Internet is down and a site is known.
    ''' </summary>
    Public Sub InternetStateChange(ByVal blnInternetCheck As Boolean, ByVal strCalledFrom As String)

        DebugLog("CMSCheckThread: InternetAvailable = " & blnInternetCheck.ToString)

        If blnInternetCheck Or (strLastFailedInternetSite = "") Then
            RoutingLog("Internet connectivity to a CMS = " & blnInternetCheck.ToString, False)
        Else
            RoutingLog("Internet connectivity to a CMS = " & blnInternetCheck.ToString & ".  Failing Internet site = " & strLastFailedInternetSite, False)
        End If
        ' In Normal mode inbound connections follow connectivity. Other modes leave them as
        ' SetOperatingMode set them.
        If enmOperatingMode = OperatingMode.Normal Then
            If Not objTCPInbound Is Nothing Then objTCPInbound.EnableConnections(blnInternetCheck)  'Enable or disable incoming internet connections
        End If

        ' Compared before blnInternetAvailable is updated, so the outage time is stamped only on a
        ' change from up to down and marks the start of the current outage.
        If blnInternetCheck = False And blnInternetAvailable = True Then
            dttInternetOutageTime = Date.UtcNow
        End If

        blnInternetAvailable = blnInternetCheck
        If blnFinishedInternetCheck = False Then DebugLog("Setting blnFinishedInternetCheck = True")

        blnFinishedInternetCheck = True
        ' Losing the Internet stops uploads through it. SetOperatingMode turns them back on once
        ' the Internet is available again.
        If blnInternetAvailable = False Then blnUploadThroughInternet = False

        blnSetOperatingMode = True  'Signal to CheckQueues Sub to update the operating mode

    End Sub

    Private Sub mnuRadioNetworkSettings_Click(sender As Object, e As EventArgs) Handles mnuRadioNetworkSettings.Click
        Dim dlg As DialogRadioNetworkSettings

        dlg = New DialogRadioNetworkSettings
        dlg.ShowDialog()
    End Sub

    Private Sub NetworkRoutingParametersToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles btnNetworkRoutingParameters.Click
        Dim dlgRouteParams As RoutingParameters

        dlgRouteParams = New RoutingParameters
        dlgRouteParams.ShowDialog()
    End Sub

    ''' <summary>
    ''' Starts a manual HF forwarding session only if none is open. Clearing blnSentForwardingEmail
    ''' lets SendForwardingEmail send again for a later pending message.
    ''' </summary>
    Private Sub mnuManual_Click_1(sender As Object, e As EventArgs)
        If dlgHFForwarding Is Nothing Then
            RoutingLog("Start HF session due to manual request (button click)", False)
            strSelectedChannel = ""
            dlgHFForwarding = New HFSession(HFSession.HFSessionType.ManualForward)
            dlgHFForwarding.Show()
            blnSentForwardingEmail = False
        End If
    End Sub

    Private Sub mnuConnectionControl_Click(sender As Object, e As EventArgs) Handles mnuConnectionControl.Click
        Dim dlg As DialogConnectionControl
        dlg = New DialogConnectionControl

        dlg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Clears the forwarding-needed indicator and its report, resets the notification sound, then
    ''' opens a session of the type held in enmSessionTypeNeeded. Nothing happens if a session
    ''' window already exists.
    ''' </summary>
    Private Sub mnuBeginForwarding_Click(sender As Object, e As EventArgs) Handles mnuBeginForwarding.Click
        If dlgHFForwarding Is Nothing Then
            mnuBeginForwarding.Enabled = False
            lblForwardingNeeded.Text = ""
            lblForwardingNeeded.BackColor = Color.White
            ReportForwardingNeeded(lblForwardingNeeded.Text)
            ResetPendingNotification()
            strSelectedChannel = ""
            RoutingLog("Start HF session due to Begin Forwarding clicked", False)
            dlgHFForwarding = New HFSession(enmSessionTypeNeeded)
            dlgHFForwarding.Show()
            blnSentForwardingEmail = False
        End If
    End Sub

    ''' <summary>
    ''' The played flag is set before the "(none)" test, so a disabled sound still counts as played
    ''' until ResetPendingNotification clears it. The setting "Stop" maps to the Hand system sound,
    ''' and any unknown name plays Beep.
    ''' </summary>
    Private Sub PlayForwardingNotification()
        Dim sndAlert As System.Media.SystemSound

        blnPlayedForwardingNotificationSound = True

        If strForwardingPendingSound <> "(none)" Then
            Select Case strForwardingPendingSound
                Case "Asterisk"
                    sndAlert = System.Media.SystemSounds.Asterisk
                Case "Beep"
                    sndAlert = System.Media.SystemSounds.Beep
                Case "Exclamation"
                    sndAlert = System.Media.SystemSounds.Exclamation
                Case "Stop"
                    sndAlert = System.Media.SystemSounds.Hand
                Case "Question"
                    sndAlert = System.Media.SystemSounds.Question
                Case Else
                    sndAlert = System.Media.SystemSounds.Beep
            End Select

            My.Computer.Audio.PlaySystemSound(sndAlert)
        End If
    End Sub

    ''' <summary>
    ''' Sends at most one forwarding e-mail until blnSentForwardingEmail is reset by starting a
    ''' session, and never more than one attempt per 60 minutes.
    ''' </summary>
    Private Sub SendForwardingEmail()
        Dim strErr As String
        Dim strSubject As String
        Dim strBody As String
        If blnSentForwardingEmail Or strForwardingEmail = "" Or blnInternetAvailable = False Then Exit Sub

        ' The last-attempt time is updated even when sending fails. For example, a failed attempt
        ' 45 minutes ago makes this exit, and the next attempt can happen at the 60-minute mark.
        If (Date.UtcNow - dttLastForwardingEmail).TotalMinutes < 60 Then Exit Sub

        strSubject = "//WL2K Message needs to be forwarded by " & strBaseCallsign
        strBody = "There is a pending message on the " & strBaseCallsign & " RMS that needs to be forwarded." & vbCrLf

        strErr = objWL2KInterop.SendEmailMessage(strBaseCallsign, strPassword, strBaseCallsign, strForwardingEmail, strSubject, strBody)
        dttLastForwardingEmail = Date.UtcNow

        If strErr = "" Then
            blnSentForwardingEmail = True
            objMessageTrace.RecordEntry("", "SentFwdEmail", "Sent forwarding e-mail to " & strForwardingEmail, "", "", "", "", "", 0, 0)
        End If

    End Sub

    Private Sub ResetPendingNotification()

        blnPlayedForwardingNotificationSound = False

    End Sub

    ''' <summary>
    ''' Flashes the form's title bar and/or taskbar button FlashCount times, or until the window
    ''' comes to the foreground when FlashCount is 0. Returns False for a missing, disposed or
    ''' handle-less form, or on any exception. Otherwise it returns the Win32 result.
    ''' </summary>
    Public Function FlashWindow(ByRef frm As Form, FlashTitleBar As Boolean, FlashTray As Boolean, FlashCount As Integer) As Boolean
        If frm Is Nothing Then Return False
        If frm.IsDisposed Then Return False
        If frm.Handle = IntPtr.Zero Then Return False

        Try
            Dim fw As FLASHWINFO = New FLASHWINFO()
            fw.hwnd = frm.Handle

            If FlashTitleBar Then fw.dwFlags = fw.dwFlags Or FlashWindowFlags.FLASHW_CAPTION
            If FlashTray Then fw.dwFlags = fw.dwFlags Or FlashWindowFlags.FLASHW_TRAY
            fw.uCount = FlashCount

            If FlashCount = 0 Then
                fw.dwFlags = fw.dwFlags Or FlashWindowFlags.FLASHW_TIMERNOFG
            End If
            fw.dwTimeout = 0


            ' Overrides the 0 set above, so every flash uses a 500 ms interval.
            fw.dwTimeout = 500


            fw.cbSize = 20
            ' Replaces the fixed 20 with the marshalled size of the structure.
            fw.cbSize = Runtime.InteropServices.Marshal.SizeOf(fw)
            Return FlashWindowEx(fw)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The three message-view handlers share one dlgViewMessages window. The view type passed here
    ''' applies only when the window is first created. An existing window is restored and shown with
    ''' whatever view it already has.
    ''' </summary>
    Private Sub mnuViewMessagesWaitingToBeSent_Click(sender As Object, e As EventArgs) Handles mnuViewMessagesWaitingToBeSent.Click
        If dlgViewMessages Is Nothing Then
            dlgViewMessages = New ViewMessages(ViewType.MessagesWaitingToBeSent)
        End If

        If dlgViewMessages.WindowState = FormWindowState.Minimized Then
            dlgViewMessages.WindowState = FormWindowState.Normal
        End If

        dlgViewMessages.Show()
        dlgViewMessages.BringToFront()
    End Sub

    Private Sub mnuMessagesWaitingForLocalPickup_Click(sender As Object, e As EventArgs) Handles mnuMessagesWaitingForLocalPickup.Click
        If dlgViewMessages Is Nothing Then
            dlgViewMessages = New ViewMessages(ViewType.MessagesWaitingToBePickedUp)
        End If

        If dlgViewMessages.WindowState = FormWindowState.Minimized Then
            dlgViewMessages.WindowState = FormWindowState.Normal
        End If

        dlgViewMessages.Show()
        dlgViewMessages.BringToFront()
    End Sub

    Private Sub mnuViewMessagesForwardedViaHF_Click(sender As Object, e As EventArgs) Handles mnuViewMessagesForwardedViaHF.Click
        If dlgViewMessages Is Nothing Then
            dlgViewMessages = New ViewMessages(ViewType.MessagesForwardedViaHF)
        End If

        If dlgViewMessages.WindowState = FormWindowState.Minimized Then
            dlgViewMessages.WindowState = FormWindowState.Normal
        End If

        dlgViewMessages.Show()
        dlgViewMessages.BringToFront()

    End Sub
    Private Sub mnuRMSStatus_Click(sender As Object, e As EventArgs) Handles mnuRMSStatus.Click
        Dim dlgRMSstatus As ViewRMSstatus

        dlgRMSstatus = New ViewRMSstatus
        dlgRMSstatus.Show()
    End Sub

    Private Sub mnuSimulateRoute_Click(sender As Object, e As EventArgs) Handles mnuSimulateRoute.Click
        Dim dlgSim As New SimulateRoute

        dlgSim.Show()
    End Sub

    Private Sub mnuAutoForwardToCMS_Click(sender As Object, e As EventArgs) Handles mnuAutoForwardToCMS.Click
        Dim dlgAuto As DialogAutoForwardToCMS

        dlgAuto = New DialogAutoForwardToCMS
        dlgAuto.ShowDialog()
    End Sub

    ''' <summary>
    ''' True while an HF forwarding dialog exists or HFconnectionsActive reports a connection.
    ''' </summary>
    Public Function HFSessionActive() As Boolean
        If Not dlgHFForwarding Is Nothing Or HFconnectionsActive() Then Return True

        Return False
    End Function
    ''' <summary>
    ''' An empty connected-calls list always means False. When blnFlagHFcalls is set, only a
    ''' positive intHFconnections counts. Otherwise any listed call counts as an active connection.
    ''' </summary>
    Public Function HFconnectionsActive() As Boolean

        If lstConnectedCalls.Items.Count = 0 Then Return False

        If blnFlagHFcalls Then
            If intHFconnections <= 0 Then Return False Else Return True
        End If

        If lstConnectedCalls.Items.Count > 0 Then
            Return True
        End If
        Return False

    End Function

    Private Sub mnuRadioReports_Click(sender As Object, e As EventArgs) Handles mnuRadioReports.Click
        Dim dlgHybrid As DialogRemoteHybrid

        dlgHybrid = New DialogRemoteHybrid
        dlgHybrid.ShowDialog()
    End Sub

    Private Sub mnuCoLocatedRMS_Click(sender As Object, e As EventArgs) Handles mnuCoLocatedRMS.Click
        Dim dlg As New DialogCoLocatedRMS

        dlg.ShowDialog()
    End Sub

    Private Sub mnuPropagationOverride_Click(sender As Object, e As EventArgs) Handles mnuPropagationOverride.Click
        Dim dlg As New DialogPropagationMatrix

        dlg.ShowDialog()
    End Sub

    Private Sub mnuSMTPPop_Click(sender As Object, e As EventArgs) Handles mnuSMTPPop.Click
        Dim dlg As DialogSmtpPopSettings

        dlg = New DialogSmtpPopSettings
        dlg.ShowDialog()

    End Sub

    Private Sub mnuMasterStationControl_Click(sender As Object, e As EventArgs) Handles mnuMasterStationControl.Click
        Dim dlgMaster As DialogMasterRMS

        dlgMaster = New DialogMasterRMS
        dlgMaster.ShowDialog()

    End Sub


    Private Sub mnuUsageStatistics_Click(sender As Object, e As EventArgs) Handles mnuUsageStatistics.Click
        Dim dlgStats As ViewUsageStats
        dlgStats = New ViewUsageStats
        dlgStats.ShowDialog()

    End Sub

    Private Sub mnuFrequencyRestrictions_Click(sender As Object, e As EventArgs) Handles mnuFrequencyRestrictions.Click
        Dim dlgFreq As DialogFrequencyRanges

        dlgFreq = New DialogFrequencyRanges
        dlgFreq.ShowDialog()
    End Sub

    Private Sub mnuPoSync_Click(sender As Object, e As EventArgs) Handles mnuPoSync.Click
        Dim dlgPoSync As DialogPostOficeSync

        dlgPoSync = New DialogPostOficeSync
        dlgPoSync.ShowDialog()
    End Sub

    ''' <summary>
    ''' Lets the user pick a PoSync log from the logs directory and opens it with its associated
    ''' program. Multiselect is on, but only FileName, the first selected file, is opened. Errors
    ''' from opening the file are shown and do not reach the outer handler.
    ''' </summary>
    Private Sub mnuSyncLogs_Click(sender As Object, e As EventArgs) Handles mnuSyncLogs.Click
        Dim dlgView As OpenFileDialog
        Try
            dlgView = New OpenFileDialog
            dlgView.Title = "Select a Log File to View..."
            dlgView.InitialDirectory = strLogsDirectory
            dlgView.Filter = "Log File(*.log)|PoSync*.log"
            dlgView.RestoreDirectory = True
            dlgView.Multiselect = True
            If dlgView.ShowDialog = Windows.Forms.DialogResult.OK Then
                Try : Process.Start(dlgView.FileName) : Catch : MsgBox(Err.Description, MsgBoxStyle.Information, Nothing) : End Try
            End If

        Catch
            MsgBox("[Main.mnuView_Click] " & Err.Description, MsgBoxStyle.OkOnly, Nothing)
        End Try
    End Sub

    Private Sub mnuHybridRMSInfo_Click(sender As Object, e As EventArgs) Handles mnuHybridRMSInfo.Click
        Dim dlgView As ViewHybridRMSStatus

        dlgView = New ViewHybridRMSStatus
        dlgView.ShowDialog()

    End Sub

    Private Sub mnuLocalUsersControl_Click(sender As Object, e As EventArgs) Handles mnuLocalUsersControl.Click
        Dim dlgLocal As DialogLocalUsers

        dlgLocal = New DialogLocalUsers
        dlgLocal.ShowDialog()


    End Sub

    ''' <summary>
    ''' Asks for confirmation, then deletes every message entry from the local database while the
    ''' wait cursor is shown.
    ''' </summary>
    Private Sub mnuDbDeleteAllMessages_Click(sender As Object, e As EventArgs) Handles mnuDbDeleteAllMessages.Click

        If MsgBox("Delete ALL message information from database?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
        objLocalDatabase.DeleteAllMessages()
        Me.Cursor = Cursors.Default

        MsgBox("All message entries have been deleted.")
    End Sub

    ''' <summary>
    ''' Same flow as the delete-all handler, but only pending message entries are removed.
    ''' </summary>
    Private Sub mnuDbDeletePendingMessages_Click(sender As Object, e As EventArgs) Handles mnuDbDeletePendingMessages.Click

        If MsgBox("Delete all pending message entries from the database?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
            Exit Sub
        End If

        Me.Cursor = Cursors.WaitCursor
        objLocalDatabase.DeletePendingMessages()
        Me.Cursor = Cursors.Default

        MsgBox("All pending message entries have been deleted.")

    End Sub

End Class
