''' <summary>
''' Connection timing settings. The incoming-session limits and the Internet timeout are kept in
''' the program's ini; the radio forwarding holds and delays are kept in the [Scheduling] section
''' of Data\NetworkParameters.ini, where LoadNetworkParameters reads them at start-up.
''' </summary>
Public Class DialogConnectionControl

    Private Sub DialogConnectionControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        txtMaxConnectionTime.Text = intMaxConnectionTime.ToString
        txtMaxIdleTime.Text = intMaxIdleTime.ToString
        txtInternetTimeout.Text = intInternetTimeout.ToString
        ' Shown from the file: LoadNetworkParameters reads it at start-up only where routing is used.
        Dim objParameters As New INIFile("Data\NetworkParameters.ini", True, True)
        txtBusyBaseTimeout.Text = objParameters.GetInteger("Scheduling", "Busy Base Time", intBusyBaseTimeout).ToString
        txtBusyIncTimeout.Text = objParameters.GetInteger("Scheduling", "Busy Increment Time", intBusyIncTimeout).ToString
        txtUnreachableBaseTimeout.Text = objParameters.GetInteger("Scheduling", "Unreachable Base Time", intUnreachableBaseTimeout).ToString
        txtUnreachableIncTimeout.Text = objParameters.GetInteger("Scheduling", "Unreachable Increment Time", intUnreachableIncTimeout).ToString
        txtDelayAfterSendOrReceive.Text = objParameters.GetInteger("Scheduling", "Delay After Send Receive", intDelayAfterSendOrReceive).ToString
        txtManualStopTime.Text = objParameters.GetInteger("Scheduling", "Delay After Manual Stop", intManualStopTime).ToString
    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click

        ' Every field is checked before anything is stored, so a bad entry changes no setting.
        For Each objField As TextBox In New TextBox() {txtMaxConnectionTime, txtMaxIdleTime, txtInternetTimeout,
                                                         txtBusyBaseTimeout, txtBusyIncTimeout, txtUnreachableBaseTimeout,
                                                         txtUnreachableIncTimeout, txtDelayAfterSendOrReceive, txtManualStopTime}
            If Not CheckNumericField(Me, objField) Then Exit Sub
        Next

        Try
            intMaxConnectionTime = CInt(txtMaxConnectionTime.Text.Trim)
            intMaxIdleTime = CInt(txtMaxIdleTime.Text.Trim)
            intInternetTimeout = CInt(txtInternetTimeout.Text.Trim)
            intBusyBaseTimeout = CInt(txtBusyBaseTimeout.Text.Trim)
            intBusyIncTimeout = CInt(txtBusyIncTimeout.Text.Trim)
            intUnreachableBaseTimeout = CInt(txtUnreachableBaseTimeout.Text.Trim)
            intUnreachableIncTimeout = CInt(txtUnreachableIncTimeout.Text.Trim)
            intDelayAfterSendOrReceive = CInt(txtDelayAfterSendOrReceive.Text.Trim)
            intManualStopTime = CInt(txtManualStopTime.Text.Trim)

            SavePropertiesData("Max connection time", intMaxConnectionTime)
            SavePropertiesData("Max idle time", intMaxIdleTime)
            objINIFile.WriteInteger("Properties", "Internet Timeout", intInternetTimeout)
            objINIFile.Flush()
            ' The interop object takes the timeout at start-up, so it is given the new one here.
            If objWL2KInterop IsNot Nothing Then objWL2KInterop.SetTimeoutSeconds(intInternetTimeout)

            Dim objParameters As New INIFile("Data\NetworkParameters.ini", False, False)
            objParameters.Load(False)
            objParameters.WriteInteger("Scheduling", "Busy Base Time", intBusyBaseTimeout)
            objParameters.WriteInteger("Scheduling", "Busy Increment Time", intBusyIncTimeout)
            objParameters.WriteInteger("Scheduling", "Unreachable Base Time", intUnreachableBaseTimeout)
            objParameters.WriteInteger("Scheduling", "Unreachable Increment Time", intUnreachableIncTimeout)
            objParameters.WriteInteger("Scheduling", "Delay After Send Receive", intDelayAfterSendOrReceive)
            objParameters.WriteInteger("Scheduling", "Delay After Manual Stop", intManualStopTime)
        Catch ex As Exception
            Exception("[DialogConnectionControl.btnSave_Click] " & ex.Message, False)
            MsgBox("Unable to save the connection timing settings: " & ex.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try

        Me.Close()

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

End Class
