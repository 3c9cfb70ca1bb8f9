' A dialog for the radio-only forwarding settings, which moves them between shared globals, the
' INI file and BlockedRMS.txt. On load, the controls take the current globals, and the checked
' list shows every RMS from objRouting.GetRMSList, checked unless the blocked file names it. Save
' copies the controls back to the globals and runs SaveSelectedRMS, stopping if it reports an
' error. It then registers network parameters, refreshes routing, flushes the INI file and may
' offer a propagation matrix build. Option Compare Text makes the file's <> string comparisons
' ignore case.
Option Compare Text

Public Class DialogRadioForwardingControl

    Private Sub DialogRadioForwardingControl_Load(sender As System.Object, e As System.EventArgs) Handles Me.Load
        Me.Cursor = Cursors.WaitCursor
        txtHopDelayExtra.Text = intHopDelayExtra.ToString
        chkRadioOnlyEndpoint.Checked = blnRadioOnlyEndpoint
        chkNoCMSForwarding.Checked = blnNoCMSForwarding
        btnRoForwardToSelectedRMS.Checked = blnRoForwardToSelectedRMS
        ' The two buttons are set as opposites so that one is checked, and their CheckedChanged
        ' handlers then enable or disable the list.
        btnRoForwardToAnyRMS.Checked = Not blnRoForwardToSelectedRMS
        InitializeRMSList()
        CheckButtons()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub InitializeRMSList()
        ' Starting with an empty array means a missing or unreadable BlockedRMS.txt leaves every
        ' station checked.
        Dim arrExcluded() As String = New String() {}
        Try
            arrExcluded = IO.File.ReadAllLines(strDataDirectory & "BlockedRMS.txt")
        Catch ex As Exception
            'Do nothing
        End Try
        Dim colRMS As List(Of String) = Nothing
        colRMS = objRouting.GetRMSList(strServiceCodes)
        For Each strCall As String In colRMS
            ' Enumerable.Contains needs an exact whole-line match, so a blocked line with stray
            ' spaces or different case still shows the station as checked.
            chkRoRMSforwardList.Items.Add(strCall, Not arrExcluded.Contains(strCall))
        Next

    End Sub

    Private Sub CheckButtons()

    End Sub

    Private Sub btnSave_Click(sender As System.Object, e As System.EventArgs) Handles btnSave.Click
        Me.Cursor = Cursors.WaitCursor
        blnRoForwardToSelectedRMS = btnRoForwardToSelectedRMS.Checked
        blnRadioOnlyEndpoint = chkRadioOnlyEndpoint.Checked
        blnNoCMSForwarding = chkNoCMSForwarding.Checked
        Try
            ' A non-numeric entry leaves intHopDelayExtra unchanged while the other settings are
            ' still saved.
            intHopDelayExtra = Convert.ToInt32(txtHopDelayExtra.Text.Trim)
        Catch ex As Exception
            'Do nothing
        End Try
        Dim strHopDelayParam As String = MakeForwardingParameters()
        ' The Hop Delay key is rewritten only when the new parameter string differs from the
        ' stored one.
        If strHopDelayParam <> objINIFile.GetString("Properties", "Hop Delay", "") Then
            objINIFile.WriteString("Properties", "Hop Delay", strHopDelayParam)
        End If
        objINIFile.WriteBoolean("Properties", "Radio-only Forward to selected RMS", blnRoForwardToSelectedRMS)

        ' If this fails, the dialog stays open, but the globals set above have already changed.
        Dim strError As String = SaveSelectedRMS()
        If strError <> "" Then
            Me.Cursor = Cursors.Default
            MsgBox(strError, MsgBoxStyle.Exclamation, "Error on forwarding selection")
            Exit Sub
        End If

        ' A registration error is shown but does not stop the rest of the save.
        Dim strErr As String = RegisterNetworkParameters
        If strErr <> "" Then
            Me.Cursor = Cursors.Default
            MsgBox(strErr, MsgBoxStyle.Exclamation, "Error registering parameters: " & strErr)
        End If
        blnPostVersionRecord = True

        If enmHFForwardMode = HFForwardMode.RadioNetwork Or blnEnableForwardToCMS Or blnEnableForwardToCMS Then
            strError = SetUpRoutingInformation()
            If strError <> "" Then RoutingLog("Error setting up routing info: " & strError, HybridOperatingMode())
        End If
        ForceRMStoCMSCheck()
        objINIFile.Flush()
        ReportMode()
        Me.Cursor = Cursors.Default
        ' The propagation prompt appears only with Internet available and outside Post Office and
        ' Local Store modes, and the warning appears only without Internet.
        Dim blnInternet As Boolean = InternetAvailable(15)
        If blnInternet And enmOperatingMode <> OperatingMode.PostOffice And
            enmOperatingMode <> OperatingMode.LocalStore Then
            Using dlgResult As New AskMakePropagationMatrix
            dlgResult.ShowDialog()
            If dlgResult.Result = DialogResult.Yes Then
                If WarnIfVoacapNotInstalled() Then
                    SchedulePropagationUpdate(30)
                    MessageBox.Show("A propagation matrix build will start in about 30 seconds.")
                End If
            End If
            End Using
        ElseIf Not blnInternet Then
            MessageBox.Show("Internet isn't available, so parameter changes you've made can't be reported to a CMS.", "No Internet", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Returns "" on success or an error message. In selected mode, each unchecked call becomes one
    ''' line, so three stations with one unchecked give a one-line file. In any-RMS mode the builder
    ''' stays empty, which clears the file and the excluded list.
    ''' </summary>
    Private Function SaveSelectedRMS() As String
        Dim strErr As String = ""
        Dim i As Integer
        Dim objBlockedRMS As New System.Text.StringBuilder
        Dim anyAllowed As Boolean = False
        If blnRoForwardToSelectedRMS Then
            For i = 0 To chkRoRMSforwardList.Items.Count - 1
                If chkRoRMSforwardList.GetItemChecked(i) Then
                    anyAllowed = True
                Else
                    objBlockedRMS.AppendLine(chkRoRMSforwardList.Items(i).ToString)
                End If
            Next
            If Not anyAllowed Then
                ' Returning here skips the file write, so BlockedRMS.txt keeps its previous
                ' contents.
                Return ("You must enable forwarding to at least one RMS")
            End If
        End If
        Try
            IO.File.WriteAllText(strDataDirectory & "BlockedRMS.txt", objBlockedRMS.ToString)
        Catch ex As Exception
            Exception("Unable to write list of selected RMS: " & ex.Message, False)
            strErr = "Unable to write list of selected RMS: " & ex.Message
            Return strErr
        End Try
        ' Any exception from SetExcludedRMS is swallowed, and the function returns whatever strErr
        ' held before it.
        Try
            If blnRoForwardToSelectedRMS Then
                strErr = SetExcludedRMS(objBlockedRMS.ToString)
            Else
                strErr = SetExcludedRMS("")
            End If
            If strErr <> "" Then Exception("Error setting excluded RMS: " & strErr, False)
        Catch

        End Try
        Return strErr
    End Function

    Private Sub btnCancel_Click(sender As System.Object, e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnRoForwardToAnyRMS_CheckedChanged(sender As Object, e As System.EventArgs) Handles btnRoForwardToAnyRMS.CheckedChanged
        ' Disables the list on every change of this button, and the selected button's handler
        ' turns it back on when that button becomes checked.
        chkRoRMSforwardList.Enabled = False
        btnRoSelectAllRMS.Enabled = False
        btnRoSelNoRMS.Enabled = False
    End Sub

    Private Sub btnRoForwardToSelectedRMS_CheckedChanged(sender As Object, e As System.EventArgs) Handles btnRoForwardToSelectedRMS.CheckedChanged
        chkRoRMSforwardList.Enabled = btnRoForwardToSelectedRMS.Checked
        btnRoSelectAllRMS.Enabled = btnRoForwardToSelectedRMS.Checked
        btnRoSelNoRMS.Enabled = btnRoForwardToSelectedRMS.Checked
    End Sub

    ''' <summary>
    ''' Checks every listed station; SaveSelectedRMS then blocks none of them.
    ''' </summary>
    Private Sub btnRoSelectAllRMS_Click(sender As System.Object, e As System.EventArgs) Handles btnRoSelectAllRMS.Click
        For i As Integer = 0 To chkRoRMSforwardList.Items.Count - 1
            chkRoRMSforwardList.SetItemChecked(i, True)
        Next
    End Sub

    Private Sub btnRoSelNoRMS_Click(sender As System.Object, e As System.EventArgs) Handles btnRoSelNoRMS.Click
        ' Unchecks every station, which SaveSelectedRMS rejects in selected mode because at least
        ' one must stay enabled.
        For i As Integer = 0 To chkRoRMSforwardList.Items.Count - 1
            chkRoRMSforwardList.SetItemChecked(i, False)
        Next
    End Sub

    Private Sub txtHopDelayExtra_TextChanged(sender As System.Object, e As System.EventArgs) Handles txtHopDelayExtra.TextChanged

    End Sub
End Class
