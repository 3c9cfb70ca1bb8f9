' Lets the user pin, for each RMS station and each hour of the day, a frequency ("Auto", "Block"
' or one of the station's channels) and a path quality, stored as one delimited string. On load
' the known channels are fetched, the saved string is parsed into dicPropOverride, and the grid is
' built from it with one callsign column plus a frequency/quality column pair per hour. Entering a
' cell drives two combo boxes: cmbRMS for the callsign column, and cmbFrequency listing the
' station's channels with their quality for that hour. A pick in either combo is written back into
' the grid. Save turns the grid back into the same string format and publishes it. Option Compare
' Text makes the "=" and "<>" string tests here, such as "Auto" or callsign checks,
' case-insensitive.
Option Compare Text

Public Class DialogPropagationMatrix

    ''' <summary>
    ''' Callsign to that station's channels, with channels enumerated in ascending key order; filled
    ''' once in Load and read when building the frequency list for an hour.
    ''' </summary>
    Private dicRMSChannels As SortedDictionary(Of String, SortedDictionary(Of Double, RoutingLib.ChannelDescriptor))

    ''' <summary>
    ''' Callsign to a 24-slot array indexed by hour, parsed from the saved string; it seeds the
    ''' grid, but Save reads the grid, not this dictionary.
    ''' </summary>
    Dim dicPropOverride As SortedDictionary(Of String, RoutingLib.PropOverride())

    ''' <summary>
    ''' Row and column of the last cell entered, set in grdPropagation_CellEnter; -1 until a cell is
    ''' entered; read by the frequency combo handler and the remove button.
    ''' </summary>
    Dim intCurrentRow As Integer = -1
    Dim intCurrentCol As Integer = -1

    ''' <summary>
    ''' Stays True until InitializeGrid finishes, so the CellEnter events raised while rows are
    ''' filled don't pop open the combo drop-downs.
    ''' </summary>
    Dim blnInitializing As Boolean = True


    Private Sub DialogPropagationMatrix_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        dicRMSChannels = objRouting.GetRMSChannels
        ' The leading empty item lets a row's callsign be cleared, which empties its hour cells
        ' via grdPropagation_CellValueChanged.
        cmbRMS.Items.Add("")
        For Each pair As KeyValuePair(Of String, SortedDictionary(Of Double, RoutingLib.ChannelDescriptor)) In dicRMSChannels
            If pair.Key <> strBaseCallsign Then cmbRMS.Items.Add(pair.Key)
        Next
        ' Must run before InitializeGrid, which creates one row per entry in dicPropOverride.
        SetupDeclaredOverrides()
        InitializeGrid()
    End Sub

    Private Sub SetupDeclaredOverrides()
        dicPropOverride = New SortedDictionary(Of String, RoutingLib.PropOverride())
        ' With no saved override the dictionary stays empty and the grid starts with no rows.
        If strPropagationOverride = "" Then Exit Sub

        Dim strRMSlist As String() = strPropagationOverride.Split("^"c)  'strRMSlist(i) = rms:f0/q0;f1/q1;...;f23/q23
        Dim strRMSpair As String()
        Dim strFQpair As String()
        ' 23 is the last hour index, used both as the array upper bound and, plus one, as the
        ' required entry count of 24.
        Dim frequencyHours As Integer = 24 - 1
        Dim propOverride As RoutingLib.PropOverride
        Dim arrRMSPropOverride As RoutingLib.PropOverride()
        For Each strRMS As String In strRMSlist
            strRMSpair = strRMS.Split(":"c)
            ' A record without exactly one colon is skipped without any message.
            If strRMSpair.Count = 2 Then
                Dim strRMScall As String = strRMSpair(0)
                Dim strFrequencies As String() = strRMSpair(1).Split(";"c)
                If strFrequencies.Count = frequencyHours + 1 Then
                    Try
                        ' A VB array bound of 23 gives 24 slots, one per hour 0 to 23.
                        arrRMSPropOverride = New RoutingLib.PropOverride(frequencyHours) {}
                        For hour As Integer = 0 To frequencyHours

                            strFQpair = strFrequencies(hour).Split("/"c)
                            ' An hour entry without exactly one slash leaves that slot at its
                            ' default.
                            If strFQpair.Count = 2 Then
                                propOverride = New RoutingLib.PropOverride
                                propOverride.strFrequency = strFQpair(0)
                                ' "Auto", "Block" and an empty frequency always get quality 0,
                                ' whatever follows the slash; "14.1/40" would give frequency
                                ' "14.1" and quality 40.
                                If strFQpair(0) = "Auto" Or strFQpair(0) = "Block" Or strFQpair(0) = "" Then
                                    propOverride.intPathQuality = 0
                                Else
                                    ' A non-numeric quality throws here, and the Catch drops the
                                    ' whole station, not just that hour.
                                    propOverride.intPathQuality = Convert.ToInt32(strFQpair(1).Trim)
                                End If
                                arrRMSPropOverride(hour) = propOverride
                            End If
                        Next hour
                        ' A repeated callsign makes Add throw, so only the first record for a
                        ' station is kept.
                        dicPropOverride.Add(strRMScall, arrRMSPropOverride)
                    Catch ex As Exception
                        Exception("[SetupDeclaredOverrides] " & Err.Description, False)
                    End Try
                End If
            End If

        Next strRMS
    End Sub
    ''' <summary>
    ''' Column layout: index 0 is the callsign, hour h's frequency is at 1+2h and its quality at
    ''' 2+2h, so hour 5 uses columns 11 and 12. The handlers below rely on this arithmetic.
    ''' </summary>
    Private Sub InitializeGrid()
        grdPropagation.AutoGenerateColumns = False
        grdPropagation.EditMode = DataGridViewEditMode.EditOnEnter

        'Column for RMS callsign
        Dim RMScallsign As DataGridViewColumn = New DataGridViewTextBoxColumn
        RMScallsign.DataPropertyName = "RMS"
        RMScallsign.Name = "RMS"
        RMScallsign.Width = 70
        RMScallsign.ReadOnly = True
        grdPropagation.Columns.Add(RMScallsign)

        Dim strName As String
        For i As Integer = 0 To 23
            'Columns for each hour of day
            Dim columnFrequency As DataGridViewColumn = New DataGridViewTextBoxColumn
            strName = (i).ToString("00") & "-Frequency"
            columnFrequency.DataPropertyName = strName
            columnFrequency.Name = strName
            columnFrequency.Width = 88
            ' Frequency cells are read-only so they change only through cmbFrequency, whose
            ' handler also sets the matching quality.
            columnFrequency.ReadOnly = True
            grdPropagation.Columns.Add(columnFrequency)
            grdPropagation.Columns.Item(strName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            Dim columnPosQuality As DataGridViewColumn = New DataGridViewTextBoxColumn
            strName = (i).ToString("00") & "-Quality"
            columnPosQuality.DataPropertyName = strName
            columnPosQuality.Name = strName
            columnPosQuality.Width = 70
            ' Quality cells can be typed into; grdPropagation_CellEndEdit clamps what is typed.
            columnPosQuality.ReadOnly = False
            grdPropagation.Columns.Add(columnPosQuality)
            grdPropagation.Columns.Item(strName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

        Next

        'anything to populate from existing dictionary override?
        For Each pair As KeyValuePair(Of String, RoutingLib.PropOverride()) In dicPropOverride
            ' One row per station, in the dictionary's sorted key order. The callsign is written
            ' before the hour cells, because a change to column 0 resets the row's hours to "Auto"
            ' in grdPropagation_CellValueChanged, and the loop below then overwrites that reset.
            Dim intRow As Integer = grdPropagation.Rows.Add
            grdPropagation.Rows(intRow).Cells(0).Value = pair.Key
            Dim intCol As Integer = 1
            For Each propOverride As RoutingLib.PropOverride In pair.Value
                grdPropagation.Rows(intRow).Cells(intCol).Value = propOverride.strFrequency
                intCol += 1
                grdPropagation.Rows(intRow).Cells(intCol).Value = propOverride.intPathQuality.ToString
                intCol += 1
            Next
        Next

        ' Shows the first row's callsign in cmbRMS so the combo matches the initially current row.
        If grdPropagation.Rows.Count > 0 Then
            Dim strRMS As String = grdPropagation.Rows(0).Cells(0).Value.ToString
            cmbRMS.SelectedText = strRMS
            cmbRMS.Text = strRMS
        End If
        blnInitializing = False
    End Sub


    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim sbPropOverride As New System.Text.StringBuilder

        Try
            ' Commits a quality still being typed, so it is included below after
            ' grdPropagation_CellEndEdit has clamped it.
            grdPropagation.EndEdit()
        Catch ex As Exception
            Exception("[DialogPropMatrix.btnSave_Click]: " & Err.Description, False)
        End Try

        ' Builds "callsign:f0/q0;...;f23/q23" per row, joined by "^", the same format
        ' SetupDeclaredOverrides parses. Rows whose callsign is empty, such as a row added but
        ' never assigned, are left out.
        For i As Integer = 0 To grdPropagation.Rows.Count - 1
            If grdPropagation.Rows(i).Cells(0) IsNot Nothing Then
                Dim strRMS As String = grdPropagation.Rows(i).Cells(0).FormattedValue.ToString
                If strRMS <> "" Then
                    If sbPropOverride.Length > 0 Then sbPropOverride.Append("^")
                    sbPropOverride.Append(strRMS)
                    sbPropOverride.Append(":")
                    Dim colIndex As Integer = 1
                    For j As Integer = 0 To 23
                        If j > 0 Then
                            sbPropOverride.Append(";")
                        End If
                        ' The frequency text is written as shown, so it can be "Auto", "Block" or
                        ' empty.
                        sbPropOverride.Append(grdPropagation.Rows(i).Cells(colIndex).FormattedValue.ToString)
                        sbPropOverride.Append("/")
                        colIndex += 1
                        Dim strQuality As String = grdPropagation.Rows(i).Cells(colIndex).FormattedValue.ToString.Trim
                        ' An empty quality becomes "0". Otherwise it is clamped to 0..99, so "150"
                        ' gives "99" and "-3" gives "0". Text that won't convert gives "35".
                        If strQuality = "" Then
                            strQuality = "0"
                        Else
                            Try
                                Dim intQuality As Integer = Convert.ToInt32(strQuality)
                                If intQuality < 0 Then intQuality = 0
                                If intQuality > 99 Then intQuality = 99
                                strQuality = intQuality.ToString
                            Catch ex As Exception
                                strQuality = "35"
                            End Try
                        End If
                        sbPropOverride.Append(strQuality)
                        colIndex += 1
                    Next j
                End If
            End If
        Next i

        ' The shared setting is updated first, so the writes below and any matrix build see the
        ' new value.
        strPropagationOverride = sbPropOverride.ToString

        objINIFile.WriteString("Properties", "Propagation Override", strPropagationOverride)

        ' Sent as a network parameter when the SQL database is in use, or when the Internet is
        ' available and sending to the CMS is enabled.
        If UseSQLdatabase() Or (blnInternetAvailable And blnSendToCMS) Then
            objRouting.SetNetworkParameter(strBaseCallsign, strPassword, "PropOverride", strPropagationOverride)
        End If

        If UseSQLdatabase() Then
            objSQLdatabase.SetNetworkParameter(strBaseCallsign, "PropOverride", strPropagationOverride)
        End If

        ' The offer to rebuild the propagation matrix is skipped in PostOffice and LocalStore
        ' modes.
        If Not enmOperatingMode = OperatingMode.PostOffice And Not enmOperatingMode = OperatingMode.LocalStore Then
            If InternetAvailable(15) Then
                Using dlgAsk As New AskMakePropagationMatrix
                dlgAsk.ShowDialog()
                If dlgAsk.Result = DialogResult.Yes Then
                    ' The delay passed here matches the 30 seconds the message tells the user.
                    SchedulePropagationUpdate(30)
                    MessageBox.Show("A propagation matrix build will start in about 30 seconds.")
                End If
                End Using
            Else
                MessageBox.Show("Internet isn't available, so parameter changes you've made can't be reported to a CMS.", "No Internet", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

        ForceRMStoCMSCheck()

        ' The INI file is flushed only after every update above, just before the dialog closes.
        objINIFile.Flush()

        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub


    ''' <summary>
    ''' Only a change in the callsign column matters; the hour cells written here also raise this
    ''' event but fail the column test. Any new callsign discards the row's previous hour settings.
    ''' </summary>
    Private Sub grdPropagation_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles grdPropagation.CellValueChanged

        If e.ColumnIndex = 0 Then
            Dim rowIndex As Integer = e.RowIndex
            If grdPropagation.Rows(e.RowIndex).Cells(e.ColumnIndex).FormattedValue.ToString = "" Then

                ' An emptied callsign clears every hour pair and the frequency list, since no
                ' station is left to list channels for.
                For hour As Integer = 0 To 23
                    Dim index As Integer = 1 + 2 * hour
                    grdPropagation.Rows(rowIndex).Cells(index).Value = ""
                    grdPropagation.Rows(rowIndex).Cells(index + 1).Value = ""
                Next hour
                cmbFrequency.Items.Clear()
            Else
                For hour As Integer = 0 To 23
                    Dim index As Integer = 1 + 2 * hour
                    ' A new callsign starts every hour at "Auto" with an empty quality.
                    grdPropagation.Rows(rowIndex).Cells(index).Value = "Auto"
                    grdPropagation.Rows(rowIndex).Cells(index + 1).Value = ""
                Next hour
            End If
        End If

    End Sub

    ''' <summary>
    ''' Lists every channel of the station with its path quality for the given hour, then "Block"
    ''' and "Auto". Each entry has the form "14.105  (Quality = 42)", which
    ''' cmbFrequency_SelectedIndexChanged parses back.
    ''' </summary>
    Private Sub SetupFrequencyListForHour(strRMSCallsign As String, intHour As Integer)
        If dicRMSChannels.ContainsKey(strRMSCallsign) = False Then
            ' For an unknown station the list is emptied, so no frequency is offered.
            cmbFrequency.Items.Clear()
            MessageBox.Show("The RMS " & strRMSCallsign & " is not known.")
            Exit Sub
        End If
        Dim dicChannels As SortedDictionary(Of Double, RoutingLib.ChannelDescriptor) = dicRMSChannels.Item(strRMSCallsign)
        cmbFrequency.Items.Clear()

        For Each channelPair As KeyValuePair(Of Double, RoutingLib.ChannelDescriptor) In dicChannels
            Dim channel As RoutingLib.ChannelDescriptor = channelPair.Value
            Dim strFrequency As String = channel.m_strFrequency
            ' Path quality is read per hour, so intHour must be 0 to 23.
            Dim Quality As Integer = channel.m_intPathQuality(intHour)
            cmbFrequency.Items.Add(strFrequency & "  (Quality = " & Quality.ToString & ")")
        Next channelPair

        cmbFrequency.Items.Add("Block")
        cmbFrequency.Items.Add("Auto")

    End Sub
    ''' <summary>
    ''' Picks the channel with the highest quality for the hour, with ties broken by higher
    ''' reliability. On a full tie the first in key order stays because the tests are strict. For
    ''' channels A (40, 60), B (40, 70) and C (30, 90), B wins. With no channels the cells get ""
    ''' and "-1". The callsign must be a key of dicRMSChannels, since Item throws otherwise.
    ''' </summary>
    Private Sub SetupBestFrequencyForHour(strRMSCallsign As String, intRow As Integer, intHour As Integer)
        Dim dicChannels As SortedDictionary(Of Double, RoutingLib.ChannelDescriptor) = dicRMSChannels.Item(strRMSCallsign)
        Dim strBestFrequency As String = ""
        Dim intBestQuality As Integer = -1
        Dim intBestReliability As Integer = -1
        For Each channelPair As KeyValuePair(Of Double, RoutingLib.ChannelDescriptor) In dicChannels
            Dim channel As RoutingLib.ChannelDescriptor = channelPair.Value
            Dim strFrequency As String = channel.m_strFrequency
            Dim intQuality As Integer = channel.m_intPathQuality(intHour)
            Dim intReliability As Integer = channel.m_intPathReliability(intHour)
            If intQuality > intBestQuality Or (intQuality = intBestQuality And intReliability > intBestReliability) Then
                intBestQuality = intQuality
                intBestReliability = intReliability
                strBestFrequency = strFrequency
            End If
        Next channelPair
        Dim index As Integer = 1 + 2 * intHour
        grdPropagation.Rows(intRow).Cells(index).Value = strBestFrequency
        grdPropagation.Rows(intRow).Cells(index + 1).Value = intBestQuality.ToString
    End Sub

    Private Sub grdPropagation_CellEnter(sender As Object, e As DataGridViewCellEventArgs) Handles grdPropagation.CellEnter
        intCurrentRow = e.RowIndex
        intCurrentCol = e.ColumnIndex
        ' The row's callsign decides what, if anything, the combos show; entering a quality column
        ' only records the position.
        Dim currentValue As Object = grdPropagation.Rows(intCurrentRow).Cells(0).FormattedValue
        If currentValue IsNot Nothing Then
            Dim strRMS As String = currentValue.ToString
            If intCurrentCol = 0 Then
                cmbRMS.SelectedText = strRMS
                cmbRMS.Text = strRMS
                ' An empty callsign opens the RMS drop-down to prompt for a station, but not while
                ' the grid is being built.
                If strRMS = "" And blnInitializing = False Then
                    cmbRMS.DroppedDown = True
                End If
            ElseIf strRMS IsNot Nothing AndAlso strRMS <> "" Then
                ' Odd columns are frequency cells, and (column - 1) \ 2 gives the hour: column 11
                ' gives hour 5.
                If (intCurrentCol - 1) Mod 2 = 0 Then
                    Dim intHour As Integer = (intCurrentCol - 1) \ 2
                    SetupFrequencyListForHour(strRMS, intHour)

                    'Show the current frequency of the selected cell in the frequency combo
                    Dim strFrequency As String = grdPropagation.Rows(intCurrentRow).Cells(intCurrentCol).FormattedValue.ToString
                    SetSelectedFrequency(strFrequency)
                    If blnInitializing = False Then
                        cmbFrequency.DroppedDown = True
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selects the first list item that begins with the cell's text, so "Auto" selects the "Auto"
    ''' entry. An empty cell or no match leaves the combo's selection unchanged.
    ''' </summary>
    Private Sub SetSelectedFrequency(strFrequency As String)
        If strFrequency = "" Then Exit Sub
        Dim index As Integer = -1
        For i As Integer = 0 To cmbFrequency.Items.Count - 1
            Dim frequencyListItem As String = cmbFrequency.Items.Item(i).ToString
            If frequencyListItem.StartsWith(strFrequency) Then
                index = i
                Exit For
            End If
        Next i
        If index >= 0 Then
            ' The handler is detached while selecting, so a selection made in code doesn't write
            ' back into the grid and overwrite the quality cell with the listed channel quality.
            RemoveHandler cmbFrequency.SelectedIndexChanged, AddressOf cmbFrequency_SelectedIndexChanged
            cmbFrequency.SelectedIndex = index
            cmbFrequency.SelectedText = cmbFrequency.Items.Item(index).ToString
            cmbFrequency.Text = cmbFrequency.Items.Item(index).ToString
            AddHandler cmbFrequency.SelectedIndexChanged, AddressOf cmbFrequency_SelectedIndexChanged
        End If

    End Sub

    Private Sub cmbFrequency_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbFrequency.SelectedIndexChanged
        If cmbFrequency.Text IsNot Nothing Then
            Dim strSelection As String = cmbFrequency.Text
            'remove the quality value
            Dim strFrequency As String
            Dim strQuality As String
            Dim trueBlock As Boolean
            ' "Block" and "Auto" clear the quality. trueBlock then makes the quality cell
            ' read-only, while a channel pick makes it editable again.
            If strSelection = "Block" Then
                strFrequency = "Block"
                strQuality = ""
                trueBlock = True
            ElseIf strSelection = "Auto" Then
                strFrequency = "Auto"
                strQuality = ""
                trueBlock = True
            Else
                ' For "14.105  (Quality = 42)", the frequency is the text before the first space
                ' ("14.105"). The quality is the text between "= " and ")" ("42"). An item missing
                ' any of these markers is ignored.
                Dim index As Integer = strSelection.IndexOf(" ")
                If index <= 0 Then Exit Sub
                strFrequency = strSelection.Substring(0, index)
                trueBlock = False
                index = strSelection.IndexOf("="c)
                If index <= 0 Then Exit Sub
                Dim index2 As Integer = strSelection.IndexOf(")"c, index)
                If index2 <= index Then Exit Sub
                strQuality = strSelection.Substring(index + 2, index2 - index - 2).Trim
            End If
            ' Writes only when the last entered cell is a frequency column, so a pick made while a
            ' quality cell or the callsign column is current changes nothing.
            If intCurrentCol > 0 And (intCurrentCol - 1) Mod 2 = 0 And intCurrentRow >= 0 Then
                grdPropagation.Rows(intCurrentRow).Cells(intCurrentCol).Value = strFrequency
                grdPropagation.Rows(intCurrentRow).Cells(intCurrentCol + 1).Value = strQuality
                grdPropagation.Rows(intCurrentRow).Cells(intCurrentCol + 1).ReadOnly = trueBlock
            End If
        End If
    End Sub

    Private Sub cmbRMS_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbRMS.SelectedIndexChanged
        Dim cell As Point = grdPropagation.CurrentCellAddress
        Dim y As Integer = cell.Y
        Dim x As Integer = cell.X

        ' Only a callsign cell takes the combo's text; writing it raises
        ' grdPropagation_CellValueChanged, which resets or clears that row's hours.
        If y >= 0 And x = 0 Then
            grdPropagation.Rows(y).Cells(0).Value = cmbRMS.Text
        End If
    End Sub

    Private Sub btnAddRMS_Click(sender As Object, e As EventArgs) Handles btnAddRMS.Click
        Dim rowIndex As Integer = grdPropagation.Rows.Add
        grdPropagation.Rows(rowIndex).Cells(0).Selected = True
    End Sub

    ''' <summary>
    ''' Quality columns are the even indexes from 2 upward. A typed value is clamped to 0..99, e.g.
    ''' "120" becomes "99". Text that won't convert is reported and left as typed, and Save later
    ''' stores it as "35".
    ''' </summary>
    Private Sub grdPropagation_CellEndEdit(sender As Object, e As DataGridViewCellEventArgs) Handles grdPropagation.CellEndEdit
        If e.ColumnIndex > 1 And e.ColumnIndex Mod 2 = 0 Then
            'even index = quality
            Dim strQuality As String = grdPropagation.Rows(e.RowIndex).Cells(e.ColumnIndex).FormattedValue.ToString.Trim
            If strQuality <> "" Then
                Try
                    Dim intQuality As Integer = Convert.ToInt32(strQuality)
                    If intQuality < 0 Then intQuality = 0
                    If intQuality > 99 Then intQuality = 99
                    strQuality = intQuality.ToString
                Catch ex As Exception
                    MsgBox("Invalid path quality value: " & strQuality)
                    Exit Sub
                End Try
                grdPropagation.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = strQuality
            End If
        End If
    End Sub

    Private Sub btnRemoveRMS_Click(sender As Object, e As EventArgs) Handles btnRemoveRMS.Click
        ' Acts on the last row entered, not on the selection, and only while that index is still
        ' within the grid.
        If intCurrentRow < 0 OrElse intCurrentRow >= grdPropagation.Rows.Count Then Exit Sub
        If grdPropagation.Rows(intCurrentRow).Cells(0).FormattedValue Is Nothing Then Exit Sub
        Dim strRMS As String = grdPropagation.Rows(intCurrentRow).Cells(0).FormattedValue.ToString
        If MessageBox.Show("Do you want to remove " & strRMS & "?", "Confirm removal", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Dim row As DataGridViewRow = grdPropagation.Rows(intCurrentRow)
            ' Save rebuilds the string from the grid, so dropping the row is what removes the
            ' station from the saved override.
            grdPropagation.Rows.Remove(row)
            If dicPropOverride.ContainsKey(strRMS) Then
                dicPropOverride.Remove(strRMS)
            End If
        End If

    End Sub
End Class
