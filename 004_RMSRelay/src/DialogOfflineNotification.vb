' Edits the off-line watch settings. Load fills the text boxes from the shared variables and
' records the current program name from OfflineWatchProgram. Update checks the hours and e-mail
' list, saves them to the shared variables and the INI file, then calls SetOfflineWatchInformation
' with the program name recorded at load and logs whether watching is on or off.
Option Compare Text

Public Class DialogOfflineNotification
    Private strOldProgramName As String
    Private Sub DialogOfflineNotification_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        strOldProgramName = OfflineWatchProgram()
        txtNotifySiteID.Text = strOfflineWatchSiteID
        txtNotifyEmail.Text = strOfflineWatchEmails
        txtNotifyHours.Text = intOfflineWatchHours.ToString

    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        'ensure that the hours and email values have been saved
        'to in-memory variables, the inifile, and the registry
        Dim strEmailList As String = CleanEmailList(txtNotifyEmail.Text.Trim)
        Dim intNewHours As Integer
        Dim strError As String
        Try
            ' Empty or non-numeric text throws here, so the save stops before anything is written.
            intNewHours = Convert.ToInt32(txtNotifyHours.Text.Trim)
        Catch ex As Exception
            MsgBox("Invalid value for Notification Hours")
            txtNotifyHours.Focus()
            Exit Sub
        End Try
        ' A value of 1 is raised to 2, while zero or negative values pass unchanged.
        If (intNewHours > 0) And (intNewHours < 2) Then intNewHours = 2

        ' Only positive hours require addresses, so zero hours may be saved with an empty list.
        If (intNewHours > 0) And strEmailList = "" Then
            MsgBox("You must specify one or more e-mail addresses for off-line notification messages.")
            txtNotifyEmail.Focus()
            Exit Sub
        End If
        'values were OK, go save everything in proper places

        intOfflineWatchHours = intNewHours 'format OK here
        strOfflineWatchSiteID = txtNotifySiteID.Text.Trim
        strOfflineWatchEmails = strEmailList
        objINIFile.WriteString("Properties", "Notify SiteID", strOfflineWatchSiteID)
        objINIFile.WriteString("Properties", "Notify Email", strEmailList)
        objINIFile.WriteInteger("Properties", "Notify Hours", intNewHours)
        strError = SetOfflineWatchInformation(strOldProgramName)
        If strError = "" Then
            ' Watching counts as enabled only when the hours are positive and the list is not
            ' empty.
            If (intOfflineWatchHours > 0) And (strOfflineWatchEmails <> "") Then
                RoutingLog("Enable off-line watch notifications with time of " & intOfflineWatchHours.ToString & " hours.", False)
            Else
                RoutingLog("Disable off-line watch notifications", False)
            End If
        Else
            MsgBox("Error setting program watch parameters: " & strError)
        End If
        ' The dialog closes even after an error, and the INI values already written remain.
        Me.Close()
    End Sub
    Private Function CleanEmailList(strEmails As String) As String
        'some folk may enter addresses separated by spaces, or semicolons instead of commas: normalize to commas
        strEmails = strEmails.Trim.Replace(" ", ",").Replace(";", ",")
        While strEmails.Contains(",,")
            strEmails = strEmails.Replace(",,", ",")
        End While
        Return strEmails
    End Function

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub
End Class
