''' <summary>
''' Asks for a local user (DialogLocalUsers, when local users need no password). LocalUser stays ""
''' unless Add is pressed with a name, so the caller adds nothing after Cancel.
''' </summary>
Public Class AddLocalUserNoPassword

    Private strLocalUser As String = ""

    Public ReadOnly Property LocalUser As String
        Get
            Return strLocalUser
        End Get
    End Property

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If txtLocalUser.Text.Trim = "" Then
            MsgBox("You must enter a callsign or tactical address.")
            txtLocalUser.Focus()
            Exit Sub
        End If

        strLocalUser = txtLocalUser.Text.Trim.ToUpper
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
