Public Class ViewLocalUsers
    Private Sub ViewLocalUsers_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Any failure, including a Nothing list, stops filling, tells the user and leaves what was
        ' added so far.
        Try
            Dim lstStrings As List(Of String)
            lstStrings = objLocalDatabase.LocalUsersList()
            lstDisplayUsers.Items.Clear()
            For Each str As String In lstStrings
                lstDisplayUsers.Items.Add(str)
            Next
        Catch ex As Exception
            MessageBox.Show("The list of local users could not be loaded completely: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
