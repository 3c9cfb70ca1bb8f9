' A Windows Forms dialog that edits the relay site's callsign, password, grid square, service
' codes, listening address, expiration periods and autoupdate flags. Load copies values from
' Globals into the controls and remembers the starting callsigns, password, service codes and
' autoupdate flags. The Update button checks the form in a fixed order, writes accepted values
' back into Globals and the ini/properties store, and rebinds the inbound TCP listener if its
' endpoint changed. It then runs the online account check, the one-time hybrid-node setup, the
' propagation-matrix prompt and offline-watch re-registration, deciding each by comparing against
' the remembered starting values. Because of Option Compare Text, every = and <> between strings
' in this file ignores case, so "ab1cd" and "AB1CD" compare equal.
Option Compare Text

#Region " Imports "

Imports System.Net.Mail
Imports WinlinkInterop
Imports System.Net.Sockets

#End Region

Public Class SiteProperties

#Region "Private Properties"

    ''' <summary>
    ''' Snapshots taken in Load and compared after saving. The site callsign decides whether
    ''' privileges are rechecked and the matrix rebuilt; the old base callsign and password let
    ''' ChangedCallsign delete the old offline watch with the old credentials.
    ''' </summary>
    Private strOldSiteCallsign As String = ""
    Private strOldBaseCallsign As String = ""
    Private strOldPassword As String = ""
    ''' <summary>
    ''' Compared with the saved codes to decide whether ServiceCodeChanged runs and whether a
    ''' propagation-matrix update is needed.
    ''' </summary>
    Private strOldServiceCodes As String
    ''' <summary>
    ''' Set by btnEnterKey_Click_1 after the key dialog closes; it forces the privileges block in
    ''' btnUpdate_Click to run even when the callsign is unchanged.
    ''' </summary>
    Private blnGotManualKey As Boolean = False
    ''' <summary>
    ''' Starting autoupdate flags, so the Update handler can shorten the check interval only when
    ''' testing was newly turned on or inhibit newly turned off.
    ''' </summary>
    Private blnOriginalAutoupdateTest As Boolean
    Private blnOriginalInhibitAutoupdate As Boolean
    ''' <summary>
    ''' True when no base callsign was stored at load time; it suppresses the propagation-matrix
    ''' question during first setup.
    ''' </summary>
    Private blnInitialSetup As Boolean

#End Region

#Region "Startup/Teardown"

    ''' <summary>
    ''' Displays the current site properties in the dialog.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Registration_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Update stays disabled until every control has been filled, and is re-enabled at the end
        ' of Load.
        btnUpdate.Enabled = False
        btnEnterKey.Enabled = False
        btnEnterKey.Visible = False

        '# Set if we have not yet been setup before
        blnInitialSetup = Globals.strBaseCallsign = ""

        '# Display the base properties
        txtBaseCallsign.Text = Globals.strBaseCallsign
        txtServiceCodes.Text = Globals.strServiceCodes
        txtGridSquare.Text = Globals.strGridSquare
        txtPassword.Text = Globals.strPassword

        '# Save the current site callsign and password
        strOldSiteCallsign = Globals.strSiteCallsign
        strOldBaseCallsign = Globals.strBaseCallsign
        strOldPassword = Globals.strPassword
        strOldServiceCodes = Globals.strServiceCodes

        '# Display advanced properties
        txtTimeToLive.Text = Globals.intLocalUserLifetime.ToString
        txtMessageExpiration.Text = Globals.intMessageExpiration.ToString
        txtLogFileExpiration.Text = Globals.intLogFileExpiration.ToString
        txtIncomingConnectionPort.Text = Globals.intIncomingConnectionPort.ToString

        chkAutoupdateTest.Checked = Globals.blnAutoupdateTest
        blnOriginalAutoupdateTest = Globals.blnAutoupdateTest
        chkInhibitAutoupdate.Checked = Globals.blnInhibitAutoupdate
        blnOriginalInhibitAutoupdate = Globals.blnInhibitAutoupdate
        chkShowPassword.Checked = False
        ' The reveal checkbox is locked when a password is already stored, so a saved password
        ' cannot be shown; clearing the text box unlocks it through txtPassword_TextChanged.
        If Globals.strPassword.Trim <> "" Then
            chkShowPassword.Enabled = False
        Else
            chkShowPassword.Enabled = True
        End If
        txtPassword.UseSystemPasswordChar = True

        'Find the local IP addresses
        Dim counter As Integer = 0
        cmbIncomingIPAddress.Items.Clear()
        ' The address list is built lazily. Entries that are Nothing or equal to "Default" are
        ' skipped, and loopback is offered only if the list is still Nothing after initialization.
        If strLocalIPAddresses Is Nothing Then InitializeLocalIPAddresses()
        If strLocalIPAddresses IsNot Nothing Then
            For Each addr As String In strLocalIPAddresses
                If addr IsNot Nothing AndAlso addr <> "Default" Then
                    cmbIncomingIPAddress.Items.Add(addr)
                    counter = counter + 1
                End If
            Next
        Else
            cmbIncomingIPAddress.Items.Add("127.0.0.1")
        End If
        ' Setting Text rather than a selected item lets a stored IP that is not in the list still
        ' appear and be edited.
        cmbIncomingIPAddress.Text = Globals.strIncomingConnectionIP


        btnUpdate.Enabled = True

    End Sub

    ''' <summary>
    ''' Controls where the cursor is placed in the dialog after the form is loaded
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Registration_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Activated fires each time the form regains focus, so the cursor returns to the callsign
        ' box on every activation, not only the first.
        Me.txtBaseCallsign.Focus()
    End Sub

#End Region

#Region "buttons"

    ''' <summary>
    ''' Processes entered data and writes them to the users ini file
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click

        '# Get the new site callsign and base callsign from the form
        Dim strTempBaseCallsign As String = GetBaseCallsign(txtBaseCallsign.Text.ToUpper.Trim)
        Dim strTempSiteCallsign As String = strTempBaseCallsign

        Dim strTempPassword As String = txtPassword.Text.Trim

        ' The normalized values are written back so the user sees exactly what will be checked and
        ' saved.
        txtBaseCallsign.Text = strTempBaseCallsign
        txtPassword.Text = strTempPassword

        '# callsign
        If Not IsValidCallsign(strTempBaseCallsign) Then
            MsgBox("A valid radio callsign is required.")
            txtBaseCallsign.Focus()
            Exit Sub
        End If

        '# grid square
        Dim strGridSquare As String = txtGridSquare.Text.Trim
        ' ValidateGridSquare returns an error message or an empty string. The length test below
        ' then accepts only 4 or 6 characters, e.g. "FN42" or "FN42ab"; 5 characters are rejected.
        Dim strError As String = ValidateGridSquare(strGridSquare)
        If strError <> "" Then
            MsgBox(strError, MsgBoxStyle.Information)
            txtGridSquare.Focus()
            Exit Sub
        End If
        If (strGridSquare.Length <> 4 And strGridSquare.Length <> 6) Then
            Dim msg As String = "A site grid square is required"
            MsgBox(msg)
            txtGridSquare.Focus()
            Exit Sub
        End If
        ' A non-empty result is a warning question. Yes keeps going with the entered square, No
        ' returns focus to the field.
        Dim strMessage As String = objWL2KInterop.CheckGridSquareHemisphere(strTempBaseCallsign, strGridSquare)
        If strMessage <> "" Then
            Cursor = Cursors.Default
            If MessageBox.Show(strMessage, "Check grid square", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                txtGridSquare.Focus()
                Exit Sub
            End If
        End If

        '# password
        If (enmOperatingMode <> OperatingMode.PostOffice And (txtPassword.Text.Length < 3 Or txtPassword.Text.Length > 12)) Then
            MsgBox("Please enter your base callsign password.")
            txtPassword.Focus()
            Exit Sub
        End If

        '# Set the incoming connection port
        Dim intTempIncomingConnectionPort As Integer
        ' Only parse failures are rejected here: Convert.ToInt32 throws on non-numeric text or
        ' values outside Int32.
        Try
            intTempIncomingConnectionPort = Convert.ToInt32(txtIncomingConnectionPort.Text)
        Catch
            MessageBox.Show("Invalid incoming connection port number")
            txtIncomingConnectionPort.Focus()
            Exit Sub
        End Try
        Dim strTempIncomingConnectionPortIP As String = cmbIncomingIPAddress.Text
        ' The listener is rebuilt only when the port or IP differs from the current globals. The
        ' new endpoint is written to the ini file before binding, so it stays stored even if
        ' binding fails.
        If (intTempIncomingConnectionPort <> Globals.intIncomingConnectionPort) Or (strTempIncomingConnectionPortIP <> Globals.strIncomingConnectionIP) Then
            Globals.intIncomingConnectionPort = intTempIncomingConnectionPort
            Globals.strIncomingConnectionIP = strTempIncomingConnectionPortIP
            objINIFile.WriteInteger("Properties", "Incoming connection port", Globals.intIncomingConnectionPort)
            objINIFile.WriteString("Properties", "Incoming connection IP", Globals.strIncomingConnectionIP)
            Try
                If Not Globals.objTCPInbound Is Nothing Then
                    ' The old listener is closed and cleared first so the new one can take the
                    ' same port. If the constructor then throws, objTCPInbound remains Nothing.
                    Globals.objTCPInbound.Close("Incoming port changed")
                    Globals.objTCPInbound = Nothing
                End If
                RoutingLog("Listening for incoming connections on " + Globals.strIncomingConnectionIP + ":" + Globals.intIncomingConnectionPort.ToString, False)
                Globals.objTCPInbound = New TCPInbound
            Catch
                Exception("Error binding to " + Globals.strIncomingConnectionIP + ":" + Globals.intIncomingConnectionPort.ToString + ": " + Err.Description, False)
                MessageBox.Show("Unable to bind to " + Globals.strIncomingConnectionIP + ":" + Globals.intIncomingConnectionPort.ToString + " to accept connections from Trimode: " + Err.Description)
            End Try
        End If

        '# Check for invalid changing of this site's base callsign
        Dim intManual As Integer = CheckLocalAuthorization(Me.txtBaseCallsign.Text)
        If intManual = -1 Then
            MsgBox("A manual registration key was entered, and the callsign you specified does not match it.", MsgBoxStyle.Critical, "Invalid callsign")
            txtBaseCallsign.Focus()
            Exit Sub
        End If

        '# Check for other validation errors
        Try
            ' Non-numeric entries are skipped and keep their previous global value. IsNumeric
            ' accepts "1.5", but Convert.ToInt32 then throws and lands in the Catch. Any field
            ' assigned before that point keeps its new value.
            Dim strTimeToLive As String = txtTimeToLive.Text.Trim
            If IsNumeric(strTimeToLive) Then
                Globals.intLocalUserLifetime = Convert.ToInt32(strTimeToLive)
            End If
            Dim strMessageExpiration As String = txtMessageExpiration.Text.Trim
            If IsNumeric(strMessageExpiration) Then
                Globals.intMessageExpiration = Convert.ToInt32(strMessageExpiration)
            End If
            Dim strLogFileExpiration As String = txtLogFileExpiration.Text.Trim
            If IsNumeric(strLogFileExpiration) Then
                Globals.intLogFileExpiration = Convert.ToInt32(strLogFileExpiration)
            End If
        Catch
            MessageBox.Show("One of the integer parameters is not a valid integer value")
            Exit Sub
        End Try
        ' From here on, each early exit resets the cursor to Default before showing its message.
        Cursor = Cursors.WaitCursor

        Dim strTempServiceCodes As String = txtServiceCodes.Text.ToUpper.Trim
        If Not objWL2KInterop.ValidateServiceCodes(strTempServiceCodes) Then
            Cursor = Cursors.Default
            MessageBox.Show("The service codes you specified are incompatible and may not be used together.")
            txtServiceCodes.Focus()
            Exit Sub
        End If

        '# check for ham callsign but SHARES service code
        If objWL2KInterop.IsSHARESServiceCode(strTempServiceCodes) And objWL2KInterop.IsValidHamCallsign(strTempBaseCallsign) Then
            Cursor = Cursors.Default
            MessageBox.Show("The service code you specified may not be used with a ham callsign.")
            txtServiceCodes.Focus()
            Exit Sub
        End If

        '# check for SHARES callsign but ham service code
        If objWL2KInterop.IsHamServiceCode(strTempServiceCodes) And objWL2KInterop.IsValidSHARESCallsign(strTempBaseCallsign) Then
            Cursor = Cursors.Default
            MessageBox.Show("The service code you specified may not be used with a SHARES callsign.")
            txtServiceCodes.Focus()
            Exit Sub
        End If

        '# Save base properties
        If strTempBaseCallsign <> Globals.strBaseCallsign Or strTempSiteCallsign <> Globals.strSiteCallsign Then
            If Globals.strBaseCallsign <> "" Then
                Globals.objMain.ReportVersionWait(True, 5)
            End If
            Globals.strSiteCallsign = strTempSiteCallsign
            Globals.strBaseCallsign = strTempBaseCallsign
        End If
        ' Globals are updated before IsValidProperties runs. If validation fails, memory holds the
        ' new values while the file does not.
        Globals.strServiceCodes = strTempServiceCodes
        Globals.strGridSquare = txtGridSquare.Text.ToUpper.Trim
        Globals.strPassword = txtPassword.Text.Trim

        '# Save other properties
        Globals.blnInhibitAutoupdate = chkInhibitAutoupdate.Checked
        ' The message-settings menu on the main form follows whether HF forwarding is enabled
        ' under the new settings.
        Main.mnuMessageSettings.Enabled = HfForwardingEnabled()

        '# get updated channel names
        Globals.strChannelNames = Globals.GetPropertiesDataString("Channel Names", "")

        '# validate the entries on screen
        strError = Globals.IsValidProperties

        If strError <> "" Then
            Cursor = Cursors.Default
            MsgBox("Required " + strError + " entry missing or invalid...", MsgBoxStyle.Information)
            Exit Sub
        End If

        '# Save autoupdate preference
        Globals.blnAutoupdateTest = chkAutoupdateTest.Checked
        ' This flag lives in the "Main" ini section, unlike the "Properties" entries nearby.
        objINIFile.WriteBoolean("Main", "Test Autoupdate", Globals.blnAutoupdateTest)

        '# Save everything to file
        SavePropertiesData("Base Callsign", Globals.strBaseCallsign)
        SavePropertiesData("Site Callsign", Globals.strSiteCallsign)
        SavePropertiesData("ServiceCodes", Globals.strServiceCodes)
        SavePropertiesData("Grid Square", Globals.strGridSquare)
        StorePassword(Globals.strBaseCallsign, Globals.strPassword)
        SavePropertiesData("Local User Expiration", Globals.intLocalUserLifetime)
        SavePropertiesData("Message Expiration", Globals.intMessageExpiration)
        SavePropertiesData("Logfile Expiration", Globals.intLogFileExpiration)
        SavePropertiesData("Inhibit Autoupdate", Globals.blnInhibitAutoupdate)
        Cursor = Cursors.Default

        '# Check for attempted manual or automatic forwarding (by callsign) without proper privileges
        If strOldSiteCallsign <> Globals.strSiteCallsign Or blnGotManualKey Then

            '# Get what kind of privileges we are allowed
            Dim objNewPrivileges As classRegistryPrivileges = GetRegistryPrivileges()

            '# Make sure it is ok to use this base callsign
            If Not objNewPrivileges Is Nothing Then
                ' With a manual key, the callsign is locked to the key's callsign. The text box is
                ' reverted and the rest of the update is abandoned.
                If objNewPrivileges.blnManualKey And strSiteCallsign <> objNewPrivileges.strCallsign Then
                    strSiteCallsign = objNewPrivileges.strCallsign
                    txtBaseCallsign.Text = objNewPrivileges.strCallsign
                    txtBaseCallsign.Focus()
                    MsgBox("You are not allowed to change your callsign.", MsgBoxStyle.Critical)
                    Exit Sub
                End If

                '# Update the forcing file
                Globals.DeletePrivilegesIni()
                objNewPrivileges.strCallsign = GetBaseCallsign(strSiteCallsign)
                objNewPrivileges.blnAuthenticated = False
                objNewPrivileges.blnAutoForward = True
                blnAutoNetworkEnable = True
                StoreRegistryPrivileges(objNewPrivileges)

                '# Store new forwarding privileges
                SetForwardingPrivileges()

            End If

            '# Turn off forwarding if we are not allowed
            If Not objNewPrivileges Is Nothing AndAlso objNewPrivileges.blnForcePrivileges Then

                Globals.blnAllowManualForward = objNewPrivileges.blnManualForward
                Globals.blnAllowAutoForward = objNewPrivileges.blnAutoForward
                Globals.blnMARSonly = objNewPrivileges.blnMARSOnly
                Globals.blnNoInternetAllowed = Not objNewPrivileges.blnAllowCMS
                Globals.blnAllowMasterRMS = objNewPrivileges.blnMasterRMS
                Globals.blnIsSecondaryRMS = objNewPrivileges.blnSecondaryRMS
            Else
                ' Allow both by default
                Globals.blnAllowManualForward = True
                Globals.blnAllowAutoForward = True

                ' Update the forcing file
                objNewPrivileges = New classRegistryPrivileges
                objNewPrivileges.strCallsign = Globals.strSiteCallsign
                objNewPrivileges.blnManualForward = Globals.blnAllowManualForward
                objNewPrivileges.blnAutoForward = Globals.blnAllowAutoForward
                objNewPrivileges.blnMasterRMS = Globals.blnAllowMasterRMS
                objNewPrivileges.blnSecondaryRMS = Globals.blnIsSecondaryRMS
                Globals.StoreRegistryPrivileges(objNewPrivileges)
                objNewPrivileges = Nothing
            End If

            '# If no manual or automatic forwarding is allowed, make sure manual forwarding is not active
            If Not Globals.blnAllowAutoForward And Not Globals.blnAllowManualForward And Globals.enmHFForwardMode = Globals.HFForwardMode.RadioNetwork Then
                Globals.enmHFForwardMode = Globals.HFForwardMode.None
                objINIFile.WriteInteger("Properties", "HF Forwarding Mode", Globals.enmHFForwardMode)
            End If
            If Not Globals.blnAllowMasterRMS And Globals.blnIsMasterRMS Then Globals.SetMasterRMS(False)

        End If

        '# validate the callsign & password
        If objWL2KInterop.HaveInternetConnection("Relay:UpdateSiteProperties", False) Then
            Cursor = Cursors.WaitCursor
            Dim intResult As WinlinkInterop.Enumerations.AccountValidationCodes = objWL2KInterop.ValidateWinlinkLogon(Globals.strBaseCallsign, Globals.strBaseCallsign, Globals.strPassword)
            Cursor = Cursors.Default
            Select Case intResult
                Case Enumerations.AccountValidationCodes.UnregisteredCallsign
                    MsgBox("The callsign " + Globals.strBaseCallsign + " has not been registered with the Winlink system.", MsgBoxStyle.Critical)
                    Exit Sub
                Case Enumerations.AccountValidationCodes.LockedAccount
                    MsgBox("The callsign " + Globals.strBaseCallsign + " has been locked out by the Winlink system administrator.", MsgBoxStyle.Critical)
                    Exit Sub
                Case Enumerations.AccountValidationCodes.InvalidPassword
                    MsgBox("The specified password is incorrect for this callsign.", MsgBoxStyle.Critical)
                    Exit Sub
            End Select

            '# Assure proper service for pactor RMS relays
            If Not Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Then
                Cursor = Cursors.WaitCursor
                strError = VerifyGatewayAccess()
                Cursor = Cursors.Default
                If strError <> "" Then
                    MsgBox(strError)
                    Exit Sub
                End If
            End If

        End If

        '# Check if previously configured in the other dependent RMS Relay
        Dim blnHybridNodeAlreadyConfigured As Boolean = False
        If Not Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Then

            Cursor = Cursors.WaitCursor

            '# Have we configured this RMS Relay as a hybrid node?
            blnHybridNodeAlreadyConfigured = objINIFile.GetBoolean("Properties", "Configured Hybrid Node", False)

            '# Configure for Trimode now (if not done before)
            If Not blnHybridNodeAlreadyConfigured Then
                ' The ConfigureTrimodeForRMSRelay path is chosen when the forwarding protocol is
                ' unavailable, or the callsign has a dash or is longer than 6 characters, e.g.
                ' "AB1CD-1" or "AB1CDEF". Otherwise the site is configured as a hybrid node.
                If Not IsForwardingProtocolAvailable() Or strSiteCallsign.Contains("-") Or strSiteCallsign.Length > 6 Then
                    ConfigureTrimodeForRMSRelay(strTrimodeFolder, True)
                Else
                    ConfigureAsHybridNode()
                    objMain.ReportVersionWait(False, 5)
                End If
                ' The flag is set after either branch and flushed at once so the setup is not
                ' repeated after a crash.
                objINIFile.WriteBoolean("Properties", "Configured Hybrid Node", True)
                objINIFile.Flush()
            End If

            Cursor = Cursors.Default
            ' In radio-network mode the SSID is stripped from the site callsign in memory, e.g.
            ' "AB1CD-10" becomes "AB1CD".
            If Globals.enmHFForwardMode = Globals.HFForwardMode.RadioNetwork Then
                '# Check if we are configured as a hybrid node, but have a site callsign
                '# that does not follow propagation matrix rules.
                Dim intDashLocation As Integer = strSiteCallsign.IndexOf("-")
                If intDashLocation >= 0 Then
                    MsgBox("Stations configured as hybrid nodes may not use SSIDs or other extensions to the callsign." + vbCr + vbCr + _
                           "The extension has been removed from the site callsign.")
                    strSiteCallsign = strSiteCallsign.Substring(0, intDashLocation)
                End If
            End If

        End If
        Dim blnDoPropagationMatrixUpdate As Boolean = False

        '# Setup the current SQL Server connection if appropriate
        If Globals.UseSQLdatabase And Globals.objSQLdatabase Is Nothing Then
            Cursor = Cursors.WaitCursor
            Globals.InitializeSQLdatabase(True)
            Cursor = Cursors.Default
        End If
        If Globals.UseSQLdatabase() Then
            Globals.objSQLdatabase.SetParameters(strBaseCallsign, strServiceCodes, strDataDirectory, "Network.db")
            Globals.objSQLdatabase.SetLogsFolder(strLogsDirectory)
        End If

        '# Check if we need to update the propagation matrix & service codes if not in post office mode
        If Not Globals.enmOperatingMode = Globals.OperatingMode.PostOffice And Not Globals.enmOperatingMode = Globals.OperatingMode.LocalStore Then

            '# check for updated service codes
            If strServiceCodes <> strOldServiceCodes Then ServiceCodeChanged()

            ' A matrix rebuild is needed only on a radio-network node, and only when an update is
            ' pending, hybrid setup just ran, or the service codes or site callsign changed.
            If RadioNetworkNode() And (blnUpdatePropogationAndMPS Or Not blnHybridNodeAlreadyConfigured Or strServiceCodes <> strOldServiceCodes Or strSiteCallsign <> strOldSiteCallsign) Then
                ' need to update the propagation matrix to take these changes into account
                blnDoPropagationMatrixUpdate = True
            End If

            ' The mode tests repeat the outer ones. Because of blnInitialSetup, a first-time setup
            ' never shows the prompt.
            If blnDoPropagationMatrixUpdate And Not Globals.enmOperatingMode = Globals.OperatingMode.PostOffice _
                                           And Not Globals.enmOperatingMode = Globals.OperatingMode.LocalStore _
                                           And Globals.blnForwardingProtocolAvailable AndAlso Not blnInitialSetup Then
                '# Get a response on whether we shoudl update the propagation matrix at this time or not
                Using objAskMakePropagationMatrix As New AskMakePropagationMatrix
                objAskMakePropagationMatrix.ShowDialog()
                If objAskMakePropagationMatrix.Result = System.Windows.Forms.DialogResult.Yes Then
                    ' Yes schedules the build 30 seconds out rather than running it inside the
                    ' dialog.
                    SchedulePropagationUpdate(30)
                    MessageBox.Show("A propagation matrix build will start in about 30 seconds.")
                End If
                End Using
            End If

        End If

        '# update the callsign in the pending offline alert file
        If strBaseCallsign <> strOldBaseCallsign Then
            If objWL2KInterop.HaveInternetConnection("Relay:UpdateSiteProperties2", False) Then
                ChangedCallsign(strOldBaseCallsign, strOldPassword)
            End If
        End If

        '# Post our version upload information to winlink.org and related features
        blnPostVersionRecord = True

        '# Wrap up
        btnUpdate.Enabled = True
        btnExitDialog.Enabled = True
        btnExitDialog.Focus()
        ' The result is Cancel even after a successful save, so callers cannot use DialogResult to
        ' tell whether anything changed.
        DialogResult = System.Windows.Forms.DialogResult.Cancel

        '# See if the autoupdate parameter setting changed
        If (blnAutoupdateTest And Not blnOriginalAutoupdateTest) Or (Not Globals.blnInhibitAutoupdate And blnOriginalInhibitAutoupdate) Then
            If Not Globals.objAutoupdate Is Nothing Then objAutoupdate.SetAutoudateCheckInterval(5)
        End If

        '# Set / Reset ham user status
        blnHamUser = HamUser()
        If blnHamUser And Not IsWDTcallsign(strBaseCallsign) Then
            blnAutoCheckBusy = True
            If Not blnAllowPactorBusy Then blnPactorBusy = False
            If IsUSham(strBaseCallsign) Then blnPactorBusy = False
        End If

        '# Force a save
        objINIFile.Flush()

        Me.Close()

    End Sub

    'Update the offline watch to satisfy the new base callsign
    Private Sub ChangedCallsign(strOldCallsign As String, strOldPassword As String)
        ' Re-registration runs only when watch emails are configured and the watch period is
        ' positive. The old watch is deleted with the old credentials, and a new one is set with
        ' the current ones.
        If Globals.strOfflineWatchEmails <> "" And Globals.intOfflineWatchHours > 0 Then
            Dim strProgramName As String = OfflineWatchProgram()
            objWL2KInterop.WatchDelete(strOldCallsign, strOldPassword, strProgramName)
            Dim strError As String = objWL2KInterop.WatchSet(Globals.strBaseCallsign, Globals.strPassword, OfflineWatchProgram(), Globals.intOfflineWatchHours, Globals.strOfflineWatchEmails)
            If strError = "" Then
                ' On success, the first watch ping is scheduled 20 seconds out and offline
                ' notification is marked active. On failure, only an exception log entry is made.
                dttNextWatchPing = DateTime.UtcNow.AddSeconds(20)
                blnOfflineNotifyActive = True
            Else
                Exception("Error registration offline notification " + strError, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Exit the Site Properties Dialog without making any changes being written to the ini file
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnExitDialog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExitDialog.Click
        ' Closing here discards the form's fields. Anything an earlier Update attempt already
        ' wrote stays written.
        DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Validate the callsign and give the operator a chance to use
    ''' a manual registration key
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnEnterKey_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEnterKey.Click

        ' The raw text is used, without trimming or uppercasing; only an empty box is rejected.
        Dim strBaseCallsign As String = txtBaseCallsign.Text
        If strBaseCallsign = "" Then
            MsgBox("You must enter a base call sign.", MsgBoxStyle.Exclamation)
            txtBaseCallsign.Focus()
            Exit Sub
        End If

        Dim objAcceptKey As New AcceptRegistrationKey
        objAcceptKey.strCallSign = strBaseCallsign
        objAcceptKey.ShowDialog()

        ' The flag is set however the key dialog was closed, which makes the next Update recheck
        ' privileges.
        blnGotManualKey = True

    End Sub

    Private Sub btnPurgeAllLocalUsers_Click(sender As Object, e As EventArgs) Handles btnPurgeAllLocalUsers.Click

        Dim msgReq = MessageBox.Show("Purge (delete) all stored local users?" + vbCrLf + _
                                  "This will remove stored information about recently-connected users that controls " + _
                                  "whose messages are downloaded to this RMS from a CMS.", _
                                  "Confirm purging local users", MessageBoxButtons.OKCancel, MessageBoxIcon.Question)

        ' Users are purged only on OK and only if the local database exists.
        If Not objLocalDatabase Is Nothing AndAlso msgReq = System.Windows.Forms.DialogResult.OK Then

            objLocalDatabase.PurgeAllLocalUsers()
        End If

    End Sub


    Private Sub chkShowPassword_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowPassword.CheckedChanged
        ' Checking the box shows the password in plain text; unchecking masks it again.
        If chkShowPassword.Checked Then
            txtPassword.UseSystemPasswordChar = False
        Else
            txtPassword.UseSystemPasswordChar = True
        End If
    End Sub
#End Region

#Region "Text Box Events"


    Private Sub txtPassword_TextChanged(sender As Object, e As EventArgs) Handles txtPassword.TextChanged
        ' Only an emptied box unlocks the reveal checkbox and syncs the mask with it. Typing
        ' afterwards leaves the checkbox enabled, so a newly entered password can be revealed.
        If txtPassword.Text.Trim = "" Then
            chkShowPassword.Enabled = True
            If chkShowPassword.Checked Then
                txtPassword.UseSystemPasswordChar = False
            Else
                txtPassword.UseSystemPasswordChar = True
            End If
        End If
    End Sub

#End Region

End Class
