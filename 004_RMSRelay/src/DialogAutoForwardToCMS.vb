' Edits the RMS-to-CMS forwarding and incoming-mail polling settings held in shared globals. Load
' copies those globals into the controls and fills the checked RMS list from objRouting, and
' CheckButtons then enables or disables dependent controls as boxes change. SaveSettings validates
' the numeric boxes and writes each value back to the globals, through objINIFile or
' SavePropertiesData. It clamps the polling minutes, rebuilds the RMS selection list and its data
' file, and, for the Save button, triggers follow-up checks and offers a propagation matrix build.
' Option Compare Text makes string comparisons here, such as the "Automatic" test, ignore case.
Option Compare Text
Imports System.IO
Imports System.Text
Public Class DialogAutoForwardToCMS
    Private blnStartup As Boolean = True

    ''' <summary>
    ''' Setting each Checked value here raises the CheckedChanged handlers below, so CheckButtons
    ''' and the radio-button handlers already run during load, before the explicit CheckButtons call
    ''' at the end.
    ''' </summary>
    Private Sub DialogAutoForwardToCMS_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Cursor = Cursors.WaitCursor

        txtIncomingMailMinutes.Text = intIncomingMailMinutes.ToString
        txtMinCMSPollingMinutes.Text = intMinCMSPollingMinutes.ToString

        chkEnableForwardToCMS.Checked = blnEnableForwardToCMS
        chkAutoForwardToCMS.Checked = blnAutoForwardToCMS
        chkHoldLocalUserMail.Checked = blnHoldLocalUserMail
        chkEnableIncomingMailCheck.Checked = blnEnableIncomingMailCheck
        chkEnableAutoMailCheck.Checked = blnEnableAutoMailCheck
        btnForwardToSelectedRMS.Checked = blnForwardToSelectedRMS
        btnForwardToAnyRMS.Checked = Not blnForwardToSelectedRMS
        txtMinDistance.Text = intExcludeNearKm.ToString

        ' Without fast polling the combo keeps the items it already has; with it the list is
        ' replaced before the saved value is shown.
        If blnFastPolling Then LoadFastTelnetPolling()
        ' -1 is the stored marker for Automatic; any other value is minutes, multiplied by 60
        ' before formatting, so 120 is passed as 7200.
        If intTelnetPollMinutes = -1 Then
            cmbTelnetPollMinutes.Text = "Automatic"
        Else
            cmbTelnetPollMinutes.Text = FormatIntervalText(intTelnetPollMinutes * 60)
        End If

        Dim RMSList As List(Of String)
        RMSList = objRouting.GetRMStoCMSList(strServiceCodes)

        ' Each RMS from the routing list is shown, pre-checked when it is already in lstRMStoCMS;
        ' List.Contains is an exact, case-sensitive match that Option Compare Text does not
        ' affect.
        For Each RMSchan As String In RMSList
            chkRMSforwardList.Items.Add(RMSchan, lstRMStoCMS.Contains(RMSchan))
        Next

        CheckButtons()
        Cursor = Cursors.Default
        blnStartup = False
    End Sub

    Private Sub LoadFastTelnetPolling()
        Static Times() As String = {"Disabled", "Automatic", "5 Minutes", "10 Minutes", "15 Minutes", "30 Minutes", "1 Hour", "2 Hours", "4 Hours", "6 Hours", "8 Hours", "12 Hours", "24 Hours"}

        ' Clearing first means a repeated call replaces the entries instead of duplicating them.
        cmbTelnetPollMinutes.Items.Clear()
        For Each SelTime As String In Times
            cmbTelnetPollMinutes.Items.Add(SelTime)
        Next
    End Sub

    ''' <summary>
    ''' Derives control enable states from the current boxes and is called from load and from each
    ''' checkbox handler; polling controls are usable only when both the incoming check and the auto
    ''' check are ticked.
    ''' </summary>
    Private Sub CheckButtons()
        Dim blnEnabledInternetCheck As Boolean = chkEnableIncomingMailCheck.Checked And chkEnableAutoMailCheck.Checked

        ' Unchecking forwarding also unchecks auto forwarding, which raises that box's handler and
        ' runs this method once more before this call finishes.
        If chkEnableForwardToCMS.Checked = False Then chkAutoForwardToCMS.Checked = False
        chkAutoForwardToCMS.Enabled = chkEnableForwardToCMS.Checked
        chkEnableAutoMailCheck.Enabled = chkEnableIncomingMailCheck.Checked

        ' In PostOffice mode the minute boxes stay disabled whatever is ticked, but the telnet
        ' poll combo below still follows the two checkboxes.
        If enmOperatingMode <> OperatingMode.PostOffice Then
            lblIncomingMailMinutes.Enabled = blnEnabledInternetCheck
            txtIncomingMailMinutes.Enabled = blnEnabledInternetCheck
            lblIncomingMailNote.Enabled = blnEnabledInternetCheck
            lblMinCMSPollingMinutes.Enabled = blnEnabledInternetCheck
            txtMinCMSPollingMinutes.Enabled = blnEnabledInternetCheck
        Else
            lblIncomingMailMinutes.Enabled = False
            txtIncomingMailMinutes.Enabled = False
            lblMinCMSPollingMinutes.Enabled = False
            txtMinCMSPollingMinutes.Enabled = False
            lblIncomingMailNote.Enabled = False
        End If
        cmbTelnetPollMinutes.Enabled = blnEnabledInternetCheck
        lblTelnetPollMinutes.Enabled = blnEnabledInternetCheck
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' The dialog closes only after a successful save; on a validation or selection error it
        ' stays open with the user's entries.
        If SaveSettings() Then
            ReportMode()
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' blnNoInternetWarn is True from Save and False from the force-connection button; False skips
    ''' the version-record flag, ForceRMStoCMSCheck, the matrix offer and the no-Internet message.
    ''' </summary>
    Private Function SaveSettings(Optional blnNoInternetWarn As Boolean = True) As Boolean
        Dim blnForwardAllRMS As Boolean
        Dim blnHFforwardingEnabled As Boolean
        Dim intIncomingValue, intMinPollingValue, intMinDistanceValue As Integer

        ' All three numbers are parsed before any global or file is touched, so text such as "ten"
        ' in any box leaves every setting unchanged.
        If Not Integer.TryParse(txtIncomingMailMinutes.Text.Trim, intIncomingValue) OrElse
           Not Integer.TryParse(txtMinCMSPollingMinutes.Text.Trim, intMinPollingValue) OrElse
           Not Integer.TryParse(txtMinDistance.Text.Trim, intMinDistanceValue) Then
            MsgBox("The minutes and distance boxes must each hold a whole number.", vbExclamation, "Invalid entry")
            Return False
        End If

        blnEnableForwardToCMS = chkEnableForwardToCMS.Checked
        objINIFile.WriteBoolean("Properties", "Enable forward to CMS", blnEnableForwardToCMS)

        blnAutoForwardToCMS = chkAutoForwardToCMS.Checked
        objINIFile.WriteBoolean("Properties", "Auto forward to a CMS", blnAutoForwardToCMS)

        blnEnableIncomingMailCheck = chkEnableIncomingMailCheck.Checked
        objINIFile.WriteBoolean("Properties", "Enable incoming mail check", blnEnableIncomingMailCheck)

        blnEnableAutoMailCheck = chkEnableAutoMailCheck.Checked
        objINIFile.WriteBoolean("Properties", "Enable auto mail check", blnEnableAutoMailCheck)

        blnHoldLocalUserMail = chkHoldLocalUserMail.Checked
        objINIFile.WriteBoolean("Properties", "Hold local user mail", blnHoldLocalUserMail)

        blnForwardToSelectedRMS = btnForwardToSelectedRMS.Checked
        objINIFile.WriteBoolean("Properties", "Forward to selected RMS", blnForwardToSelectedRMS)

        ' These boxes were checked for whole numbers before any setting was written.
        intIncomingMailMinutes = intIncomingValue
        intMinCMSPollingMinutes = intMinPollingValue
        intExcludeNearKm = intMinDistanceValue
        objINIFile.WriteInteger("Properties", "Minimum CMS forwarding km", intExcludeNearKm)

        blnForwardAllRMS = Not blnForwardToSelectedRMS

        ' Outside fast polling, and when IsWDTcallsign is False, a positive interval below 15 is
        ' raised to 15: 10 becomes 15, while 0 stays 0.
        If intIncomingMailMinutes > 0 AndAlso intIncomingMailMinutes < 15 AndAlso (blnFastPolling = False And IsWDTcallsign(strBaseCallsign) = False) Then
            intIncomingMailMinutes = 15
        End If

        SavePropertiesData("Incoming mail minutes", intIncomingMailMinutes)

        ' The minimum CMS polling interval gets the same 15-minute floor and is then capped by a
        ' positive incoming interval: incoming 30 with minimum 45 saves 30, and incoming 0 applies
        ' no cap.
        If intMinCMSPollingMinutes < 15 AndAlso (blnFastPolling = False And IsWDTcallsign(strBaseCallsign) = False) Then intMinCMSPollingMinutes = 15
        If intIncomingMailMinutes > 0 And intMinCMSPollingMinutes > intIncomingMailMinutes Then intMinCMSPollingMinutes = intIncomingMailMinutes

        SavePropertiesData("Min CMS polling minutes", intMinCMSPollingMinutes)

        ' Automatic is saved as -1 with a working value of 16; otherwise the integer division by
        ' 60 reverses the multiply used at load, dropping any remainder.
        If cmbTelnetPollMinutes.Text = "Automatic" Then
            intTelnetPollMinutes = -1
            intCurTelnetPollMinutes = 16
        Else
            intTelnetPollMinutes = ParseInterval(cmbTelnetPollMinutes.Text) \ 60
            intCurTelnetPollMinutes = intTelnetPollMinutes
        End If
        SavePropertiesData("Telnet poll minutes", intTelnetPollMinutes)

        ' The settings written above are already stored when this returns an error; only the steps
        ' after it are skipped.
        Dim strError As String = SaveSelectedRMStoCMS(blnForwardAllRMS)
        If strError <> "" Then
            MsgBox(strError, vbExclamation, "Error on forwarding selection")
            Return False
        End If

        If blnNoInternetWarn = True Then blnPostVersionRecord = True
        SetupTooCloseRMS()
        If blnNoInternetWarn = True Then ForceRMStoCMSCheck()

        ' HF forwarding counts as enabled when the HF mode is not None and either the forwarding
        ' box or the incoming-check box is ticked; it gates the matrix offer below.
        blnHFforwardingEnabled = enmHFForwardMode <> HFForwardMode.None _
                And (chkEnableForwardToCMS.Checked Or chkEnableIncomingMailCheck.Checked)

        If blnNoInternetWarn = True AndAlso
           InternetAvailable(15) _
          And blnForwardingProtocolAvailable _
          And blnHFforwardingEnabled _
          And enmOperatingMode <> OperatingMode.PostOffice _
          And enmOperatingMode <> OperatingMode.LocalStore Then
            'Offer to make the propagation matrix
            Using dlgMakeMatrix As New AskMakePropagationMatrix
            ' A build is scheduled only when the user answers Yes and WarnIfVoacapNotInstalled
            ' returns True.
            dlgMakeMatrix.ShowDialog()
            If dlgMakeMatrix.Result = DialogResult.Yes Then
                If WarnIfVoacapNotInstalled() Then
                    SchedulePropagationUpdate(30)
                    MessageBox.Show("A propagation matrix build will start in about 30 seconds.")
                End If
            End If
            End Using
        End If

        ' In PostOffice mode this no-Internet warning is never shown.
        If blnNoInternetWarn = True AndAlso
           Not InternetAvailable(15) And enmOperatingMode <> OperatingMode.PostOffice Then
            MessageBox.Show("Internet isn't available, so parameter changes you've made can't be reported to a CMS.", "No Internet", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Rebuilds lstRMStoCMS from the checked items, or from every listed RMS when forwarding to
    ''' all, and writes the names one per line to SelectedRMStoCMS.dat; returns an empty string on
    ''' success or a message for the caller to show.
    ''' </summary>
    Private Function SaveSelectedRMStoCMS(blnForwardToAllRMS As Boolean) As String
        Dim SearchCursor As Integer
        Dim SelectedRMStext As New StringBuilder
        Dim blnForwardYes As Boolean

        lstRMStoCMS = New List(Of String)
        ' Starting from the forward-to-all flag lets any-RMS mode pass the check below even when
        ' the list is empty.
        blnForwardYes = blnForwardToAllRMS

        For SearchCursor = 0 To chkRMSforwardList.Items.Count - 1
            If chkRMSforwardList.GetItemChecked(SearchCursor) Or
               blnForwardToAllRMS Then
                blnForwardYes = True
                lstRMStoCMS.Add(chkRMSforwardList.Items(SearchCursor).ToString)
                SelectedRMStext.AppendLine(chkRMSforwardList.Items(SearchCursor).ToString)
            End If
        Next SearchCursor

        ' Having nothing selected is an error only when forwarding is enabled and the mode is
        ' neither LocalStore nor PostOffice.
        If chkEnableForwardToCMS.Checked And _
           blnForwardYes = False And _
           enmOperatingMode <> OperatingMode.LocalStore And
           enmOperatingMode <> OperatingMode.PostOffice Then
            Return "You must enable at least one RMS for forwarding"
        End If

        Try
            File.WriteAllText(strDataDirectory & "SelectedRMStoCMS.dat", SelectedRMStext.ToString)
        Catch ex As Exception
            ' A write failure is both logged and returned, so SaveSettings shows it and keeps the
            ' dialog open.
            Exception("Unable to write list of selected RMS to CMS: " & ex.Message, False)
            Return "Unable to write list of selected RMS to CMS: " & ex.Message
        End Try

        Return ""
    End Function

    ''' <summary>
    ''' Closes without writing anything, so the globals keep the values they had at load.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Both radio handlers set the same controls: the RMS list and its select buttons work only in
    ''' selected mode, and the minimum distance box only in any-RMS mode.
    ''' </summary>
    Private Sub btnForwardToAny_CheckedChanged(sender As Object, e As EventArgs) Handles btnForwardToAnyRMS.CheckedChanged
        chkRMSforwardList.Enabled = Not btnForwardToAnyRMS.Checked
        btnSelectAllRMS.Enabled = Not btnForwardToAnyRMS.Checked
        btnSelNoRMS.Enabled = Not btnForwardToAnyRMS.Checked
        lblMinDistance.Enabled = btnForwardToAnyRMS.Checked
        txtMinDistance.Enabled = btnForwardToAnyRMS.Checked
    End Sub

    Private Sub btnForwardToSelected_CheckedChanged(sender As Object, e As EventArgs) Handles btnForwardToSelectedRMS.CheckedChanged
        chkRMSforwardList.Enabled = btnForwardToSelectedRMS.Checked
        btnSelectAllRMS.Enabled = btnForwardToSelectedRMS.Checked
        btnSelNoRMS.Enabled = btnForwardToSelectedRMS.Checked
        lblMinDistance.Enabled = Not btnForwardToSelectedRMS.Checked
        txtMinDistance.Enabled = Not btnForwardToSelectedRMS.Checked
    End Sub

    Private Sub chkAutoForwardToCMS_CheckedChanged(sender As Object, e As EventArgs) Handles chkAutoForwardToCMS.CheckedChanged
        CheckButtons()
    End Sub

    Private Sub chkEnableAutoMailCheck_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableAutoMailCheck.CheckedChanged
        CheckButtons()
    End Sub

    Private Sub btnSelectAllRMS_Click(sender As Object, e As EventArgs) Handles btnSelectAllRMS.Click
        Dim intCtr As Integer

        For intCtr = 0 To chkRMSforwardList.Items.Count - 1
            chkRMSforwardList.SetItemChecked(intCtr, True)
        Next
    End Sub

    Private Sub btnSelNoRMS_Click(sender As Object, e As EventArgs) Handles btnSelNoRMS.Click
        Dim intCtr As Integer

        For intCtr = 0 To chkRMSforwardList.Items.Count - 1
            chkRMSforwardList.SetItemChecked(intCtr, False)
        Next
    End Sub

    Private Sub chkEnableIncomingMailCheck_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableIncomingMailCheck.CheckedChanged
        CheckButtons()
    End Sub

    Private Sub chkEnableForwardToCMS_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableForwardToCMS.CheckedChanged
        ' The warning fires only when the box is checked while the saved setting is still off, so
        ' loading an already enabled setting shows nothing.
        If chkEnableForwardToCMS.Checked = True And
           blnEnableForwardToCMS = False And
           enmHFForwardMode = HFForwardMode.None _
           And enmOperatingMode <> OperatingMode.LocalStore _
           And enmOperatingMode <> OperatingMode.PostOffice Then
            MessageBox.Show("To enable forwarding to a CMS, you also must enable HF Message Forwarding on the Settings/Operating mode screen",
                            "HF forwarding required", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        CheckButtons()
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click
        Dim msg4 As String

        msg4 = "Forwarding: Forwarding from the RMS to a CMS occurs only when there are pending messages that need to be forwarded." & vbCrLf & vbCrLf &
            "Checking for new messages: If enabled, RMS Relay will poll a CMS for incoming messages for users who have used this RMS recently." & vbCrLf & vbCrLf &
            "Incoming messages are downloaded for ""local users"" of this RMS." & vbCrLf & vbCrLf &
            "When RMS Relay pulls incoming messages from a CMS to this RMS, those messages will not be available from pickup through any other RMS." & vbCrLf

        MessageBox.Show(msg4)
    End Sub

    Private Sub btnForceCMSConnection_Click(sender As Object, e As EventArgs) Handles btnForceCMSConnection.Click
        Dim strMsg As String

        ' Settings are saved first without the Save-button follow-ups, and a failed save cancels
        ' the poll.
        If Not SaveSettings(False) Then Exit Sub

        If Not InternetAvailable(15) And enmOperatingMode = OperatingMode.PostOffice Then
            MsgBox("An internet connection is not available, so a telnet poll cannot be done now.")
            Exit Sub
        End If

        ' With Internet the poll flag is set without asking; without Internet outside PostOffice
        ' mode the user must confirm first.
        If InternetAvailable(15) Then
            blnForceIncomingMailCheck = True
            Exit Sub
        End If

        strMsg = "Force connection to CMS to check for incoming messages?"

        If MsgBox(strMsg, MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then blnForceIncomingMailCheck = True
    End Sub

    Private Sub btnManageLocalUsers_Click(sender As Object, e As EventArgs) Handles btnManageLocalUsers.Click
        Dim dlg As New DialogLocalUsers
        dlg.ShowDialog()
    End Sub

End Class
