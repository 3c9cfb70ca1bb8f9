''' <summary>
''' The settings dialogs as their menus open them: each is shown with the current values, its
''' controls are set, its save button is pressed, and the ini is loaded again (a restart) and read
''' the way start-up reads it. Windows need a display (.ci/run runs the tests under xvfb-run). The
''' station is a post office, so no dialog offers to rebuild the propagation matrix.
''' </summary>
Public Class SettingsDialogTests
    Implements IDisposable

    Private ReadOnly strFolder As String
    Private ReadOnly strIniFile As String
    ' The globals the dialogs change that other tests route or connect with, put back afterwards.
    Private ReadOnly objOldInterop As WinlinkInterop.WinlinkInterop = RMS_Relay.Globals.objWL2KInterop
    Private ReadOnly enmOldOperatingMode As RMS_Relay.Globals.OperatingMode = RMS_Relay.Globals.enmOperatingMode
    Private ReadOnly enmOldHFForwardMode As RMS_Relay.Globals.HFForwardMode = RMS_Relay.Globals.enmHFForwardMode
    Private ReadOnly intOldMinPathQuality As Integer = RMS_Relay.Globals.intMinPathQuality
    Private ReadOnly intOldMinPathReliability As Integer = RMS_Relay.Globals.intMinPathReliability
    Private ReadOnly intOldMaxCallHistoryBias As Integer = RMS_Relay.Globals.intMaxCallHistoryBias
    Private ReadOnly strOldRadioForwardingHours As String = RMS_Relay.Globals.strRadioForwardingHours
    Private ReadOnly blnOldOverridePropagation As Boolean = RMS_Relay.Globals.blnOverridePropagation

    ''' <summary>
    ''' Folders and ini of their own, as Main_Load sets them up, and a post office station that has
    ''' no Internet (the interop's check for it is off), so no dialog waits for a server.
    ''' </summary>
    Public Sub New()
        strFolder = Path.Combine(Path.GetTempPath(), "RMSRelayDialogs" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(strFolder)
        strIniFile = strFolder & "RMS Relay.ini"
        If Not strIniFile.Contains(":\") Then strIniFile = strIniFile.Replace("/", "\")

        RMS_Relay.Globals.objINIFile = New INIFile(strIniFile, True, False)
        RMS_Relay.Globals.strExecutionDirectory = strFolder
        RMS_Relay.Globals.strDataDirectory = strFolder & "Data" & Path.DirectorySeparatorChar
        RMS_Relay.Globals.strLogsDirectory = strFolder & "Logs" & Path.DirectorySeparatorChar
        RMS_Relay.Globals.strExceptionsDirectory = strFolder & "Exceptions" & Path.DirectorySeparatorChar
        For Each strSubFolder As String In {RMS_Relay.Globals.strDataDirectory, RMS_Relay.Globals.strLogsDirectory, RMS_Relay.Globals.strExceptionsDirectory}
            Directory.CreateDirectory(strSubFolder)
        Next

        RMS_Relay.Globals.enmOperatingMode = RMS_Relay.Globals.OperatingMode.PostOffice
        RMS_Relay.Globals.enmHFForwardMode = RMS_Relay.Globals.HFForwardMode.None
        RMS_Relay.Globals.strLocalIPAddresses = {"127.0.0.1"}
        RMS_Relay.Globals.objWL2KInterop = New WinlinkInterop.WinlinkInterop("RMS Relay")
        RMS_Relay.Globals.objWL2KInterop.SetEnableInternet(False)
        If RMS_Relay.Globals.objRouting Is Nothing Then RMS_Relay.Globals.objRouting = New RoutingLib.RouteCalculation
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        RMS_Relay.Globals.objINIFile = Nothing
        RMS_Relay.Globals.objWL2KInterop = objOldInterop
        RMS_Relay.Globals.enmOperatingMode = enmOldOperatingMode
        RMS_Relay.Globals.enmHFForwardMode = enmOldHFForwardMode
        RMS_Relay.Globals.intMinPathQuality = intOldMinPathQuality
        RMS_Relay.Globals.intMinPathReliability = intOldMinPathReliability
        RMS_Relay.Globals.intMaxCallHistoryBias = intOldMaxCallHistoryBias
        RMS_Relay.Globals.strRadioForwardingHours = strOldRadioForwardingHours
        RMS_Relay.Globals.blnOverridePropagation = blnOldOverridePropagation
        Try
            Directory.Delete(strFolder, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' The restart: the ini is loaded again from its file, as Main_Load does (INIFile also sets the
    ''' execution folder, which is put back to this test's folder).
    ''' </summary>
    Private Sub Restart()
        RMS_Relay.Globals.objINIFile = New INIFile(strIniFile, True, False)
        RMS_Relay.Globals.strExecutionDirectory = strFolder
    End Sub

    Private Shared Function Find(Of T As System.Windows.Forms.Control)(frmDialog As System.Windows.Forms.Form, strName As String) As T
        Return DirectCast(frmDialog.Controls.Find(strName, True)(0), T)
    End Function

    Private Shared Sub SetText(frmDialog As System.Windows.Forms.Form, strName As String, strText As String)
        Find(Of System.Windows.Forms.Control)(frmDialog, strName).Text = strText
    End Sub

    Private Shared Sub Press(frmDialog As System.Windows.Forms.Form, strButton As String)
        Find(Of System.Windows.Forms.Button)(frmDialog, strButton).PerformClick()
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Runs objAction, which shows message boxes. A box runs its own message loop on this thread,
    ''' which also runs the timer: each tick closes the modal windows (the dialogs under test are
    ''' shown modeless) and keeps their captions.
    ''' </summary>
    Private Shared Function AnsweringMessages(objAction As Action) As List(Of String)
        Dim lstCaptions As New List(Of String)
        Using tmrAnswer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler tmrAnswer.Tick,
                Sub()
                    For Each frmOpen As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToArray
                        If frmOpen.Modal Then
                            lstCaptions.Add(frmOpen.Text)
                            frmOpen.Close()
                        End If
                    Next
                End Sub
            tmrAnswer.Start()
            objAction()
            tmrAnswer.Stop()
        End Using
        Return lstCaptions
    End Function

    ''' <summary>
    ''' Runs the window messages (and so the forms' timers) until blnDone holds or the time is up.
    ''' </summary>
    Private Shared Function PumpUntil(blnDone As Func(Of Boolean), intSeconds As Integer) As Boolean
        Dim dttEnd As Date = Date.UtcNow.AddSeconds(intSeconds)
        Do Until blnDone()
            If Date.UtcNow > dttEnd Then Return False
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function

    <Fact>
    Public Sub SitePropertiesAreReadBackAfterARestart()
        ' A first setup: no callsign yet, and the port the listener already has (a free one), so
        ' the dialog does not listen anew.
        Dim intPort As Integer = FreeLoopbackPort()
        RMS_Relay.Globals.strBaseCallsign = ""
        RMS_Relay.Globals.strSiteCallsign = ""
        RMS_Relay.Globals.strPassword = ""
        RMS_Relay.Globals.strGridSquare = ""
        RMS_Relay.Globals.strServiceCodes = "PUBLIC"
        RMS_Relay.Globals.intIncomingConnectionPort = intPort
        RMS_Relay.Globals.strIncomingConnectionIP = "127.0.0.1"
        RMS_Relay.Globals.intMessageExpiration = 21

        Using dlgSite As New SiteProperties
            dlgSite.Show()
            Assert.Equal("21", Find(Of System.Windows.Forms.TextBox)(dlgSite, "txtMessageExpiration").Text)
            SetText(dlgSite, "txtBaseCallsign", "w1aw")
            SetText(dlgSite, "txtGridSquare", "FN31pr")
            SetText(dlgSite, "txtMessageExpiration", "25")
            SetText(dlgSite, "txtLogFileExpiration", "10")
            Press(dlgSite, "btnUpdate")
            Assert.False(dlgSite.Visible)
        End Using
        Assert.Null(RMS_Relay.Globals.objTCPInbound)

        Restart()
        ' Read as Main_Load and tmrStartup_Tick read them.
        Assert.Equal("W1AW", RMS_Relay.Globals.objINIFile.GetString("Properties", "Site Callsign", ""))
        Assert.Equal("W1AW", RMS_Relay.Globals.GetPropertiesDataString("Base Callsign", ""))
        Assert.Equal("FN31PR", RMS_Relay.Globals.GetPropertiesDataString("Grid Square", ""))
        Assert.Equal("PUBLIC", RMS_Relay.Globals.GetPropertiesDataString("ServiceCodes", ""))
        Assert.Equal(25, RMS_Relay.Globals.objINIFile.GetInteger("Properties", "Message Expiration", 0))
        Assert.Equal(10, RMS_Relay.Globals.objINIFile.GetInteger("Properties", "Logfile Expiration", 0))
    End Sub

    <Fact>
    Public Sub OperatingModeSettingsAreReadBackAfterARestart()
        RMS_Relay.Globals.intStartupDelay = 20
        RMS_Relay.Globals.intAutoMaxSendTime = 20
        RMS_Relay.Globals.intRadioNetStartDelay = 15
        RMS_Relay.Globals.blnTrimodeMinimize = False
        ' A post office, as the first run's DialogGetStartupMode leaves it.
        RMS_Relay.Globals.objINIFile.WriteInteger("Properties", "OperatingMode", RMS_Relay.Globals.OperatingMode.PostOffice)

        Using dlgMode As New DialogAutoForward
            dlgMode.Show()
            Assert.Equal("20", Find(Of System.Windows.Forms.TextBox)(dlgMode, "txtStartupDelay").Text)
            SetText(dlgMode, "txtStartupDelay", "25")
            SetText(dlgMode, "txtAutoMaxSendTime", "30")
            SetText(dlgMode, "txtRadioNetStartDelay", "40")
            Find(Of System.Windows.Forms.CheckBox)(dlgMode, "chkTrimodeMinimize").Checked = True
            Press(dlgMode, "btnSave")
            Assert.False(dlgMode.Visible)
        End Using

        Restart()
        ' Read as Main_Load reads them, the start delay saved through SavePropertiesData included.
        Assert.Equal(RMS_Relay.Globals.OperatingMode.PostOffice, CType(RMS_Relay.Globals.GetPropertiesDataInteger("OperatingMode", 1), RMS_Relay.Globals.OperatingMode))
        Assert.Equal(25, RMS_Relay.Globals.objINIFile.GetInteger("Properties", "Autosend Startup Delay", 0))
        Assert.Equal(30, RMS_Relay.Globals.objINIFile.GetInteger("Properties", "Automatic maximum send time", 0))
        Assert.Equal(40, RMS_Relay.Globals.objINIFile.GetInteger("Properties", "Radio network start delay", 0))
        Assert.True(RMS_Relay.Globals.objINIFile.GetBoolean("Properties", "Trimode minimize", False))
    End Sub

    <Fact>
    Public Sub MailServerSettingsAreReadBackAfterARestart()
        RMS_Relay.Globals.blnEnableSmtp = False
        RMS_Relay.Globals.intSMTPPortNumber = 25
        RMS_Relay.Globals.strSmtpIPAddress = "127.0.0.1"
        RMS_Relay.Globals.strSmtpIPRestriction = "*.*.*.*"
        RMS_Relay.Globals.enmSmtpCallsignsAllowed = RMS_Relay.Globals.SmtpCallsignsAllowed.AllowSpecific

        Using dlgMail As New DialogSmtpPopSettings
            dlgMail.Show()
            Assert.Equal("25", Find(Of System.Windows.Forms.TextBox)(dlgMail, "txtSmtpPort").Text)
            SetText(dlgMail, "txtSmtpPort", "2525")
            SetText(dlgMail, "txtPopPort", "1110")
            SetText(dlgMail, "txtImapPort", "1143")
            SetText(dlgMail, "txtSmtpIPRestriction", "127.*.*.*")
            Find(Of System.Windows.Forms.RadioButton)(dlgMail, "btnSmtpAllowRegistered").Checked = True
            Press(dlgMail, "btnSave")
            Assert.False(dlgMail.Visible)
        End Using

        Restart()
        ' Read as tmrStartup_Tick reads the "SMTP POP" section.
        Assert.False(RMS_Relay.Globals.objINIFile.GetBoolean("SMTP POP", "Enable", True))
        Assert.Equal("127.0.0.1", RMS_Relay.Globals.objINIFile.GetString("SMTP POP", "IP ADDRESS", ""))
        Assert.Equal(2525, RMS_Relay.Globals.objINIFile.GetInteger("SMTP POP", "SMTP Port", 0))
        Assert.Equal(1110, RMS_Relay.Globals.objINIFile.GetInteger("SMTP POP", "POP Port", 0))
        Assert.Equal(1143, RMS_Relay.Globals.objINIFile.GetInteger("SMTP POP", "IMAP Port", 0))
        Assert.Equal("127.*.*.*", RMS_Relay.Globals.objINIFile.GetString("SMTP POP", "IP Restriction", ""))
        Assert.Equal(RMS_Relay.Globals.SmtpCallsignsAllowed.AllowRegistered, CType(RMS_Relay.Globals.objINIFile.GetInteger("SMTP POP", "Callsigns Allowed", 2), RMS_Relay.Globals.SmtpCallsignsAllowed))
    End Sub

    <Fact>
    Public Sub PostOfficeSyncSettingsAreReadBackAfterARestart()
        ' Enabled before and after, so the dialog neither starts nor stops the listener.
        RMS_Relay.Globals.blnPoSyncEnable = True
        RMS_Relay.Globals.intPoSyncPort = 8780
        RMS_Relay.Globals.intPoSyncRetryTime = 10
        RMS_Relay.Globals.strPoSynPassword = ""
        RMS_Relay.Globals.blnPoSyncTrace = False
        RMS_Relay.Globals.dicPoSyncStations.Clear()

        Using dlgSync As New DialogPostOficeSync
            dlgSync.Show()
            Assert.Equal("8780", Find(Of System.Windows.Forms.TextBox)(dlgSync, "txtPoSyncPort").Text)
            SetText(dlgSync, "txtPoSyncPort", "8790")
            SetText(dlgSync, "txtPoSyncRetryTime", "20")
            SetText(dlgSync, "txtPoSyncPassword", "syncpw")
            Find(Of System.Windows.Forms.CheckBox)(dlgSync, "chkPoSyncTrace").Checked = True
            Find(Of System.Windows.Forms.RadioButton)(dlgSync, "rboSyncRequestDeny").Checked = True
            Press(dlgSync, "btnSave")
            Assert.False(dlgSync.Visible)
        End Using

        Restart()
        ' Read as Main_Load and LoadPostOfficeSyncPassword read the "Post Office Sync" section.
        Assert.True(RMS_Relay.Globals.objINIFile.GetBoolean("Post Office Sync", "Enable", False))
        Assert.Equal(8790, RMS_Relay.Globals.objINIFile.GetInteger("Post Office Sync", "Port", 0))
        Assert.Equal(20, RMS_Relay.Globals.objINIFile.GetInteger("Post Office Sync", "Retry Time", 0))
        Assert.True(RMS_Relay.Globals.objINIFile.GetBoolean("Post Office Sync", "Log details", False))
        Assert.Equal(RMS_Relay.Globals.PoSyncRequestAction.Deny, CType(RMS_Relay.Globals.objINIFile.GetInteger("Post Office Sync", "Sync Request Action", 1), RMS_Relay.Globals.PoSyncRequestAction))
        RMS_Relay.Globals.strPoSynPassword = ""
        RMS_Relay.Globals.LoadPostOfficeSyncPassword()
        Assert.Equal("syncpw", RMS_Relay.Globals.strPoSynPassword)
    End Sub

    <Fact>
    Public Sub RoutingParametersAreReadBackAfterARestart()
        RMS_Relay.Globals.blnOverridePropagation = False
        RMS_Relay.Globals.intMinPathQuality = 40
        RMS_Relay.Globals.intMinPathReliability = 30
        RMS_Relay.Globals.intMaxCallHistoryBias = 3
        RMS_Relay.Globals.strRadioForwardingHours = New String("1"c, 24)

        Using dlgRouting As New RoutingParameters
            dlgRouting.Show()
            SetText(dlgRouting, "txtMinPathQuality", "95")
            SetText(dlgRouting, "txtMinPathReliability", "45")
            SetText(dlgRouting, "txtMaxCallHistoryBias", "5")
            Find(Of System.Windows.Forms.CheckedListBox)(dlgRouting, "chklistForwardingHours").SetItemChecked(3, False)
            Press(dlgRouting, "btnSave")
            Assert.False(dlgRouting.Visible)
        End Using

        Restart()
        ' Read as Main_Load reads them; the quality is kept within 10 to 90.
        Assert.Equal(90, RMS_Relay.Globals.objINIFile.GetInteger("Properties", "Minimum Path Quality", 0))
        Assert.Equal(45, RMS_Relay.Globals.objINIFile.GetInteger("Properties", "Minimum Path Reliability", 0))
        Assert.Equal(5, RMS_Relay.Globals.objINIFile.GetInteger("Properties", "Max call history bias", 0))
        Assert.Equal("111011111111111111111111", RMS_Relay.Globals.objINIFile.GetString("Properties", "Radio forwarding hours", ""))
    End Sub

    <Fact>
    Public Sub PortThatIsNoNumberIsRefusedAndNothingIsSaved()
        RMS_Relay.Globals.intSMTPPortNumber = 25

        Using dlgMail As New DialogSmtpPopSettings
            dlgMail.Show()
            SetText(dlgMail, "txtSmtpPort", "abc")
            Dim lstCaptions As List(Of String) = AnsweringMessages(Sub() Press(dlgMail, "btnSave"))

            ' The dialog's own port check answers, and the dialog stays open.
            Assert.Equal({"Invalid port number"}, lstCaptions.ToArray)
            Assert.True(dlgMail.Visible)
            Assert.Equal(25, RMS_Relay.Globals.intSMTPPortNumber)
        End Using

        Restart()
        Assert.False(RMS_Relay.Globals.objINIFile.ParameterExists("SMTP POP", "SMTP Port"))
    End Sub

    <Fact>
    Public Sub ChosenBackupIniIsTheOneReadAtTheNextStart()
        ' Backups as INIFile.CheckBackupIni names them; the newest is offered first.
        Dim strBackupFolder As String = strFolder & "iniBackup" & Path.DirectorySeparatorChar
        Directory.CreateDirectory(strBackupFolder)
        File.WriteAllText(strBackupFolder & "RMS Relay_20260101120000.ini", "[Properties]" & vbCrLf & "Site Callsign=K1OLD" & vbCrLf)
        File.WriteAllText(strBackupFolder & "RMS Relay_20260301120000.ini", "[Properties]" & vbCrLf & "Site Callsign=K1NEW" & vbCrLf)
        File.WriteAllText(strIniFile.Replace("\", Path.DirectorySeparatorChar), "[Properties]" & vbCrLf & "Site Callsign=" & vbCrLf)

        Using dlgBackup As New UseBackupIniFile(Directory.GetFiles(strBackupFolder))
            dlgBackup.Show()
            Dim cmbDates As System.Windows.Forms.ComboBox = Find(Of System.Windows.Forms.ComboBox)(dlgBackup, "cmbFileDates")
            Assert.Equal(2, cmbDates.Items.Count)
            Assert.StartsWith("2026-03-01", cmbDates.Text)
            cmbDates.SelectedIndex = 1
            RMS_Relay.Globals.strExecutionDirectory = strFolder
            AnsweringMessages(Sub() Press(dlgBackup, "btnUseBackupFile"))
            Assert.Equal(System.Windows.Forms.DialogResult.OK, dlgBackup.DialogResult)
        End Using

        ' Main_Load, after the restart the dialog asks for, reads the restored file.
        Restart()
        Assert.Equal("K1OLD", RMS_Relay.Globals.objINIFile.GetString("Properties", "Site Callsign", ""))
    End Sub

    <Fact>
    Public Sub MessageViewShowsTheWaitingMessageAndClosesQuietly()
        ' The store as start-up opens it, holding one message here for N0CALL to pick up.
        RMS_Relay.Globals.strMessageDirectory = strFolder & "Messages" & Path.DirectorySeparatorChar
        Directory.CreateDirectory(RMS_Relay.Globals.strMessageDirectory)
        RMS_Relay.Globals.strBaseCallsign = "W1AW"
        RMS_Relay.Globals.strSiteCallsign = "W1AW"
        RMS_Relay.Globals.CloseSQLdatabase()
        Assert.True(RMS_Relay.Globals.InitializeSQLdatabase(False))
        Try
            RMS_Relay.Globals.objLocalDatabase = New LocalDatabase
            Dim objMessage As New LocalMessage
            objMessage.SetMessageID("VIEWTEST0001")
            objMessage.SetSender("K1ABC")
            objMessage.AddAddress("N0CALL")
            objMessage.SetSubject("View test")
            objMessage.SetBody("Hello from the view test")
            Assert.Equal("", objMessage.SaveNewMessage(False, False, False, True))

            ' Opened as View > Messages waiting for local pickup opens it: it lists the message,
            ' then shows its text.
            Dim dlgView As New ViewMessages(RMS_Relay.Globals.ViewType.MessagesWaitingToBePickedUp)
            Dim grdMessages As System.Windows.Forms.DataGridView = Find(Of System.Windows.Forms.DataGridView)(dlgView, "grdMessageList")
            Dim txtMessage As System.Windows.Forms.TextBox = Find(Of System.Windows.Forms.TextBox)(dlgView, "txtMessage")
            Dim blnShown As Boolean = False
            Dim strListed As String = ""
            Dim lstCaptions As List(Of String) = AnsweringMessages(
                Sub()
                    dlgView.Show()
                    blnShown = PumpUntil(Function() txtMessage.Text.Contains("Hello from the view test"), 30)
                    If blnShown Then strListed = CStr(grdMessages.Rows(0).Cells(1).Value)
                    ' Closed again; nothing may follow it (the text timer runs each second).
                    dlgView.Close()
                    PumpUntil(Function() False, 3)
                End Sub)
            Assert.True(blnShown)
            Assert.Equal("VIEWTEST0001", strListed)
            Assert.Empty(lstCaptions)
        Finally
            RMS_Relay.Globals.objLocalDatabase = Nothing
            RMS_Relay.Globals.CloseSQLdatabase()
        End Try
    End Sub

    <Fact>
    Public Sub NumberThatIsNoWholeNumberIsRefusedWithoutACrash()
        RMS_Relay.Globals.strBaseCallsign = "W1AW"
        RMS_Relay.Globals.CloseSQLdatabase()
        Assert.True(RMS_Relay.Globals.InitializeSQLdatabase(False))
        Try
            RMS_Relay.Globals.objLocalDatabase = New LocalDatabase
            RMS_Relay.Globals.intLocalUserLifetime = 30
            RMS_Relay.Globals.blnPoSyncEnable = False
            RMS_Relay.Globals.dicPoSyncStations.Clear()

            Using dlgUsers As New DialogLocalUsers
                dlgUsers.Show()
                SetText(dlgUsers, "txtTimeToLive", "1.5")
                Press(dlgUsers, "btnSave")
            End Using
            Using dlgSync As New DialogPostOficeSync
                dlgSync.Show()
                Find(Of System.Windows.Forms.CheckBox)(dlgSync, "chkPoSyncEnable").Checked = True
                SetText(dlgSync, "txtPoSyncPort", "abc")
                AnsweringMessages(Sub() Press(dlgSync, "btnSave"))
                Assert.True(dlgSync.Visible)
            End Using
            RMS_Relay.Globals.intMinPathQuality = 40
            Using dlgRouting As New RoutingParameters
                dlgRouting.Show()
                SetText(dlgRouting, "txtMinPathQuality", "abc")
                AnsweringMessages(Sub() Press(dlgRouting, "btnSave"))
                Assert.True(dlgRouting.Visible)
            End Using
            Using dlgReports As New DialogRemoteHybrid
                dlgReports.Show()
                SetText(dlgReports, "txtRadioReportTime", "9h")
                AnsweringMessages(Sub() Press(dlgReports, "btnSave"))
                Assert.True(dlgReports.Visible)
            End Using
            Using dlgNetwork As New DialogRadioNetworkSettings
                dlgNetwork.Show()
                SetText(dlgNetwork, "txtAutoNetFileGenerationTime", "2h")
                AnsweringMessages(Sub() Press(dlgNetwork, "btnSave"))
                Assert.True(dlgNetwork.Visible)
            End Using

            Assert.Equal(30, RMS_Relay.Globals.intLocalUserLifetime)
            Assert.Equal(40, RMS_Relay.Globals.intMinPathQuality)
            Assert.False(RMS_Relay.Globals.blnPoSyncEnable)
            Restart()
            Assert.False(RMS_Relay.Globals.objINIFile.ParameterExists("Properties", "Local User Expiration"))
            Assert.False(RMS_Relay.Globals.objINIFile.ParameterExists("Post Office Sync", "Enable"))
            Assert.False(RMS_Relay.Globals.objINIFile.ParameterExists("Properties", "Radio Report time"))
            Assert.False(RMS_Relay.Globals.objINIFile.ParameterExists("Properties", "Minimum Path Quality"))
            Assert.False(RMS_Relay.Globals.objINIFile.ParameterExists("Properties", "Auto generate network files time"))
        Finally
            RMS_Relay.Globals.objLocalDatabase = Nothing
            RMS_Relay.Globals.CloseSQLdatabase()
        End Try
    End Sub

    <Fact>
    Public Sub NewPeerUnderAStoredNameIsRefusedAndTheStoredPeerKept()
        RMS_Relay.Globals.strBaseCallsign = "W1AW"
        RMS_Relay.Globals.CloseSQLdatabase()
        Assert.True(RMS_Relay.Globals.InitializeSQLdatabase(False))
        Try
            RMS_Relay.Globals.dicPoSyncStations.Clear()
            Dim objStored As New RMSDatabaseLib.RMSDatabaseLib.PoSyncStation With {.strCallsign = "N0ABC", .strAddress = "127.0.0.1", .intPort = 8780, .blnEnable = True}
            Assert.Equal("", RMS_Relay.Globals.objSQLdatabase.PoSyncAddStation(objStored.strCallsign, True, RMS_Relay.Globals.PackPoSyncStation(objStored)))
            Dim strStored As String = RMS_Relay.Globals.objSQLdatabase.PoSyncGetStation("N0ABC")

            ' Added as the Add item of the post office sync dialog adds one.
            Using dlgStation As New DialogPoSyncStation(New RMSDatabaseLib.RMSDatabaseLib.PoSyncStation)
                dlgStation.Show()
                SetText(dlgStation, "cmbCallsign", "N0ABC")
                SetText(dlgStation, "txtAddress", "127.0.0.2")
                SetText(dlgStation, "txtPort", "8781")
                Assert.Equal({"Duplicate entry"}, AnsweringMessages(Sub() Press(dlgStation, "btnSave")).ToArray)
            End Using
            Assert.Equal(strStored, RMS_Relay.Globals.objSQLdatabase.PoSyncGetStation("N0ABC"))
        Finally
            RMS_Relay.Globals.CloseSQLdatabase()
        End Try
    End Sub

End Class
