Option Compare Text

Imports System.Windows.Forms.DataGridView

Public Class ViewRMSstatus

    Private blnBusy As Boolean = False
    ''' <summary>
    ''' These indexes must follow the column order set in the designer.
    ''' </summary>
    Private intColRMS As Integer = 0
    Private intColStatus As Integer = 1
    Private intColFailures As Integer = 2
    Private intColNotes As Integer = 3
    Private dttLastRefresh As Date = Date.UtcNow
    Private intHoldRefreshSeconds As Integer = 0
    ''' <summary>
    ''' Starting at the current time means release and retry clicks in the first 500 ms after
    ''' opening are ignored.
    ''' </summary>
    Private dttLastRelease As Date = Date.UtcNow

    Private Sub ViewRMSstatus_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Restore the form position and size from the ini file
        Me.Top = objINIFile.GetString("RMS Status Form", "Top", "200")
        ' Each stored string converts implicitly to Integer; a non-numeric value in the ini file
        ' throws InvalidCastException.
        Me.Left = objINIFile.GetString("RMS Status Form", "Left", "200")
        Me.Width = objINIFile.GetString("RMS Status Form", "Width", "900")
        Me.Height = objINIFile.GetString("RMS Status Form", "Height", "500")
 
        ' Wait for the form to completely load
        tmrStartup.Start()

    End Sub

    ''' <summary>
    ''' tmrStartup keeps the default 100 ms interval and runs once, so the first fill happens after
    ''' Load has returned.
    ''' </summary>
    Private Sub tmrStartup_Tick_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStartup.Tick

        ' Stop this timer
        tmrStartup.Stop()

        ' Refresh the data
        RefreshDataGrid()

        ' Start regular timer to refresh the data
        tmrRMSstatus.Start()

    End Sub

    Private Sub tmrRMSsatus_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrRMSstatus.Tick

        ' Suspend this until we have done the refresh
        tmrRMSstatus.Stop()

        ' Reduce the holdup
        intHoldRefreshSeconds -= 1

        ' Check if ok to refresh
        If Date.UtcNow.Subtract(dttLastRefresh).TotalSeconds >= 20 Then
            ' A refresh needs at least 20 seconds since the last one and the selection hold used
            ' up; since each one-second tick takes one off the hold, choosing a row delays the
            ' refresh by about 30 ticks, so Rows.Clear does not drop the selection too soon.
            If Not blnBusy And intHoldRefreshSeconds <= 0 Then
                ' Not updated in the last 20 seconds and not currently doing a refresh - go ahead
                RefreshDataGrid()
            End If
        End If

        ' Start again in a second
        tmrRMSstatus.Start()

    End Sub

    Private Sub ViewRMSstatus_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
    End Sub

    Private Sub RefreshDataGrid()
        ' Displays the status of all RMS being held

        Dim blnFound As Boolean
        Dim lstHeldRMS As List(Of BlockClass)

        ' Ensure only one instance of this routine running
        If blnBusy Then Exit Sub
        blnBusy = True

        blnFound = False

        ' Show the busy cursor
        Me.Cursor = Cursors.WaitCursor

        ' First add the list of RMS we currently cannot contact
        lstHeldRMS = Globals.UnreachableRMSList(True)

        If Not objRouting Is Nothing Then
            Dim lstExported As List(Of BlockClass) = objRouting.BlockingRMS(strBaseCallsign)

            ' Now add any blocked RMS that are not already on the list
            For Each itmX In lstExported
                blnFound = False
                For Each itmY In lstHeldRMS
                    ' Option Compare Text makes this match ignore case; an entry already on the
                    ' unreachable list is kept and the routing entry is dropped.
                    If itmY.m_strItem = itmX.m_strItem Then
                        blnFound = True
                        Exit For
                    End If
                Next
                If Not blnFound Then lstHeldRMS.Add(itmX)
            Next
        End If

        ' Now populate the datagrid
        AddRMSToDataGrid(lstHeldRMS)

        dttLastRefresh = Date.UtcNow
        ' Repopulating the grid can raise SelectionChanged, which sets a 30 second hold; clearing
        ' it after the repopulation stops the grid's own changes from postponing the next refresh.
        intHoldRefreshSeconds = 0          ' Clear any hold on the regular refresh

        ' Not busy
        blnBusy = False

        ' Reset cursor
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub AddRMSToDataGrid(ByVal lstHeldRMS As List(Of BlockClass))
        Dim intCount As Integer = 0
        Dim reason As BlockReason
        Dim rowX As DataGridViewRow

        ' Populate the RMS held list in the datagrid
        grdRMSList.Rows.Clear()
        For Each itmX In lstHeldRMS
            reason = itmX.m_enmReason
            ' Permanent exclusions are neither shown nor counted in the status line.
            If Not reason = BlockReason.Excluded Then
                intCount += 1
                rowX = New DataGridViewRow
                rowX.CreateCells(grdRMSList)
                With rowX
                    .Cells(intColRMS).Value = itmX.m_strItem
                    Select Case reason

                        Case BlockReason.Excluded
                            .Cells(intColStatus).Value = "Excluded"
                            .Cells(intColFailures).Value = ""
                            .Cells(intColNotes).Value = "Permanently excluded by this RMS"

                        Case BlockReason.ExcludedOther
                            .Cells(intColStatus).Value = "Excluded"
                            .Cells(intColFailures).Value = ""
                            .Cells(intColNotes).Value = strBaseCallsign & " is being excluded by " & itmX.m_strItem

                        Case BlockReason.Busy
                            .Cells(intColStatus).Value = "Busy"
                            .Cells(intColFailures).Value = RMSBusyFailures(itmX.m_strItem).ToString
                            .Cells(intColNotes).Value = "Holding time remaining = " & FormatHoldTime(itmX.m_dblDelay)

                        Case BlockReason.Unreachable
                            .Cells(intColStatus).Value = "No answer"
                            .Cells(intColFailures).Value = RMSUnreachableCount(itmX.m_strItem).ToString
                            .Cells(intColNotes).Value = "Holding time remaining = " & FormatHoldTime(itmX.m_dblDelay)
                    End Select

                    grdRMSList.Rows.Add(rowX)
                End With
            End If
        Next
        grdRMSList.Refresh()

        If intCount = 1 Then
            lblStatus.Text = "One RMS is being held"
        ElseIf intCount > 0 Then
            lblStatus.Text = ("There are " & intCount.ToString & " RMS being held")
        Else
            lblStatus.Text = "There are no RMS being held"
        End If

    End Sub

    Private Function FormatHoldTime(dblHoldTime As Double) As String
        Dim intMinutes, intSeconds As Integer

        ' Convert.ToInt32 rounds to the nearest whole second, so 125.6 gives 126, shown as "2:06".
        ' A value outside the Int32 range throws OverflowException.
        intMinutes = Math.DivRem(Convert.ToInt32(dblHoldTime), 60, intSeconds)

        Return intMinutes.ToString & ":" & intSeconds.ToString("D2")

    End Function

    Private Sub ViewRMSstatus_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        ' This window has closed
        ' Record the size and location in case we launch a new instance
        If Me.WindowState = FormWindowState.Normal Then
            ' Only a normal window's bounds are saved, so minimised or maximised bounds are never
            ' restored.
            objINIFile.WriteString("RMS Status Form", "Top", Me.Top.ToString)
            objINIFile.WriteString("RMS Status Form", "Left", Me.Left.ToString)
            objINIFile.WriteString("RMS Status Form", "Width", Me.Width.ToString)
            objINIFile.WriteString("RMS Status Form", "Height", Me.Height.ToString)
        End If


    End Sub

    Private Sub mnuAllowRetry_Click(sender As Object, e As EventArgs) Handles mnuAllowRetry.Click
        Dim rowsX As DataGridViewSelectedRowCollection
        Dim rowX As DataGridViewRow
        Dim strRMS As String

        ' Ensure we don't do this too often
        If Date.UtcNow.Subtract(dttLastRelease).TotalMilliseconds < 500 Then Exit Sub

        rowsX = grdRMSList.SelectedRows

        If rowsX Is Nothing Then
            Exit Sub
        ElseIf rowsX.Count = 0 Then
            Exit Sub
        End If

        ' Remember we are doing stuff here...
        blnBusy = True

        ' blnBusy stays set while the message boxes are open because the form's timers still tick
        ' during a modal dialog, and a refresh there would clear the rows being acted on.
        rowX = rowsX(0)
        ' This text must match the status written in AddRMSToDataGrid, as it is the only marker of
        ' an excluded row; under Option Compare Text the comparison ignores case.
        If CStr(rowX.Cells(intColStatus).Value) = "Excluded" Then
            MsgBox("You cannot retry an excluded RMS", MsgBoxStyle.Information)
            blnBusy = False
            Exit Sub
        End If

        strRMS = CStr(rowX.Cells(intColRMS).Value)

        If MsgBox("Retry connection to " & strRMS & "?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            AllowRMSRetry(strRMS, "Manual retry")

            ' Mark last release time to avoid dual release
            dttLastRelease = Date.UtcNow

            ' Refresh list
            blnBusy = False
            ' blnBusy must be cleared first, otherwise RefreshDataGrid exits at once without
            ' refreshing.
            RefreshDataGrid()

        Else
            blnBusy = False
        End If

    End Sub

    Private Sub grdRMSList_SelectionChanged(sender As Object, e As EventArgs) Handles grdRMSList.SelectionChanged
        ' Any selection change, including one caused by clearing or adding rows, sets this hold.
        intHoldRefreshSeconds = 30
    End Sub

    Private Sub ReleaseHoldToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ReleaseHoldToolStripMenuItem.Click
        Dim rowsX As DataGridViewSelectedRowCollection
        Dim rowX As DataGridViewRow
        Dim strRMS As String

        ' Ensure we don't do this too often
        If Date.UtcNow.Subtract(dttLastRelease).TotalMilliseconds < 500 Then Exit Sub

        rowsX = grdRMSList.SelectedRows

        If rowsX Is Nothing Then
            Exit Sub
        ElseIf rowsX.Count = 0 Then
            Exit Sub
        End If

        ' Remember we are doing stuff here...
        blnBusy = True

        rowX = rowsX(0)
        If CStr(rowX.Cells(intColStatus).Value) = "Excluded" Then
            MsgBox("You cannot release an excluded RMS", MsgBoxStyle.Information)
            blnBusy = False
            Exit Sub
        End If

        strRMS = CStr(rowX.Cells(intColRMS).Value)

        If MsgBox("Release hold on " & strRMS & "?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            RecordRechableRMS(strRMS, True, "Manual hold release")

            ' Mark last release time to avoid dual release
            dttLastRelease = Date.UtcNow

            ' Refresh list
            blnBusy = False
            ' blnBusy must be cleared first, otherwise RefreshDataGrid exits at once without
            ' refreshing.
            RefreshDataGrid()

        Else
            blnBusy = False
        End If
    End Sub

    Private Sub mnuReleaseAllHeldRMS_Click(sender As Object, e As EventArgs) Handles mnuReleaseAllHeldRMS.Click

        ' Ensure we don't do this too often
        If Date.UtcNow.Subtract(dttLastRelease).TotalMilliseconds < 500 Then Exit Sub

        ' Make sure - if you are yanking a psycho out of jail you need to be certain...
        If MsgBox("Release all RMS that are being held?", MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then

            ' Remember we are doing stuff here...
            blnBusy = True
            Me.Cursor = Cursors.WaitCursor

            ' Only rows currently in the grid are released, so a hold added since the last refresh
            ' stays in place.
            For Each rowSelected As DataGridViewRow In grdRMSList.Rows
                ' Don't release excluded RMS
                If Not CStr(rowSelected.Cells(intColStatus).Value) = "Excluded" Then
                    RecordRechableRMS(CStr(rowSelected.Cells(intColRMS).Value), True, "Manual hold release")
                End If
            Next

            ' Mark this as done so the next message does not get sent too quickly
            dttLastRelease = Date.UtcNow

            ' Refresh the data grid
            blnBusy = False
            ' blnBusy was cleared just before, otherwise this refresh would exit at once.
            RefreshDataGrid()
            Me.Cursor = Cursors.Default

        End If

    End Sub
End Class
