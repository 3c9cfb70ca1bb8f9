' Option Compare Text makes this file's string comparisons case-insensitive. The dialog edits the
' local-user settings and the local users list. On load it copies the shared flags and lifetime
' into its controls and fills the list box from objLocalDatabase. Save writes the values back to
' the shared variables and objINIFile, then flushes before closing. Add, Remove and Purge each
' change the database and then call DisplayLocalUsers, so the list box shows the stored list
' again.
Option Compare Text

Imports WinlinkInterop.Enumerations

Public Class DialogLocalUsers
    Private Sub DialogLocalUsers_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        chkHoldLocalUserMail.Checked = blnHoldLocalUserMail
        chkAutoAddLocalUsers.Checked = blnAutoAddLocalUsers
        txtTimeToLive.Text = intLocalUserLifetime.ToString
        DisplayLocalUsers()
    End Sub

    ''' <summary>
    ''' Clearing first keeps repeated refreshes after add, remove or purge from duplicating entries.
    ''' The order shown is whatever LocalUsersList returns.
    ''' </summary>
    Private Sub DisplayLocalUsers()
        Dim lstUsers As List(Of String)

        lstLocalUsers.Items.Clear()
        lstUsers = objLocalDatabase.LocalUsersList()
        For Each u As String In lstUsers
            lstLocalUsers.Items.Add(u)
        Next
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        blnHoldLocalUserMail = chkHoldLocalUserMail.Checked
        objINIFile.WriteBoolean("Properties", "Hold local user mail", blnHoldLocalUserMail)
        blnAutoAddLocalUsers = chkAutoAddLocalUsers.Checked
        objINIFile.WriteBoolean("Properties", "Automatically add users to local users list", blnAutoAddLocalUsers)

        Dim str As String = txtTimeToLive.Text.Trim
        ' Text that is not a whole number leaves the previous lifetime in place and unsaved, but both
        ' check boxes are still written. A value of 0 means entries never expire.
        Dim intLifetime As Integer
        If Integer.TryParse(str, intLifetime) Then
            intLocalUserLifetime = intLifetime
            SavePropertiesData("Local User Expiration", intLocalUserLifetime)
        End If
        ' Flush runs whether or not the lifetime parsed, so the two check box values always reach
        ' the INI store before the dialog closes.
        objINIFile.Flush()

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub


    Private Sub btnLocalUserAdd_Click(sender As Object, e As EventArgs) Handles btnLocalUserAdd.Click
        Dim strLocalUser As String = ""
        Dim strMsg As String
        Dim strLocalPassword As String = ""

        If blnRequireLocalUserPassword Then
            Dim frmAddUser As New frmAddLocalUser
            frmAddUser.ShowDialog()
            ' Names are trimmed and upper-cased before any check. A blank entry from either form
            ' becomes "" and skips all the work below.
            strLocalUser = frmAddUser.LocalUser.Trim.ToUpper
            strLocalPassword = frmAddUser.Password
        Else
            Dim frmAddUserNopw As New AddLocalUserNoPassword
            frmAddUserNopw.ShowDialog()
            strLocalUser = frmAddUserNopw.LocalUser.Trim.ToUpper
        End If

        If strLocalUser <> "" Then
            ' An empty result means the syntax is accepted. Any other text is the reason, which is
            ' appended to the error shown.
            strMsg = objLocalDatabase.LocalUserValidate(strLocalUser)
            If strMsg <> "" Then
                MessageBox.Show("The syntax of " & strLocalUser & " is not a valid callsign or tactical address." & vbCrLf & strMsg, "Invalid callsign", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Else
                Dim pwe As PasswordEntry = Nothing
                Dim blnTacticalAddress As Boolean

                'Ensure operator has password before adding user
                Cursor = Cursors.WaitCursor
                blnTacticalAddress = IsValidTacticalAddress(strLocalUser, False)
                ' And/Or here evaluate both sides, so IsValidCallsign runs even in PostOffice
                ' mode. The password checks are skipped entirely in PostOffice mode, or when the
                ' name is neither a callsign nor a tactical address.
                If Not enmOperatingMode = OperatingMode.PostOffice And (IsValidCallsign(strLocalUser) Or blnTacticalAddress) Then
                    pwe = objLocalDatabase.FindPasswordEntry(strLocalUser)
                    ' A tactical address with no password entry is allowed through. A callsign
                    ' with no entry stops here, with the cursor restored first.
                    If pwe Is Nothing And Not blnTacticalAddress Then
                        Cursor = Cursors.Default
                        MessageBox.Show("Error: The callsign " & strLocalUser & " does not have a known password.",
                                   "Missing password for callsign",
                                   MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Exit Sub
                    End If

                    If pwe IsNot Nothing And blnRequireLocalUserPassword Then
                        ' The typed password is combined with the stored challenge and compared to
                        ' the stored hash. Without the password requirement, strLocalPassword
                        ' stays "" and this comparison never runs.
                        If WinlinkAuth.ChallengedPasswordString(pwe.strChallenge, strLocalPassword) <> pwe.strPasswordHash Then
                            Cursor = Cursors.Default
                            MessageBox.Show("Error: The specified password is not correct for " & strLocalUser,
                                       "Incorrect password for callsign",
                                       MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Exit Sub
                        End If
                    End If
                End If

                'Correct password, now add to list
                strMsg = objLocalDatabase.AddLocalUser(strLocalUser)
                ' AddLocalUser returns "" on success. Both branches reset the wait cursor set
                ' above.
                If strMsg = "" Then
                    Cursor = Cursors.Default
                    DisplayLocalUsers()
                Else
                    Cursor = Cursors.Default
                    MessageBox.Show(strMsg, "Error adding " & strLocalUser, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
        End If
    End Sub

    Private Sub btnLocalUserRemove_Click(sender As Object, e As EventArgs) Handles btnLocalUserRemove.Click
        ' The selected names are captured up front. The list box is refreshed only once, after
        ' every removal is done.
        Dim searches As List(Of String) = SelectedLocalUsers()

        If searches.Count = 0 Then
            Exit Sub
        End If

        ' A single selection names the user in the prompt, while several show a count; for
        ' example, three selected gives "Remove 3 local users?". Cancel removes nothing.
        If searches.Count = 1 Then
            If MsgBox("Remove " & searches.Item(0).ToString & "?", vbOKCancel) <> vbOK Then
                Exit Sub
            End If
        Else
            If MsgBox("Remove " & searches.Count.ToString & " local users?", vbOKCancel) <> vbOK Then
                Exit Sub
            End If
        End If

        Cursor = Cursors.WaitCursor
        For Each s In searches
            objLocalDatabase.RemoveLocalUser(s)
        Next
        Cursor = Cursors.Default
        DisplayLocalUsers()
    End Sub

    Private Function SelectedLocalUsers() As List(Of String)
        Dim si As New List(Of String)

        For Each i As Integer In lstLocalUsers.SelectedIndices
            si.Add(lstLocalUsers.Items(i).ToString)
        Next
        Return si
    End Function

    Private Sub btnPurgeAllLocalUsers_Click(sender As Object, e As EventArgs) Handles btnPurgeAllLocalUsers.Click
        ' Any answer other than Yes leaves the database and the list untouched.
        If MsgBox("Do you want to remove ALL local users?", vbYesNo + vbQuestion) <> vbYes Then
            Exit Sub
        End If
        objLocalDatabase.PurgeAllLocalUsers()
        DisplayLocalUsers()
    End Sub
End Class
