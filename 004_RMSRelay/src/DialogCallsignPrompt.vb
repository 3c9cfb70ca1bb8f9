''' <summary>
''' Asks for the callsign that DialogManageCallsigns looks for in its list.
''' </summary>
Public Class DialogCallsignPrompt

    Public strCallsign As String = ""

    Private Sub btnFind_Click(sender As Object, e As EventArgs) Handles btnFind.Click
        If txtCallsign.Text.Trim = "" Then
            MsgBox("You must enter a callsign.")
            txtCallsign.Focus()
            Exit Sub
        End If

        strCallsign = txtCallsign.Text.Trim.ToUpper
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
