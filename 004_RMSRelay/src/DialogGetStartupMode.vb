''' <summary>
''' Lets the user pick between Winlink operation and a stand-alone post office at startup. Saving
''' with stand-alone selected sets the shared mode, sync, trimode, auto-network-file and password
''' settings and writes each to the INI file before flushing and closing. Saving with Winlink
''' selected writes nothing. The password checkbox is only enabled while stand-alone is chosen, and
''' Exit quits the whole application.
''' </summary>
Public Class DialogGetStartupMode

    ''' <summary>
    ''' Winlink is preselected, so the password box starts unchecked and disabled, and the shared
    ''' password flag is cleared even if the user never saves.
    ''' </summary>
    Private Sub DialogGetStartupMode_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Set defaults
        btnOperateWinlink.Checked = True
        chkPostOfficePasswords.Checked = False
        chkPostOfficePasswords.Enabled = False
        blnPostOfficePasswords = False

    End Sub
    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        If btnOperateStandAlone.Checked = True Then
            'This is an off-line post office configuration.  Set relevant properties
            enmOperatingMode = OperatingMode.PostOffice
            objINIFile.WriteInteger("Properties", "OperatingMode", enmOperatingMode)
            blnPoSyncEnable = True
            objINIFile.WriteBoolean("Post Office Sync", "Enable", blnPoSyncEnable)
            blnTrimodeAutoControl = False
            objINIFile.WriteBoolean("Properties", "Trimode automatic control", blnTrimodeAutoControl)
            blnAutoNetFileGen = False
            objINIFile.WriteBoolean("Properties", "Auto generate network files", blnAutoNetFileGen)
            'Evaluate "post office" password settings
            blnPostOfficePasswords = chkPostOfficePasswords.Checked
            objINIFile.WriteBoolean("Properties", "Post Office Passwords", blnPostOfficePasswords)
        End If

        objINIFile.Flush()
        Me.Close()
    End Sub

    Private Sub btnOperateStandAlone_CheckedChanged(sender As Object, e As EventArgs) Handles btnOperateStandAlone.CheckedChanged
        ' Keeps the password option usable only while stand-alone mode is selected.
        chkPostOfficePasswords.Enabled = btnOperateStandAlone.Checked
    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Cursor = Cursors.WaitCursor
        Application.Exit()
        Me.Close()
    End Sub
End Class
