' Lets an operator pick a source and destination station, an hour and a message size, then shows
' the hop-by-hop route that objRouting computes. On load, both combo boxes are filled according to
' the global forward mode. On click, the input is checked, ComputeRoute is called and each hop is
' formatted. Every objRouting call runs inside SyncLock objPropagationLock, so other code taking
' that lock cannot run at the same time. Option Compare Text makes string comparisons such as
' strTo = "CMS" ignore case.
Option Compare Text

Imports RoutingLib

Public Class SimulateRoute

    Private Sub SimulateRoute_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try

            ' In forward-to-CMS mode the only route offered is this station to CMS, so each list
            ' holds one fixed entry.
            If enmHFForwardMode = HFForwardMode.ForwardToCMS Then
                cmbFromRMS.Items.Clear()
                cmbToRMS.Items.Clear()
                cmbFromRMS.Items.Add(strBaseCallsign)
                cmbFromRMS.Text = strBaseCallsign
                cmbToRMS.Items.Add("CMS")
                cmbToRMS.Text = "CMS"

            Else
                Dim lstRMSlist As List(Of String)
                ' The station list is read under the shared lock, and sorting happens after the
                ' lock is released.
                SyncLock objPropagationLock
                    If enmHFForwardMode = HFForwardMode.RadioNetwork Then
                        lstRMSlist = objRouting.GetRMSList(strServiceCodes)
                    ElseIf enmHFForwardMode = HFForwardMode.ForwardToCMS Then
                        lstRMSlist = objRouting.GetRMStoCMSList(strServiceCodes)
                    Else
                        lstRMSlist = New List(Of String)
                    End If
                End SyncLock
                ' Sorting keeps both lists alphabetical and makes the first entry the default
                ' destination.
                lstRMSlist.Sort()

                cmbFromRMS.Items.Clear()
                cmbToRMS.Items.Clear()
                For Each strRMS As String In lstRMSlist
                    cmbFromRMS.Items.Add(strRMS)
                    cmbToRMS.Items.Add(strRMS)
                Next
                ' CMS is always offered as a destination. HYBRID is added only when stations
                ' exist, and MASTER only when this station is also master or secondary.
                cmbToRMS.Items.Add("CMS")


                If lstRMSlist.Count > 0 Then
                    cmbToRMS.Items.Add("HYBRID")
                    cmbFromRMS.Text = strBaseCallsign
                    cmbToRMS.Text = lstRMSlist(0)

                    If blnIsMasterRMS Or blnIsSecondaryRMS Then
                        cmbToRMS.Items.Add("MASTER")
                        cmbFromRMS.Text = strBaseCallsign
                        cmbToRMS.Text = lstRMSlist(0)
                    End If
                End If
            End If

            ' The hour defaults to the current UTC hour and the size defaults to 500.
            txtHour.Text = Date.UtcNow.Hour.ToString
            txtMessageSize.Text = "500"
            txtRoute.Text = ""

            cmbToRMS.Focus()

        Catch ex As Exception
            Exception("[SimulateRoute_Load] " & Err.Description, False)
        End Try
    End Sub

    Private Sub btnSimulateRoute_Click(sender As Object, e As EventArgs) Handles btnSimulateRoute.Click


        txtRoute.Text = ""

        ' Trimming and upper-casing let typed text such as " cms" match the list entries and the
        ' "CMS" check below.
        Dim strFrom As String = cmbFromRMS.Text.Trim.ToUpper
        Dim strTo As String = cmbToRMS.Text.Trim.ToUpper
        ' Empty or non-numeric hour or size text is reported and no route is computed.
        Dim intHour As Integer
        Dim intLength As Integer
        If Not Integer.TryParse(txtHour.Text.Trim, intHour) OrElse Not Integer.TryParse(txtMessageSize.Text.Trim, intLength) Then
            MessageBox.Show("The hour and message size must be whole numbers", "Invalid input", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' Sizes below 100 are raised, so 50 or -10 becomes 100. Larger values pass unchanged.
        If intLength < 100 Then intLength = 100


        Dim blnValid As Boolean
        ' Callsigns are checked against objRouting only in RadioNetwork mode. In other modes the
        ' text goes straight to ComputeRoute.
        If enmHFForwardMode = HFForwardMode.RadioNetwork Then
            If strFrom = "" Then
                MessageBox.Show("You must specify a From RMS", "Missing information", MessageBoxButtons.OK, MessageBoxIcon.Error)
                cmbFromRMS.Focus()
                Exit Sub
            End If
            SyncLock objPropagationLock
                blnValid = objRouting.VerifyRMSCallsign(strFrom)
            End SyncLock
            If blnValid = False Then
                MessageBox.Show("Unknown source callsign: " & strFrom)
                cmbFromRMS.Focus()
                Exit Sub
            End If

            If strTo = "" Then
                MessageBox.Show("You must specify a To RMS", "Missing information", MessageBoxButtons.OK, MessageBoxIcon.Error)
                cmbToRMS.Focus()
                Exit Sub
            End If
            SyncLock objPropagationLock
                blnValid = objRouting.VerifyRMSCallsign(strTo)
            End SyncLock
            If blnValid = False Then
                MessageBox.Show("Unknown destination callsign: " & strTo)
                cmbToRMS.Focus()
                Exit Sub
            End If
        End If

        txtRoute.Text = ""
        Dim sb As New System.Text.StringBuilder With {.Length = 0}
        Dim lstRoute As New List(Of RMSnode)


        ' The computation runs on the UI thread while holding the lock, so the wait cursor signals
        ' the pause.
        Me.Cursor = Cursors.WaitCursor
        SyncLock objPropagationLock
            ' Only when the destination is CMS and blnForwardToSelectedRMS is set does lstRMStoCMS
            ' go to ComputeRoute. Otherwise Nothing is passed in that position.
            If strTo = "CMS" And blnForwardToSelectedRMS Then
                lstRoute = objRouting.ComputeRoute(strFrom, strTo, False, intLength, intHour, Nothing, UnreachableRMSList(True), BusyFrequencyList(), lstRMStoCMS, -1)
            Else
                lstRoute = objRouting.ComputeRoute(strFrom, strTo, False, intLength, intHour, Nothing, UnreachableRMSList(True), BusyFrequencyList(), Nothing, -1)
            End If
        End SyncLock
        Me.Cursor = Cursors.Default

        Dim intNumNodes As Integer = lstRoute.Count
        ' The route includes the source node, so one node or none means there is no hop to show.
        If intNumNodes < 2 Then
            txtRoute.Text = "No feasible route was found"
            Exit Sub
        End If

        Dim strElapsedTime As String

        For i As Integer = 0 To intNumNodes - 2
            Dim objSourceNode As RMSnode = lstRoute(i)
            Dim objForwardNode As RMSnode = lstRoute(i + 1)
            ' The forward node's delay is shown as total transit time in minutes. For example,
            ' 1500.5 plus 0.2 gives 1500.7, which rounds to 1501; that is 1 minute, 25 hours, then
            ' 1 hour and 1 day, printed as "1:01:01".
            Dim intTotalMinutes As Integer = Convert.ToInt32(objForwardNode.m_dblDelay + 0.2)
            Dim intMinutes As Integer = intTotalMinutes Mod 60
            Dim intTotalHours As Integer = intTotalMinutes \ 60
            Dim intHours As Integer = intTotalHours Mod 24
            Dim intDays As Integer = intTotalHours \ 24

            If intDays > 0 Then
                strElapsedTime = intDays.ToString & ":" & intHours.ToString("D2") & ":" & intMinutes.ToString("D2")
            Else
                strElapsedTime = intHours.ToString("D2") & ":" & intMinutes.ToString("D2")
            End If
            ' Frequency, quality, reliability and Pactor level all come from the forward node of
            ' each hop.
            Dim strPactorLevel As String = Globals.PactorLevelToText(objForwardNode.m_intPactorMode)
            sb.AppendLine(objSourceNode.m_strCallsign & " --> " & _
                          objForwardNode.m_strCallsign & "  (Freq. = " & objForwardNode.m_dblFreq.ToString("F3") & " MHz, Quality = " & objForwardNode.m_intPathQuality.ToString & ", Reliability = " & objForwardNode.m_intPathReliability.ToString & ", " & strPactorLevel & _
                          ", Total transit time = " & strElapsedTime & ")")
        Next

        txtRoute.Text = sb.ToString

    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub cmbToRMS_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbToRMS.KeyPress
        ' Letters are upper-cased as they are typed, matching the upper-case callsigns in the
        ' list.
        If Char.IsLetter(e.KeyChar) Then
            e.KeyChar = Char.ToUpper(e.KeyChar)
        End If
    End Sub

    Private Sub cmbFromRMS_KeyPress(sender As Object, e As KeyPressEventArgs) Handles cmbFromRMS.KeyPress
        ' Same upper-casing as the destination box, so both boxes show callsigns in one form.
        If Char.IsLetter(e.KeyChar) Then
            e.KeyChar = Char.ToUpper(e.KeyChar)
        End If
    End Sub

End Class
