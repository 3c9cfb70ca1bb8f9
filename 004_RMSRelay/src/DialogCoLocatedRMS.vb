' Edits, checks and saves the list of co-located RMS stations: each station is a callsign, IP
' address and port, kept in a three-column grid. On load the grid is filled from the INI value
' "CoLocatedRMS", which holds entries of the form "CALL;IP;PORT" joined by "^". Save checks every
' row, writes that list and the enable flag back to the INI file, and passes the callsigns alone
' to the routing object and, when permitted, to the network and SQL database. A separate button
' tries a live connection to each listed station. Option Compare Text makes every string
' comparison here case-insensitive, including the callsign and duplicate checks.
Option Compare Text

Imports nsoftware.IPWorks

Public Class DialogCoLocatedRMS

    ''' <summary>
    ''' These column indices are used both on the grid cells and on the fields of a split
    ''' "CALL;IP;PORT" entry, so the grid column order must match the stored field order.
    ''' </summary>
    Dim intColCallsign As Integer = 0
    Dim intColIPaddress As Integer = 1
    Dim intColPort As Integer = 2

    Private Sub DialogCoLocatedRMS_Load(sender As Object, e As EventArgs) Handles Me.Load

        DisplayRMSList()

        ' The feature is only valid in RadioNetwork forward mode, so the flag is forced off before
        ' it sets the checkbox. Setting Checked raises CheckedChanged, and because the flag is
        ' already false outside that mode, no error box appears during load.
        If enmHFForwardMode <> HFForwardMode.RadioNetwork Then
            blnEnableCoLocatedRMS = False
        End If

        chkEnableCoLocatedRMS.Checked = blnEnableCoLocatedRMS

        SetButtons()

    End Sub

    ''' <summary>
    ''' The grid can only be edited while the feature is enabled.
    ''' </summary>
    Private Sub SetButtons()
        If chkEnableCoLocatedRMS.Checked Then
            grdRMS.Enabled = True
            grdRMS.Focus()
        Else
            grdRMS.Enabled = False
        End If

    End Sub

    Private Sub DisplayRMSList()

        Dim arrRMS() As String
        Dim strRMS As String
        Dim arrItems() As String
        Dim intRow As Integer
        Dim strList As String

        ' Removing one trailing "^" keeps Split from producing an empty last entry. An empty INI
        ' value still splits into one empty string, which the three-field test skips, so the grid
        ' ends up with four blank rows.
        strList = objINIFile.GetString("Properties", "CoLocatedRMS", "")
        If strList.EndsWith("^") Then strList = strList.Substring(0, strList.Length - 1)
        arrRMS = strList.Split("^"c)

        intRow = 0
        For Each strRMS In arrRMS
            arrItems = strRMS.Split(";"c)
            ' Entries with fewer than three fields are dropped silently. Any fields after the
            ' third are ignored.
            If arrItems.Count >= 3 Then
                Dim row = New DataGridViewRow()
                row.CreateCells(grdRMS)
                With row
                    .Cells(intColCallsign).Value = arrItems(intColCallsign)
                    .Cells(intColIPaddress).Value = arrItems(intColIPaddress)
                    .Cells(intColPort).Value = arrItems(intColPort)
                End With
                grdRMS.Rows.Add(row)
                intRow += 1
            End If
        Next

        ' Pads with blank rows until there are at least four, so the user always has empty lines
        ' to type into. If more than four entries are loaded, nothing is added.
        Do While intRow < 4
            Dim row = New DataGridViewRow()
            row.CreateCells(grdRMS)
            With row
                .Cells(intColCallsign).Value = ""
                .Cells(intColIPaddress).Value = ""
                .Cells(intColPort).Value = ""
            End With
            grdRMS.Rows.Add(row)
            intRow += 1
        Loop

        grdRMS.Refresh()

    End Sub

    ''' <summary>
    ''' Validates every row before anything is written. Any failure shows a message and exits,
    ''' leaving the INI file, the routing object and the network untouched. Rows with any empty
    ''' field are skipped without complaint.
    ''' </summary>
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        Dim intRow As Integer
        Dim row As DataGridViewRow
        Dim strCallsign As String
        Dim strIPaddress As String
        Dim strPort As String
        Dim strRMS As String
        Dim strList As String
        Dim arrRMS As New List(Of String)
        Dim strCoLocatedRMS As String
        Dim intPort As Integer
        Dim j As Integer
        Dim arrItems1() As String
        Dim arrItems2() As String

        For intRow = 0 To grdRMS.Rows.Count - 1
            row = grdRMS.Rows(intRow)
            If row IsNot Nothing Then
                ' The Value of every cell must be non-Nothing before ToString is called on it.
                If row.Cells(intColCallsign).Value IsNot Nothing And row.Cells(intColIPaddress).Value IsNot Nothing And row.Cells(intColPort).Value IsNot Nothing Then

                    strCallsign = row.Cells(intColCallsign).Value.ToString.Trim.ToUpper
                    strIPaddress = row.Cells(intColIPaddress).Value.ToString.Trim
                    strPort = row.Cells(intColPort).Value.ToString.Trim

                    ' Callsigns are upper-cased so the later duplicate checks and the stored
                    ' values are consistent.
                    If strCallsign <> "" And strIPaddress <> "" And strPort <> "" Then
                        If strCallsign.Contains("-") Then
                            MsgBox("RMS callsigns may not use SSIDs: " & strCallsign, MsgBoxStyle.Critical)
                            Exit Sub
                        End If

                        If strCallsign = strBaseCallsign Then
                            MsgBox("Do not include the callsign for this RMS in the list of co-located RMS: " & strCallsign, MsgBoxStyle.Critical)
                            Exit Sub
                        End If

                        ' Only counts dot-separated parts. Any text made of exactly four parts
                        ' passes this check.
                        If strIPaddress.Split("."c).Count <> 4 Then
                            MsgBox("Invalid IP address: " & strIPaddress, MsgBoxStyle.Critical)
                            Exit Sub
                        End If

                        Try
                            intPort = Convert.ToInt32(strPort)
                            If strIPaddress = "127.0.0.1" And intPort = intIncomingConnectionPort Then
                                MsgBox("Co-located RMS on this computer has same port number as this RMS: " & strCallsign)
                                Exit Sub
                            End If
                        Catch ex As Exception
                            MsgBox("Invalid port number: " & strPort)
                            Exit Sub
                        End Try
                        strRMS = strCallsign & ";" & strIPaddress & ";" & strPort
                        arrRMS.Add(strRMS)
                    End If

                End If
            End If
        Next

        strList = ""
        strCoLocatedRMS = ""
        For intRow = 0 To arrRMS.Count - 1
            strRMS = arrRMS(intRow)
            strList = strList & strRMS & "^"
            arrItems1 = strRMS.Split(";"c)
            strCoLocatedRMS = strCoLocatedRMS & arrItems1(0) & ";"
            For j = intRow + 1 To arrRMS.Count - 1
                arrItems2 = arrRMS(j).Split(";"c)

                If arrItems1(intColCallsign) = arrItems2(intColCallsign) Then
                    MsgBox("The same callsign is used by two co-located RMS: " & arrItems1(intColCallsign), MsgBoxStyle.Critical)
                    Exit Sub
                End If

                ' The strings are compared as text, so "8772" and "08772" count as different
                ' ports.
                If arrItems1(intColIPaddress) = arrItems2(intColIPaddress) And arrItems1(intColPort) = arrItems2(intColPort) Then
                    MsgBox("Two co-located RMS have the same IP and port addresses: " & arrItems1(intColCallsign) & "  " & arrItems2(intColCallsign), MsgBoxStyle.Critical)
                    Exit Sub
                End If
            Next
        Next

        ' The enable flag and the full list are saved even when the feature is disabled, so the
        ' station details survive being switched off.
        blnEnableCoLocatedRMS = chkEnableCoLocatedRMS.Checked
        objINIFile.WriteBoolean("Properties", "Enable CoLocated RMS", blnEnableCoLocatedRMS)

        If strList.Length > 0 Then
            If strList.EndsWith(";") Then
                strList = strList.Substring(0, strList.Length - 1)
            End If
        End If

        ' Removes the "^" added after the last entry so the stored value matches the format
        ' DisplayRMSList reads.
        If strList.Length > 0 Then
            If strList.EndsWith("^") Then
                strList = strList.Substring(0, strList.Length - 1)
            End If
        End If

        objINIFile.WriteString("Properties", "CoLocatedRMS", strList)

        ' When the feature is disabled, an empty callsign list is published, while the INI file
        ' keeps the full list.
        If blnEnableCoLocatedRMS = False Then
            strCoLocatedRMS = ""
        End If

        ' Removes the trailing ";" so that, for example, "CALL1;CALL2;" becomes "CALL1;CALL2".
        If strCoLocatedRMS.Length > 0 Then
            strCoLocatedRMS = strCoLocatedRMS.Substring(0, strCoLocatedRMS.Length - 1)
        End If

        objRouting.SetStringParameter("SITE CALLSIGN", strBaseCallsign)
        objRouting.SetStringParameter("COLOCATED RMS", strCoLocatedRMS)

        ' The callsign list is sent to the network only by a master RMS, or when the Internet is
        ' available and sending to CMS is enabled.
        If blnIsMasterRMS Or (blnInternetAvailable And blnSendToCMS) Then
            objRouting.SetNetworkParameter(strBaseCallsign, strPassword, "CoLocatedRMS", strCoLocatedRMS)
        End If

        If UseSQLdatabase() Then
            objSQLdatabase.SetNetworkParameter(strBaseCallsign, "CoLocatedRMS", strCoLocatedRMS)
        End If

        ' Outside PostOffice mode, the user is offered a propagation matrix rebuild, which is
        ' scheduled with a 30-second delay.
        If enmOperatingMode <> OperatingMode.PostOffice Then
            Using frm As New AskMakePropagationMatrix
            frm.ShowDialog()

            If frm.Result = DialogResult.Yes Then
                SchedulePropagationUpdate(30)
                MessageBox.Show("A propagation matrix build will start in about 30 seconds.")
            End If
            End Using
        End If

        ForceRMStoCMSCheck()

        Close()

    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub grdRMS_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles grdRMS.CellEnter

        Dim intCol As Integer
        Dim intRow As Integer
        Dim row As DataGridViewRow

        intCol = e.ColumnIndex
        intRow = e.RowIndex

        row = grdRMS.Rows(intRow)
        If row IsNot Nothing Then
            If row.Cells(intCol).Value IsNot Nothing Then
                If row.Cells(intCol).Value.ToString = "" Then
                    If intCol = intColIPaddress Then
                        grdRMS.Rows(intRow).Cells(intCol).Value = "127.0.0.1"
                    ElseIf intCol = intColPort Then
                        grdRMS.Rows(intRow).Cells(intCol).Value = "8772"
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' After the callsign is edited, it is trimmed and upper-cased, and an empty or missing IP or
    ''' port in the same row is filled with the same defaults used on cell entry. A blank callsign
    ''' changes nothing.
    ''' </summary>
    Private Sub grdRMS_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles grdRMS.CellEndEdit

        Dim intCol As Integer
        Dim intRow As Integer
        Dim row As DataGridViewRow
        Dim strText As String

        intCol = e.ColumnIndex
        intRow = e.RowIndex

        row = grdRMS.Rows(intRow)
        If row IsNot Nothing Then
            If row.Cells(intCol).Value IsNot Nothing Then

                If intCol = intColCallsign Then
                    If row.Cells(intColCallsign).Value Is Nothing Then
                        strText = ""
                    Else
                        strText = row.Cells(intColCallsign).Value.ToString.Trim.ToUpper
                    End If

                    If strText <> "" Then
                        grdRMS.Rows(intRow).Cells(intCol).Value = strText

                        If row.Cells(intColIPaddress).Value Is Nothing Then
                            row.Cells(intColIPaddress).Value = "127.0.0.1"
                        Else
                            strText = row.Cells(intColIPaddress).Value.ToString.Trim
                            If strText = "" Then
                                row.Cells(intColIPaddress).Value = "127.0.0.1"
                            End If
                        End If

                        If row.Cells(intColPort).Value Is Nothing Then
                            row.Cells(intColPort).Value = "8772"
                        Else
                            strText = row.Cells(intColPort).Value.ToString.Trim
                            If strText = "" Then
                                row.Cells(intColPort).Value = "8772"
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Uses the same row filtering, IP check and port check as save. It does not check for SSIDs,
    ''' this RMS's own callsign or duplicates. On a validation error it restores the cursor and
    ''' hides the status text before exiting.
    ''' </summary>
    Private Sub btnTestConnections_Click(sender As Object, e As EventArgs) Handles btnTestConnections.Click

        Dim intRow As Integer
        Dim row As DataGridViewRow
        Dim strCallsign As String
        Dim strIPaddress As String
        Dim strPort As String
        Dim intPort As Integer
        Dim intNumRMS As Integer = 0
        Dim intNumConnected As Integer = 0
        Dim intNumFailed As Integer = 0
        Dim objRMS As Ipport

        Cursor = Cursors.WaitCursor
        txtTestConnection.Visible = True

        For intRow = 0 To grdRMS.Rows.Count - 1
            row = grdRMS.Rows(intRow)
            If row IsNot Nothing Then
                If row.Cells(intColCallsign).Value IsNot Nothing And row.Cells(intColIPaddress).Value IsNot Nothing And row.Cells(intColPort).Value IsNot Nothing Then

                    strCallsign = row.Cells(intColCallsign).Value.ToString.Trim.ToUpper
                    strIPaddress = row.Cells(intColIPaddress).Value.ToString.Trim
                    strPort = row.Cells(intColPort).Value.ToString.Trim

                    If strCallsign <> "" And strIPaddress <> "" And strPort <> "" Then
                        ' Counts every complete row, so the final summary can tell "no stations
                        ' entered" apart from results.
                        intNumRMS += 1

                        If strIPaddress.Split("."c).Count <> 4 Then
                            Cursor = Cursors.Default
                            txtTestConnection.Visible = False
                            MsgBox("Invalid IP address: " & strIPaddress, MsgBoxStyle.Critical)
                            Exit Sub
                        End If

                        Try
                            intPort = Convert.ToInt32(strPort)
                            If strIPaddress = "127.0.0.1" And intPort = intIncomingConnectionPort Then
                                Cursor = Cursors.Default
                                txtTestConnection.Visible = False
                                MsgBox("Co-located RMS on this computer has same port number as this RMS: " & strCallsign)
                                Exit Sub
                            End If
                        Catch ex As Exception
                            Cursor = Cursors.Default
                            txtTestConnection.Visible = False
                            MsgBox("Invalid port number: " & strPort)
                            Exit Sub
                        End Try

                        txtTestConnection.Text = "Testing connection to " & strCallsign & " at " & strIPaddress & ":" & strPort
                        txtTestConnection.Refresh()
                        ' The connection attempt blocks the UI thread, so DoEvents lets the status
                        ' text repaint before it starts.
                        Application.DoEvents()
                        ' A Nothing result counts as a failure, which is reported at once and then
                        ' counted in the summary.
                        objRMS = objWL2KInterop.ConnectToIP(strIPaddress, intPort, 30)
                        If objRMS Is Nothing Then
                            intNumFailed += 1
                            txtTestConnection.Text = "Unable to connect to " & strCallsign & " at " & strIPaddress & ":" & strPort
                            MsgBox("Unable to connect to " & strCallsign & " at " & strIPaddress & ":" & strPort, MsgBoxStyle.Exclamation)
                        Else
                            txtTestConnection.Text = "Successfully connected to " & strCallsign
                            intNumConnected += 1
                            ' A successful test connection is closed and disposed right away,
                            ' followed by a one-second pause before the next station.
                            objRMS.Disconnect()
                            objRMS.Dispose()
                            Threading.Thread.Sleep(1000)
                        End If

                        Application.DoEvents()
                    End If
                End If
            End If
        Next

        txtTestConnection.Visible = False
        Cursor = Cursors.Default

        If intNumRMS = 0 Then
            MsgBox("You have not provided information about any co-located RMS.", MsgBoxStyle.Information)
        Else
            MsgBox("Successfully connected to " & intNumConnected.ToString & ".  Unable to connect to " & intNumFailed.ToString & ".", MsgBoxStyle.Information)
        End If

    End Sub

    Private Sub chkEnableCoLocatedRMS_CheckedChanged(sender As Object, e As EventArgs) Handles chkEnableCoLocatedRMS.CheckedChanged

        ' Turning the feature on outside RadioNetwork mode is rejected by clearing the box again.
        ' That change re-enters this handler with Checked false, so SetButtons runs and the grid
        ' stays disabled.
        If chkEnableCoLocatedRMS.Checked Then
            If enmHFForwardMode <> HFForwardMode.RadioNetwork Then
                MsgBox("Co-located RMS may be used only when the RMS is set to operate as a node in the Winlink Hybrid Network.", MsgBoxStyle.Critical)
                chkEnableCoLocatedRMS.Checked = False
            End If
        End If

        SetButtons()

    End Sub
End Class
