' Shows a grid of radio-only connection statistics for the site's callsign, with one row per other
' station. On load the form restores its saved bounds from the INI file and starts tmrStart. The
' timer's tick fetches the history from objRouting and fills the grid. On close the bounds are
' written back, but only when the window is in its normal state.
Imports RoutingLib

Public Class DisplayCallHistory

    ''' <summary>
    ''' Column indexes into dgvHistory, used both to align headers and to place each row's cell
    ''' values; they must match the designer's column order.
    ''' </summary>
    Private cxRMS As Integer = 0
    Private cxNumTotal As Integer = 1
    Private cxNumSuccess As Integer = 2
    Private cxNumFail As Integer = 3
    Private cxNumIncoming As Integer = 4
    Private cxPropBias As Integer = 5
    Private cxLastCall As Integer = 6
    Private cxLastSuccess As Integer = 7
    Private cxLastFail As Integer = 8


    Private Sub DisplayCallHistory_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Each bound falls back to its default string when the key is absent; CInt throws if a
        ' stored value is not numeric.
        Me.Top = CInt(objINIFile.GetString("Call History Form", "Top", "200"))
        Me.Left = CInt(objINIFile.GetString("Call History Form", "Left", "200"))
        Me.Width = CInt(objINIFile.GetString("Call History Form", "Width", "845"))
        Me.Height = CInt(objINIFile.GetString("Call History Form", "Height", "500"))

        Me.Text = "Radio-only Connection Statistics for " + strBaseCallsign

        ' Only the count and bias columns are right-aligned; the callsign and three date columns
        ' keep their default header alignment.
        dgvHistory.Columns.Item(cxNumTotal).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvHistory.Columns.Item(cxNumSuccess).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvHistory.Columns.Item(cxNumFail).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvHistory.Columns.Item(cxNumIncoming).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvHistory.Columns.Item(cxPropBias).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight

        ' Filling the grid is deferred to tmrStart's tick, so it runs after Load returns.
        tmrStart.Enabled = True

    End Sub

    Private Sub tmrStart_Tick(sender As Object, e As EventArgs) Handles tmrStart.Tick

        ' The timer is disabled first so the grid is filled only once per form load.
        tmrStart.Enabled = False

        Dim dataTable As List(Of ChannelStats) = objRouting.GetCallHistory(strSiteCallsign)

        ' Clearing before the loop keeps rows from an earlier fill from being duplicated.
        dgvHistory.Rows.Clear()

        For Each item As ChannelStats In dataTable
            Dim newRow As New DataGridViewRow

            newRow.CreateCells(dgvHistory)

            With newRow
                .Cells.Item(cxRMS).Value = item.strOtherCallsign
                ' The total counts only successes and failures, so incoming calls are left out: 3
                ' successes, 2 failures and 4 incoming give 5.
                .Cells.Item(cxNumTotal).Value = item.intNumSuccess + item.intNumFail
                .Cells.Item(cxNumSuccess).Value = item.intNumSuccess
                .Cells.Item(cxNumFail).Value = item.intNumFail
                .Cells.Item(cxNumIncoming).Value = item.intNumIncoming
                ' The bias is looked up for each row from the reporting and other callsign pair,
                ' not read from the stats item.
                .Cells.Item(cxPropBias).Value = objRouting.ConnectionBias(item.strReportingCallsign, item.strOtherCallsign)
                .Cells.Item(cxLastCall).Value = FormatLastDate(item.GetLastCall)
                .Cells.Item(cxLastSuccess).Value = FormatLastDate(item.GetLastSuccess)
                .Cells.Item(cxLastFail).Value = FormatLastDate(item.GetLastFail)
            End With

            dgvHistory.Rows.Add(newRow)

        Next

        dgvHistory.Refresh()

    End Sub

    ''' <summary>
    ''' A Date equal to Nothing is the default value, midnight on 1 January 0001, and is shown as
    ''' (never); any other value is formatted by FormatDate with True.
    ''' </summary>
    Private Function FormatLastDate(ByVal dttLast As Date) As String
        If dttLast = Nothing Then
            Return "(never)"
        Else
            Return FormatDate(dttLast, True)
        End If
    End Function


    Private Sub DisplayCallHistory_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed

        ' A maximized or minimized window leaves the previously saved bounds in place.
        If Me.WindowState = FormWindowState.Normal Then
            objINIFile.WriteString("Call History Form", "Top", Me.Top.ToString)
            objINIFile.WriteString("Call History Form", "Left", Me.Left.ToString)
            objINIFile.WriteString("Call History Form", "Width", Me.Width.ToString)
            objINIFile.WriteString("Call History Form", "Height", Me.Height.ToString)
        End If

    End Sub
End Class
