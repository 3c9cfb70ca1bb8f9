' Main window menu handlers that open settings and status dialogs, compact the local database,
' reload the password list and time a manual CMS connection test, together with the designer-built
' menu, status strip and call list. Most handlers create a modal dialog and wait on ShowDialog.
' The database and CMS handlers work through the class-level objLocalDatabase and objWL2KInterop
' objects. CheckNoIniFile checks for the settings file in the execution folder and, only when it
' is absent, hands the contents of the backup folder to a selection dialog.
Imports Microsoft.Win32
Imports System.IO
Imports System.Data.OleDb
Imports RMS_Relay.ClassSyncTypeList
Imports System.Threading
Imports System.Linq
Imports System.Net.Mail
Imports System.Collections.Generic
Imports Ionic.Zip
Imports Syslog
Imports WinlinkMQTT

Imports RMSDatabaseLib.RMSDatabaseLib
Imports RMS_Relay.RMS_Relay_Engine.RMS_Relay_Engine
Imports System.Web

Partial Public Class Main
    Inherits System.Windows.Forms.Form


#Region " MAIN MENU ROUTINES "

    Private Sub mnuCompactDatabase_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuCompactDatabase.Click
        ' Nothing is touched unless the user answers Yes. The wait cursor stays on for the whole
        ' synchronous Vacuum call and is restored before the completion message appears.
        If MsgBox("Compact free space and optimize the database?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Me.Cursor = Cursors.WaitCursor
            objLocalDatabase.Vacuum()
            Me.Cursor = Cursors.Default
            MsgBox("The database has been compacted and optimized.")
        End If
    End Sub


    Private Sub mnuRMSAccessibility_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRMSAccessibility.Click
        Dim frmRMSAccess As New RMSAccessibility
        frmRMSAccess.ShowDialog()
    End Sub


    Private Sub mnuOfflineNotification_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuOfflineNotification.Click
        Dim frmNotify As New DialogOfflineNotification
        frmNotify.ShowDialog()
    End Sub


    Private Sub mnuRadioForwardingControl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRadioForwardingControl.Click

        Dim dlg As New DialogRadioForwardingControl
        dlg.ShowDialog()

    End Sub

    Private Sub CheckNoIniFile()
        ' strExecutionDirectory must already end with a path separator, because the file name is
        ' appended to it directly.
        If File.Exists(strExecutionDirectory & "RMS Relay.ini") = False Then
            CheckUseBackupIni()
        End If
    End Sub
    Private Sub CheckUseBackupIni()
        Dim iniBackupFolder = strExecutionDirectory & "iniBackup\"
        If Directory.Exists(iniBackupFolder) Then
            Dim iniFiles = Directory.GetFiles(iniBackupFolder)
            ' A missing or empty backup folder shows no dialog, so startup goes on without
            ' offering a restore.
            If iniFiles.Count = 0 Then Exit Sub
            ' GetFiles returns full paths, and these are passed unfiltered to the dialog.
            Dim dlgUseIni As New UseBackupIniFile(iniFiles)
            dlgUseIni.ShowDialog()
        End If
    End Sub


    Private Sub mnuResetPasswords_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuResetPasswords.Click
        ' A False return means the download itself failed. A count of -2 means the download worked
        ' but storing the list raised an exception, whose text is kept in LastDbException. Any
        ' other count is reported as the number of passwords updated.
        If objLocalDatabase.DownloadPasswords Then
            Dim countPasswords = objLocalDatabase.PasswordCount
            If countPasswords = -2 Then
                Dim strExcept = objLocalDatabase.LastDbException
                MessageBox.Show("Exception while storing list of passwords: " & strExcept)
            Else
                MessageBox.Show(countPasswords.ToString & " passwords were successfully updated")
            End If
        Else
            MessageBox.Show("Error downloading passwords.  Check the Routing log file for information.")
        End If
    End Sub

    Private Sub mnuDisplayCallHistory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDisplayCallHistory.Click
        Dim dlgCallHistory As New DisplayCallHistory
        dlgCallHistory.ShowDialog()
    End Sub

    Private Sub mnuTestCMSconnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuTestCMSconnection.Click
        ' A simulated outage ends the test before anything is logged or any connection is tried.
        If blnSimulateInternetOutage Then
            MessageBox.Show("RMS Relay is currently set to simulate an Internet outage.", "Internet outage simulated", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        RoutingLog("Testing CMS connection", False)
        Me.Cursor = Cursors.WaitCursor
        ' Timing starts just before TestInternet, and the elapsed time is only computed on
        ' success. For example, an elapsed 1.234 seconds is shown as "1.23" by the "##0.00"
        ' format.
        Dim start = Date.UtcNow
        Dim connectSuccess = objWL2KInterop.TestInternet("Manual test CMS connection", True)
        If Not connectSuccess Then
            ' The cursor has to be reset here, because the reset further down is never reached on
            ' this early exit.
            Me.Cursor = Cursors.Default
            MessageBox.Show("Unable to connect to a CMS", "CMS connection failure", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Dim duration = (Date.UtcNow - start).TotalSeconds
        Me.Cursor = Cursors.Default
        MessageBox.Show("Sucessfull connection to CMS." & vbCrLf &
                        "Connection time = " & Format(duration, "##0.00") & " seconds.",
                           "CMS connection success", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

#End Region

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure the base Dispose still runs even if disposing the designer
        ' components throws.
        Try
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
        Me.mnuMasterStationControl = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuLocalUsersControl = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuOfflineNotification = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuRadioReports = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPoSync = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCoLocatedRMS = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuMessageSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDatabase = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDbDeleteAllMessages = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDbDeletePendingMessages = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResetPasswords = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCompactDatabase = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator13 = New System.Windows.Forms.ToolStripSeparator()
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
        Me.mnuTestCMSconnection = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator17 = New System.Windows.Forms.ToolStripSeparator()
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
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuProperties, Me.ToolStripSeparator15, Me.mnuSetOperatingMode, Me.mnuRadioNetworkSettings, Me.mnuRadioForwardingControl, Me.mnuAutoForwardToCMS, Me.ToolStripSeparator6, Me.mnuSMTPPop, Me.ToolStripSeparator4, Me.mnuFrequencyRestrictions, Me.btnNetworkRoutingParameters, Me.mnuPropagationOverride, Me.mnuConnectionControl, Me.mnuMasterStationControl, Me.ToolStripSeparator1, Me.mnuLocalUsersControl, Me.ToolStripSeparator12, Me.mnuOfflineNotification, Me.ToolStripSeparator16, Me.mnuRadioReports, Me.ToolStripSeparator8, Me.mnuPoSync, Me.ToolStripSeparator10, Me.mnuCoLocatedRMS, Me.ToolStripSeparator7, Me.mnuMessageSettings, Me.ToolStripSeparator2, Me.mnuDatabase, Me.ToolStripSeparator13, Me.mnuTestCMSconnection, Me.ToolStripSeparator17, Me.mnuExit})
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
        'mnuMasterStationControl
        '
        Me.mnuMasterStationControl.Enabled = False
        Me.mnuMasterStationControl.Name = "mnuMasterStationControl"
        Me.mnuMasterStationControl.Size = New System.Drawing.Size(289, 22)
        Me.mnuMasterStationControl.Text = "Master Station Control"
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
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(286, 6)
        '
        'mnuPoSync
        '
        Me.mnuPoSync.Name = "mnuPoSync"
        Me.mnuPoSync.Size = New System.Drawing.Size(289, 22)
        Me.mnuPoSync.Text = "Synchronize messages over network"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(286, 6)
        '
        'mnuCoLocatedRMS
        '
        Me.mnuCoLocatedRMS.Name = "mnuCoLocatedRMS"
        Me.mnuCoLocatedRMS.Size = New System.Drawing.Size(289, 22)
        Me.mnuCoLocatedRMS.Text = "Co-located hybrid RMS"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(286, 6)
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
        'ToolStripSeparator13
        '
        Me.ToolStripSeparator13.Name = "ToolStripSeparator13"
        Me.ToolStripSeparator13.Size = New System.Drawing.Size(286, 6)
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
        Me.mnuHelpContents.Size = New System.Drawing.Size(140, 22)
        Me.mnuHelpContents.Text = "Contents..."
        '
        'mnuHelpIndex
        '
        Me.mnuHelpIndex.Name = "mnuHelpIndex"
        Me.mnuHelpIndex.Size = New System.Drawing.Size(140, 22)
        Me.mnuHelpIndex.Text = "Help Index..."
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(137, 6)
        '
        'mnuLinkTest
        '
        Me.mnuLinkTest.Name = "mnuLinkTest"
        Me.mnuLinkTest.Size = New System.Drawing.Size(140, 22)
        Me.mnuLinkTest.Text = "Link Test..."
        '
        'ToolStripMenuItem4
        '
        Me.ToolStripMenuItem4.Name = "ToolStripMenuItem4"
        Me.ToolStripMenuItem4.Size = New System.Drawing.Size(137, 6)
        '
        'mnuAbout
        '
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(140, 22)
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
