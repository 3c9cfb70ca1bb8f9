Imports RoutingLib
Imports System.Management
Imports System.Net.Mail
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Timers
Imports System.IO
Imports System.Reflection.Assembly
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Net.NetworkInformation
Imports System.Diagnostics.Process
Imports System.ComponentModel
Imports System.Globalization
Imports System.Drawing.Printing
Imports System.Web.HttpUtility
Imports Ionic
Imports Syslog
Imports Newtonsoft
Imports Newtonsoft.Json.Linq
Imports WinlinkInterop
Imports WinlinkArchive
Imports System.Linq

Partial Public Class Main
    Inherits System.Windows.Forms.Form

#Region "Main Form Actions"
    Private Sub Main_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Set before anything else so the health and band-hold handlers see it and stop queuing
        ' new transitions while services are being torn down.
        Globals.blnMainClosing = True

        ' The status label is repainted at once by Refresh so the shutdown state shows before the
        ' slower service stops below, and the same text is passed on through
        ' ReportForwardingNeeded.
        lblForwardingNeeded.Text = "Shutting Down"
        lblForwardingNeeded.ForeColor = Color.White
        lblForwardingNeeded.BackColor = Color.Red
        ReportForwardingNeeded(lblForwardingNeeded.Text)
        Refresh()

        ' Settings are flushed here and again after every service has stopped, so a later stop
        ' step that hangs or fails cannot lose what was already changed.
        If objINIFile IsNot Nothing Then objINIFile.Flush()

        ' Clearing the scheduled time and the flag stops any further propagation and MPS update
        ' from being started during shutdown.
        dttSchedulePropagationUpdate = Nothing
        blnUpdatePropogationAndMPS = False

        RoutingLog("---  RMS Relay is stopping due to " & e.CloseReason.ToString & "  ---", False)
        objMessageTrace.TraceEvent("", "RelayStopping", "RMS Relay is shutting down due to " & e.CloseReason.ToString, "", "", "", "", "", 0, 0)

        ' Only a Windows shutdown sets this flag; a close from the menu, the user or the task
        ' manager leaves it False.
        If e.CloseReason = CloseReason.WindowsShutDown Then blnSystemShutdown = True

        EventLog("", "Stopping", "RMS Relay is stopping due to " & e.CloseReason.ToString, "", "", "", "", "", 0, 0)
        ReportEvent("RelayStopping", "", "", "", "", "Shutting down due to " & e.CloseReason.ToString, "", "", "", "")

        ' Arguments are True and 5.
        ReportVersionWait(True, 5)

        RoutingLog("Stopping SMTP, POP, IMAP", False)
        ' StopSMTP is the one call that stops the SMTP, POP and IMAP services together, as the log
        ' line before it says.
        StopSMTP()

        ' The sync object is only closed when sync is enabled and the object exists, so a station
        ' without post office sync skips this step.
        If blnPoSyncEnable And Not IsNothing(objPostOfficeSync) Then
            RoutingLog("Stopping post office server sync", False)
            objPostOfficeSync.Close()
        End If

        'Close MQTT
        If Globals.objMQTT IsNot Nothing Then
            ' A failure while closing MQTT is swallowed so the rest of the shutdown still runs;
            ' the reference is cleared afterwards either way.
            Try
                Globals.objMQTT.Close()
            Catch ex As Exception
            End Try
            Globals.objMQTT = Nothing
        End If
        Globals.objConnectionTracking = Nothing

        If objSendPendingMQTTEvents IsNot Nothing Then
            RoutingLog("Stopping pending MQTT report sender", False)
            objSendPendingMQTTEvents.StopSendingPendingMQTTEvents()
        End If

        If objINIFile IsNot Nothing Then objINIFile.Flush()

        ' Set last, after every service stop has been called.
        blnProgramClosing = True

    End Sub
    Private Sub Main_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        'code to prevent maximize action
        If Me.WindowState = FormWindowState.Maximized Then
            ' A maximize is turned straight back into the normal state, so the window can be
            ' resized but never fills the screen.
            Me.WindowState = FormWindowState.Normal
        End If
        ' The list is sized to the client height minus the status label, so its bottom rows are
        ' not hidden behind the label after a resize.
        lstConnectedCalls.Height = Me.ClientSize.Height - lblCount.Height

    End Sub
    Private Sub mnuAbout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuAbout.Click

        Dim objAbout As New About
        objAbout.ShowDialog()

    End Sub
    Private Sub mnuExceptionLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExceptionLogs.Click

        'Selects a log file to view
        Try
            Dim objOpenFileDialog = New OpenFileDialog()

            objOpenFileDialog.Title = "Select a Log File to View..."
            ' Starts in the exceptions folder; RestoreDirectory puts the process working directory
            ' back after the dialog closes.
            objOpenFileDialog.InitialDirectory = strExceptionsDirectory
            objOpenFileDialog.Filter = "Log File(*.log)|*.log"
            objOpenFileDialog.RestoreDirectory = True
            objOpenFileDialog.Multiselect = True

            If objOpenFileDialog.ShowDialog() = DialogResult.OK Then
                Try
                    ' Start hands the file name to the shell, which opens it in whatever program
                    ' is associated with .log files.
                    For Each strFile As String In objOpenFileDialog.FileNames
                        Start(strFile)
                    Next
                Catch
                    ' The inner handler covers a failure to open the chosen file, and the outer
                    ' one covers a failure to build or show the dialog.
                    MsgBox(Err.Description, MsgBoxStyle.Information)
                End Try
            End If
        Catch ex As Exception
            MsgBox("[Main.mnuExceptionLogs_Click] " & Err.Description)
        End Try

    End Sub
    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click

        ' The flag is set before Close so the transition handlers stop queuing even before
        ' Main_FormClosing runs.
        blnMainClosing = True
        Me.Close()

    End Sub
    Private Sub mnuHelpContents_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpContents.Click

        Try
            ' The help file path is built by plain concatenation, so strExecutionDirectory must
            ' already end with a path separator.
            Help.ShowHelp(Me, strExecutionDirectory & "RMS Relay.chm", HelpNavigator.TableOfContents)
        Catch ex As Exception
            MsgBox("[Main.mnuHelpContents_Click] " & Err.Description)
        End Try

    End Sub
    Private Sub mnuHelpIndex_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuHelpIndex.Click

        Try
            Help.ShowHelp(Me, strExecutionDirectory & "RMS Relay.chm", HelpNavigator.Index)
        Catch ex As Exception
            MsgBox("[Main.mnuHelpContents_Click] " & Err.Description)
        End Try

    End Sub
    Private Sub mnuLinkTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuLinkTest.Click

        'Starts RMS Link Test
        Try
            ' The link-test program is started as a separate process from the same folder as the
            ' help file, so the same trailing-separator rule applies; if it cannot be started, the
            ' message below is shown.
            Start(strExecutionDirectory & "RMS Link Test.exe")
        Catch
            MsgBox("Error running RMS Link Test: " & Err.Description)
        End Try

    End Sub
    Private Sub mnuProperties_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuProperties.Click

        'Dialog used to set station properties
        SiteProperties.ShowDialog()

        ' Post office mode skips the authorization check entirely and only refreshes the title
        ' bar.
        If enmOperatingMode <> OperatingMode.PostOffice Then
            Do
                ' CheckAuthorization runs again on each pass of the loop; a result of 1 accepts
                ' the settings, and 0 reopens the properties dialog so the user can correct them.
                Select Case CheckAuthorization()
                    Case 1
                        Exit Do
                    ' A result of -1 or -2 ends the whole program through the End statement, not
                    ' just this dialog.
                    Case -2, -1
                        End
                    Case 0
                        SiteProperties.ShowDialog()
                        ' The title is rebuilt after each retry because the dialog may have
                        ' changed the site callsign, for example to "<app name>- <version> -
                        ' <callsign>".
                        Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
                End Select
            Loop
            Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign
        End If
        Text = strAppName & "- " & Application.ProductVersion & " - " & strSiteCallsign

    End Sub
    Private Sub mnuSessionLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSessionLogs.Click

        'Selects a log file to view
        Try
            Dim objOpenFileDialog = New OpenFileDialog()

            objOpenFileDialog.Title = "Select a Log File to View..."
            objOpenFileDialog.InitialDirectory = strLogsDirectory
            ' The filter lists only files whose names start with "User Sessions" and end in .log
            ' in the logs folder.
            objOpenFileDialog.Filter = "Log File(*.log)|User Sessions*.log"
            objOpenFileDialog.RestoreDirectory = True
            objOpenFileDialog.Multiselect = True

            If objOpenFileDialog.ShowDialog() = DialogResult.OK Then
                Try
                    For Each strFile As String In objOpenFileDialog.FileNames
                        Start(strFile)
                    Next
                Catch
                    MsgBox(Err.Description, MsgBoxStyle.Information)
                End Try
            End If
        Catch ex As Exception
            MsgBox("[Main.mnuView_Click] " & Err.Description)
        End Try

    End Sub
    Private Sub mnuRoutingLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRoutingLogs.Click

        'Selects a log file to view
        Try
            Dim objOpenFileDialog = New OpenFileDialog()

            objOpenFileDialog.Title = "Select a Log File to View..."
            objOpenFileDialog.InitialDirectory = strLogsDirectory
            ' Same dialog as the session logs, but the filter lists only files whose names start
            ' with "Routing".
            objOpenFileDialog.Filter = "Log File(*.log)|Routing*.log"
            objOpenFileDialog.RestoreDirectory = True
            objOpenFileDialog.Multiselect = True

            If objOpenFileDialog.ShowDialog() = DialogResult.OK Then
                Try
                    For Each strFile As String In objOpenFileDialog.FileNames
                        Start(strFile)
                    Next
                Catch
                    MsgBox(Err.Description, MsgBoxStyle.Information)
                End Try
            End If
        Catch ex As Exception
            MsgBox("[Main.mnuView_Click] " & Err.Description)
        End Try

    End Sub
    Private Sub mnuSetup_Click(sender As Object, e As EventArgs) Handles mnuMessageSettings.Click

        Dim frmSetup As New HFSetup
        frmSetup.ShowDialog()

    End Sub
#End Region

    ''' <summary>
    ''' Only transitions for this station's own callsign are queued, compared without regard to
    ''' case; events for other stations, events with a blank callsign, and events that arrive after
    ''' closing has begun are dropped.
    ''' </summary>
    Private Sub OnStationHealthChanged(sender As Object, e As StationHealthChangedEventArgs)
        If blnMainClosing OrElse e Is Nothing Then
            Return
        End If
        If String.IsNullOrWhiteSpace(e.Callsign) OrElse Not String.Equals(e.Callsign, strSiteCallsign, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If
        ' The concurrent queue lets the event source enqueue on its own thread while
        ' ProcessStationHealthTransitions drains the queue elsewhere, without extra locking.
        queStationHealthTransitions.Enqueue(e)
    End Sub

    Private Sub ProcessStationHealthTransitions()
        Dim objTransition As StationHealthChangedEventArgs = Nothing
        ' TryDequeue empties the queue in arrival order and returns False once it is empty, so a
        ' single call reports every transition waiting at that moment.
        While queStationHealthTransitions.TryDequeue(objTransition)
            Dim strPreviousState As String = objTransition.PreviousState.ToString()
            ' On the first evaluation the previous state is reported as "Startup" rather than the
            ' enum's value, since no earlier state has been seen.
            If objTransition.IsInitialEvaluation Then strPreviousState = "Startup"
            ' Numbers are formatted with the invariant culture, so the details text reads the same
            ' whatever the station's regional settings are.
            Dim strDetails As String =
                "Transition=" & strPreviousState & "->" & objTransition.CurrentState.ToString() &
                ", PreviousPenalty=" & objTransition.PreviousPenalty.ToString(CultureInfo.InvariantCulture) &
                ", Penalty=" & objTransition.CurrentPenalty.ToString(CultureInfo.InvariantCulture) &
                ", FailingPaths=" & objTransition.FailingDestinationPaths.ToString(CultureInfo.InvariantCulture) &
                ", ConsecutiveFailures=" & objTransition.ConsecutiveFailures.ToString(CultureInfo.InvariantCulture) &
                ", OutgoingFailures=" & objTransition.OutgoingFailures.ToString(CultureInfo.InvariantCulture) &
                ", LastOutgoingSuccessUtc=" & FormatStationHealthTime(objTransition.LastOutgoingSuccessUtc) &
                ", LastFailureUtc=" & FormatStationHealthTime(objTransition.LastFailureUtc) &
                ", EvaluationTimeUtc=" & FormatStationHealthTime(objTransition.EvaluationTimeUtc)

            ReportEvent("StationHealthTransition", "", objTransition.Callsign, "", "", strDetails)
        End While
    End Sub

    ''' <summary>
    ''' Both callsigns must be present, and the reporting callsign must be this station; the
    ''' destination can be any station.
    ''' </summary>
    Private Sub OnBandHoldChanged(sender As Object, e As BandHoldChangedEventArgs)
        If blnMainClosing OrElse e Is Nothing Then
            Return
        End If
        If String.IsNullOrWhiteSpace(e.ReportingCallsign) OrElse String.IsNullOrWhiteSpace(e.DestinationCallsign) Then
            Return
        End If
        If Not String.Equals(e.ReportingCallsign, strSiteCallsign, StringComparison.OrdinalIgnoreCase) Then
            Return
        End If
        queBandHoldTransitions.Enqueue(e)
    End Sub

    Private Sub ProcessBandHoldTransitions()
        Dim objTransition As BandHoldChangedEventArgs = Nothing
        While queBandHoldTransitions.TryDequeue(objTransition)
            Dim strEventType As String
            ' Any change type other than Started is reported as BandHoldReleased.
            If objTransition.ChangeType = BandHoldChangeType.Started Then
                strEventType = "BandHoldStarted"
            Else
                strEventType = "BandHoldReleased"
            End If
            Dim strDetails As String =
                "Transition=" & objTransition.ChangeType.ToString() &
                ", Direction=Outgoing" &
                ", ReportingCallsign=" & objTransition.ReportingCallsign &
                ", DestinationCallsign=" & objTransition.DestinationCallsign &
                ", BandMHz=" & objTransition.BandMHz.ToString(CultureInfo.InvariantCulture) &
                ", TriggerFrequencyKHz=" & objTransition.TriggerFrequencyKHz.ToString("F1", CultureInfo.InvariantCulture) &
                ", FailureThreshold=" & objTransition.FailureThreshold.ToString(CultureInfo.InvariantCulture) &
                ", ConsecutiveFailuresAtStart=" & objTransition.FailureThreshold.ToString(CultureInfo.InvariantCulture) &
                ", HoldMinutes=" & objTransition.HoldMinutes.ToString("F1", CultureInfo.InvariantCulture) &
                ", HoldStartedUtc=" & FormatStationHealthTime(objTransition.HoldStartedUtc) &
                ", HoldUntilUtc=" & FormatStationHealthTime(objTransition.HoldUntilUtc) &
                ", TransitionTimeUtc=" & FormatStationHealthTime(objTransition.TransitionTimeUtc)
            ' Release details add the reason and the time that was left on the hold when it ended.
            If objTransition.ChangeType = BandHoldChangeType.Released Then
                ' Example: a hold released 20 minutes before HoldUntilUtc gives 20.0; released 5
                ' minutes after it, the difference is -5, which Math.Max clamps to 0.0.
                Dim dblRemainingMinutes As Double = Math.Max(0, (objTransition.HoldUntilUtc - objTransition.TransitionTimeUtc).TotalMinutes)
                strDetails =
                    strDetails &
                    ", ReleaseReason=" & objTransition.ReleaseReason.ToString() &
                    ", RemainingMinutes=" & dblRemainingMinutes.ToString("F1", CultureInfo.InvariantCulture)
            End If

            ' The fourth argument joins the reporting and destination callsigns with "|", and the
            ' last one repeats the trigger frequency with one decimal place.
            ReportEvent(
                strEventType,
                "",
                objTransition.DestinationCallsign,
                objTransition.ReportingCallsign & "|" & objTransition.DestinationCallsign,
                "",
                strDetails,
                objTransition.TriggerFrequencyKHz.ToString("F1", CultureInfo.InvariantCulture))
        End While
    End Sub

    ''' <summary>
    ''' A default Date is compared with Nothing and reported as "none"; any other value is converted
    ''' to UTC and written as a 14-digit stamp running from the year down to the seconds.
    ''' </summary>
    Private Function FormatStationHealthTime(dttValue As Date) As String
        If dttValue = Nothing Then Return "none"
        ' ToUniversalTime leaves a UTC value unchanged but treats a value of unspecified kind as
        ' local time and shifts it by the local offset.
        Return dttValue.ToUniversalTime.ToString("yyyyMMddHHmmss", CultureInfo.InvariantCulture)
    End Function

#Region " Timer Routines "
    Public Sub EnableTimer()

        ' tmrPoll is a Windows Forms timer, so its Tick handler runs on the UI thread.
        tmrPoll.Start()

    End Sub
    Public Sub DisableTimer()

        ' Any error from stopping the timer is ignored, so callers can call this at any time
        ' without their own error handling.
        Try
            tmrPoll.Stop()
        Catch
        End Try

    End Sub
#End Region

End Class
