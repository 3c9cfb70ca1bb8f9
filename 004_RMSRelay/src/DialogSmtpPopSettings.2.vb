' Edits the SMTP, POP and IMAP server settings and the list of callsigns allowed to use email,
' keeping them in global variables and in the "SMTP POP" section of the INI file. Load copies the
' globals into the controls. Save checks the ports, stops the server, writes each value to both
' the globals and the INI file, restarts the server only when it is enabled, and then flushes. The
' add, edit and remove buttons change the local database right away, whether or not Save or Cancel
' is pressed later, and each one redraws the grid from the database.
Option Compare Text

Public Class DialogSmtpPopSettings

#Region " Form Load "

    Private Sub DialogSmtpPopSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Fetch options from the Global options

        chkEnableSmtp.Checked = blnEnableSmtp

        ' Radio-only forwarding can only be set in RadioNetwork mode; in any other mode the box is
        ' cleared and disabled, so Save stores False for it.
        If enmHFForwardMode = HFForwardMode.RadioNetwork Then
            chkEmailForceRadioOnly.Enabled = True
            chkEmailForceRadioOnly.Checked = blnEmailForceRadioOnly
        Else
            chkEmailForceRadioOnly.Checked = False
            chkEmailForceRadioOnly.Enabled = False
        End If


        ' Determine which IP address matches the one we are currently using.
        Dim intIndex As Integer = 0
        Dim intSelectedIndex As Integer = 0
        cmbSmtpIPAddress.Items.Clear()
        For Each strIP As String In strLocalIPAddresses
            If strIP IsNot Nothing Then
                cmbSmtpIPAddress.Items.Add(strIP)
                If strIP = strSmtpIPAddress Then intSelectedIndex = intIndex
                intIndex += 1
            End If
        Next

        cmbSmtpIPAddress.Text = strSmtpIPAddress
        ' Setting SelectedIndex after Text means that when the saved address is not in the list,
        ' the first listed address replaces the saved text.
        cmbSmtpIPAddress.SelectedIndex = intSelectedIndex

        txtSmtpPort.Text = intSMTPPortNumber.ToString()
        txtPopPort.Text = intPOP3PortNumber.ToString()
        txtImapPort.Text = intImapPort.ToString()

        txtSmtpIPRestriction.Text = strSmtpIPRestriction
        btnSmtpAllowRegistered.Checked = (enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowRegistered)
        btnSmtpAllowSpecific.Checked = (enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowSpecific)

        DisplayAuthorizedCallsigns()

    End Sub

#End Region

    ''' <summary>
    ''' Clears and rebuilds the grid from the database's authorized-email list, one row per entry,
    ''' with only the callsign in the first cell; passwords are never shown.
    ''' </summary>
    Private Sub DisplayAuthorizedCallsigns()
        grdAuthorizedCallsigns.Rows.Clear()

        Dim lstEmail As List(Of EmailAuthorizedEntry) = objLocalDatabase.EmailAuthorizedGetList()

        For Each entry As EmailAuthorizedEntry In lstEmail
            Dim row As New DataGridViewRow
            row.CreateCells(grdAuthorizedCallsigns)
            row.Cells(0).Value = entry.Callsign
            grdAuthorizedCallsigns.Rows.Add(row)
        Next

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        Dim intPort As Integer
        ' All three ports are parsed before StopSMTP, so bad input leaves the server running and
        ' nothing is written. intPort is only scratch space, and only the format is checked, not
        ' the port range.
        If Not Integer.TryParse(txtSmtpPort.Text.Trim(), intPort) OrElse Not Integer.TryParse(txtPopPort.Text.Trim(), intPort) OrElse Not Integer.TryParse(txtImapPort.Text.Trim(), intPort) Then
            MsgBox("The SMTP, POP and IMAP ports must be whole numbers.", MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Shut down all SMTP activity.  This causes all active email connections to be terminated.
        StopSMTP()

        ' Store options in the Global options and in the INI file
        blnEnableSmtp = chkEnableSmtp.Checked
        ' Each global is set first and then written, so the INI file and the running settings hold
        ' the same value.
        objINIFile.WriteBoolean("SMTP POP", "Enable", blnEnableSmtp)
        blnEmailForceRadioOnly = chkEmailForceRadioOnly.Checked
        objINIFile.WriteBoolean("SMTP POP", "Force Radio-only", blnEmailForceRadioOnly)
        strSmtpIPAddress = cmbSmtpIPAddress.Text
        objINIFile.WriteString("SMTP POP", "IP Address", strSmtpIPAddress)

        ' The ports were checked as whole numbers before StopSMTP, so Convert.ToInt32 does not
        ' throw here.
        intSMTPPortNumber = Convert.ToInt32(txtSmtpPort.Text.Trim())
        objINIFile.WriteInteger("SMTP POP", "SMTP Port", intSMTPPortNumber)

        intPOP3PortNumber = Convert.ToInt32(txtPopPort.Text.Trim())
        objINIFile.WriteInteger("SMTP POP", "POP Port", intPOP3PortNumber)

        intImapPort = Convert.ToInt32(txtImapPort.Text.Trim())
        objINIFile.WriteInteger("SMTP POP", "IMAP Port", intImapPort)

        strSmtpIPRestriction = txtSmtpIPRestriction.Text.Trim
        objINIFile.WriteString("SMTP POP", "IP Restriction", strSmtpIPRestriction)
        If btnSmtpAllowRegistered.Checked Then
            enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowRegistered
        Else
            enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowSpecific
        End If
        ' The enum is stored as its integer value.
        objINIFile.WriteInteger("SMTP POP", "Callsigns Allowed", enmSmtpCallsignsAllowed)

        ' Restart the SMTP server
        If blnEnableSmtp Then StartSMTPandPOP()

        ' Make sure that all changes are recorded to disk.
        objINIFile.Flush()

        ' The form closes only after the flush, so a successful Save has already written
        ' everything to disk.
        Me.Close()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.Close()

    End Sub

    Private Sub btnAddCallsign_Click(sender As System.Object, e As System.EventArgs) Handles btnAddCallsign.Click

        Dim msg As String

        ' Opens the dialog with an empty callsign, an empty password and the local-user option
        ' set.
        Dim dlgAdd As New DialogAddAuthorizedCallsign("", "", True)
        If dlgAdd.ShowDialog() = Windows.Forms.DialogResult.OK Then

            ' The entered callsign may either be a yet-unregistered callsign or a tactical address.
            Dim strAddAccount As String = dlgAdd.strCallsign.Trim()
            ' The name is normalized before it is validated and looked up, so duplicate checks and
            ' stored keys all use the same form.
            strAddAccount = ImapFixUsername(strAddAccount)

            ' An empty string means the name is valid; any other text explains the error and stops
            ' the add.
            msg = objWL2KInterop.ValidateCallsignOrTactical(strAddAccount, False)
            If msg <> "" Then
                MsgBox(strAddAccount & " is not a valid callsign or tactical address: " & vbCrLf & msg, MsgBoxStyle.Critical)
                Exit Sub
            End If

            ' A duplicate shows a message but does not exit, so the local-user step below can
            ' still run for an account that is already authorized.
            If objLocalDatabase.IsEmailAuthorizedCallsign(strAddAccount) Then
                MsgBox("This callsign or tactical address is already authorized.", MsgBoxStyle.Critical)
            Else
                ' The name must also pass the database's own validation before an entry is
                ' created.
                msg = objLocalDatabase.LocalUserValidate(strAddAccount)
                If msg <> "" Then
                    MsgBox(strAddAccount & " is not a valid callsign or tactical address: " & vbCrLf & msg, MsgBoxStyle.Critical)
                    Exit Sub
                End If

                ImapTrace("IMAP Adding e-mail account " & strAddAccount)
                Dim entry As New EmailAuthorizedEntry
                entry.Callsign = strAddAccount
                entry.Password = dlgAdd.strPassword.Trim()
                objLocalDatabase.EmailAuthorizedAdd(entry)
                DisplayAuthorizedCallsigns()
            End If

            ' Runs whether the email entry was just added or already existed; AddLocalUser repeats
            ' its own validation.
            If dlgAdd.blnAddLocalUser Then
                ImapTrace("IMAP Adding local user " & strAddAccount)
                AddLocalUser(strAddAccount)
            End If
        End If
    End Sub

    Private Sub btnRemoveCallsign_Click(sender As System.Object, e As System.EventArgs) Handles btnRemoveCallsign.Click

        ' Only the first selected row is used, and its callsign is read from the first cell.
        If grdAuthorizedCallsigns.SelectedRows.Count = 0 Then Exit Sub
        Dim row As System.Windows.Forms.DataGridViewRow = grdAuthorizedCallsigns.SelectedRows(0)
        If row Is Nothing Then Exit Sub

        Dim strFoundCallsign As String = CStr(row.Cells(0).Value)

        ' Exits without a message if the callsign is no longer in the database, for example when
        ' the grid is out of date.
        If Not objLocalDatabase.IsEmailAuthorizedCallsign(strFoundCallsign) Then Exit Sub
        Dim blnIsLocalUser As Boolean = objLocalDatabase.LocalUserContains(strFoundCallsign)

        Dim dlg As New DialogRemoveEmailUser(strFoundCallsign, blnIsLocalUser)
        If dlg.ShowDialog <> Windows.Forms.DialogResult.OK Then Exit Sub

        ImapTrace("IMAP Removing e-mail account " & strFoundCallsign)
        ' The email authorization is removed and the grid redrawn before the optional local-user
        ' removal, so the second step does not depend on the first.
        objLocalDatabase.EmailAuthorizedRemove(strFoundCallsign)
        DisplayAuthorizedCallsigns()

        If dlg.blnRemoveLocalUser Then
            ImapTrace("IMAP Removing local user " & strFoundCallsign)
            objLocalDatabase.RemoveLocalUser(strFoundCallsign)
        End If
    End Sub

    Private Sub btnEditCallsign_Click(sender As System.Object, e As System.EventArgs) Handles btnEditCallsign.Click

        If grdAuthorizedCallsigns.SelectedRows.Count = 0 Then Exit Sub
        Dim row As System.Windows.Forms.DataGridViewRow = grdAuthorizedCallsigns.SelectedRows(0)
        If row Is Nothing Then Exit Sub

        Dim strFoundCallsign As String = CStr(row.Cells(0).Value)
        ' Works on the stored entry rather than the grid row, so a callsign that has disappeared
        ' from the database is skipped.
        Dim entry As EmailAuthorizedEntry = objLocalDatabase.EmailAuthorizedGet(strFoundCallsign)
        If entry Is Nothing Then Exit Sub

        Dim blnIsLocalUser As Boolean = objLocalDatabase.LocalUserContains(strFoundCallsign)

        ' The current password and local-user state are passed in; only the password is copied
        ' back, and EmailAuthorizedAdd stores the changed entry under the same callsign.
        Dim dlgEdit As New DialogAddAuthorizedCallsign(strFoundCallsign, entry.Password, blnIsLocalUser)
        If dlgEdit.ShowDialog = Windows.Forms.DialogResult.OK Then
            entry.Password = dlgEdit.strPassword
            objLocalDatabase.EmailAuthorizedAdd(entry)
            DisplayAuthorizedCallsigns()
        End If

    End Sub

    ''' <summary>
    ''' Adds a local user after validation. In every mode except PostOffice, callsigns and tactical
    ''' addresses are also checked against the password entries held in the local database.
    ''' </summary>
    Private Sub AddLocalUser(ByVal strLocalUser As String)

        ' Make sure we have a complete and valid callsign
        Dim strErr As String = objLocalDatabase.LocalUserValidate(strLocalUser)

        If strErr <> "" Then
            MessageBox.Show("The syntax of " & strLocalUser & " is not a valid callsign or tactical address." & vbCrLf &
                strErr, "Invalid callsign", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        Cursor = Cursors.WaitCursor

        ' Computed once because it is used both in the outer test and in the missing-password
        ' rule.
        Dim blnIsValidTactical As Boolean = IsValidTacticalAddress(strLocalUser, False)

        ' If we are not a winlink server then validate that this callsign is known to the WL2K system.
        ' We cannot validate a tactical.
        If (enmOperatingMode <> OperatingMode.PostOffice) And (IsValidCallsign(strLocalUser) Or blnIsValidTactical) Then
            ' Tell user if password is missing
            Dim entry As WinlinkInterop.Enumerations.PasswordEntry = objLocalDatabase.FindPasswordEntry(strLocalUser)
            ' A tactical address may have no password entry, but a callsign must have one, or the
            ' add stops.
            If entry Is Nothing And Not blnIsValidTactical Then
                Cursor = Cursors.Default
                MessageBox.Show("Error: The callsign " & strLocalUser & " does not have a known password.",
                        "Missing password for callsign", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If

            ' If required, check that the entered password matches what WL2K knows about this callsign.
            If (entry IsNot Nothing) And blnRequireLocalUserPassword Then

                ' Hashes strPassword with the stored challenge and compares the result to the
                ' stored hash. The check runs only when an entry exists and the option requiring
                ' it is on.
                Dim strHash As String = WinlinkAuth.ChallengedPasswordString(entry.strChallenge, strPassword)
                If strHash <> entry.strPasswordHash Then
                    Cursor = Cursors.Default
                    MessageBox.Show("Error: The specified password is not correct for " & strLocalUser,
                        "Incorrect password for callsign", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End If
            End If

        End If

        ' An empty result means the user was added; any other text is shown as a warning. The
        ' cursor is reset on every exit path after it is set to wait.
        strErr = objLocalDatabase.AddLocalUser(strLocalUser)
        If strErr <> "" Then
            Cursor = Cursors.Default
            MessageBox.Show(strErr, "Error adding " & strLocalUser, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Cursor = Cursors.Default
    End Sub

End Class
