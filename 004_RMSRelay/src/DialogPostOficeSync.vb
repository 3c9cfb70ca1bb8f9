' Edits the post office sync settings and the list of sync stations. On load, the shared settings
' are copied into the controls, and the grid is filled from the shared station dictionary, with
' per-station statistics read from the database. The station buttons find their station through
' GetSelectedStation, which maps the current grid row back to the dictionary by the callsign cell.
' Add, remove, edit, clear and enable-toggle change the dictionary or the database straight away,
' so Cancel does not undo them. Save copies only the setting controls back to the shared variables
' and the INI file. Option Compare Text makes string "=" comparisons in this file
' case-insensitive.
Option Compare Text

Imports RMSDatabaseLib.RMSDatabaseLib

Public Class DialogPostOficeSync

    ''' <summary>
    ''' If the stored request action is neither Deny nor Allow, the Select Case leaves both radio
    ''' buttons as the designer set them.
    ''' </summary>
    Private Sub DialogPostOficeSync_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        chkPoSyncEnable.Checked = blnPoSyncEnable
        txtPoSyncPassword.Text = strPoSynPassword
        txtPoSyncIPAddress.Text = strPoSyncIPAddress
        txtPoSyncPort.Text = intPoSyncPort.ToString
        chkPoSyncDistributor.Checked = blnPoSyncDistributor
        chkPoSyncOnlyKnown.Checked = blnPoSyncOnlyKnown
        chkPoSyncTrace.Checked = blnPoSyncTrace
        txtPoSyncRetryTime.Text = intPoSyncRetryTime.ToString

        Select Case enmPoSyncRequestAction
            Case PoSyncRequestAction.Deny
                rboSyncRequestAllow.Checked = False
                rboSyncRequestDeny.Checked = True
            Case PoSyncRequestAction.Allow
                rboSyncRequestAllow.Checked = True
                rboSyncRequestDeny.Checked = False
        End Select

        LoadStationList()
    End Sub

    ''' <summary>
    ''' Clears and rebuilds the whole grid, so every caller that changes the dictionary or the
    ''' database calls it afterwards to keep the rows matching. Each station costs one statistics
    ''' query.
    ''' </summary>
    Private Sub LoadStationList()

        Cursor = Cursors.WaitCursor
        grdSyncStationList.Rows.Clear()
        For Each objEntry As KeyValuePair(Of String, PoSyncStation) In dicPoSyncStations
            Dim objPoSyncStation As PoSyncStation = objEntry.Value
            Dim intRowIndex As Integer = grdSyncStationList.Rows.Add()
            Dim objRow As DataGridViewRow = grdSyncStationList.Rows(intRowIndex)
            objRow.Cells("colEnable").Value = objPoSyncStation.blnEnable
            objRow.Cells("colCallsign").Value = objPoSyncStation.strCallsign
            objRow.Cells("colAddress").Value = objPoSyncStation.strAddress
            objRow.Cells("colPort").Value = objPoSyncStation.intPort.ToString
            objRow.Cells("colPassword").Value = objPoSyncStation.strPassword
            objRow.Cells("colLatitude").Value = objPoSyncStation.strLatitude
            objRow.Cells("colLongitude").Value = objPoSyncStation.strLongitude
            objRow.Cells("colNote").Value = objPoSyncStation.strNote

            Dim objStats As PoSyncStats = objSQLdatabase.PoSyncGetStats(objPoSyncStation.strCallsign)
            ' When no statistics are returned, a default object is used, so the station still gets
            ' a row instead of failing on a null reference.
            If objStats Is Nothing Then objStats = New PoSyncStats
            objRow.Cells("colNumPending").Value = objStats.intNumPending.ToString
            objRow.Cells("colNumTries").Value = objStats.intNumTries.ToString
            ' An unset date equals the default Date value, and its cell is left empty rather than
            ' formatted.
            If objStats.dttLastTry <> Nothing Then objRow.Cells("colLastTry").Value = FormatDate(objStats.dttLastTry, False)
            If objStats.dttLastSuccess <> Nothing Then objRow.Cells("colLastSuccess").Value = FormatDate(objStats.dttLastSuccess, False)
            If objStats.dttLastIncoming <> Nothing Then objRow.Cells("colLastIncoming").Value = FormatDate(objStats.dttLastIncoming, False)
        Next

        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The station dialog fills the new object. On OK the station is keyed by callsign, and a
    ''' duplicate callsign is reported and the new object dropped. The grid is reloaded in both
    ''' cases. The enable box is ticked, but that reaches the settings only if Save is pressed.
    ''' </summary>
    Private Sub btnPoSyncAdd_Click(sender As Object, e As EventArgs) Handles btnPoSyncAdd.Click
        Dim objPoSyncStation As New PoSyncStation
        Dim objDialog As New DialogPoSyncStation(objPoSyncStation)
        If objDialog.ShowDialog = DialogResult.OK Then
            If dicPoSyncStations.ContainsKey(objPoSyncStation.strCallsign) Then
                MessageBox.Show("The station " & objPoSyncStation.strCallsign & " is already being synchronized.")
            Else
                dicPoSyncStations.Add(objPoSyncStation.strCallsign, objPoSyncStation)
            End If

            LoadStationList()

            chkPoSyncEnable.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' The database row is removed before the dictionary entry. The grid reload then drops the row,
    ''' because the grid is rebuilt only from the dictionary.
    ''' </summary>
    Private Sub PoSyncRemoveStation_Click(sender As Object, e As EventArgs) Handles PoSyncRemoveStation.Click
        Dim objPoSyncStation As PoSyncStation = GetSelectedStation()
        If objPoSyncStation Is Nothing Then Exit Sub

        Dim strCallsign As String = objPoSyncStation.strCallsign
        Dim objResult As DialogResult = MessageBox.Show("Remove entry for " & strCallsign & "?", "Confirm removal",
            MessageBoxButtons.OKCancel)
        If objResult <> DialogResult.OK Then Exit Sub

        Cursor = Cursors.WaitCursor
        objSQLdatabase.PoSyncRemoveStation(strCallsign)
        dicPoSyncStations.Remove(strCallsign)
        Cursor = Cursors.Default

        LoadStationList()
    End Sub

    ''' <summary>
    ''' The dialog gets the dictionary's own station object, and the grid is refreshed only when the
    ''' dialog returns OK.
    ''' </summary>
    Private Sub PoSyncEditStation_Click(sender As Object, e As EventArgs) Handles PoSyncEditStation.Click
        Dim objPoSyncStation As PoSyncStation = GetSelectedStation()
        If objPoSyncStation Is Nothing Then Exit Sub
        Dim objDialog As New DialogPoSyncStation(objPoSyncStation)

        If objDialog.ShowDialog = DialogResult.OK Then
            LoadStationList()
        End If
    End Sub

    Private Sub btnClearPendingMessages_Click(sender As Object, e As EventArgs) Handles btnClearPendingMessages.Click
        Dim objPoSyncStation As PoSyncStation = GetSelectedStation()
        If objPoSyncStation Is Nothing Then Exit Sub

        Dim strCallsign As String = objPoSyncStation.strCallsign
        Dim objResult As DialogResult = MessageBox.Show("Clear all pending messages queued for " & strCallsign & "?",
            "Confirm clearing messages", MessageBoxButtons.OKCancel)
        If objResult <> DialogResult.OK Then Exit Sub

        ' Clears the queue for this callsign only. The reload then shows the new pending count
        ' from the statistics query.
        objSQLdatabase.DeletePendingMessages(strCallsign)
        LoadStationList()
    End Sub

    Private Sub btnRequestSync_Click(sender As Object, e As EventArgs) Handles btnRequestSync.Click
        Dim objPoSyncStation As PoSyncStation = GetSelectedStation()
        If objPoSyncStation Is Nothing Then Exit Sub

        Dim objDialog As New DialogRequestSync(objPoSyncStation)
        objDialog.ShowDialog()
    End Sub

    ''' <summary>
    ''' TestConnection returns an empty string on success. Any other text is shown unchanged as the
    ''' result.
    ''' </summary>
    Private Sub btnTestConnection_Click(sender As Object, e As EventArgs) Handles btnTestConnection.Click
        Dim objPoSyncStation As PoSyncStation = GetSelectedStation()
        If objPoSyncStation Is Nothing Then Exit Sub

        Cursor = Cursors.WaitCursor


        Dim strResults As String = objPostOfficeSync.TestConnection(objPoSyncStation)
        If strResults = "" Then strResults = "Successfully connected to " & objPoSyncStation.strCallsign _
            & vbCrLf & "Address: " & objPoSyncStation.strAddress & ":" & objPoSyncStation.intPort.ToString

        Cursor = Cursors.Default
        MessageBox.Show(strResults, "Completed test connection")
    End Sub

    ''' <summary>
    ''' Returns Nothing after telling the user why when the grid is empty or has no current cell. It
    ''' returns Nothing silently when the row's callsign is not in the dictionary.
    ''' </summary>
    Private Function GetSelectedStation() As PoSyncStation
        If grdSyncStationList.Rows.Count < 1 Then
            MessageBox.Show("You must add some stations before you can do this.")
            Return Nothing
        End If

        If grdSyncStationList.CurrentCell Is Nothing Then
            MessageBox.Show("No station is selected")
            Return Nothing
        End If

        Dim intRowIndex As Integer = grdSyncStationList.CurrentCell.RowIndex
        If intRowIndex < 0 Then
            MessageBox.Show("No station is selected")
            Return Nothing
        End If

        ' The callsign cell is the only link between a grid row and its dictionary entry.
        Dim strCallsign As String = grdSyncStationList.Rows(intRowIndex).Cells("colCallsign").Value.ToString
        If dicPoSyncStations.ContainsKey(strCallsign) Then
            Return dicPoSyncStations(strCallsign)
        Else
            Return Nothing
        End If
    End Function

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Validation stops the save before the check box, password and address values are copied.
        Dim intPort As Integer
        ' The port is stored in the shared variable as soon as it parses. If the retry time then
        ' fails, the new port stays in memory, but nothing is written to the INI file.
        If txtPoSyncPort.Text.Trim = "" Then
            MessageBox.Show("A port number must be specified")
            txtPoSyncPort.Focus()
            Exit Sub
        ElseIf Not Integer.TryParse(txtPoSyncPort.Text.Trim, intPort) Then
            MessageBox.Show("The port number must be a whole number")
            txtPoSyncPort.Focus()
            Exit Sub
        Else
            intPoSyncPort = intPort
        End If

        Dim intRetryTime As Integer
        If txtPoSyncRetryTime.Text.Trim = "" Then
            MessageBox.Show("A retry time must be specified")
            txtPoSyncRetryTime.Focus()
            Exit Sub
        ElseIf Not Integer.TryParse(txtPoSyncRetryTime.Text.Trim, intRetryTime) Then
            MessageBox.Show("The retry time must be a whole number")
            txtPoSyncRetryTime.Focus()
            Exit Sub
        Else
            intPoSyncRetryTime = intRetryTime
        End If

        ' The old enable value is kept so the listener is started or closed only when the setting
        ' actually changes.
        Dim blnOrigPoSyncEnable As Boolean = blnPoSyncEnable
        blnPoSyncEnable = chkPoSyncEnable.Checked
        blnPoSyncDistributor = chkPoSyncDistributor.Checked
        blnPoSyncOnlyKnown = chkPoSyncOnlyKnown.Checked
        blnPoSyncTrace = chkPoSyncTrace.Checked
        strPoSynPassword = txtPoSyncPassword.Text.Trim
        strPoSyncIPAddress = txtPoSyncIPAddress.Text.Trim

        ' The radio buttons work as a pair: anything other than Allow saves Deny.
        If rboSyncRequestAllow.Checked Then enmPoSyncRequestAction = PoSyncRequestAction.Allow Else enmPoSyncRequestAction = PoSyncRequestAction.Deny

        ' Writes the same section and keys that the settings are read from elsewhere. The enum
        ' goes out as its integer value.
        objINIFile.WriteInteger("Post Office Sync", "Port", intPoSyncPort)
        objINIFile.WriteInteger("Post Office Sync", "Retry Time", intPoSyncRetryTime)
        objINIFile.WriteInteger("Post Office Sync", "Sync Request Action", enmPoSyncRequestAction)
        objINIFile.WriteBoolean("Post Office Sync", "Enable", blnPoSyncEnable)
        objINIFile.WriteBoolean("Post Office Sync", "Distributor", blnPoSyncDistributor)
        objINIFile.WriteBoolean("Post Office Sync", "Only accept known stations", blnPoSyncOnlyKnown)
        objINIFile.WriteBoolean("Post Office Sync", "Log details", blnPoSyncTrace)
        objINIFile.WriteString("Post Office Sync", "Password", strPoSynPassword)
        objINIFile.WriteString("Post Office Sync", "IP Address", strPoSyncIPAddress)
        objINIFile.Flush()

        ' Off to on starts listening, on to off closes the listener, and an unchanged flag does
        ' neither. So this code does not restart a running listener when only the port, address or
        ' password change.
        If blnPoSyncEnable And Not blnOrigPoSyncEnable Then
            objPostOfficeSync.StartListening()
        ElseIf Not blnPoSyncEnable And blnOrigPoSyncEnable Then
            objPostOfficeSync.Close()
        End If
        objINIFile.Flush()

        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    ''' <summary>
    ''' Uses the current cell rather than the event arguments to find the clicked row and column.
    ''' Only the enable column is handled.
    ''' </summary>
    Private Sub grdSyncStationList_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles grdSyncStationList.CellContentClick
        Dim intRowIndex As Integer = grdSyncStationList.CurrentCell.RowIndex

        If intRowIndex < 0 Then Exit Sub

        Dim intColumn As Integer = grdSyncStationList.CurrentCell.ColumnIndex
        If intColumn = colEnable.Index Then
            Dim strCallsign As String = grdSyncStationList.Rows(intRowIndex).Cells("colCallsign").Value.ToString
            ' Item throws if the callsign is missing, unlike the ContainsKey check in
            ' GetSelectedStation.
            Dim objPoSyncStation As PoSyncStation = dicPoSyncStations.Item(strCallsign)

            ' EditedFormattedValue is read because a clicked check box cell has not yet committed
            ' its new Value when this event fires. For example, ticking an unticked box gives True
            ' here while Value still reads False.
            Dim blnChecked As Boolean = Convert.ToBoolean(grdSyncStationList.Rows(intRowIndex).Cells(intColumn).EditedFormattedValue)
            objPoSyncStation.blnEnable = blnChecked
            UpdateStation(objPoSyncStation)
        End If
    End Sub

    ''' <summary>
    ''' Saves the enable flag together with the packed station data under the callsign. A non-empty
    ''' response is treated as an error message and shown to the user.
    ''' </summary>
    Private Sub UpdateStation(objPoSyncStation As PoSyncStation)
        Dim strResponse As String = objSQLdatabase.PoSyncUpdateStation(objPoSyncStation.strCallsign, objPoSyncStation.blnEnable, PackPoSyncStation(objPoSyncStation))
        If strResponse <> "" Then MessageBox.Show("Error updating entry for " & objPoSyncStation.strCallsign & " -- " & strResponse)
    End Sub

End Class
