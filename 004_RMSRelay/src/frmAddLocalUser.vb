''' <summary>
''' Asks for a local user and its password (DialogLocalUsers, when local users need one). Both
''' stay "" unless Add is pressed with a name, so the caller adds nothing after Cancel.
''' </summary>
Public Class frmAddLocalUser

    Private strLocalUser As String = ""
    Private strPassword As String = ""

    Public ReadOnly Property LocalUser As String
        Get
            Return strLocalUser
        End Get
    End Property

    Public ReadOnly Property Password As String
        Get
            Return strPassword
        End Get
    End Property

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        If txtLocalUser.Text.Trim = "" Then
            MsgBox("You must enter a callsign or tactical address.")
            txtLocalUser.Focus()
            Exit Sub
        End If

        ' The caller checks the name and the password; the password is kept as typed.
        strLocalUser = txtLocalUser.Text.Trim.ToUpper
        strPassword = txtPassword.Text
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
