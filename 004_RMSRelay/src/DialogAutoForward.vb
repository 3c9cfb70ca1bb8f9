' Edits the relay's operating mode, HF forwarding mode, Trimode connection and automatic-send
' settings, which are held in Globals and stored in the INI file. Load copies Globals into the
' controls and into two pending enums. The radio-button handlers change only those pending enums,
' then call SetButtons and CheckFields to keep the two button groups consistent. Save checks the
' protocol choice, writes each setting to Globals and the INI file, applies the mode, and then
' stops, reconfigures or restarts Trimode. The blnStartup flag stops the CheckedChanged handlers
' from acting while Load fills the controls.
Imports RMSDatabaseLib
Imports WinlinkInterop

''' <summary>
''' Modal settings form; nothing reaches Globals or the INI file until Save is clicked, apart from
''' the Trimode-installed flag refreshed in Load.
''' </summary>
Public Class DialogAutoForward
    ''' <summary>
    ''' Pending operating mode picked in the dialog; Save copies it to Globals only when it differs
    ''' from the stored mode.
    ''' </summary>
    Private enmNewOperatingMode As Globals.OperatingMode
    Private enmNewHFForwardMode As Globals.HFForwardMode
    ''' <summary>
    ''' True until the end of Load; every CheckedChanged handler exits at once while it is set, so
    ''' filling the controls runs no mode logic.
    ''' </summary>
    Private blnStartup As Boolean = True
    ''' <summary>
    ''' Snapshot of the protocol flags at load time; Save compares the new values against it to
    ''' decide whether Trimode needs a restart.
    ''' </summary>
    Private blnOldForwardViaPactor As Boolean
    Private blnOldForwardViaVara As Boolean

    Private Sub DialogAutoForward_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Work on copies so the handlers can change the mode freely; Cancel then leaves the real
        ' settings untouched.
        enmNewOperatingMode = Globals.enmOperatingMode
        enmNewHFForwardMode = Globals.enmHFForwardMode
        blnOldForwardViaPactor = Globals.blnForwardViaPactor
        blnOldForwardViaVara = Globals.blnForwardViaVara

        txtRadioNetStartDelay.Text = Globals.intRadioNetStartDelay.ToString

        ' SetButtons runs CheckFields, which may uncheck Trimode auto control under the post
        ' office mode, but the next line reloads that box from Globals, so the stored value wins
        ' at load.
        SetButtons()

        chkTrimodeAutoControl.Checked = Globals.blnTrimodeAutoControl
        chkTrimodeMinimize.Checked = Globals.blnTrimodeMinimize
        txtTrimodeFolder.Text = Globals.strTrimodeFolder

        chkAutoNetworkEnable.Checked = Globals.blnAutoNetworkEnable
        chkAutoCheckBusy.Checked = Globals.blnAutoCheckBusy
        txtAutoSendTime.Text = Globals.intAutoSendTime.ToString
        txtAutoMaxSendTime.Text = Globals.intAutoMaxSendTime.ToString
        txtIgnoreBusyMin.Text = Globals.intIgnoreBusyMin.ToString
        txtStartupDelay.Text = Globals.intStartupDelay.ToString

        Dim strTime As String
        Dim intHours As Integer
        Dim intMinutes As Integer
        ' Converts minutes since midnight to hh:mm, for example 605 gives 10 and 5, so "10:05".
        intHours = Globals.intAutoNetFileGenTime \ 60
        intMinutes = Globals.intAutoNetFileGenTime Mod 60
        strTime = intHours.ToString("d2") & ":" & intMinutes.ToString("d2")

        ' Levels are offered as text "2" to "4"; Save parses the text back with Convert.ToInt32.
        cmbMinPactorLevel.Items.Clear()
        cmbMinPactorLevel.Items.Add("2")
        cmbMinPactorLevel.Items.Add("3")
        cmbMinPactorLevel.Items.Add("4")
        ' The stored level is shown through Text rather than by selecting a list item.
        cmbMinPactorLevel.Text = Globals.intMinPactorLevel.ToString

        cmbMaxPactorLevel.Items.Clear()
        cmbMaxPactorLevel.Items.Add("2")
        cmbMaxPactorLevel.Items.Add("3")
        cmbMaxPactorLevel.Items.Add("4")

        txtTrimodeAddress.Text = Globals.strTrimodeAddress
        cmbMaxPactorLevel.Text = Globals.intMaxPactorLevel.ToString
        chkForwardViaPactor.Checked = Globals.blnForwardViaPactor
        chkForwardViaVara.Checked = Globals.blnForwardViaVara
        txtTrimodeCommandPort.Text = Globals.intTrimodeCommandPort.ToString

        chkPactorBusy.Checked = Globals.blnPactorBusy

        chkSimulateInternetOutage.Visible = True
        chkSimulateInternetOutage.Checked = Globals.blnSimulateInternetOutage

        ' VB's And binds tighter than Or, so this reads IsUSham(site) Or (blnHamUser And Not
        ' blnAllowPactorBusy), and then requires a non-ZALNOZA base callsign. Save forces the
        ' same rules on blnAutoCheckBusy and blnPactorBusy, so disabling these boxes only mirrors
        ' what Save would do anyway.
        If (Globals.IsUSham(Globals.strSiteCallsign) Or Globals.blnHamUser And (Not Globals.blnAllowPactorBusy)) _
        And Not Globals.IsWDTcallsign(Globals.strBaseCallsign) Then
            chkAutoCheckBusy.Enabled = False
            chkPactorBusy.Enabled = False
            lblPactorBusyNote.Enabled = False
        End If

        ' Refreshed here so the radio-only handler tests the current Trimode state rather than a
        ' stale one.
        Globals.blnTrimodeInstalled = Globals.IsTrimodeAvailable

        ' From here on, user clicks and programmatic Checked changes both run the handlers.
        blnStartup = False

    End Sub

    ''' <summary>
    ''' Shows the pending enums on the radio buttons, then lets CheckFields enforce the allowed
    ''' combinations.
    ''' </summary>
    Private Sub SetButtons()

        btnOpModeNormal.Checked = False
        btnOpModeInternet.Checked = False
        btnOpModeLocalStore.Checked = False
        btnOpModeMESH.Checked = False
        ' The password option is reloaded from Globals and stays disabled unless the pending mode
        ' is PostOffice.
        chkPostOfficePasswords.Checked = Globals.blnPostOfficePasswords
        chkPostOfficePasswords.Enabled = False

        Select Case enmNewOperatingMode
            Case Globals.OperatingMode.Normal
                btnOpModeNormal.Checked = True
            Case Globals.OperatingMode.LocalStore
                btnOpModeLocalStore.Checked = True
            Case Globals.OperatingMode.HoldForInternet
                btnOpModeInternet.Checked = True
            Case Globals.OperatingMode.RadioOnlyIfNoInternet
                btnRadioOnlyIfNoInternet.Checked = True
            Case Globals.OperatingMode.PostOffice
                btnOpModeMESH.Checked = True
                chkPostOfficePasswords.Enabled = True
        End Select
        ' Only the three HF modes listed are mapped; any other value leaves the HF buttons as they
        ' are.
        Select Case enmNewHFForwardMode
            Case Globals.HFForwardMode.None
                btnHFForwardNone.Checked = True
            Case Globals.HFForwardMode.ForwardToCMS
                btnHFForwardToCMS.Checked = True
            Case Globals.HFForwardMode.RadioNetwork
                btnHFForwardRadioNetwork.Checked = True
        End Select
        CheckFields()
    End Sub

    ''' <summary>
    ''' Turns every HF control back on, then narrows them by mode; it reads the buttons' Checked
    ''' state, not the pending enums, except for the start-delay test.
    ''' </summary>
    Private Sub CheckFields()

        btnHFForwardRadioNetwork.Enabled = True
        lblRadioNetStartDelay.Enabled = True
        txtRadioNetStartDelay.Enabled = True
        btnHFForwardToCMS.Enabled = True

        ' The start delay only matters when some HF forwarding is chosen and the mode can hold for
        ' Internet; for example, ForwardToCMS with LocalStore disables it.
        If enmNewHFForwardMode <> Globals.HFForwardMode.None And (enmNewOperatingMode = Globals.OperatingMode.HoldForInternet Or enmNewOperatingMode = Globals.OperatingMode.RadioOnlyIfNoInternet) Then
            lblRadioNetStartDelay.Enabled = True
            txtRadioNetStartDelay.Enabled = True
        Else
            lblRadioNetStartDelay.Enabled = False
            txtRadioNetStartDelay.Enabled = False
        End If

        ' Normal mode allows CMS forwarding but not the radio network, so a checked radio-network
        ' button falls back to None.
        If btnOpModeNormal.Checked Then
            If btnHFForwardRadioNetwork.Checked Then
                btnHFForwardRadioNetwork.Checked = False
                btnHFForwardNone.Checked = True
            End If
            btnHFForwardRadioNetwork.Enabled = False
            Exit Sub
        End If
        ' Post office and local store allow no HF forwarding at all; checking None raises its
        ' handler, which sets the pending HF mode to None.
        If btnOpModeMESH.Checked Or btnOpModeLocalStore.Checked Then
            btnHFForwardRadioNetwork.Checked = False
            btnHFForwardRadioNetwork.Enabled = False
            btnHFForwardNone.Checked = True

            lblRadioNetStartDelay.Enabled = False
            txtRadioNetStartDelay.Enabled = False
            btnHFForwardToCMS.Enabled = False

            ' Only the post office mode also turns off Trimode automatic control.
            If btnOpModeMESH.Checked Then
                chkTrimodeAutoControl.Checked = False
            End If
            Exit Sub
        End If
        ' The radio network needs a mode that waits for Internet, so HoldForInternet is picked
        ' when neither such mode is set; its handler may still refuse if Internet use is not
        ' permitted.
        If btnHFForwardRadioNetwork.Checked Then
            If Not btnOpModeInternet.Checked And Not btnRadioOnlyIfNoInternet.Checked Then
                btnOpModeInternet.Checked = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Order matters: the protocol check runs first, then each setting goes to Globals and the INI
    ''' file, then the mode is applied and the INI flushed, and only then is Trimode stopped or
    ''' restarted.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        Dim intPos As Integer
        Dim blnRestartTrimode As Boolean = False

        Dim blnOperatingModeChanged As Boolean = False

        ' Taken from the check boxes at click time and reused for the restart test at the end.
        Dim blnForwardProtocol As Boolean = chkForwardViaPactor.Checked Or chkForwardViaVara.Checked
        ' This early exit leaves the dialog open before anything is stored in Globals or the INI.
        If (btnHFForwardRadioNetwork.Checked Or btnHFForwardToCMS.Checked) And Globals.blnForwardingProtocolAvailable And Not blnForwardProtocol Then
            Me.Cursor = Cursors.Default
            MessageBox.Show("If you want to forward messages via HF, you must enable Pactor and/or Vara protocol checkboxes.", "Missing forwarding protocol", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Uses the pending HF mode; for example "ABC-10" has its dash at index 3, leaving "ABC".
        ' Only Globals is changed here, not the INI file.
        If enmNewHFForwardMode = Globals.HFForwardMode.RadioNetwork Then
            intPos = Globals.strSiteCallsign.IndexOf("-")
            If intPos >= 0 Then
                MsgBox("Stations configured as hybrid nodes may not use SSIDs or other extensions to the callsign." & vbCr & vbCr _
                & "The extension has been removed from the site callsign.")
                Globals.strSiteCallsign = Globals.strSiteCallsign.Substring(0, intPos)
            End If
        End If

        Me.Cursor = Cursors.WaitCursor
        Globals.blnPostOfficePasswords = chkPostOfficePasswords.Checked
        ' Written only on change, and a change requests a Trimode restart.
        If chkAutoNetworkEnable.Checked <> Globals.blnAutoNetworkEnable Then
            Globals.blnAutoNetworkEnable = chkAutoNetworkEnable.Checked
            Globals.objINIFile.WriteBoolean("Properties", "Automatic operation", Globals.blnAutoNetworkEnable)
            blnRestartTrimode = True
        End If


        ' Auto control and post office passwords are written every time, changed or not.
        Globals.blnTrimodeAutoControl = chkTrimodeAutoControl.Checked
        Globals.objINIFile.WriteBoolean("Properties", "Trimode automatic control", Globals.blnTrimodeAutoControl)

        Globals.objINIFile.WriteBoolean("Properties", "Post Office Passwords", Globals.blnPostOfficePasswords)

        Dim intNewMinPactor As Integer
        ' Text that fails to parse throws, and the empty Catch keeps the stored level; a new value
        ' requests a restart.
        Try
            intNewMinPactor = Convert.ToInt32(cmbMinPactorLevel.Text)
            If intNewMinPactor <> Globals.intMinPactorLevel Then
                Globals.intMinPactorLevel = intNewMinPactor
                Globals.objINIFile.WriteInteger("Properties", "Minimum Pactor Level", Globals.intMinPactorLevel)
                blnRestartTrimode = True
            End If
        Catch
        End Try

        Dim intNewMaxPactor As Integer
        Try
            intNewMaxPactor = Convert.ToInt32(cmbMaxPactorLevel.Text)
            If intNewMaxPactor <> Globals.intMaxPactorLevel Then
                Globals.intMaxPactorLevel = intNewMaxPactor
                Globals.objINIFile.WriteInteger("Properties", "Maximum Pactor Level", Globals.intMaxPactorLevel)
                blnRestartTrimode = True
            End If
        Catch
        End Try

        ' A mode change also forces the Trimode handling further down through
        ' blnOperatingModeChanged.
        If enmNewOperatingMode <> Globals.enmOperatingMode Then
            Globals.enmOperatingMode = enmNewOperatingMode
            Globals.objINIFile.WriteInteger("Properties", "OperatingMode", CInt(Globals.enmOperatingMode))
            blnOperatingModeChanged = True
            blnRestartTrimode = True

            ' Switching to the post office mode turns on post office sync.
            If enmNewOperatingMode = Globals.OperatingMode.PostOffice Then
                Globals.blnPoSyncEnable = True
                Globals.objINIFile.WriteBoolean("Post Office Sync", "Enable", Globals.blnPoSyncEnable)
            End If

            ' HoldForInternet with a protocol available and HF forwarding chosen turns on CMS
            ' forwarding, and also automatic CMS forwarding when automatic operation is checked.
            If enmNewOperatingMode = Globals.OperatingMode.HoldForInternet And Globals.blnForwardingProtocolAvailable _
           And (enmNewHFForwardMode = Globals.HFForwardMode.ForwardToCMS _
           Or enmNewHFForwardMode = Globals.HFForwardMode.RadioNetwork) Then
                Globals.blnEnableForwardToCMS = True
                Globals.objINIFile.WriteBoolean("Properties", "Enable forward to CMS", Globals.blnEnableForwardToCMS)
                If chkAutoNetworkEnable.Checked Then
                    Globals.blnAutoForwardToCMS = True
                    Globals.objINIFile.WriteBoolean("Properties", "Auto forward to a CMS", Globals.blnAutoForwardToCMS)
                End If
            End If

        End If

        ' An HF mode change counts as a mode change for the Trimode step, like an operating mode
        ' change.
        If enmNewHFForwardMode <> Globals.enmHFForwardMode Then
            Globals.enmHFForwardMode = enmNewHFForwardMode
            Globals.objINIFile.WriteInteger("Properties", "HF Forwarding Mode", CInt(Globals.enmHFForwardMode))
            blnOperatingModeChanged = True
            blnRestartTrimode = True
            If enmNewHFForwardMode = Globals.HFForwardMode.RadioNetwork Then
                Call Globals.objMain.ReportVersionWait(False, 5)
            End If
        End If

        Globals.blnAutoCheckBusy = chkAutoCheckBusy.Checked
        ' Ham users without a ZALNOZA site callsign always get busy checking, whatever the box
        ' says.
        If Globals.blnHamUser And Not Globals.IsWDTcallsign(Globals.strSiteCallsign) Then
            Globals.blnAutoCheckBusy = True
        End If
        ' Written every time, after the override above has been applied.
        Globals.objINIFile.WriteBoolean("Properties", "Automatic busy check", Globals.blnAutoCheckBusy)


        Globals.blnTrimodeMinimize = chkTrimodeMinimize.Checked
        Globals.objINIFile.WriteBoolean("Properties", "Trimode minimize", Globals.blnTrimodeMinimize)

        Globals.blnForwardViaPactor = chkForwardViaPactor.Checked
        Globals.blnForwardViaVara = chkForwardViaVara.Checked

        Globals.objINIFile.WriteBoolean("Properties", "Forward via Pactor", Globals.blnForwardViaPactor)
        Globals.objINIFile.WriteBoolean("Properties", "Forward via Vara", Globals.blnForwardViaVara)

        ' Either protocol flag differing from its load-time snapshot requests a restart.
        If Globals.blnForwardViaPactor <> blnOldForwardViaPactor Or Globals.blnForwardViaVara <> blnOldForwardViaVara Then
            blnRestartTrimode = True
        End If

        ' Each numeric field is parsed on its own; a blank or non-numeric entry keeps the old
        ' value and skips the INI write.
        Try
            Globals.intAutoSendTime = Convert.ToInt32(txtAutoSendTime.Text.Trim)
            Globals.objINIFile.WriteInteger("Properties", "Automatic send time", Globals.intAutoSendTime)
        Catch
        End Try

        Try
            Globals.intAutoMaxSendTime = Convert.ToInt32(txtAutoMaxSendTime.Text.Trim)
            Globals.objINIFile.WriteInteger("Properties", "Automatic maximum send time", Globals.intAutoMaxSendTime)
        Catch
        End Try

        Try
            Globals.intIgnoreBusyMin = Convert.ToInt32(txtIgnoreBusyMin.Text.Trim)
            ' Minimum for ham users whose base callsign fails IsWDTcallsign: 60 for a US site
            ' callsign, 15 otherwise. For example, an entry of 10 becomes 60, 15 or stays 10 for
            ' other users, and the result is what gets written.
            If Globals.blnHamUser And Not Globals.IsWDTcallsign(Globals.strBaseCallsign) Then
                If Globals.IsUSham(Globals.strSiteCallsign) Then
                    If Globals.intIgnoreBusyMin < 60 Then Globals.intIgnoreBusyMin = 60
                Else
                    If Globals.intIgnoreBusyMin < 15 Then Globals.intIgnoreBusyMin = 15
                End If

            End If
            Globals.objINIFile.WriteInteger("Properties", "Ignore busy minutes", Globals.intIgnoreBusyMin)
        Catch
        End Try

        ' Trimmed here; the trailing backslash is added before the INI write and before Trimode is
        ' configured.
        Globals.strTrimodeFolder = txtTrimodeFolder.Text.Trim

        ' Sent only when a routing object exists; for example levels 2 and 4 give "2;4", and both
        ' protocols give "PV", Vara alone "V", none an empty string.
        If Globals.objRouting IsNot Nothing Then
            Dim strPactorLevels As String = Globals.intMinPactorLevel.ToString & ";" & Globals.intMaxPactorLevel.ToString
            Globals.objRouting.SetNetworkParameter(Globals.strBaseCallsign, Globals.strPassword, "PactorLevels", strPactorLevels)
            Dim strHFprotocols As String = ""
            If Globals.blnForwardViaPactor Then
                strHFprotocols = strHFprotocols & "P"
            End If
            If Globals.blnForwardViaVara Then
                strHFprotocols = strHFprotocols & "V"
            End If
            Globals.objRouting.SetNetworkParameter(Globals.strBaseCallsign, Globals.strPassword, "ForwardingProtocols", strHFprotocols)

        End If

        Try
            Globals.intStartupDelay = Convert.ToInt32(txtStartupDelay.Text.Trim)
            Globals.objINIFile.WriteInteger("Properties", "Autosend Startup Delay", Globals.intStartupDelay)
        Catch
        End Try

        If Not (Globals.strTrimodeFolder.EndsWith("\")) Then Globals.strTrimodeFolder = Globals.strTrimodeFolder & "\"
        Globals.objINIFile.WriteString("Properties", "Trimode folder", Globals.strTrimodeFolder)

        ' Saved through SavePropertiesData rather than the INI object used by the other fields.
        Try
            Globals.intRadioNetStartDelay = Convert.ToInt32(txtRadioNetStartDelay.Text.Trim)
            Globals.SavePropertiesData("Radio network start delay", Globals.intRadioNetStartDelay)
        Catch
        End Try

        ' The check box is overridden by two rules, each forcing the value to False. For example,
        ' a ham user without blnAllowPactorBusy never gets busy detection, whatever the box shows.
        Globals.blnPactorBusy = chkPactorBusy.Checked
        If Globals.IsUSham(Globals.strSiteCallsign) And Not Globals.IsWDTcallsign(Globals.strBaseCallsign) Then Globals.blnPactorBusy = False
        If Globals.blnHamUser And Not Globals.blnAllowPactorBusy Then Globals.blnPactorBusy = False
        Globals.objINIFile.WriteBoolean("Properties", "Pactor Busy Detection", Globals.blnPactorBusy)


        Globals.strTrimodeAddress = txtTrimodeAddress.Text.Trim
        Globals.objINIFile.WriteString("Properties", "Trimode IP Address", Globals.strTrimodeAddress)
        ' The data port is always the command port plus one, e.g. 8300 gives 8301, and is set only
        ' when the command port parses.
        Try
            Globals.intTrimodeCommandPort = Convert.ToInt32(txtTrimodeCommandPort.Text.Trim)
            Globals.objINIFile.WriteInteger("Properties", "Trimode Command Port", Globals.intTrimodeCommandPort)
            Globals.intTrimodeDataPort = Globals.intTrimodeCommandPort + 1
        Catch
        End Try


        ' Only a change is logged and stored; turning the simulated outage off sets
        ' blnForceCMSCheck.
        If Globals.blnSimulateInternetOutage <> chkSimulateInternetOutage.Checked Then
            If chkSimulateInternetOutage.Checked Then
                Call Globals.RoutingLog("Simulate Internet outage turned ON", False)
            Else
                Call Globals.RoutingLog("Simulate Internet outage turned OFF", False)
            End If

            Globals.blnSimulateInternetOutage = chkSimulateInternetOutage.Checked
            Globals.objINIFile.WriteBoolean("Properties", "Simulate Internet outage", Globals.blnSimulateInternetOutage)
            If Globals.blnSimulateInternetOutage = False Then
                Globals.blnForceCMSCheck = True
            End If
        End If

        ' The mode is applied and reported only after every Global above is set, and the INI file
        ' is flushed after that.
        Main.SetOperatingMode()
        Call Globals.ReportMode()

        Globals.objINIFile.Flush()

        Globals.blnPostVersionRecord = True

        Globals.blnTrimodeInstalled = Globals.IsTrimodeAvailable

        ' A post office mode stops Trimode. Any other mode reconfigures it from the saved folder
        ' and tries to start it; success requests the restart step and failure sets
        ' blnReportedTrimodeFailure.
        If blnOperatingModeChanged Then

            If Globals.enmOperatingMode = Globals.OperatingMode.PostOffice Then
                Call Globals.StopTrimode("", True)
            Else
                Call Globals.ConfigureTrimodeForRMSRelay(Globals.strTrimodeFolder, True)
                If Globals.objMain.CheckStartTrimode Then
                    blnRestartTrimode = True
                Else
                    Globals.blnReportedTrimodeFailure = True
                End If
            End If

        End If

        ' The propagation prompt needs a pending restart, an available protocol, at least one
        ' protocol box checked, and a mode that forwards by radio, meaning not PostOffice or
        ' LocalStore.
        If blnRestartTrimode And Globals.blnForwardingProtocolAvailable And blnForwardProtocol And Globals.enmOperatingMode <> Globals.OperatingMode.PostOffice And Globals.enmOperatingMode <> Globals.OperatingMode.LocalStore Then
            ' If we are a network node and we just exited CMS-only mode,
            '  then ask the CMS to send us a new propagation matrix if Internet is available.

            If Globals.InternetAvailable(15.0) Then
                ' Using disposes the prompt dialog once its result has been read.
                Using objDlg As New AskMakePropagationMatrix
                objDlg.ShowDialog()
                If objDlg.Result = DialogResult.Yes Then
                    ' The build is scheduled 30 seconds out only when WarnIfVoacapNotInstalled
                    ' returns True.
                    If Globals.WarnIfVoacapNotInstalled Then
                        Call Globals.SchedulePropagationUpdate(30)
                        System.Windows.Forms.MessageBox.Show("A propagation matrix build will start in about 30 seconds.")
                    End If
                End If
                End Using
            Else
                MessageBox.Show("Internet isn't available, so parameter changes you've made can't be reported to a CMS.", "No Internet", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        End If

        Me.Close()
        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Closes without saving; the pending enums are simply discarded.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' No action; the change is read when Save is clicked.
    ''' </summary>
    Private Sub chkAutoNetworkEnable_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoNetworkEnable.CheckedChanged

    End Sub

    ''' <summary>
    ''' When Internet use is not permitted, SetButtons puts the buttons back from the pending mode,
    ''' which is left unchanged.
    ''' </summary>
    Private Sub btnOpModeNormal_CheckedChanged(sender As Object, e As EventArgs) Handles btnOpModeNormal.CheckedChanged
        If blnStartup Then Exit Sub
        If btnOpModeNormal.Checked Then
            If Globals.blnNoInternetAllowed Then
                MsgBox("Your registration does not permit this opeating mode.  Operation is restricted to radio-only.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Exclamation)
                SetButtons()
            Else
                enmNewOperatingMode = Globals.OperatingMode.Normal
            End If
        End If
        CheckFields()

    End Sub

    ''' <summary>
    ''' Radio-only needs Trimode installed and a forwarding protocol unless the IsWDTcallsign test
    ''' passes; otherwise it falls back to None and shows a message naming the missing part.
    ''' </summary>
    Private Sub btnRadioOnlyIfNoInternet_CheckedChanged(sender As Object, e As EventArgs) Handles btnRadioOnlyIfNoInternet.CheckedChanged
        If blnStartup Then Exit Sub
        If btnRadioOnlyIfNoInternet.Checked Then

            If (Not Globals.blnTrimodeInstalled Or Not Globals.blnForwardingProtocolAvailable) And Not Globals.IsWDTcallsign("") Then
                btnRadioOnlyIfNoInternet.Checked = False
                btnHFForwardNone.Checked = True
                If Not Globals.blnTrimodeInstalled Then
                    MessageBox.Show("You cannot enable forwarding unless RMS Trimode is installed and configured to use RMS Relay.")
                Else
                    MessageBox.Show("You cannot enable forwarding unless you have Pactor or Vara channels configured in Trimode.")
                End If
                Exit Sub
            End If

            ' Radio-only always comes with radio-network forwarding, so both pending enums are set
            ' before SetButtons shows them.
            enmNewOperatingMode = Globals.OperatingMode.RadioOnlyIfNoInternet
            enmNewHFForwardMode = Globals.HFForwardMode.RadioNetwork
            SetButtons()
        End If
        CheckFields()
    End Sub

    ''' <summary>
    ''' Checking None raises that button's handler, so the pending HF mode becomes None as well.
    ''' </summary>
    Private Sub btnOpModeLocalStore_CheckedChanged(sender As Object, e As EventArgs) Handles btnOpModeLocalStore.CheckedChanged
        If blnStartup Then Exit Sub
        If btnOpModeLocalStore.Checked Then
            enmNewOperatingMode = Globals.OperatingMode.LocalStore
            btnHFForwardNone.Checked = True
        End If
        CheckFields()
    End Sub

    ''' <summary>
    ''' Same permission test as Normal, but the pending mode becomes HoldForInternet.
    ''' </summary>
    Private Sub btnOpModeInternet_CheckedChanged(sender As Object, e As EventArgs) Handles btnOpModeInternet.CheckedChanged
        If blnStartup Then Exit Sub
        If btnOpModeInternet.Checked Then
            If Globals.blnNoInternetAllowed Then
                MsgBox("Your registration does not permit this opeating mode.  Operation is restricted to radio-only.", MsgBoxStyle.OkCancel Or MsgBoxStyle.Exclamation)
                SetButtons()
            Else
                enmNewOperatingMode = Globals.OperatingMode.HoldForInternet
            End If

        End If
        CheckFields()
    End Sub

    ''' <summary>
    ''' The password option can be changed only while the post office mode is selected.
    ''' </summary>
    Private Sub btnOpModeMESH_CheckedChanged(sender As Object, e As EventArgs) Handles btnOpModeMESH.CheckedChanged
        If blnStartup Then Exit Sub
        If btnOpModeMESH.Checked Then
            enmNewOperatingMode = Globals.OperatingMode.PostOffice
            chkPostOfficePasswords.Enabled = True
        Else
            chkPostOfficePasswords.Enabled = False
        End If
        CheckFields()
    End Sub

    ''' <summary>
    ''' Sets the pending HF mode to None whenever the event is raised, without testing Checked.
    ''' </summary>
    Private Sub btnHFForwardNone_CheckedChanged(sender As Object, e As EventArgs) Handles btnHFForwardNone.CheckedChanged
        If blnStartup Then Exit Sub
        enmNewHFForwardMode = Globals.HFForwardMode.None
        CheckFields()
    End Sub

    ''' <summary>
    ''' CMS forwarding needs a forwarding protocol unless the IsWDTcallsign test passes; otherwise
    ''' it falls back to None.
    ''' </summary>
    Private Sub btnHFForwardToCMS_CheckedChanged(sender As Object, e As EventArgs) Handles btnHFForwardToCMS.CheckedChanged
        If blnStartup Then Exit Sub
        If btnHFForwardToCMS.Checked Then

            If Not Globals.blnForwardingProtocolAvailable And Not Globals.IsWDTcallsign("") Then
                btnHFForwardToCMS.Checked = False
                btnHFForwardNone.Checked = True
                MessageBox.Show("You cannot enable forwarding unless you have Pactor or Vara channels enabled in Trimode.")

                Exit Sub
            End If

            enmNewHFForwardMode = Globals.HFForwardMode.ForwardToCMS
        End If
        CheckFields()
    End Sub

    ''' <summary>
    ''' The callsign must be allowed automatic or manual forwarding; when neither is allowed, the
    ''' choice is undone before any other test.
    ''' </summary>
    Private Sub btnHFForwardRadioNetwork_CheckedChanged(sender As Object, e As EventArgs) Handles btnHFForwardRadioNetwork.CheckedChanged
        If blnStartup Then Exit Sub
        If btnHFForwardRadioNetwork.Checked And (Not Globals.blnAllowAutoForward And Not Globals.blnAllowManualForward) Then
            btnHFForwardRadioNetwork.Checked = False
            btnHFForwardNone.Checked = True
            CheckFields()
            MessageBox.Show("Your callsign is not allowed to operate in the Winlink Hybrid Network.", "Hybrid network operation not allowed", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If btnHFForwardRadioNetwork.Checked Then

            ' Next, a forwarding protocol is required unless the IsWDTcallsign test passes.
            If Not Globals.blnForwardingProtocolAvailable And Not Globals.IsWDTcallsign("") Then
                btnHFForwardRadioNetwork.Checked = False
                btnHFForwardNone.Checked = True
                MessageBox.Show("You cannot operate has a Hybrid Network RMS unless Pactor or Vara channels are enabled in Trimode.")
                Exit Sub
            End If

            enmNewHFForwardMode = Globals.HFForwardMode.RadioNetwork


        End If

        ' Tests the pending enum, not the button, so the callsign rules also run while the mode is
        ' still RadioNetwork.
        If enmNewHFForwardMode = Globals.HFForwardMode.RadioNetwork Then
            If Globals.strSiteCallsign.Contains("-") Then
                MessageBox.Show("Your callsign may not contain a dash to use radio network mode: " & Globals.strSiteCallsign)
            Else
                ' An eight-character site callsign fails here and sets both the pending mode and
                ' the buttons back to None.
                If Globals.strSiteCallsign.Length > 7 Then
                    MessageBox.Show("Your callsign may not exceed 7 characters to use radio network mode: " & Globals.strSiteCallsign)
                    enmNewHFForwardMode = Globals.HFForwardMode.None
                    btnHFForwardNone.Checked = True
                Else
                    ' Automatic operation follows the callsign's auto-forward permission, and
                    ' Trimode automatic control is turned on while the radio network is checked.
                    If Not Globals.blnAllowAutoForward Then
                        chkAutoNetworkEnable.Checked = False
                    Else
                        chkAutoNetworkEnable.Checked = True
                    End If
                    If btnHFForwardRadioNetwork.Checked Then
                        chkTrimodeAutoControl.Checked = True
                    End If
                End If
            End If
        End If


        CheckFields()
    End Sub

    ''' <summary>
    ''' No action; Save compares the box with Globals and logs any change.
    ''' </summary>
    Private Sub chkSimulateInternetOutage_CheckedChanged(sender As Object, e As EventArgs) Handles chkSimulateInternetOutage.CheckedChanged

    End Sub
End Class
