' Edits the routing thresholds and the 24-hour radio forwarding mask. Load copies the current
' Globals values into the controls. Save validates and clamps the entries, stores them back into
' Globals, logs them, writes them to the INI file, and pushes them to the routing object and, if
' used, the SQL database. Depending on the operating mode, Save then offers a propagation matrix
' rebuild. Defaults only refills the text boxes, so nothing is stored until Save is pressed.
Option Compare Text

Imports RMS_Relay.Globals

Public Class RoutingParameters

    Private Sub RoutingParameters_Load(sender As Object, e As EventArgs) Handles Me.Load

        txtMinPathQuality.Text = intMinPathQuality.ToString
        txtMinPathReliability.Text = intMinPathReliability.ToString
        txtMaxCallHistoryBias.Text = intMaxCallHistoryBias.ToString

        Dim blnChecked As Boolean

        ' Each hour's checkbox reflects the character at that index of the mask, where "1" means
        ' enabled. For example, a mask starting "0011" checks 02:00 and 03:00. Item index equals
        ' hour, and Save relies on that.
        For intHour As Integer = 0 To 23
            blnChecked = (strRadioForwardingHours(intHour) = "1")
            chklistForwardingHours.Items.Add(intHour.ToString("00") & ":00 - " & intHour.ToString("00") & ":59", blnChecked)
        Next

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        Dim intParsed As Integer
        ' TryParse only validates the three fields. Its result is discarded, and the values are
        ' converted again below. OrElse stops at the first field that fails.
        If Not Integer.TryParse(txtMinPathQuality.Text.Trim, intParsed) OrElse Not Integer.TryParse(txtMaxCallHistoryBias.Text.Trim, intParsed) OrElse Not Integer.TryParse(txtMinPathReliability.Text.Trim, intParsed) Then
            MessageBox.Show("Please enter whole numbers for path quality, path reliability and call history bias.")
            Return
        End If
        Dim intMinPathQuality As Integer = Convert.ToInt32(txtMinPathQuality.Text.Trim)
        ' Unless the override is set, quality is clamped to 10..90. For example, 5 becomes 10 and
        ' 95 becomes 90.
        If Not blnOverridePropagation Then
            If intMinPathQuality < 10 Then intMinPathQuality = 10
            If intMinPathQuality > 90 Then intMinPathQuality = 90
        End If
        Globals.intMinPathQuality = intMinPathQuality

        Globals.intMaxCallHistoryBias = Convert.ToInt32(txtMaxCallHistoryBias.Text)

        Dim intMinPathReliability As Integer = Convert.ToInt32(txtMinPathReliability.Text.Trim)
        ' The reliability floor is 5 rather than 10. For example, 3 becomes 5 and 120 becomes 90.
        If Not blnOverridePropagation Then
            If intMinPathReliability < 5 Then intMinPathReliability = 5
            If intMinPathReliability > 90 Then intMinPathReliability = 90
        End If
        Globals.intMinPathReliability = intMinPathReliability

        ' Every hour starts at "0", so unchecked hours end up disabled.
        Dim strHours(24) As String

        For intHour As Integer = 0 To 23
            strHours(intHour) = "0"
        Next

        ' CheckedIndices map directly to hours because Load added the items in order 0 to 23.
        For Each intIndex As Integer In chklistForwardingHours.CheckedIndices
            strHours(intIndex) = "1"
        Next

        ' Rebuilds the 24-character mask. For example, checking only 00:00 and 23:00 yields "1",
        ' then 22 zeros, then "1".
        Globals.strRadioForwardingHours = ""
        For intHour As Integer = 0 To 23
            Globals.strRadioForwardingHours &= strHours(intHour)
        Next


        Dim bln As Boolean

        ' When there is no routing object, this counts as success and nothing is logged. Otherwise
        ' a False return from SetIntParameter is logged as an unrecognized parameter.
        bln = objRouting Is Nothing OrElse objRouting.SetIntParameter("MAX CALL HISTORY BIAS", intMaxCallHistoryBias)
        If Not bln Then
            RoutingLog("Unrecognized parameter: MAX CALL HISTORY BIAS", True)
        End If

        RoutingLog("Minimum path quality = " & Globals.intMinPathQuality.ToString & "; Minimum path reliability = " & Globals.intMinPathReliability.ToString, False)
        RoutingLog("Radio forwarding hours = " & Globals.strRadioForwardingHours, False)

        objINIFile.WriteInteger("Properties", "Minimum Path Quality", Globals.intMinPathQuality)
        objINIFile.WriteInteger("Properties", "Minimum Path Reliability", Globals.intMinPathReliability)
        objINIFile.WriteInteger("Properties", "Max call history bias", Globals.intMaxCallHistoryBias)
        objINIFile.WriteString("Properties", "Radio forwarding hours", Globals.strRadioForwardingHours)

        If Not objRouting Is Nothing Then
            ' MinReqPath is sent as "quality;reliability", for example "40;60". The SQL copies are
            ' written only when a routing object exists.
            objRouting.SetNetworkParameter(Globals.strSiteCallsign, Globals.strPassword, "MinReqPath", Globals.intMinPathQuality.ToString & ";" & Globals.intMinPathReliability.ToString)
            objRouting.SetNetworkParameter(Globals.strSiteCallsign, Globals.strPassword, "ForwardingHours", Globals.strRadioForwardingHours)

            If UseSQLdatabase() Then
                objSQLdatabase.SetNetworkParameter(Globals.strSiteCallsign, "MinReqPath", Globals.intMinPathQuality.ToString & ";" & Globals.intMinPathReliability.ToString)
                objSQLdatabase.SetNetworkParameter(Globals.strSiteCallsign, "ForwardingHours", Globals.strRadioForwardingHours)
            End If

        End If

        ' The rebuild prompt is skipped in PostOffice and LocalStore modes. Answering Yes
        ' schedules a build with a delay argument of 30, matching the message shown.
        If Not enmOperatingMode = OperatingMode.PostOffice And Not enmOperatingMode = OperatingMode.LocalStore Then
            Using frmAskMake As New AskMakePropagationMatrix
            frmAskMake.ShowDialog()
            If frmAskMake.Result = DialogResult.Yes Then
                SchedulePropagationUpdate(30)
                MessageBox.Show("A propagation matrix build will start in about 30 seconds.")
            End If
            End Using

        End If

        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Only the three numeric fields are reset. The forwarding hours checkboxes are left unchanged.
    ''' </summary>
    Private Sub btnSetDefaults_Click(sender As Object, e As EventArgs) Handles btnSetDefaults.Click
        txtMinPathQuality.Text = Globals.intDefMinPathQuality.ToString
        txtMinPathReliability.Text = Globals.intDefMinPathReliability.ToString
        txtMaxCallHistoryBias.Text = Globals.intDefMaxCallHistoryBias.ToString
    End Sub
End Class
