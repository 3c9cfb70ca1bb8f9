''' <summary>
''' Takes an off-line authorization code that the operator types for strCallSign and stores it as
''' typed under [Properties] "Registration Key". Nothing here makes, checks or accepts a code:
''' whether one is valid is for CheckLocalAuthorization alone to decide.
''' </summary>
Public Class AcceptRegistrationKey

    ''' <summary>
    ''' Set by the caller before ShowDialog and shown, so the operator sees whose code is entered.
    ''' </summary>
    Public strCallSign As String = ""

    Private Sub AcceptRegistrationKey_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblCallsignValue.Text = strCallSign
    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click
        Dim strKey As String = txtKey.Text.Trim

        If strKey = "" Then
            MsgBox("You must enter the authorization code.")
            txtKey.Focus()
            Exit Sub
        End If

        objINIFile.WriteString("Properties", "Registration Key", strKey)
        objINIFile.Flush()
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
