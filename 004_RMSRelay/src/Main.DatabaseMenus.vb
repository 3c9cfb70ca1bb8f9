Option Strict Off
Option Explicit On

Imports TortatraInterop.Session
Imports System.IO
Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic
Imports System.Threading.Thread
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Timers
Imports System.Drawing
Imports TortatraInterop
Imports System.Net.Mail
Imports nsoftware
Imports TortatraServiceClasses.Session
Imports TortatraServiceClasses
Imports System.Web
Imports System.Security.Cryptography
Imports System.Math
Imports System.ComponentModel
Imports TortatraMQTT
Imports System.Threading
Imports System.Net.NetworkInformation
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Asks for confirmation, then has objLocalDatabase remove the queued messages; the success box
    ''' is shown whatever the delete call did, since its result is not checked.
    ''' </summary>
    Private Sub mnuDbDeletePendingMessages_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuDbDeletePendingMessages.Click
        ' deletes all queued messages from the database to start clean

        Dim intResp As Integer

        ' check that we want to do this
        intResp = MsgBox("Delete all pending message entries from the database?", MsgBoxStyle.YesNo)
        ' Any answer other than Yes, including closing the box, leaves the database untouched.
        If intResp <> MsgBoxResult.Yes Then
            Exit Sub
        End If

        ' The wait cursor covers the whole delete, which runs on the UI thread and blocks the
        ' window until it returns.
        Cursor = Cursors.WaitCursor
        objLocalDatabase.DeletePendingMessages()
        Cursor = Cursors.Default
        MsgBox("All pending message entries have been deleted.")

    End Sub

    ''' <summary>
    ''' Same confirm, wait-cursor and report pattern as the pending-message delete, with Vacuum
    ''' doing the work.
    ''' </summary>
    Private Sub mnuCompactDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCompactDatabase.Click
        ' compacts and optimizes the local database

        Dim intResp As Integer

        ' check that we want to do this
        intResp = MsgBox("Compact free space and optimize the database?", MsgBoxStyle.YesNo)
        If intResp <> MsgBoxResult.Yes Then
            Exit Sub
        End If

        Cursor = Cursors.WaitCursor
        ' Runs synchronously, so the window is unresponsive for as long as the database takes to
        ' compact.
        objLocalDatabase.Vacuum()
        Cursor = Cursors.Default
        MsgBox("The database has been compacted and optimized.")

    End Sub

    Private Sub mnuRMSAccessibility_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRMSAccessibility.Click
        ' A fresh dialog instance is built on every click, so it holds no state left from an
        ' earlier opening.
        Dim objRMSAccessibility As New RMSAccessibility

        ' displays the RMS Accessibility dialog

        objRMSAccessibility.ShowDialog()
    End Sub

    Private Sub mnuOfflineNotification_Click(sender As Object, e As EventArgs) Handles mnuOfflineNotification.Click
        ' displays the offline notification dialog

        Dim objDialogOfflineNotification As New DialogOfflineNotification
        ' Modal: the main window waits here until the dialog is closed.
        objDialogOfflineNotification.ShowDialog()
    End Sub

    Private Sub mnuRadioForwardingControl_Click(sender As Object, e As EventArgs) Handles mnuRadioForwardingControl.Click
        ' brings up the Radio-Only Message Forwarding Control dialog

        Dim objDialogRadioForwardingControl As New DialogRadioForwardingControl
        ' Modal like the other settings dialogs; this handler reads nothing back from it.
        objDialogRadioForwardingControl.ShowDialog()
    End Sub


    ''' <summary>
    ''' Offers the backup chooser only when the settings file is absent; the path is plain
    ''' concatenation, so strExecutionDirectory is taken to end with a backslash.
    ''' </summary>
    Private Sub CheckNoIniFile()
        ' check if there is a current 'RMS Relay.ini' file.
        ' if not, offer to replace with one from the backup files

        If File.Exists(strExecutionDirectory & "RMS Relay.ini") Then
            Exit Sub
        End If

        ' With the file missing, control passes to the chooser, which itself returns quietly when
        ' there are no backups.
        CheckUseBackupIni()
    End Sub

    ''' <summary>
    ''' Shared by the missing-file check; silent when there is nothing to offer, and restarts only
    ''' if the user confirms a choice.
    ''' </summary>
    Private Sub CheckUseBackupIni()
        ' display dialog offering to replace the current .ini from backups

        Dim strIniBackupDir As String
        ' Starts as an empty array so the variable is never Nothing before GetFiles fills it.
        Dim strBackupFiles(-1) As String
        Dim dlgUseBackupIniFile As UseBackupIniFile

        ' get names of existing backed up .ini files
        strIniBackupDir = strExecutionDirectory & "iniBackup\"
        If Not Directory.Exists(strIniBackupDir) Then
            Exit Sub ' there are no old .ini files
        End If

        ' Every file in the folder is listed, whatever its extension, and the list is passed
        ' unfiltered to the dialog.
        strBackupFiles = Directory.GetFiles(strIniBackupDir)
        If strBackupFiles.Count = 0 Then
            Exit Sub ' there are no backup files
        End If

        ' show dialog
        dlgUseBackupIniFile = New UseBackupIniFile(strBackupFiles)
        ' OK means a backup was accepted; any other result keeps the current run going without a
        ' settings file.
        If dlgUseBackupIniFile.ShowDialog = DialogResult.OK Then
            ' restart the app
            Application.Restart()
            ' Close follows Restart so this window is shut as well as a new instance being
            ' requested.
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the password list from the server and reports either the stored count or why it
    ''' failed.
    ''' </summary>
    Private Sub mnuResetPasswords_Click(sender As Object, e As EventArgs) Handles mnuResetPasswords.Click
        ' downloads passwords from the server
        Dim nPasswordCount As Integer
        Dim strErrorMsg As String

        ' A False return means the download itself failed; details go only to the Routing log, not
        ' to this message.
        If Not objLocalDatabase.DownloadPasswords() Then
            MessageBox.Show("Error downloading passwords.  Check the Routing log file for information.")
            Exit Sub
        End If

        nPasswordCount = objLocalDatabase.PasswordCount
        ' Only -2 is read as a storage failure; any other value, including zero, is reported as
        ' the number of passwords updated.
        If nPasswordCount = -2 Then
            ' error populating passwords
            strErrorMsg = objLocalDatabase.LastDbException
            MessageBox.Show("Exception while storing list of passwords: " & strErrorMsg)
            Exit Sub
        End If

        MessageBox.Show(nPasswordCount.ToString & " passwords were successfully updated")

    End Sub

    Private Sub mnuDisplayCallHistory_Click(sender As Object, e As EventArgs) Handles mnuDisplayCallHistory.Click
        ' displays the call history for the connected ARQ mailboxes
        Dim objDisplayCallHistory As New DisplayCallHistory()

        objDisplayCallHistory.ShowDialog()
    End Sub

    ''' <summary>
    ''' Times one call to TestInternet and shows the elapsed seconds; nothing is attempted while an
    ''' outage is being simulated.
    ''' </summary>
    Private Sub mnuTestCMSconnection_Click(sender As Object, e As EventArgs) Handles mnuTestCMSconnection.Click
        ' makes a test connection to the CMS and shows the connection time on success
        Dim dtConnect As Date
        Dim dblSecondsElapsed As Double

        ' Checked before logging, so a simulated outage leaves no routing-log entry and makes no
        ' network call.
        If blnSimulateInternetOutage Then
            MessageBox.Show("RMS Relay is currently set to simulate an Internet outage.",
                            "Internet outage simulated",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Warning)
            Exit Sub
        End If

        RoutingLog("Testing CMS connection", False)

        Cursor = Cursors.WaitCursor

        ' The start time is taken in UTC, so a local clock shift such as daylight saving cannot
        ' distort the difference.
        dtConnect = Date.UtcNow

        ' try to connect
        If Not objWL2KInterop.TestInternet("Manual test CMS connection", True) Then
            ' The cursor is restored before the error box so the user is not left with a wait
            ' cursor behind it.
            Cursor = Cursors.Default
            MessageBox.Show("Unable to connect to a CMS",
                            "CMS connection failure",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Exit Sub
        End If

        ' The span covers the whole TestInternet call, not just connection setup; for example 0.4
        ' s formats as "0.40" and 1234.5 s as "1234.50", since the leading # digits do not cap the
        ' width.
        dblSecondsElapsed = (Date.UtcNow - dtConnect).TotalSeconds
        Cursor = Cursors.Default
        ' The flag only changes the wording; the timing shown is the same in both branches.
        If blnUseTestCMS Then
            ' using test CMS
            MessageBox.Show("Successful connection to test CMS." & vbCrLf &
                            "Connection time = " & Format(dblSecondsElapsed, "##0.00") & " seconds.",
                            "CMS connection success",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
            Exit Sub
        End If

        MessageBox.Show("Successful connection to CMS." & vbCrLf &
                        "Connection time = " & Format(dblSecondsElapsed, "##0.00") & " seconds.",
                        "CMS connection success",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
    End Sub

    Private Sub mnuDatabase_Click(sender As Object, e As EventArgs) Handles mnuDatabase.Click

    End Sub

    ''' <summary>
    ''' Same backup lookup as CheckUseBackupIni, but it tells the user when nothing is found and
    ''' passes False rather than True to the dialog.
    ''' </summary>
    Private Sub mnuUseBackupIniFile_Click(sender As Object, e As EventArgs) Handles mnuUseBackupIniFile.Click
        ' show the dialog allowing the use of a backup .ini file as the current one
        Dim strBackupFiles(-1) As String
        Dim blnBackupsExist As Boolean
        Dim strBackupDirectory As String
        Dim dlg As UseBackupIniFile

        ' Stays False unless the folder exists and holds at least one file, which selects the
        ' information box below.
        blnBackupsExist = False
        strBackupDirectory = strExecutionDirectory & "iniBackup\"
        If Directory.Exists(strBackupDirectory) Then
            strBackupFiles = Directory.GetFiles(strBackupDirectory)
            If strBackupFiles.Count > 0 Then
                blnBackupsExist = True
            End If
        End If

        If blnBackupsExist Then
            dlg = New UseBackupIniFile(strBackupFiles)
            ' Only an OK result restarts; cancelling keeps the running settings unchanged.
            If dlg.ShowDialog = DialogResult.OK Then
                ' restart the app
                Application.Restart()
                Me.Close()
            End If
        Else
            MessageBox.Show("There are no backed up .ini files", "No old .ini files",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base form is disposed even if disposing the components
        ' throws.
        Try
            ' components is only released during explicit disposal, not when called from
            ' finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Main))
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSetOperatingMode = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRadioNetworkSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRadioForwardingControl = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAutoForwardToCMS = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSMTPPop = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFrequencyRestrictions = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnNetworkRoutingParameters = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPropagationOverride = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuConnectionControl = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLocalUsersControl = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOfflineNotification = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRadioReports = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPoSync = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCoLocatedRMS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMessageSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDatabase = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDbDeleteAllMessages = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDbDeletePendingMessages = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResetPasswords = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCompactDatabase = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTestCMSconnection = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator17 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBeginForwarding = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewMessagesWaitingToBeSent = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMessagesWaitingForLocalPickup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuViewMessagesForwardedViaHF = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRMSStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDisplayCallHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUsageStatistics = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuHybridRMSInfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSimulateRoute = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRMSAccessibility = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLogs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSessionLogs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExceptionLogs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRoutingLogs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSyncLogs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpContents = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelpIndex = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLinkTest = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripMenuItem4 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.lstConnectedCalls = New System.Windows.Forms.ListView()
        Me.sbrMain = New System.Windows.Forms.StatusStrip()
        Me.lblCount = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblForwarding = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblUptime = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblForwardingNeeded = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.mnuUseBackupIniFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMain.SuspendLayout()
        Me.sbrMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuMain
        '
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuBeginForwarding, Me.mnuView, Me.mnuLogs, Me.mnuHelp})
        Me.mnuMain.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.mnuMain.Location = New System.Drawing.Point(0, 0)
        Me.mnuMain.Name = "mnuMain"
        Me.mnuMain.Size = New System.Drawing.Size(558, 23)
        Me.mnuMain.TabIndex = 0
        Me.mnuMain.Text = "MenuStrip1"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuProperties, Me.ToolStripSeparator15, Me.mnuSetOperatingMode, Me.mnuRadioNetworkSettings, Me.mnuRadioForwardingControl, Me.mnuAutoForwardToCMS, Me.ToolStripSeparator6, Me.mnuSMTPPop, Me.ToolStripSeparator4, Me.mnuFrequencyRestrictions, Me.btnNetworkRoutingParameters, Me.mnuPropagationOverride, Me.mnuConnectionControl, Me.ToolStripSeparator1, Me.mnuLocalUsersControl, Me.ToolStripSeparator12, Me.mnuOfflineNotification, Me.ToolStripSeparator16, Me.mnuRadioReports, Me.mnuPoSync, Me.mnuCoLocatedRMS, Me.mnuMessageSettings, Me.ToolStripSeparator2, Me.mnuDatabase, Me.mnuTestCMSconnection, Me.mnuUseBackupIniFile, Me.ToolStripSeparator17, Me.mnuExit})
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(61, 19)
        Me.mnuFile.Text = "Settings"
        '
        'mnuProperties
        '
        Me.mnuProperties.Name = "mnuProperties"
        Me.mnuProperties.Size = New System.Drawing.Size(289, 22)
        Me.mnuProperties.Text = "Site Properties..."
        '
        'ToolStripSeparator15
        '
        Me.ToolStripSeparator15.Name = "ToolStripSeparator15"
        Me.ToolStripSeparator15.Size = New System.Drawing.Size(286, 6)
        '
        'mnuSetOperatingMode
        '
        Me.mnuSetOperatingMode.Name = "mnuSetOperatingMode"
        Me.mnuSetOperatingMode.Size = New System.Drawing.Size(289, 22)
        Me.mnuSetOperatingMode.Text = "Operating Mode && HF Forwarding"
        '
        'mnuRadioNetworkSettings
        '
        Me.mnuRadioNetworkSettings.Name = "mnuRadioNetworkSettings"
        Me.mnuRadioNetworkSettings.Size = New System.Drawing.Size(289, 22)
        Me.mnuRadioNetworkSettings.Text = "Radio Network Settings"
        '
        'mnuRadioForwardingControl
        '
        Me.mnuRadioForwardingControl.Name = "mnuRadioForwardingControl"
        Me.mnuRadioForwardingControl.Size = New System.Drawing.Size(289, 22)
        Me.mnuRadioForwardingControl.Text = "Radio-Only Message Forwarding Control"
        '
        'mnuAutoForwardToCMS
        '
        Me.mnuAutoForwardToCMS.Name = "mnuAutoForwardToCMS"
        Me.mnuAutoForwardToCMS.Size = New System.Drawing.Size(289, 22)
        Me.mnuAutoForwardToCMS.Text = "Autoforward to or poll a CMS"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(286, 6)
        '
        'mnuSMTPPop
        '
        Me.mnuSMTPPop.Name = "mnuSMTPPop"
        Me.mnuSMTPPop.Size = New System.Drawing.Size(289, 22)
        Me.mnuSMTPPop.Text = "SMTP/IMAP/POP e-mail Server"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(286, 6)
        '
        'mnuFrequencyRestrictions
        '
        Me.mnuFrequencyRestrictions.Name = "mnuFrequencyRestrictions"
        Me.mnuFrequencyRestrictions.Size = New System.Drawing.Size(289, 22)
        Me.mnuFrequencyRestrictions.Text = "Frequency Restrictions"
        '
        'btnNetworkRoutingParameters
        '
        Me.btnNetworkRoutingParameters.Name = "btnNetworkRoutingParameters"
        Me.btnNetworkRoutingParameters.Size = New System.Drawing.Size(289, 22)
        Me.btnNetworkRoutingParameters.Text = "Network Routing Parameters"
        '
        'mnuPropagationOverride
        '
        Me.mnuPropagationOverride.Name = "mnuPropagationOverride"
        Me.mnuPropagationOverride.Size = New System.Drawing.Size(289, 22)
        Me.mnuPropagationOverride.Text = "Propagation Override"
        '
        'mnuConnectionControl
        '
        Me.mnuConnectionControl.Name = "mnuConnectionControl"
        Me.mnuConnectionControl.Size = New System.Drawing.Size(289, 22)
        Me.mnuConnectionControl.Text = "Connection Timing Control"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(286, 6)
        '
        'mnuLocalUsersControl
        '
        Me.mnuLocalUsersControl.Name = "mnuLocalUsersControl"
        Me.mnuLocalUsersControl.Size = New System.Drawing.Size(289, 22)
        Me.mnuLocalUsersControl.Text = "Local Users"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(286, 6)
        '
        'mnuOfflineNotification
        '
        Me.mnuOfflineNotification.Name = "mnuOfflineNotification"
        Me.mnuOfflineNotification.Size = New System.Drawing.Size(289, 22)
        Me.mnuOfflineNotification.Text = "Off-line notification"
        '
        'ToolStripSeparator16
        '
        Me.ToolStripSeparator16.Name = "ToolStripSeparator16"
        Me.ToolStripSeparator16.Size = New System.Drawing.Size(286, 6)
        '
        'mnuRadioReports
        '
        Me.mnuRadioReports.Name = "mnuRadioReports"
        Me.mnuRadioReports.Size = New System.Drawing.Size(289, 22)
        Me.mnuRadioReports.Text = "Station reports and updates via radio"
        '
        'mnuPoSync
        '
        Me.mnuPoSync.Name = "mnuPoSync"
        Me.mnuPoSync.Size = New System.Drawing.Size(289, 22)
        Me.mnuPoSync.Text = "Synchronize messages over network"
        '
        'mnuCoLocatedRMS
        '
        Me.mnuCoLocatedRMS.Name = "mnuCoLocatedRMS"
        Me.mnuCoLocatedRMS.Size = New System.Drawing.Size(289, 22)
        Me.mnuCoLocatedRMS.Text = "Co-located hybrid RMS"
        '
        'mnuMessageSettings
        '
        Me.mnuMessageSettings.Name = "mnuMessageSettings"
        Me.mnuMessageSettings.Size = New System.Drawing.Size(289, 22)
        Me.mnuMessageSettings.Text = "HF Forwarding Message Settings"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(286, 6)
        '
        'mnuDatabase
        '
        Me.mnuDatabase.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDbDeleteAllMessages, Me.mnuDbDeletePendingMessages, Me.mnuResetPasswords, Me.ToolStripSeparator14, Me.mnuCompactDatabase})
        Me.mnuDatabase.Name = "mnuDatabase"
        Me.mnuDatabase.Size = New System.Drawing.Size(289, 22)
        Me.mnuDatabase.Text = "Database..."
        '
        'mnuDbDeleteAllMessages
        '
        Me.mnuDbDeleteAllMessages.Name = "mnuDbDeleteAllMessages"
        Me.mnuDbDeleteAllMessages.Size = New System.Drawing.Size(208, 22)
        Me.mnuDbDeleteAllMessages.Text = "Delete ALL messages"
        '
        'mnuDbDeletePendingMessages
        '
        Me.mnuDbDeletePendingMessages.Name = "mnuDbDeletePendingMessages"
        Me.mnuDbDeletePendingMessages.Size = New System.Drawing.Size(208, 22)
        Me.mnuDbDeletePendingMessages.Text = "Delete pending messages"
        '
        'mnuResetPasswords
        '
        Me.mnuResetPasswords.Name = "mnuResetPasswords"
        Me.mnuResetPasswords.Size = New System.Drawing.Size(208, 22)
        Me.mnuResetPasswords.Text = "Reset passwords"
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        Me.ToolStripSeparator14.Size = New System.Drawing.Size(205, 6)
        '
        'mnuCompactDatabase
        '
        Me.mnuCompactDatabase.Name = "mnuCompactDatabase"
        Me.mnuCompactDatabase.Size = New System.Drawing.Size(208, 22)
        Me.mnuCompactDatabase.Text = "Compact and Optimize"
        '
        'mnuTestCMSconnection
        '
        Me.mnuTestCMSconnection.Name = "mnuTestCMSconnection"
        Me.mnuTestCMSconnection.Size = New System.Drawing.Size(289, 22)
        Me.mnuTestCMSconnection.Text = "Test CMS connection"
        '
        'ToolStripSeparator17
        '
        Me.ToolStripSeparator17.Name = "ToolStripSeparator17"
        Me.ToolStripSeparator17.Size = New System.Drawing.Size(286, 6)
        '
        'mnuExit
        '
        Me.mnuExit.Name = "mnuExit"
        Me.mnuExit.Size = New System.Drawing.Size(289, 22)
        Me.mnuExit.Text = "E&xit"
        '
        'mnuBeginForwarding
        '
        Me.mnuBeginForwarding.Enabled = False
        Me.mnuBeginForwarding.Name = "mnuBeginForwarding"
        Me.mnuBeginForwarding.Size = New System.Drawing.Size(112, 19)
        Me.mnuBeginForwarding.Text = "Begin-forwarding"
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuViewMessagesWaitingToBeSent, Me.mnuMessagesWaitingForLocalPickup, Me.mnuViewMessagesForwardedViaHF, Me.ToolStripSeparator9, Me.mnuRMSStatus, Me.ToolStripSeparator3, Me.mnuDisplayCallHistory, Me.mnuUsageStatistics, Me.ToolStripSeparator5, Me.mnuHybridRMSInfo, Me.ToolStripSeparator11, Me.mnuSimulateRoute, Me.mnuRMSAccessibility})
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(44, 19)
        Me.mnuView.Text = "View"
        '
        'mnuViewMessagesWaitingToBeSent
        '
        Me.mnuViewMessagesWaitingToBeSent.Name = "mnuViewMessagesWaitingToBeSent"
        Me.mnuViewMessagesWaitingToBeSent.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewMessagesWaitingToBeSent.Text = "Messages waiting to be sent"
        '
        'mnuMessagesWaitingForLocalPickup
        '
        Me.mnuMessagesWaitingForLocalPickup.Name = "mnuMessagesWaitingForLocalPickup"
        Me.mnuMessagesWaitingForLocalPickup.Size = New System.Drawing.Size(252, 22)
        Me.mnuMessagesWaitingForLocalPickup.Text = "Messages waiting for local pickup"
        '
        'mnuViewMessagesForwardedViaHF
        '
        Me.mnuViewMessagesForwardedViaHF.Name = "mnuViewMessagesForwardedViaHF"
        Me.mnuViewMessagesForwardedViaHF.Size = New System.Drawing.Size(252, 22)
        Me.mnuViewMessagesForwardedViaHF.Text = "Messages Forwarded via HF"
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(249, 6)
        '
        'mnuRMSStatus
        '
        Me.mnuRMSStatus.Name = "mnuRMSStatus"
        Me.mnuRMSStatus.Size = New System.Drawing.Size(252, 22)
        Me.mnuRMSStatus.Text = "RMS being held"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(249, 6)
        '
        'mnuDisplayCallHistory
        '
        Me.mnuDisplayCallHistory.Name = "mnuDisplayCallHistory"
        Me.mnuDisplayCallHistory.Size = New System.Drawing.Size(252, 22)
        Me.mnuDisplayCallHistory.Text = "Radio-Only connection statistics"
        '
        'mnuUsageStatistics
        '
        Me.mnuUsageStatistics.Name = "mnuUsageStatistics"
        Me.mnuUsageStatistics.Size = New System.Drawing.Size(252, 22)
        Me.mnuUsageStatistics.Text = "Usage Statistics"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(249, 6)
        '
        'mnuHybridRMSInfo
        '
        Me.mnuHybridRMSInfo.Name = "mnuHybridRMSInfo"
        Me.mnuHybridRMSInfo.Size = New System.Drawing.Size(252, 22)
        Me.mnuHybridRMSInfo.Text = "Hybrid RMS Info"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(249, 6)
        '
        'mnuSimulateRoute
        '
        Me.mnuSimulateRoute.Name = "mnuSimulateRoute"
        Me.mnuSimulateRoute.Size = New System.Drawing.Size(252, 22)
        Me.mnuSimulateRoute.Text = "Simulated route"
        '
        'mnuRMSAccessibility
        '
        Me.mnuRMSAccessibility.Name = "mnuRMSAccessibility"
        Me.mnuRMSAccessibility.Size = New System.Drawing.Size(252, 22)
        Me.mnuRMSAccessibility.Text = "RMS Accessibility"
        '
        'mnuLogs
        '
        Me.mnuLogs.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSessionLogs, Me.mnuExceptionLogs, Me.mnuRoutingLogs, Me.mnuSyncLogs})
        Me.mnuLogs.Name = "mnuLogs"
        Me.mnuLogs.Size = New System.Drawing.Size(44, 19)
        Me.mnuLogs.Text = "Logs"
        '
        'mnuSessionLogs
        '
        Me.mnuSessionLogs.Name = "mnuSessionLogs"
        Me.mnuSessionLogs.Size = New System.Drawing.Size(196, 22)
        Me.mnuSessionLogs.Text = "Session Logs..."
        '
        'mnuExceptionLogs
        '
        Me.mnuExceptionLogs.Name = "mnuExceptionLogs"
        Me.mnuExceptionLogs.Size = New System.Drawing.Size(196, 22)
        Me.mnuExceptionLogs.Text = "Exception Logs..."
        '
        'mnuRoutingLogs
        '
        Me.mnuRoutingLogs.Name = "mnuRoutingLogs"
        Me.mnuRoutingLogs.Size = New System.Drawing.Size(196, 22)
        Me.mnuRoutingLogs.Text = "Routing Logs..."
        '
        'mnuSyncLogs
        '
        Me.mnuSyncLogs.Name = "mnuSyncLogs"
        Me.mnuSyncLogs.Size = New System.Drawing.Size(196, 22)
        Me.mnuSyncLogs.Text = "Synchronization Logs..."
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuHelpContents, Me.mnuHelpIndex, Me.ToolStripMenuItem2, Me.mnuLinkTest, Me.ToolStripMenuItem4, Me.mnuAbout})
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(44, 19)
        Me.mnuHelp.Text = "Help"
        '
        'mnuHelpContents
        '
        Me.mnuHelpContents.Name = "mnuHelpContents"
        Me.mnuHelpContents.Size = New System.Drawing.Size(139, 22)
        Me.mnuHelpContents.Text = "Contents..."
        '
        'mnuHelpIndex
        '
        Me.mnuHelpIndex.Name = "mnuHelpIndex"
        Me.mnuHelpIndex.Size = New System.Drawing.Size(139, 22)
        Me.mnuHelpIndex.Text = "Help Index..."
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(136, 6)
        '
        'mnuLinkTest
        '
        Me.mnuLinkTest.Name = "mnuLinkTest"
        Me.mnuLinkTest.Size = New System.Drawing.Size(139, 22)
        Me.mnuLinkTest.Text = "Link Test..."
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(136, 6)
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(139, 22)
        Me.mnuAbout.Text = "About..."
        '
        'lstConnectedCalls
        '
        Me.lstConnectedCalls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstConnectedCalls.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.lstConnectedCalls.HideSelection = False
        Me.lstConnectedCalls.Location = New System.Drawing.Point(0, 23)
        Me.lstConnectedCalls.MultiSelect = False
        Me.lstConnectedCalls.Name = "lstConnectedCalls"
        Me.lstConnectedCalls.Size = New System.Drawing.Size(558, 239)
        Me.lstConnectedCalls.TabIndex = 1
        Me.lstConnectedCalls.UseCompatibleStateImageBehavior = False
        Me.lstConnectedCalls.View = System.Windows.Forms.View.SmallIcon
        '
        'sbrMain
        '
        Me.sbrMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblCount, Me.lblStatus, Me.lblForwarding, Me.lblUptime, Me.lblForwardingNeeded})
        Me.sbrMain.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.Flow
        Me.sbrMain.Location = New System.Drawing.Point(0, 238)
        Me.sbrMain.Name = "sbrMain"
        Me.sbrMain.Size = New System.Drawing.Size(558, 24)
        Me.sbrMain.TabIndex = 2
        Me.sbrMain.Text = "StatusStrip1"
        '
        'lblCount
        '
        Me.lblCount.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lblCount.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner
        Me.lblCount.Name = "lblCount"
        Me.lblCount.Size = New System.Drawing.Size(26, 19)
        Me.lblCount.Text = "---"
        '
        'lblStatus
        '
        Me.lblStatus.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lblStatus.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(26, 19)
        Me.lblStatus.Text = "---"
        '
        'lblForwarding
        '
        Me.lblForwarding.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lblForwarding.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner
        Me.lblForwarding.Name = "lblForwarding"
        Me.lblForwarding.Size = New System.Drawing.Size(26, 19)
        Me.lblForwarding.Text = "---"
        '
        'lblUptime
        '
        Me.lblUptime.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lblUptime.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner
        Me.lblUptime.Name = "lblUptime"
        Me.lblUptime.Size = New System.Drawing.Size(26, 19)
        Me.lblUptime.Text = "---"
        '
        'lblForwardingNeeded
        '
        Me.lblForwardingNeeded.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
                    Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lblForwardingNeeded.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner
        Me.lblForwardingNeeded.Name = "lblForwardingNeeded"
        Me.lblForwardingNeeded.Size = New System.Drawing.Size(4, 4)
        '
        'tmrPoll
        '
        Me.tmrPoll.Interval = 1000
        '
        'mnuUseBackupIniFile
        '
        Me.mnuUseBackupIniFile.Name = "mnuUseBackupIniFile"
        Me.mnuUseBackupIniFile.Size = New System.Drawing.Size(289, 22)
        Me.mnuUseBackupIniFile.Text = "Use backup .ini file"
        '
        'Main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(558, 262)
        Me.Controls.Add(Me.sbrMain)
        Me.Controls.Add(Me.lstConnectedCalls)
        Me.Controls.Add(Me.mnuMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuMain
        Me.MinimumSize = New System.Drawing.Size(400, 200)
        Me.Name = "Main"
        Me.Text = "RMS Relay"
        Me.mnuMain.ResumeLayout(False)
        Me.mnuMain.PerformLayout()
        Me.sbrMain.ResumeLayout(False)
        Me.sbrMain.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
