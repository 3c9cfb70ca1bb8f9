''' <summary>
''' Adds or edits an authorized e-mail account (DialogSmtpPopSettings). Opened with a callsign, it
''' edits that account: the callsign is fixed and only the password is taken back. The fields are
''' set only by OK, so the caller reads them after DialogResult.OK.
''' </summary>
Public Class DialogAddAuthorizedCallsign

    Public strCallsign As String
    Public strPassword As String
    Public blnAddLocalUser As Boolean

    Public Sub New(ByVal strCallsignArg As String, ByVal strPasswordArg As String, ByVal blnAddLocalUserArg As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        strCallsign = strCallsignArg
        strPassword = strPasswordArg
        blnAddLocalUser = blnAddLocalUserArg
        txtCallsign.Text = strCallsignArg
        txtPassword.Text = strPasswordArg
        chkAddLocalUser.Checked = blnAddLocalUserArg

        If strCallsignArg <> "" Then
            ' The caller keeps the local-user state of an existing account, so the box only shows it.
            txtCallsign.ReadOnly = True
            chkAddLocalUser.Enabled = False
            Me.Text = "Edit E-mail Account"
        End If

    End Sub

    Private Sub DialogAddAuthorizedCallsign_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If txtCallsign.ReadOnly Then txtPassword.Focus()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If txtCallsign.Text.Trim = "" Then
            MsgBox("You must enter a callsign or tactical address.")
            txtCallsign.Focus()
            Exit Sub
        End If
        If txtPassword.Text = "" Then
            MsgBox("You must enter the password of the e-mail account.")
            txtPassword.Focus()
            Exit Sub
        End If

        ' The caller checks the callsign (ValidateCallsignOrTactical, LocalUserValidate).
        strCallsign = txtCallsign.Text.Trim.ToUpper
        strPassword = txtPassword.Text
        blnAddLocalUser = chkAddLocalUser.Checked
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
