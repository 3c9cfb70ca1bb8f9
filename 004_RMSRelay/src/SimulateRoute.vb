Option Compare Text

Imports RoutingLib
Imports System.Text
Imports System.Windows.Forms.Form

''' <summary>
''' Simulates message forwarding between relay stations and shows the result in a dialog. Load fills
''' the From and To lists according to the forward mode and keeps the station list in lstRMS. The
''' Compute button checks the inputs and expands "(ALL)" into that list. It then asks objRouting for
''' a route for every source and destination pair, holding objPropagationLock during each call. Each
''' hop's results go to the text box and to a report, and the report is written to a log file when
''' the run ends.
''' </summary>
Public Class SimulateRoute

    ''' <summary>
    ''' Station list built in Load; an "(ALL)" choice on either side reuses this same list object as
    ''' its set of stations.
    ''' </summary>
    Dim lstRMS As List(Of String)

    Private Sub SimulateRoute_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try

            ' In ForwardToCMS mode the only choice is this station to CMS, so no station list is
            ' fetched.
            If enmHFForwardMode = HFForwardMode.ForwardToCMS Then
                cmbFromRMS.Items.Clear()
                cmbToRMS.Items.Clear()
                cmbFromRMS.Items.Add(strBaseCallsign)
                cmbFromRMS.Text = strBaseCallsign
                cmbToRMS.Items.Add("CMS")
                cmbToRMS.Text = "CMS"
            Else
                Cursor = Cursors.WaitCursor

                'Get a list of all RMSs
                If enmHFForwardMode = HFForwardMode.RadioNetwork Then
                    lstRMS = objRouting.GetRMSList(strServiceCodes)
                ElseIf enmHFForwardMode = HFForwardMode.ForwardToCMS Then
                    lstRMS = objRouting.GetRMStoCMSList(strServiceCodes)
                Else
                    ' Modes other than RadioNetwork get an empty list, so the combos hold only
                    ' CMS.
                    lstRMS = New List(Of String)
                End If

                ' BeginUpdate/EndUpdate stop the combos from repainting after each Add; the
                ' Finally makes sure repainting resumes even if filling fails.
                cmbFromRMS.BeginUpdate()
                cmbToRMS.BeginUpdate()

                Try
                    cmbFromRMS.Items.Clear()
                    cmbToRMS.Items.Clear()

                    For Each strRMS As String In lstRMS
                        cmbFromRMS.Items.Add(strRMS)
                        cmbToRMS.Items.Add(strRMS)
                    Next
                    ' CMS is always a destination, even when no stations were returned.
                    cmbToRMS.Items.Add("CMS")

                    ' HYBRID is offered only when stations exist, and MASTER only when this
                    ' station is also a master or secondary RMS.
                    If lstRMS.Count > 0 Then
                        cmbToRMS.Items.Add("HYBRID")
                        cmbFromRMS.Text = strBaseCallsign
                        cmbToRMS.Text = lstRMS.Item(0)
                        If blnIsMasterRMS Or blnIsSecondaryRMS Then
                            cmbToRMS.Items.Add("MASTER")
                            cmbFromRMS.Text = strBaseCallsign
                            cmbToRMS.Text = lstRMS.Item(0)
                        End If
                    End If
                Finally
                    cmbFromRMS.EndUpdate()
                    cmbToRMS.EndUpdate()
                End Try

                Cursor = Cursors.Default
            End If


            ' Defaults are the current UTC hour and a 500-byte message.
            txtHour.Text = Date.UtcNow.Hour.ToString
            txtMessageSize.Text = "500"
            txtRoute.Text = ""

            cmbToRMS.Focus()
        Catch ex As Exception
            ' Any failure during Load is reported through Exception rather than stopping the form
            ' from opening.
            Exception("[SimulateRoute_Load] " & Err.Description, False)
        End Try
    End Sub

    Private Sub btnSimulateRoute_Click(sender As Object, e As EventArgs) Handles btnSimulateRoute.Click
        Dim strFromRMS As String
        Dim strToRMS As String
        Dim intHour As Integer
        Dim intMinute As Integer
        Dim intHour1 As Integer
        Dim intHour2 As Integer
        Dim intChours As Integer
        Dim strDuration As String
        Dim strRoute As StringBuilder = New StringBuilder
        Dim lstMsgRoute As List(Of RMSnode) = New List(Of RMSnode)
        Dim intMessageSize As Integer
        Dim blnIsValid As Boolean
        Dim rmsA As RMSnode, rmsB As RMSnode
        Dim intRouteElements As Integer
        Dim strAB As String
        Dim blnWildcard As Boolean
        Dim lstFromRMSs As List(Of String)
        Dim lstToRMSs As List(Of String)
        Dim intTimeCost As Integer

        txtRoute.Text = ""

        strFromRMS = cmbFromRMS.Text.Trim.ToUpper
        strToRMS = cmbToRMS.Text.Trim.ToUpper

        ' The hour is only checked for being numeric; the value itself is passed to ComputeRoute
        ' without a range check.
        If Not CheckNumericField(Me, txtHour) Then Exit Sub
        intHour = Convert.ToInt32(txtHour.Text.Trim)

        If Not CheckNumericField(Me, txtMessageSize) Then Exit Sub
        intMessageSize = Convert.ToInt32(txtMessageSize.Text.Trim)
        ' Sizes below 100 bytes are raised to 100; for example, 40 becomes 100.
        If intMessageSize < 100 Then intMessageSize = 100

        lstFromRMSs = New List(Of String)
        lstToRMSs = New List(Of String)
        blnWildcard = False

        'Check for wildcard source
        If enmHFForwardMode = HFForwardMode.RadioNetwork Then
            If strFromRMS = "" Then
                MessageBox.Show("You must specify a From RMS", "Missing information", MessageBoxButtons.OK, MessageBoxIcon.Error)
                cmbFromRMS.Focus()
                Exit Sub
            ElseIf strFromRMS = "(ALL)" Then
                blnWildcard = True
                ' Option Compare Text makes "(ALL)" match whatever letter case was typed, and the
                ' text was already upper-cased above.
                lstFromRMSs = lstRMS
            Else
                ' The lock serializes use of objRouting with other code that takes
                ' objPropagationLock.
                SyncLock objPropagationLock
                    blnIsValid = objRouting.VerifyRMSCallsign(strFromRMS)
                End SyncLock
                If Not blnIsValid Then
                    MessageBox.Show("Unknown source callsign: " & strFromRMS)
                    cmbFromRMS.Focus()
                    Exit Sub
                End If
                lstFromRMSs.Add(strFromRMS)
            End If
        ElseIf enmHFForwardMode = HFForwardMode.ForwardToCMS Then
            lstFromRMSs.Add(strFromRMS)
        End If

        'Check for wildcard destination
        If enmHFForwardMode = HFForwardMode.RadioNetwork Then
            If strToRMS = "" Then
                MessageBox.Show("You must specify a To RMS", "Missing information", MessageBoxButtons.OK, MessageBoxIcon.Error)
                cmbToRMS.Focus()
                Exit Sub
            ElseIf strToRMS = "(ALL)" Then
                blnWildcard = True
                lstToRMSs = lstRMS
            Else
                SyncLock objPropagationLock
                    blnIsValid = objRouting.VerifyRMSCallsign(strToRMS)
                End SyncLock
                If Not blnIsValid Then
                    MessageBox.Show("Unknown destination callsign: " & strToRMS)
                    cmbToRMS.Focus()
                    Exit Sub
                End If
                lstToRMSs.Add(strToRMS)
            End If
        ElseIf enmHFForwardMode = HFForwardMode.ForwardToCMS Then
            lstToRMSs.Add(strToRMS)
        End If

        txtRoute.Text = ""
        strRoute.Length = 0

        Cursor = Cursors.WaitCursor
        ' Both buttons stay disabled while the loops run, because DoEvents below can process
        ' clicks.
        btnSimulateRoute.Enabled = False
        btnClose.Enabled = False

        ' The file names are taken now because the loops reuse strFromRMS and strToRMS as their
        ' loop variables; for example "(ALL)" to "CMS" gives RouteSimulation-ALL-CMS.log.
        Dim strSourceName As String = strFromRMS
        If strSourceName = "(ALL)" Then strSourceName = "ALL"
        Dim strDestinationName As String = strToRMS
        If strDestinationName = "(ALL)" Then strDestinationName = "ALL"

        Dim strLogFilename As String = strLogsDirectory & "RouteSimulation-" & strSourceName & "-" & strDestinationName & ".log"
        Dim sbReport As New StringBuilder

        For Each strFromRMS In lstFromRMSs
            For Each strToRMS In lstToRMSs
                ' A pair whose source equals its destination is skipped and adds nothing to the
                ' report.
                If strFromRMS = strToRMS Then
                    txtRoute.Text = txtRoute.Text & vbCr & "Routing to same RMS"
                Else
                    SyncLock objPropagationLock
                        ' For a CMS destination with blnForwardToSelectedRMS set, lstRMStoCMS is
                        ' passed as the extra list; otherwise Nothing is passed.
                        If strToRMS = "CMS" And blnForwardToSelectedRMS Then
                            lstMsgRoute = objRouting.ComputeRoute(strFromRMS, strToRMS, False, intMessageSize, intHour, Nothing, UnreachableRMSList(True, True, ""), BusyFrequencyList, lstRMStoCMS, -1)
                        Else
                            lstMsgRoute = objRouting.ComputeRoute(strFromRMS, strToRMS, False, intMessageSize, intHour, Nothing, UnreachableRMSList(True, True, ""), BusyFrequencyList, Nothing, -1)
                        End If
                    End SyncLock

                    sbReport.AppendLine("-----  " & strFromRMS & " ---> " & strToRMS & "  -----")
                    sbReport.AppendLine()

                    intRouteElements = lstMsgRoute.Count

                    ' A route needs at least two nodes to contain one hop.
                    If intRouteElements < 2 Then
                        txtRoute.Text = txtRoute.Text & vbCr & "No feasible route was found"
                        sbReport.AppendLine("No feasible route was found")
                    Else

                        strRoute.Clear()

                        ' Each hop runs from node k to node k+1, and all the reported values are
                        ' read from the receiving node rmsB.
                        For k As Integer = 0 To intRouteElements - 2
                            rmsA = lstMsgRoute.Item(k)
                            rmsB = lstMsgRoute.Item(k + 1)

                            ' The cumulative delay is treated as minutes. Convert.ToInt32 rounds,
                            ' so 1500.4 becomes 1501, which is 1 day, 1 hour and 1 minute and is
                            ' shown as "1:01:01". A delay of 95 minutes is shown as "01:35".
                            intTimeCost = Convert.ToInt32(rmsB.m_dblDelay + 0.2)
                            intMinute = intTimeCost Mod 60
                            intHour1 = intTimeCost \ 60
                            intHour2 = intHour1 Mod 24
                            intChours = intHour1 \ 24
                            If intChours > 0 Then
                                strDuration = intChours.ToString & ":" & intHour2.ToString("D2") & ":" & intMinute.ToString("D2")
                            Else
                                strDuration = intHour2.ToString("D2") & ":" & intMinute.ToString("D2")
                            End If

                            strAB = rmsA.m_strCallsign & " --> " & rmsB.m_strCallsign
                            Dim strMode As String = PactorLevelToText(rmsB.m_intPactorMode)

                            ' The format "+0;-0;0" shows a bias of 5 as "+5", -3 as "-3" and zero
                            ' as "0".
                            Dim intTmp As Integer = rmsB.m_intHistoryBias

                            strRoute.AppendLine(strAB & "  (Freq. = " & rmsB.m_dblFreq.ToString("F3") & " MHz, Quality = " & rmsB.m_intPathQuality.ToString & ", Quality bias = " & intTmp.ToString("+0;-0;0") & ", " & strMode & ", Total transit time = " & strDuration & ")")
                            ' The evaluation and timing breakdown lines are added only when either
                            ' side was "(ALL)".
                            If blnWildcard Then
                                strRoute.AppendLine("    Evaluation: Adjusted quality = " & rmsB.m_intAdjustedPathQuality.ToString & ", Grid square = " & rmsB.m_strGridSquare & ", Hop elapsed = " & rmsB.m_dblHopElapsedTime.ToString("F1") & " min, Hop risk = " & rmsB.m_intHopReliabilityRisk.ToString & ", Total risk = " & rmsB.m_intReliabilityRisk.ToString & ", Route cost = " & rmsB.m_dblRouteCost.ToString("F1") & ", Selection score = " & rmsB.m_dblSelectionScore.ToString("F1"))
                                strRoute.AppendLine("        Timing: Propagation/window wait = " & rmsB.m_dblPropagationWait.ToString("F1") & " min, Hold wait = " & rmsB.m_dblHoldWait.ToString("F1") & " min, Connection overhead = " & rmsB.m_dblConnectionOverhead.ToString("F1") & " min, Automatic forwarding = " & rmsB.m_dblAutomaticForwardingDelay.ToString("F1") & " min, Manual forwarding = " & rmsB.m_dblManualForwardingDelay.ToString("F1") & " min, Additional forwarding = " & rmsB.m_dblAdditionalForwardingDelay.ToString("F1") & " min, Transmission = " & rmsB.m_dblTransmissionDelay.ToString("F1") & " min, Co-located transfer = " & rmsB.m_dblCoLocatedTransferDelay.ToString("F1") & " min")
                            End If

                        Next
                        ' Each pair's hops are appended after a carriage return, as are the status
                        ' messages above.
                        txtRoute.Text = txtRoute.Text & vbCr & strRoute.ToString
                        sbReport.AppendLine(strRoute.ToString)
                        ' DoEvents lets the text box repaint between pairs during long all-station
                        ' runs.
                        Application.DoEvents()
                    End If
                End If
            Next
        Next
        ' File.WriteAllText replaces any earlier log with the same pair names, and a write failure
        ' is only written to the routing log.
        Try
            IO.File.WriteAllText(strLogFilename, sbReport.ToString)
        Catch ex As Exception
            RoutingLog("Exception creating RouteSimulation log file " & ex.Message, False)
        End Try

        btnSimulateRoute.Enabled = True
        btnClose.Enabled = True
        Cursor = Cursors.Default
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub cmbToRMS_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbToRMS.KeyPress
        ' Typed letters are upper-cased to match how callsigns are compared in the click handler.
        If (Char.IsLetter(e.KeyChar)) Then e.KeyChar = Char.ToUpper(e.KeyChar)
    End Sub

    Private Sub cmbFromRMS_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbFromRMS.KeyPress
        If (Char.IsLetter(e.KeyChar)) Then e.KeyChar = Char.ToUpper(e.KeyChar)
    End Sub
End Class
