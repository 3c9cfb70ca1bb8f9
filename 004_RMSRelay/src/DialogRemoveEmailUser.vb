''' <summary>
''' Confirmation dialog for removing an e-mail account: the caller passes the callsign and whether
''' local removal is allowed, then reads DialogResult and blnRemoveLocalUser once the dialog closes.
''' </summary>
Public Class DialogRemoveEmailUser
    Public blnRemoveLocalUser As Boolean
    Public Sub New(ByVal strCallsignArg As String, ByVal blnRemoveLocalEnable As Boolean)

        ' This call is required by the designer.
        InitializeComponent()
        lblCallsign.Text = "Remove E-mail account " + strCallsignArg
        chkRemoveLocalUser.Checked = blnRemoveLocalEnable
        ' When local removal is not allowed, the box is unchecked and disabled, so OK can only
        ' return False.
        chkRemoveLocalUser.Enabled = blnRemoveLocalEnable

    End Sub

    Private Sub DialogRemoveEmailUser_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' This is set only on OK, so after Cancel it keeps its default of False.
        blnRemoveLocalUser = chkRemoveLocalUser.Checked
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub
End Class
