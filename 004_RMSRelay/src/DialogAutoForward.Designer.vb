<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogAutoForward
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogAutoForward))
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.chkSimulateInternetOutage = New System.Windows.Forms.CheckBox()
        Me.lblPactorBusyNote = New System.Windows.Forms.Label()
        Me.chkPactorBusy = New System.Windows.Forms.CheckBox()
        Me.txtStartupDelay = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtIgnoreBusyMin = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.chkAutoCheckBusy = New System.Windows.Forms.CheckBox()
        Me.txtAutoMaxSendTime = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtAutoSendTime = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.chkAutoNetworkEnable = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.txtTrimodeAddress = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtTrimodeCommandPort = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkTrimodeMinimize = New System.Windows.Forms.CheckBox()
        Me.txtTrimodeFolder = New System.Windows.Forms.TextBox()
        Me.lblTrimodeFolder = New System.Windows.Forms.Label()
        Me.chkTrimodeAutoControl = New System.Windows.Forms.CheckBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkPostOfficePasswords = New System.Windows.Forms.CheckBox()
        Me.btnOpModeMESH = New System.Windows.Forms.RadioButton()
        Me.btnRadioOnlyIfNoInternet = New System.Windows.Forms.RadioButton()
        Me.btnOpModeInternet = New System.Windows.Forms.RadioButton()
        Me.btnOpModeLocalStore = New System.Windows.Forms.RadioButton()
        Me.btnOpModeNormal = New System.Windows.Forms.RadioButton()
        Me.txtRadioNetStartDelay = New System.Windows.Forms.TextBox()
        Me.lblRadioNetStartDelay = New System.Windows.Forms.Label()
        Me.btnHFForwardNone = New System.Windows.Forms.RadioButton()
        Me.btnHFForwardToCMS = New System.Windows.Forms.RadioButton()
        Me.btnHFForwardRadioNetwork = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.cmbMinPactorLevel = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbMaxPactorLevel = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.chkForwardViaVara = New System.Windows.Forms.CheckBox()
        Me.chkForwardViaPactor = New System.Windows.Forms.CheckBox()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkSimulateInternetOutage)
        Me.GroupBox4.Controls.Add(Me.lblPactorBusyNote)
        Me.GroupBox4.Controls.Add(Me.chkPactorBusy)
        Me.GroupBox4.Controls.Add(Me.txtStartupDelay)
        Me.GroupBox4.Controls.Add(Me.Label7)
        Me.GroupBox4.Controls.Add(Me.txtIgnoreBusyMin)
        Me.GroupBox4.Controls.Add(Me.Label6)
        Me.GroupBox4.Controls.Add(Me.chkAutoCheckBusy)
        Me.GroupBox4.Controls.Add(Me.txtAutoMaxSendTime)
        Me.GroupBox4.Controls.Add(Me.Label5)
        Me.GroupBox4.Controls.Add(Me.txtAutoSendTime)
        Me.GroupBox4.Controls.Add(Me.Label3)
        Me.GroupBox4.Controls.Add(Me.chkAutoNetworkEnable)
        Me.GroupBox4.Location = New System.Drawing.Point(27, 289)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(278, 286)
        Me.GroupBox4.TabIndex = 17
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Automatic Sending Control"
        '
        'chkSimulateInternetOutage
        '
        Me.chkSimulateInternetOutage.AutoSize = True
        Me.chkSimulateInternetOutage.Location = New System.Drawing.Point(22, 246)
        Me.chkSimulateInternetOutage.Name = "chkSimulateInternetOutage"
        Me.chkSimulateInternetOutage.Size = New System.Drawing.Size(143, 17)
        Me.chkSimulateInternetOutage.TabIndex = 35
        Me.chkSimulateInternetOutage.TabStop = False
        Me.chkSimulateInternetOutage.Text = "Simulate Internet Outage"
        Me.chkSimulateInternetOutage.UseVisualStyleBackColor = True
        Me.chkSimulateInternetOutage.Visible = False
        '
        'lblPactorBusyNote
        '
        Me.lblPactorBusyNote.AutoSize = True
        Me.lblPactorBusyNote.Location = New System.Drawing.Point(37, 195)
        Me.lblPactorBusyNote.Name = "lblPactorBusyNote"
        Me.lblPactorBusyNote.Size = New System.Drawing.Size(240, 13)
        Me.lblPactorBusyNote.TabIndex = 329
        Me.lblPactorBusyNote.Text = "(Requires P4 modem with 1.17.8 or later firmware)"
        '
        'chkPactorBusy
        '
        Me.chkPactorBusy.AutoSize = True
        Me.chkPactorBusy.Location = New System.Drawing.Point(22, 176)
        Me.chkPactorBusy.Name = "chkPactorBusy"
        Me.chkPactorBusy.Size = New System.Drawing.Size(233, 17)
        Me.chkPactorBusy.TabIndex = 328
        Me.chkPactorBusy.Text = "Emphasize Pactor signals for busy detection"
        Me.chkPactorBusy.UseVisualStyleBackColor = True
        '
        'txtStartupDelay
        '
        Me.txtStartupDelay.Location = New System.Drawing.Point(216, 53)
        Me.txtStartupDelay.Name = "txtStartupDelay"
        Me.txtStartupDelay.Size = New System.Drawing.Size(41, 20)
        Me.txtStartupDelay.TabIndex = 23
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(93, 56)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(122, 13)
        Me.Label7.TabIndex = 22
        Me.Label7.Text = "Seconds before starting:"
        '
        'txtIgnoreBusyMin
        '
        Me.txtIgnoreBusyMin.Location = New System.Drawing.Point(197, 218)
        Me.txtIgnoreBusyMin.Name = "txtIgnoreBusyMin"
        Me.txtIgnoreBusyMin.Size = New System.Drawing.Size(41, 20)
        Me.txtIgnoreBusyMin.TabIndex = 21
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(23, 220)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(175, 13)
        Me.Label6.TabIndex = 20
        Me.Label6.Text = "Ignore busy after this many minutes:"
        '
        'chkAutoCheckBusy
        '
        Me.chkAutoCheckBusy.AutoSize = True
        Me.chkAutoCheckBusy.Location = New System.Drawing.Point(22, 153)
        Me.chkAutoCheckBusy.Name = "chkAutoCheckBusy"
        Me.chkAutoCheckBusy.Size = New System.Drawing.Size(227, 17)
        Me.chkAutoCheckBusy.TabIndex = 19
        Me.chkAutoCheckBusy.Text = "Check for busy channel before transmitting"
        Me.chkAutoCheckBusy.UseVisualStyleBackColor = True
        '
        'txtAutoMaxSendTime
        '
        Me.txtAutoMaxSendTime.Location = New System.Drawing.Point(216, 103)
        Me.txtAutoMaxSendTime.Name = "txtAutoMaxSendTime"
        Me.txtAutoMaxSendTime.Size = New System.Drawing.Size(41, 20)
        Me.txtAutoMaxSendTime.TabIndex = 18
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(82, 106)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(133, 13)
        Me.Label5.TabIndex = 17
        Me.Label5.Text = "Maximum minutes sending:"
        '
        'txtAutoSendTime
        '
        Me.txtAutoSendTime.Location = New System.Drawing.Point(216, 78)
        Me.txtAutoSendTime.Name = "txtAutoSendTime"
        Me.txtAutoSendTime.Size = New System.Drawing.Size(41, 20)
        Me.txtAutoSendTime.TabIndex = 15
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(46, 81)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(169, 13)
        Me.Label3.TabIndex = 14
        Me.Label3.Text = "Minimum seconds between sends:"
        '
        'chkAutoNetworkEnable
        '
        Me.chkAutoNetworkEnable.AutoSize = True
        Me.chkAutoNetworkEnable.Location = New System.Drawing.Point(22, 23)
        Me.chkAutoNetworkEnable.Name = "chkAutoNetworkEnable"
        Me.chkAutoNetworkEnable.Size = New System.Drawing.Size(155, 17)
        Me.chkAutoNetworkEnable.TabIndex = 13
        Me.chkAutoNetworkEnable.Text = "Enable automatic operation"
        Me.chkAutoNetworkEnable.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label11)
        Me.GroupBox3.Controls.Add(Me.txtTrimodeAddress)
        Me.GroupBox3.Controls.Add(Me.Label9)
        Me.GroupBox3.Controls.Add(Me.txtTrimodeCommandPort)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.chkTrimodeMinimize)
        Me.GroupBox3.Controls.Add(Me.txtTrimodeFolder)
        Me.GroupBox3.Controls.Add(Me.lblTrimodeFolder)
        Me.GroupBox3.Controls.Add(Me.chkTrimodeAutoControl)
        Me.GroupBox3.Location = New System.Drawing.Point(330, 289)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(258, 147)
        Me.GroupBox3.TabIndex = 18
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Trimode Control"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(120, 124)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(105, 13)
        Me.Label11.TabIndex = 17
        Me.Label11.Text = "(Default port is 8510)"
        '
        'txtTrimodeAddress
        '
        Me.txtTrimodeAddress.Location = New System.Drawing.Point(36, 100)
        Me.txtTrimodeAddress.Name = "txtTrimodeAddress"
        Me.txtTrimodeAddress.Size = New System.Drawing.Size(99, 20)
        Me.txtTrimodeAddress.TabIndex = 16
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(14, 103)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(20, 13)
        Me.Label9.TabIndex = 15
        Me.Label9.Text = "IP:"
        '
        'txtTrimodeCommandPort
        '
        Me.txtTrimodeCommandPort.Location = New System.Drawing.Point(180, 100)
        Me.txtTrimodeCommandPort.Name = "txtTrimodeCommandPort"
        Me.txtTrimodeCommandPort.Size = New System.Drawing.Size(45, 20)
        Me.txtTrimodeCommandPort.TabIndex = 14
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(148, 104)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(29, 13)
        Me.Label8.TabIndex = 13
        Me.Label8.Text = "Port:"
        '
        'chkTrimodeMinimize
        '
        Me.chkTrimodeMinimize.AutoSize = True
        Me.chkTrimodeMinimize.Location = New System.Drawing.Point(14, 38)
        Me.chkTrimodeMinimize.Name = "chkTrimodeMinimize"
        Me.chkTrimodeMinimize.Size = New System.Drawing.Size(137, 17)
        Me.chkTrimodeMinimize.TabIndex = 12
        Me.chkTrimodeMinimize.Text = "Start Trimode minimized"
        Me.chkTrimodeMinimize.UseVisualStyleBackColor = True
        '
        'txtTrimodeFolder
        '
        Me.txtTrimodeFolder.Location = New System.Drawing.Point(16, 75)
        Me.txtTrimodeFolder.Name = "txtTrimodeFolder"
        Me.txtTrimodeFolder.Size = New System.Drawing.Size(209, 20)
        Me.txtTrimodeFolder.TabIndex = 11
        Me.txtTrimodeFolder.Text = "C:\RMS\RMS Trimode\"
        '
        'lblTrimodeFolder
        '
        Me.lblTrimodeFolder.AutoSize = True
        Me.lblTrimodeFolder.Location = New System.Drawing.Point(14, 57)
        Me.lblTrimodeFolder.Name = "lblTrimodeFolder"
        Me.lblTrimodeFolder.Size = New System.Drawing.Size(154, 13)
        Me.lblTrimodeFolder.TabIndex = 10
        Me.lblTrimodeFolder.Text = "Folder where Trimode is stored:"
        '
        'chkTrimodeAutoControl
        '
        Me.chkTrimodeAutoControl.AutoSize = True
        Me.chkTrimodeAutoControl.Location = New System.Drawing.Point(14, 20)
        Me.chkTrimodeAutoControl.Name = "chkTrimodeAutoControl"
        Me.chkTrimodeAutoControl.Size = New System.Drawing.Size(196, 17)
        Me.chkTrimodeAutoControl.TabIndex = 9
        Me.chkTrimodeAutoControl.Text = "Automatically start and stop Trimode"
        Me.chkTrimodeAutoControl.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(189, 591)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(87, 30)
        Me.btnSave.TabIndex = 19
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(335, 591)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(87, 30)
        Me.btnCancel.TabIndex = 20
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkPostOfficePasswords)
        Me.GroupBox1.Controls.Add(Me.btnOpModeMESH)
        Me.GroupBox1.Controls.Add(Me.btnRadioOnlyIfNoInternet)
        Me.GroupBox1.Controls.Add(Me.btnOpModeInternet)
        Me.GroupBox1.Controls.Add(Me.btnOpModeLocalStore)
        Me.GroupBox1.Controls.Add(Me.btnOpModeNormal)
        Me.GroupBox1.Location = New System.Drawing.Point(32, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(556, 143)
        Me.GroupBox1.TabIndex = 21
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Operating Mode"
        '
        'chkPostOfficePasswords
        '
        Me.chkPostOfficePasswords.AutoSize = True
        Me.chkPostOfficePasswords.Location = New System.Drawing.Point(45, 115)
        Me.chkPostOfficePasswords.Name = "chkPostOfficePasswords"
        Me.chkPostOfficePasswords.Size = New System.Drawing.Size(407, 17)
        Me.chkPostOfficePasswords.TabIndex = 5
        Me.chkPostOfficePasswords.Text = "Check callsign passwords for connections to post-office station (requires Interne" & _
    "t)"
        Me.chkPostOfficePasswords.UseVisualStyleBackColor = True
        '
        'btnOpModeMESH
        '
        Me.btnOpModeMESH.AutoSize = True
        Me.btnOpModeMESH.Location = New System.Drawing.Point(26, 94)
        Me.btnOpModeMESH.Name = "btnOpModeMESH"
        Me.btnOpModeMESH.Size = New System.Drawing.Size(343, 17)
        Me.btnOpModeMESH.TabIndex = 4
        Me.btnOpModeMESH.TabStop = True
        Me.btnOpModeMESH.Text = "Stand-alone Network ""post office"" - Not part of the Winlink network"
        Me.btnOpModeMESH.UseVisualStyleBackColor = True
        '
        'btnRadioOnlyIfNoInternet
        '
        Me.btnRadioOnlyIfNoInternet.AutoSize = True
        Me.btnRadioOnlyIfNoInternet.Location = New System.Drawing.Point(26, 40)
        Me.btnRadioOnlyIfNoInternet.Name = "btnRadioOnlyIfNoInternet"
        Me.btnRadioOnlyIfNoInternet.Size = New System.Drawing.Size(499, 17)
        Me.btnRadioOnlyIfNoInternet.TabIndex = 3
        Me.btnRadioOnlyIfNoInternet.TabStop = True
        Me.btnRadioOnlyIfNoInternet.Text = "If Internet is not available, accept only radio-only forwarding connections and d" & _
    "eny CMS connections"
        Me.btnRadioOnlyIfNoInternet.UseVisualStyleBackColor = True
        '
        'btnOpModeInternet
        '
        Me.btnOpModeInternet.AutoSize = True
        Me.btnOpModeInternet.Location = New System.Drawing.Point(26, 76)
        Me.btnOpModeInternet.Name = "btnOpModeInternet"
        Me.btnOpModeInternet.Size = New System.Drawing.Size(461, 17)
        Me.btnOpModeInternet.TabIndex = 2
        Me.btnOpModeInternet.TabStop = True
        Me.btnOpModeInternet.Text = "Hold for Internet access -- Store messages locally until Internet is available, t" & _
    "hen upload them"
        Me.btnOpModeInternet.UseVisualStyleBackColor = True
        '
        'btnOpModeLocalStore
        '
        Me.btnOpModeLocalStore.AutoSize = True
        Me.btnOpModeLocalStore.Location = New System.Drawing.Point(26, 58)
        Me.btnOpModeLocalStore.Name = "btnOpModeLocalStore"
        Me.btnOpModeLocalStore.Size = New System.Drawing.Size(495, 17)
        Me.btnOpModeLocalStore.TabIndex = 1
        Me.btnOpModeLocalStore.TabStop = True
        Me.btnOpModeLocalStore.Text = "No-Internet, local message hub -- Store messages locally.  Do not upload messages" & _
    " through Internet"
        Me.btnOpModeLocalStore.UseVisualStyleBackColor = True
        '
        'btnOpModeNormal
        '
        Me.btnOpModeNormal.AutoSize = True
        Me.btnOpModeNormal.Location = New System.Drawing.Point(26, 22)
        Me.btnOpModeNormal.Name = "btnOpModeNormal"
        Me.btnOpModeNormal.Size = New System.Drawing.Size(245, 17)
        Me.btnOpModeNormal.TabIndex = 0
        Me.btnOpModeNormal.TabStop = True
        Me.btnOpModeNormal.Text = "Only accept connections if Internet is available"
        Me.btnOpModeNormal.UseVisualStyleBackColor = True
        '
        'txtRadioNetStartDelay
        '
        Me.txtRadioNetStartDelay.Location = New System.Drawing.Point(406, 80)
        Me.txtRadioNetStartDelay.MaxLength = 4
        Me.txtRadioNetStartDelay.Name = "txtRadioNetStartDelay"
        Me.txtRadioNetStartDelay.Size = New System.Drawing.Size(46, 20)
        Me.txtRadioNetStartDelay.TabIndex = 24
        '
        'lblRadioNetStartDelay
        '
        Me.lblRadioNetStartDelay.AutoSize = True
        Me.lblRadioNetStartDelay.Location = New System.Drawing.Point(27, 82)
        Me.lblRadioNetStartDelay.Name = "lblRadioNetStartDelay"
        Me.lblRadioNetStartDelay.Size = New System.Drawing.Size(377, 13)
        Me.lblRadioNetStartDelay.TabIndex = 23
        Me.lblRadioNetStartDelay.Text = "Minutes to delay after Internet loss before starting radio-only network operation" & _
    ":"
        '
        'btnHFForwardNone
        '
        Me.btnHFForwardNone.AutoSize = True
        Me.btnHFForwardNone.Location = New System.Drawing.Point(27, 20)
        Me.btnHFForwardNone.Name = "btnHFForwardNone"
        Me.btnHFForwardNone.Size = New System.Drawing.Size(179, 17)
        Me.btnHFForwardNone.TabIndex = 25
        Me.btnHFForwardNone.TabStop = True
        Me.btnHFForwardNone.Text = "Do not forward messages via HF"
        Me.btnHFForwardNone.UseVisualStyleBackColor = True
        '
        'btnHFForwardToCMS
        '
        Me.btnHFForwardToCMS.AutoSize = True
        Me.btnHFForwardToCMS.Location = New System.Drawing.Point(27, 37)
        Me.btnHFForwardToCMS.Name = "btnHFForwardToCMS"
        Me.btnHFForwardToCMS.Size = New System.Drawing.Size(348, 17)
        Me.btnHFForwardToCMS.TabIndex = 26
        Me.btnHFForwardToCMS.TabStop = True
        Me.btnHFForwardToCMS.Text = "Forward messages via HF to another RMS connected to the Internet"
        Me.btnHFForwardToCMS.UseVisualStyleBackColor = True
        '
        'btnHFForwardRadioNetwork
        '
        Me.btnHFForwardRadioNetwork.AutoSize = True
        Me.btnHFForwardRadioNetwork.Location = New System.Drawing.Point(27, 54)
        Me.btnHFForwardRadioNetwork.Name = "btnHFForwardRadioNetwork"
        Me.btnHFForwardRadioNetwork.Size = New System.Drawing.Size(345, 17)
        Me.btnHFForwardRadioNetwork.TabIndex = 27
        Me.btnHFForwardRadioNetwork.TabStop = True
        Me.btnHFForwardRadioNetwork.Text = "Operate as a node in the Winlink hybrid network  (Trimode must run)"
        Me.btnHFForwardRadioNetwork.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.btnHFForwardRadioNetwork)
        Me.GroupBox2.Controls.Add(Me.btnHFForwardToCMS)
        Me.GroupBox2.Controls.Add(Me.btnHFForwardNone)
        Me.GroupBox2.Controls.Add(Me.txtRadioNetStartDelay)
        Me.GroupBox2.Controls.Add(Me.lblRadioNetStartDelay)
        Me.GroupBox2.Location = New System.Drawing.Point(32, 165)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(556, 111)
        Me.GroupBox2.TabIndex = 28
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "HF Message Forwarding Control"
        '
        'cmbMinPactorLevel
        '
        Me.cmbMinPactorLevel.FormattingEnabled = True
        Me.cmbMinPactorLevel.Location = New System.Drawing.Point(68, 20)
        Me.cmbMinPactorLevel.Name = "cmbMinPactorLevel"
        Me.cmbMinPactorLevel.Size = New System.Drawing.Size(39, 21)
        Me.cmbMinPactorLevel.TabIndex = 30
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 23)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(51, 13)
        Me.Label1.TabIndex = 31
        Me.Label1.Text = "Minimum:"
        '
        'cmbMaxPactorLevel
        '
        Me.cmbMaxPactorLevel.FormattingEnabled = True
        Me.cmbMaxPactorLevel.Location = New System.Drawing.Point(186, 20)
        Me.cmbMaxPactorLevel.Name = "cmbMaxPactorLevel"
        Me.cmbMaxPactorLevel.Size = New System.Drawing.Size(39, 21)
        Me.cmbMaxPactorLevel.TabIndex = 32
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(129, 22)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(54, 13)
        Me.Label2.TabIndex = 33
        Me.Label2.Text = "Maximum:"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.Label2)
        Me.GroupBox5.Controls.Add(Me.cmbMaxPactorLevel)
        Me.GroupBox5.Controls.Add(Me.Label1)
        Me.GroupBox5.Controls.Add(Me.cmbMinPactorLevel)
        Me.GroupBox5.Location = New System.Drawing.Point(330, 521)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(258, 52)
        Me.GroupBox5.TabIndex = 34
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Pactor Level for Forwarding"
        '
        'chkForwardViaVara
        '
        Me.chkForwardViaVara.AutoSize = True
        Me.chkForwardViaVara.Location = New System.Drawing.Point(14, 37)
        Me.chkForwardViaVara.Name = "chkForwardViaVara"
        Me.chkForwardViaVara.Size = New System.Drawing.Size(145, 17)
        Me.chkForwardViaVara.TabIndex = 35
        Me.chkForwardViaVara.Text = "Allow forwarding via Vara"
        Me.chkForwardViaVara.UseVisualStyleBackColor = True
        '
        'chkForwardViaPactor
        '
        Me.chkForwardViaPactor.AutoSize = True
        Me.chkForwardViaPactor.Location = New System.Drawing.Point(14, 17)
        Me.chkForwardViaPactor.Name = "chkForwardViaPactor"
        Me.chkForwardViaPactor.Size = New System.Drawing.Size(154, 17)
        Me.chkForwardViaPactor.TabIndex = 36
        Me.chkForwardViaPactor.Text = "Allow forwarding via Pactor"
        Me.chkForwardViaPactor.UseVisualStyleBackColor = True
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.chkForwardViaPactor)
        Me.GroupBox6.Controls.Add(Me.chkForwardViaVara)
        Me.GroupBox6.Location = New System.Drawing.Point(333, 443)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(254, 61)
        Me.GroupBox6.TabIndex = 37
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Message Forwarding Protocols"
        '
        'DialogAutoForward
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(611, 632)
        Me.Controls.Add(Me.GroupBox6)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox4)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogAutoForward"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Operating Mode and HF Forwarding Control"
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents txtStartupDelay As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtIgnoreBusyMin As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents chkAutoCheckBusy As System.Windows.Forms.CheckBox
    Friend WithEvents txtAutoMaxSendTime As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents txtAutoSendTime As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents chkAutoNetworkEnable As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents chkTrimodeMinimize As System.Windows.Forms.CheckBox
    Friend WithEvents txtTrimodeFolder As System.Windows.Forms.TextBox
    Friend WithEvents lblTrimodeFolder As System.Windows.Forms.Label
    Friend WithEvents chkTrimodeAutoControl As System.Windows.Forms.CheckBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnOpModeInternet As System.Windows.Forms.RadioButton
    Friend WithEvents btnOpModeLocalStore As System.Windows.Forms.RadioButton
    Friend WithEvents btnOpModeNormal As System.Windows.Forms.RadioButton
    Friend WithEvents txtRadioNetStartDelay As System.Windows.Forms.TextBox
    Friend WithEvents lblRadioNetStartDelay As System.Windows.Forms.Label
    Friend WithEvents btnHFForwardNone As System.Windows.Forms.RadioButton
    Friend WithEvents btnHFForwardToCMS As System.Windows.Forms.RadioButton
    Friend WithEvents btnHFForwardRadioNetwork As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbMinPactorLevel As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbMaxPactorLevel As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtTrimodeCommandPort As System.Windows.Forms.TextBox
    Friend WithEvents txtTrimodeAddress As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents lblPactorBusyNote As System.Windows.Forms.Label
    Friend WithEvents chkPactorBusy As System.Windows.Forms.CheckBox
    Friend WithEvents chkSimulateInternetOutage As System.Windows.Forms.CheckBox
    Friend WithEvents btnRadioOnlyIfNoInternet As System.Windows.Forms.RadioButton
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents btnOpModeMESH As RadioButton
    Friend WithEvents chkPostOfficePasswords As CheckBox
    Friend WithEvents chkForwardViaVara As System.Windows.Forms.CheckBox
    Friend WithEvents chkForwardViaPactor As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
End Class
