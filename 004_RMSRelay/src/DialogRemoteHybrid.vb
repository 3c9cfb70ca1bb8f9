''' <summary>
''' Lets the user turn radio reports on or off, set the daily report time, and ask for a station
''' report by hand. On load, the stored minute count is shown as HH:MM. On save, that text is parsed
''' back into minutes and passed through RandomizeIntegerTime. The settings are then written to the
''' INI file and flushed. The send button checks the forwarding mode, whether Trimode is installed,
''' the Internet link and whether a master can be reached, then queues either a site-parameter
''' report or a propagation-matrix build.
''' </summary>
Public Class DialogRemoteHybrid

    Private Sub DialogRemoteHybrid_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim strReportTime As String
        ' If the service code fails verification, reports are forced off and the checkbox is
        ' disabled, so the user cannot turn them back on.
        If Not VerifyServiceCode(strRadioUpdateServiceCode) Then
            blnEnableRadioReports = False
            chkEnableRadioReports.Enabled = False
        End If
        chkEnableRadioReports.Checked = blnEnableRadioReports
        ' intRadioReportTime holds minutes since midnight, so 545 is shown as 09:05.
        strReportTime = (intRadioReportTime \ 60).ToString("d2") + ":" + (intRadioReportTime Mod 60).ToString("d2")
        txtRadioReportTime.Text = strReportTime

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        blnEnableRadioReports = chkEnableRadioReports.Checked
        ' The flag is written before the time is parsed, so it is kept even when a bad time makes
        ' the method exit early.
        objINIFile.WriteBoolean("Properties", "Enable radio reports 2", blnEnableRadioReports)
        Dim strReportTime As String = txtRadioReportTime.Text.Trim
        Dim arrTime As String() = strReportTime.Split(":"c)
        If arrTime.Length >= 1 Then
            Dim intHours As Integer
            Dim intMinutes As Integer = 0
            ' A time with no colon leaves the minutes at 0, so "9" gives 540.
            If Not Integer.TryParse(arrTime(0), intHours) OrElse
                (arrTime.Length >= 2 AndAlso Not Integer.TryParse(arrTime(1), intMinutes)) Then
                MsgBox("The report time must be entered as hours and minutes, for example 09:05")
                Exit Sub
            End If
            intRadioReportTime = intHours * 60 + intMinutes
            ' "09:05" gives 545 here, and the value RandomizeIntegerTime returns is the one saved
            ' and shown next time.
            intRadioReportTime = RandomizeIntegerTime(intRadioReportTime)
            objINIFile.WriteInteger("Properties", "Radio Report time", intRadioReportTime)
        End If
        ' Flush runs after both writes, so one flush covers the flag and the time.
        objINIFile.Flush()
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnSendRadioUpdateRequest_Click(sender As Object, e As EventArgs) Handles btnSendRadioUpdateRequest.Click
        ' Each check below shows its own message and exits without queueing anything.
        If enmHFForwardMode <> HFForwardMode.RadioNetwork Then
            MsgBox("You cannot request a network update unless the RMS is running as a node in the Winlink Hybrid Network")
            Exit Sub
        End If
        If Not blnTrimodeInstalled Then
            MsgBox("Cannot report station parameters, because RMS Trimode is not installed")
            Exit Sub
        End If
        If UploadThroughInternet() And (Not IsWDTcallsign(strBaseCallsign)) Then
            MessageBox.Show("This feature is not available while RMS Relay is connected to the Internet." + vbCr +
                            "Updates will be done automatically through the Internet.", "Feature not available",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Exit Sub
        End If

        If UseSQLdatabase() And Not blnCanReachMaster Then
            MessageBox.Show("There is no path to a Master RMS.", "Cannot reach Master RMS",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim blnHavePropagationMatrix As Boolean
        ' Only the matrix check is made under the lock, which is released before any queueing
        ' happens.
        SyncLock objPropagationLock
            blnHavePropagationMatrix = objRouting.HavePropagationMatrix()
        End SyncLock
        If blnHavePropagationMatrix Then
            QueueSendSiteParameters("Station report button clicked", True)
        Else
            RoutingLog("SendRadioUpdateRequest: Queue propagation matrix build with radio update", False)
            QueueMakePropagationMatrix(True, True)
        End If
        MessageBox.Show("A station report has been queued for sending.", "Success", MessageBoxButtons.OK)
    End Sub
End Class
