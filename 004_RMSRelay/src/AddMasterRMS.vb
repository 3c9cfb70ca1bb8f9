Option Compare Text

Public Class AddMasterRMS

    ''' <summary>
    ''' Filled with the trimmed, upper-cased text when Add RMS is accepted, so the caller should
    ''' read it only after the dialog returns OK.
    ''' </summary>
    Public strRMSCallsign As String

    Private Sub btnAddRMS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddRMS.Click
        strRMSCallsign = txtRMSCallsign.Text.Trim.ToUpper

        ' Because of the trim, input made only of spaces also counts as empty, and the dialog
        ' stays open for another try.
        If strRMSCallsign = "" Then
            MsgBox("You must enter the callsign of the RMS.")
            Exit Sub
        End If

        ' Setting DialogResult on a modal form already ends ShowDialog with OK.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
