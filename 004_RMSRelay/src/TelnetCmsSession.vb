' Runs a windowed Telnet session to CMS that is driven by a poll timer. The load handler restores
' the window and creates the interface object. Each tick then drains queued display text, polls
' the interface, reads its link state and starts a new connection when none is active. After a
' completed exchange it updates the shared mail-check times and the adaptive poll interval, then
' schedules its own close; it also gives up after five connection tries. Closing counts down timer
' ticks, and the closed handler shuts the interface, saves the window geometry and publishes the
' stop and failure times to globals.
Imports System.Windows.Forms

Public Class TelnetCmsSession

#Region "Declarations"

    Dim objTelnetCmsInterface As TelnetCmsInterface
    ''' <summary>
    ''' Timer ticks left before the form closes itself. Zero means no shutdown is scheduled;
    ''' BeginShutdown sets it.
    ''' </summary>
    Dim intShutdownTicks As Integer = 0
    ''' <summary>
    ''' Ticks to wait after load before the tick handler does any work. It is decremented at the
    ''' start of each tick, so with 3 the first two ticks return early and work begins on the third.
    ''' </summary>
    Dim intStartupInitializationTicks As Integer = 3
    Dim intConnectionCount As Integer = 0
    ''' <summary>
    ''' Incremented by every StartConnection call. Once it reaches 5 and the link is down, the
    ''' session shuts down instead of retrying.
    ''' </summary>
    Dim intTotalConnectionTries As Integer = 0
    Dim intSuccessfulConnections As Integer = 0
    Dim intMessageCheckCycleCount As Integer = 0
    Dim blnStarted As Boolean
    Dim blnShutdown As Boolean = False
    Dim blnManualStop As Boolean = False
    Dim blnLinkFailed As Boolean = False
    ''' <summary>
    ''' Set when a tick sees the link Connecting or Connected, and cleared after the following
    ''' disconnect is handled. While it is False, the tick handler starts a connection attempt.
    ''' </summary>
    Dim blnConnected As Boolean = False
    Dim blnCheckIncomingMail As Boolean = True
    Dim blnDisplayedRelayingToCMS As Boolean = False
    Dim blnDisplayedCheckingForIncoming As Boolean = False
    Dim dttSessionStartTime As DateTime

#End Region

    Private Sub TelnetCmsSession_Load_1(sender As Object, e As EventArgs) Handles Me.Load

        ' Window geometry comes from the INI file. The clamps below stop a negative position or a
        ' size under 100 pixels from leaving the form off screen or too small to use.
        Me.Top = Globals.objINIFile.GetInteger("Telnet Progress Display", "Top", 100)
        Me.Left = Globals.objINIFile.GetInteger("Telnet Progress Display", "Left", 100)
        Me.Width = Globals.objINIFile.GetInteger("Telnet Progress Display", "Width", 640)
        Me.Height = Globals.objINIFile.GetInteger("Telnet Progress Display", "Height", 400)

        If Me.Top < 0 Then Me.Top = 0
        If Me.Left < 0 Then Me.Left = 0
        If Me.Width < 100 Then Me.Width = 400
        If Me.Height < 100 Then Me.Height = 400

        ' The Stop menu is shown only while a connection attempt runs. Its visibility also decides
        ' whether the user may close the form.
        mnuStop.Visible = False

        Me.Cursor = Cursors.WaitCursor

        txtTelnetProgress.AppendText("---  RMS Relay CMS Telnet message session  ---" & vbCrLf & vbCrLf)
        txtTelnetProgress.AppendText("***  Initializing" & vbCrLf)

        dttSessionStartTime = Date.UtcNow

        blnManualStop = False

        RoutingLog("--- Starting Telnet CMS session ---")

        EventLog("", "TelnetSendSession", "Starting Telnet CMS sending session")

        objTelnetCmsInterface = New TelnetCmsInterface(Me)

    End Sub

    Private Sub tmrPoll_Tick(sender As Object, e As EventArgs) Handles tmrPoll.Tick

        ' This static flag blocks a tick that fires while the previous one is still running. Every
        ' exit path must reset it, or no later tick would do any work.
        Static blnInTick As Boolean = False
        Static enmLastLinkState As ELinkStates
        Dim enmLinkState As ELinkStates
        Dim strWhere As String
        Dim intTotalMessagesSent As Integer = 0
        Dim intTotalMessagesReceived As Integer = 0

        If blnShutdown Then Exit Sub

        If blnInTick Then Exit Sub
        blnInTick = True

        intStartupInitializationTicks -= 1

        If intStartupInitializationTicks > 0 Then
            blnInTick = False
            Exit Sub
        End If

        ' A scheduled shutdown counts down here and no polling happens meanwhile; BeginShutdown(4)
        ' sets 40, so the form closes 40 ticks later. blnShutdown is set before Close so that
        ' FormClosing does not refuse the close.
        If intShutdownTicks > 0 Then
            intShutdownTicks -= 1
            If intShutdownTicks = 0 Then
                blnShutdown = True
                Me.Close()
            End If
            blnInTick = False
            Exit Sub
        End If

        ' strWhere records the current step, so the exception message shows where the tick failed.
        strWhere = ""

        Try

            If Not blnStarted Then

                blnStarted = True

                SessionLog("")

            End If

            strWhere = "ref queTelnetDisplay"
            UpdateSessionDisplay()

            If objTelnetCmsInterface IsNot Nothing Then

                strWhere = "call TelnetCmsInterface poll"
                objTelnetCmsInterface.Poll()

                strWhere = "Ref TelnetCmsInterface 3"
                If Not objTelnetCmsInterface Is Nothing Then
                    enmLinkState = objTelnetCmsInterface.GetLinkState
                Else
                    enmLinkState = ELinkStates.LinkFailed
                End If

                If enmLinkState = ELinkStates.LinkFailed Then blnLinkFailed = True

                ' Connecting counts as well, so a drop after an attempt has started is still
                ' evaluated below.
                If enmLinkState = ELinkStates.Connected Or enmLinkState = ELinkStates.Connecting Then blnConnected = True

                ' Only a change from an active connection to a down state is evaluated. The
                ' interface's connection result then tells a completed exchange apart from a
                ' failure.
                If blnConnected And (enmLinkState = ELinkStates.Disconnected Or enmLinkState = ELinkStates.LinkFailed) Then

                    Dim ssnResult As HFSession.ConnectionResult = objTelnetCmsInterface.SuccessfulConnection

                    If ssnResult = HFSession.ConnectionResult.Completed Then

                        intSuccessfulConnections += 1

                        blnCheckIncomingMail = False

                        dttLastMailCheckTime = Date.UtcNow
                        dttLastMailTryTime = Date.UtcNow

                        ' Forcing Disconnected makes the check below end the session, because
                        ' intSuccessfulConnections is now above zero.
                        enmLinkState = ELinkStates.Disconnected

                        intTotalMessagesSent = objTelnetCmsInterface.TotalMessagesSent
                        intTotalMessagesReceived = objTelnetCmsInterface.TotalMessagesReceived

                        ' A value of -1 selects adaptive polling. A session with traffic halves
                        ' the current interval while it is above 2, and an empty session doubles
                        ' it while it is below 32; for example, 8 minutes becomes 4 after messages
                        ' or 16 after none.
                        If intTelnetPollMinutes = -1 Then
                            If intTotalMessagesSent > 0 Or intTotalMessagesReceived > 0 Then
                                If intCurTelnetPollMinutes > 2 Then intCurTelnetPollMinutes = intCurTelnetPollMinutes \ 2
                            Else
                                If intCurTelnetPollMinutes < 32 Then intCurTelnetPollMinutes = intCurTelnetPollMinutes * 2
                            End If
                        End If

                    Else

                        ' A failed attempt records only the try time, not the check time. It marks
                        ' the link failed so that the close handler stamps the failure time.
                        dttLastMailTryTime = Date.UtcNow
                        enmLinkState = ELinkStates.LinkFailed
                        blnLinkFailed = True

                    End If

                    RoutingLog("Telnet CMS session disconnected. Session status = " & ssnResult.ToString & ". LinkState = " & enmLinkState.ToString)
                    RoutingLog("-- Messages sent = " & intTotalMessagesSent.ToString & ", Messages Received = " & intTotalMessagesReceived.ToString)

                    blnConnected = False

                    txtTelnetProgress.AppendText("***  Disconnected from CMS." & vbCrLf)

                End If

                If enmLinkState = ELinkStates.LinkFailed Then blnLinkFailed = True

                If enmLastLinkState <> enmLinkState Then

                    enmLastLinkState = enmLinkState

                End If

                strWhere = "Check enmLinkState"
                ' In a down state, five tries end the session, and a clean disconnect after a
                ' successful exchange also ends it. Otherwise the Stop menu is hidden and the code
                ' below tries again.
                If enmLinkState = ELinkStates.Disconnected Or enmLinkState = ELinkStates.LinkFailed Or enmLinkState = ELinkStates.NoSerialPort Then

                    If intTotalConnectionTries >= 5 Then

                        txtTelnetProgress.AppendText("*** Maximum connections limit reached" & vbCrLf)
                        BeginShutdown(4)
                        blnInTick = False
                        Exit Sub

                    End If

                    If enmLinkState = ELinkStates.Disconnected And intSuccessfulConnections > 0 Then

                        BeginShutdown(4)
                        blnInTick = False
                        Exit Sub

                    End If

                    mnuStop.Visible = False

                ElseIf enmLinkState = ELinkStates.Initialized Then

                    strWhere = "enmLinkState = ELinkStates.Initialized"

                End If

            End If

            strWhere = "Check if we should automatically start a connection"
            ' Any tick on which the link has not been seen Connecting or Connected starts an
            ' attempt, including the first working tick and ticks after a failure.
            If Not blnConnected Then

                strWhere = "Call startconnection"
                StartConnection(True)

            End If

            Me.Cursor = Cursors.Default


        Catch ex As Exception

            ' Any error schedules a short shutdown of 10 ticks instead of a retry.
            Exception("Exception in timer routine: " & strWhere & " : " & Err.Description)
            BeginShutdown(1)

        End Try

        blnInTick = False

    End Sub

    Sub UpdateSessionDisplay()

        ' This guard is separate from the tick handler's flag, so the tick may call this routine
        ' while its own flag is set.
        Static blnInTick As Boolean = False

        If blnInTick Then Exit Sub
        blnInTick = True

        If queTelnetDisplay.Count > 0 Then

            Do Until queTelnetDisplay.Count = 0

                ' Each entry goes to the session log before it is dequeued. If the append throws,
                ' the loop stops and the remaining entries wait for a later call.
                SessionLog(queTelnetDisplay.Peek.ToString)

                Try
                    txtTelnetProgress.AppendText(queTelnetDisplay.Dequeue.ToString & vbCrLf)
                Catch
                    Exit Do
                End Try

            Loop

            txtTelnetProgress.Refresh()

        End If

        blnInTick = False

    End Sub

    Private Sub TelnetCmsSession_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

        blnShutdown = True
        ' The timer is stopped with blnShutdown already set, so no tick can run against the
        ' interface while it is being closed.
        tmrPoll.Stop()
        tmrPoll.Dispose()

        If Not objTelnetCmsInterface Is Nothing Then

            RoutingLog("Closing Telnet CMS session.")
            objTelnetCmsInterface.Close()
            objTelnetCmsInterface = Nothing

        End If

        ' Geometry is saved only for a normal window, so minimized or maximized bounds are never
        ' restored next time.
        If Me.WindowState = FormWindowState.Normal Then

            objINIFile.WriteInteger("Telnet Progress Display", "Top", Me.Top)
            objINIFile.WriteInteger("Telnet Progress Display", "Left", Me.Left)
            objINIFile.WriteInteger("Telnet Progress Display", "Width", Me.Width)
            objINIFile.WriteInteger("Telnet Progress Display", "Height", Me.Height)

        End If

        ' Globals record when the session ended and, after a link failure, when it failed. Pending
        ' CMS messages are flagged as none.
        dttTelnetStopTime = DateTime.UtcNow
        blnPendingTelnetCMSMessages = False

        If blnLinkFailed Then dttTelnetFailTime = Date.UtcNow

        dlgTelnetForwarding = Nothing
        dlgTelnetCmsForwarding = Nothing

    End Sub

    Private Sub TelnetCmsSession_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        ' Closing is refused while a connection runs, unless the session closes itself.
        If mnuStop.Visible AndAlso Not blnShutdown Then

            MsgBox("Connection must be closed first...", MsgBoxStyle.Information)
            e.Cancel = True

        End If

    End Sub

    ''' <summary>
    ''' Counts the try and shows the Stop menu, which also blocks a user close, then asks the
    ''' interface to connect. Later ticks see the outcome only through the link state.
    ''' </summary>
    Public Sub StartConnection(ByVal blnAutomaticTry As Boolean)

        intConnectionCount += 1
        intTotalConnectionTries += 1

        RoutingLog("Attempt to connect to CMS")

        txtTelnetProgress.TextAlign = HorizontalAlignment.Left

        mnuStop.Visible = True

        objTelnetCmsInterface.Connect()

    End Sub

    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click

        ' Hiding the menu lets the form close at once. Abort is sent only if the interface still
        ' exists, and the stop time is kept in a global.
        blnManualStop = True
        mnuStop.Visible = False

        If Not objTelnetCmsInterface Is Nothing Then
            objTelnetCmsInterface.Abort()
        End If

        dttManualStopTime = Date.UtcNow

        RoutingLog("Manual stop of Telnet session")

    End Sub

    Private Sub SessionLog(ByVal strText As String)

        ' Entries are queued for the Telnet Forwarding log rather than written directly.
        QueueLogEntry("Logs\Telnet Forwarding", strText)

    End Sub

    Private Sub BeginShutdown(Optional ByVal intShutdownTime As Integer = 4)
        ' The delay is given in units of 10 ticks, so 4 gives 40 ticks and 1 gives 10. The count
        ' is set before the message is appended, and errors from the append are ignored, so the
        ' shutdown is always scheduled.
        intShutdownTicks = intShutdownTime * 10
        Try
            If txtTelnetProgress IsNot Nothing Then
                txtTelnetProgress.AppendText(vbCrLf & "---  Shutting down session  ---" & vbCrLf)
            End If
        Catch
        End Try
    End Sub

End Class
