Option Compare Text

Imports WinlinkInterop.Enumerations
Imports WinlinkInterop

''' <summary>
''' Loads the shared SMTP/POP settings into the controls when the dialog opens, and on Save checks
''' the port fields, stops the mail server, writes each value to both its shared variable and the
''' "SMTP POP" section of the INI file, then restarts the server if it is enabled. The account
''' buttons act on the local database as soon as they are used, not when Save is clicked, so Cancel
''' does not undo them. After each account change, DisplayAuthorizedCallsigns rebuilds the grid from
''' the database. Remove and Change Password read the callsign back from the grid's first cell, so
''' the grid must hold database values exactly.
''' </summary>
Public Class DialogSmtpPopSettings

    ''' <summary>
    ''' strProgress names the current step so the logged exception shows where loading stopped. Any
    ''' controls after that step keep their designer defaults.
    ''' </summary>
    Private Sub DialogSmtpPopSettings_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim strProgress As String
        strProgress = "Set checkboxes"
        Try
            chkEnableSmtp.Checked = blnEnableSmtp

            ' The radio-only option applies only in RadioNetwork forwarding mode. In any other
            ' mode it is cleared and disabled, so Save will then store False.
            If enmHFForwardMode = HFForwardMode.RadioNetwork Then
                chkEmailForceRadioOnly.Enabled = True
                chkEmailForceRadioOnly.Checked = blnEmailForceRadioOnly
            Else
                chkEmailForceRadioOnly.Checked = False
                chkEmailForceRadioOnly.Enabled = False
            End If

            'Enumerate the IP addresses so they can be selected.
            strProgress = "Initialize the local IP addresses"
            ' The index defaults to 0, so the first listed address is chosen when the saved
            ' address is not found. For example, if the saved address equals the third entry, the
            ' index becomes 2.
            Dim intSmtpIPAddressListIndex As Integer
            intSmtpIPAddressListIndex = 0
            Dim intListIndex As Integer
            intListIndex = 0

            cmbSmtpIPAddress.Items.Clear()
            If Not strLocalIPAddresses Is Nothing Then
                For Each strNextIP As String In strLocalIPAddresses
                    If Not strNextIP Is Nothing Then
                        cmbSmtpIPAddress.Items.Add(strNextIP)
                        ' Option Compare Text makes this string comparison case-insensitive.
                        If strNextIP = strSmtpIPAddress Then
                            intSmtpIPAddressListIndex = intListIndex
                        End If
                        intListIndex += 1
                    End If
                Next
            End If
            strProgress = "Set initial IP address"
            ' With a DropDownList, setting Text only selects an item whose text already matches.
            ' The SelectedIndex assignment that follows decides the final selection.
            cmbSmtpIPAddress.Text = strSmtpIPAddress
            ' If no addresses were added, index 0 is out of range and raises an exception. The
            ' Catch then logs it with this step's name.
            cmbSmtpIPAddress.SelectedIndex = intSmtpIPAddressListIndex


            strProgress = "Set port numbers"
            txtSmtpPort.Text = intSMTPPortNumber.ToString
            txtPopPort.Text = intPOP3PortNumber.ToString
            txtImapPort.Text = intImapPort.ToString

            strProgress = "Set restrictions"
            If Not strSmtpIPRestriction Is Nothing Then
                txtSmtpIPRestriction.Text = strSmtpIPRestriction
            End If

            ' Each radio button is checked only when the stored enum equals its value. If the
            ' value matches neither, both stay unchecked, and Save then stores AllowSpecific.
            btnSmtpAllowRegistered.Checked = enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowRegistered
            btnSmtpAllowSpecific.Checked = enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowSpecific

            strProgress = "call DisplayAuthorizedCallsigns"
            DisplayAuthorizedCallsigns()
        Catch ex As Exception
            Globals.Exception("DialogSmtpPopSettings.Load (" & strProgress & ") exception: " & Err.Description, False)
        End Try

    End Sub

    ''' <summary>
    ''' Clears the grid and refills it from the database, so it always reflects the stored list
    ''' rather than any earlier edits in the form. CreateCells sizes each row to the grid's single
    ''' column, and cell 0 holds the callsign.
    ''' </summary>
    Private Sub DisplayAuthorizedCallsigns()
        Try
            grdAuthorizedCallsigns.Rows.Clear()
            Dim AutorizedCallsigns As List(Of EmailAuthorizedEntry)
            AutorizedCallsigns = objLocalDatabase.EmailAuthorizedGetList()
            If Not AutorizedCallsigns Is Nothing Then
                For Each e As EmailAuthorizedEntry In AutorizedCallsigns
                    Dim row As DataGridViewRow = New DataGridViewRow()
                    row.CreateCells(grdAuthorizedCallsigns)
                    row.Cells(0).Value = e.Callsign
                    grdAuthorizedCallsigns.Rows.Add(row)
                Next
            End If
        Catch ex As Exception
            Globals.Exception("DialogSmtpPopSettings.DisplayAuthorizedCallsigns exception: " & Err.Description, False)
        End Try
    End Sub

    ''' <summary>
    ''' All three numeric checks run before StopSMTP. A bad entry therefore leaves the server
    ''' running and nothing written.
    ''' </summary>
    Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click

        'Ensure that the port number text-to-integer conversions will succeed.
        If Not IsNumeric(txtSmtpPort.Text.Trim) Then
            MessageBox.Show("SMTP port number must be a number", "Invalid port number", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtSmtpPort.Focus()
            Exit Sub
        End If
        If Not IsNumeric(txtPopPort.Text.Trim) Then
            MessageBox.Show("POP port number must be a number", "Invalid port number", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtPopPort.Focus()
            Exit Sub
        End If
        If Not IsNumeric(txtImapPort.Text.Trim) Then
            MessageBox.Show("IMAP port number must be a number", "Invalid port number", MessageBoxButtons.OK, MessageBoxIcon.Error)
            txtImapPort.Focus()
            Exit Sub
        End If


        If Not CheckNumericField(Me, txtSmtpPort) Then Exit Sub
        If Not CheckNumericField(Me, txtPopPort) Then Exit Sub
        If Not CheckNumericField(Me, txtImapPort) Then Exit Sub

        'stop SMTP post office
        StopSMTP()

        'Save the enable check box
        blnEnableSmtp = chkEnableSmtp.Checked
        ' Each setting is written twice: to the shared variable the running server reads, and to
        ' the INI file so it survives a restart.
        objINIFile.WriteBoolean("SMTP POP", "Enable", blnEnableSmtp)

        blnEmailForceRadioOnly = chkEmailForceRadioOnly.Checked
        objINIFile.WriteBoolean("SMTP POP", "Force Radio-only", blnEmailForceRadioOnly)

        'write the IP address
        strSmtpIPAddress = cmbSmtpIPAddress.Text
        objINIFile.WriteString("SMTP POP", "IP Address", strSmtpIPAddress)

        ' CheckNumericField is a second check on each port field, placed just before its
        ' conversion.
        If Not CheckNumericField(Me, txtSmtpPort) Then Exit Sub
        'write the SMTP port number
        intSMTPPortNumber = Convert.ToInt32(txtSmtpPort.Text.Trim)
        objINIFile.WriteInteger("SMTP POP", "SMTP Port", intSMTPPortNumber)

        If Not CheckNumericField(Me, txtPopPort) Then Exit Sub
        'write the POP port number
        intPOP3PortNumber = Convert.ToInt32(txtPopPort.Text.Trim)
        objINIFile.WriteInteger("SMTP POP", "POP Port", intPOP3PortNumber)

        If Not CheckNumericField(Me, txtImapPort) Then Exit Sub
        'write the IMAP port number
        intImapPort = Convert.ToInt32(txtImapPort.Text.Trim)
        objINIFile.WriteInteger("SMTP POP", "IMAP Port", intImapPort)

        'write the IP restriction
        strSmtpIPRestriction = txtSmtpIPRestriction.Text.Trim
        objINIFile.WriteString("SMTP POP", "IP Restriction", strSmtpIPRestriction)

        'Set the access restriction
        If btnSmtpAllowRegistered.Checked Then
            enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowRegistered
        Else
            enmSmtpCallsignsAllowed = SmtpCallsignsAllowed.AllowSpecific
        End If
        ' The enum is stored as its integer value.
        objINIFile.WriteInteger("SMTP POP", "Callsigns Allowed", enmSmtpCallsignsAllowed)

        ' The server starts again only when enabled, so clearing the checkbox leaves it stopped by
        ' the StopSMTP call above. A restart picks up the address and ports just stored.
        If blnEnableSmtp Then
            'Restart the server
            StartSMTPandPOP()
        End If

        ' Flush writes the INI changes to disk before the dialog closes.
        objINIFile.Flush()

        Me.Close()


    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.Close()

    End Sub

    ''' <summary>
    ''' Opens the account dialog blank. The entered callsign is trimmed and normalized by
    ''' ImapFixUsername, then must pass the interop check, must not already be authorized, and must
    ''' pass LocalUserValidate before the entry is stored with its trimmed password.
    ''' </summary>
    Private Sub btnAddCallsign_Click(sender As System.Object, e As System.EventArgs) Handles btnAddCallsign.Click
        Dim dlg As DialogAddAuthorizedCallsign
        dlg = New DialogAddAuthorizedCallsign("", "", True)
        If dlg.ShowDialog() = DialogResult.OK Then
            Dim strCallsign As String = dlg.strCallsign.Trim
            strCallsign = ImapFixUsername(strCallsign)
            Dim strValid As String
            strValid = objWL2KInterop.ValidateCallsignOrTactical(strCallsign, False)
            If (strValid <> "") Then
                MsgBox(strCallsign & " is not a valid callsign or tactical address: " & vbCrLf & strValid, MsgBoxStyle.Critical)
                Exit Sub
            Else
                ' A duplicate shows a message but does not exit, so the local-user step below
                ' still runs for it.
                If objLocalDatabase.IsEmailAuthorizedCallsign(strCallsign) Then
                    MsgBox("This callsign or tactical address is already authorized.", MsgBoxStyle.Critical)
                Else
                    strValid = objLocalDatabase.LocalUserValidate(strCallsign)
                    If (strValid <> "") Then
                        MsgBox(strCallsign & " is not a valid callsign or tactical address: " & vbCrLf & strValid, MsgBoxStyle.Critical)
                        Exit Sub
                    Else
                        ImapTrace("IMAP Adding e-mail account " & strCallsign)
                        Dim objEntry As New EmailAuthorizedEntry
                        objEntry.Callsign = strCallsign
                        objEntry.Password = dlg.strPassword.Trim
                        objLocalDatabase.EmailAuthorizedAdd(objEntry)
                        DisplayAuthorizedCallsigns()
                    End If
                End If
            End If
            ' This runs whenever the dialog returned OK and the name passed both validity checks,
            ' whether or not a new e-mail entry was added.
            If dlg.blnAddLocalUser Then
                ImapTrace("IMAP Adding local user " & strCallsign)
                AddLocalUser(strCallsign)
            End If
        End If

    End Sub

   
    ''' <summary>
    ''' MultiSelect is off, so at most one row is selected. If nothing is selected the click does
    ''' nothing.
    ''' </summary>
    Private Sub btnRemoveCallsign_Click(sender As System.Object, e As System.EventArgs) Handles btnRemoveCallsign.Click
        Dim objRow As DataGridViewRow
        If grdAuthorizedCallsigns.SelectedRows.Count = 0 Then Exit Sub
        objRow = grdAuthorizedCallsigns.SelectedRows.Item(0)
        If Not objRow Is Nothing Then
            Dim strCallsign As String
            strCallsign = CStr(objRow.Cells(0).Value)
            ' Checks that the callsign is still stored before asking for confirmation. The
            ' confirmation dialog is told whether the callsign is also a local user, so it can
            ' offer to remove that too.
            If objLocalDatabase.IsEmailAuthorizedCallsign(strCallsign) Then
                Dim blnIsLocalUser As Boolean
                blnIsLocalUser = objLocalDatabase.LocalUserContains(strCallsign)
                Dim RemoveDialog As DialogRemoveEmailUser
                RemoveDialog = New DialogRemoveEmailUser(strCallsign, blnIsLocalUser)
                If RemoveDialog.ShowDialog() = DialogResult.OK Then
                    ImapTrace("IMAP Removing e-mail account " & strCallsign)
                    ' The e-mail entry is removed and the grid refreshed first. The local user is
                    ' removed only if the confirmation dialog asked for it.
                    objLocalDatabase.EmailAuthorizedRemove(strCallsign)
                    DisplayAuthorizedCallsigns()
                    If RemoveDialog.blnRemoveLocalUser Then
                        ImapTrace("IMAP Removing local user " & strCallsign)
                        objLocalDatabase.RemoveLocalUser(strCallsign)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Reuses the add dialog, prefilled with the stored callsign and password. Only the password is
    ''' taken back, and unlike Add it is not trimmed. EmailAuthorizedAdd is called with the same
    ''' callsign to store the updated entry.
    ''' </summary>
    Private Sub btnEditCallsign_Click(sender As System.Object, e As System.EventArgs) Handles btnEditCallsign.Click
        Dim objRow As DataGridViewRow
        If grdAuthorizedCallsigns.SelectedRows.Count = 0 Then Exit Sub
        objRow = grdAuthorizedCallsigns.SelectedRows.Item(0)
        If Not objRow Is Nothing Then
            Dim strCallsign As String = CStr(objRow.Cells(0).Value)
            Dim objEntry As EmailAuthorizedEntry
            objEntry = objLocalDatabase.EmailAuthorizedGet(strCallsign)
            If Not objEntry Is Nothing Then
                Dim blnIsLocalUser As Boolean
                blnIsLocalUser = objLocalDatabase.LocalUserContains(strCallsign)
                Dim objDlg As New DialogAddAuthorizedCallsign(strCallsign, objEntry.Password, blnIsLocalUser)
                If objDlg.ShowDialog() = DialogResult.OK Then
                    objEntry.Password = objDlg.strPassword
                    objLocalDatabase.EmailAuthorizedAdd(objEntry)
                    DisplayAuthorizedCallsigns()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Registers the name as a local user after checking its syntax. Outside PostOffice mode, a
    ''' callsign must also have a stored password record, while a tactical address may lack one.
    ''' When a record exists and blnRequireLocalUserPassword is set, the shared strPassword is
    ''' hashed with the record's challenge and must equal the stored hash.
    ''' </summary>
    Private Sub AddLocalUser(strLocalUser As String)
        Dim strResults As String
        strResults = objLocalDatabase.LocalUserValidate(strLocalUser)
        If strResults <> "" Then
            System.Windows.Forms.MessageBox.Show("The syntax of " & strLocalUser & _
                                                 " is not a valid callsign or tactical address." & vbCrLf & strResults, _
                                                 "Invalid callsign", _
                                                  MessageBoxButtons.OK, _
                                                  MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Every exit after this line resets the cursor before showing a message, so the wait
        ' cursor never stays over a message box.
        Cursor = Cursors.WaitCursor

        Dim blnIsTacticalAddress As Boolean
        blnIsTacticalAddress = IsValidTacticalAddress(strLocalUser, False)

        'If this is a callsign and we are not in post office mode
        'check the password.
        If enmOperatingMode <> OperatingMode.PostOffice And (IsValidCallsign(strLocalUser) Or blnIsTacticalAddress) Then
            'Check that the user has a password.
            Dim pe As PasswordEntry = objLocalDatabase.FindPasswordEntry(strLocalUser)
            If pe Is Nothing And blnIsTacticalAddress = False Then
                Cursor = Cursors.Default
                System.Windows.Forms.MessageBox.Show("Error: The callsign " & strLocalUser & " does not have a known password.", _
                                                     "Missing password for callsign", _
                                                     MessageBoxButtons.OK, _
                                                     MessageBoxIcon.Error)
                Exit Sub
            End If

            'Check that the password is correct.
            If (pe IsNot Nothing And blnRequireLocalUserPassword) Then
                If WinlinkAuth.ChallengedPasswordString(pe.strChallenge, strPassword) <> pe.strPasswordHash Then
                    Cursor = Cursors.Default
                    System.Windows.Forms.MessageBox.Show("Error: The specified password is not correct for " & strLocalUser, _
                                                         "Incorrect password for callsign", _
                                                         MessageBoxButtons.OK, _
                                                         MessageBoxIcon.Error)
                    Exit Sub
                End If
            End If

        End If


        ' An empty result means the user was added. Any other text is the error message, which is
        ' shown to the operator.
        strResults = objLocalDatabase.AddLocalUser(strLocalUser)
        If strResults = "" Then
            Cursor = Cursors.Default
            Exit Sub
        End If

        Cursor = Cursors.Default
        MessageBox.Show(strResults, "Error adding " & strLocalUser, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)

    End Sub

    
End Class
