<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogAutoForwardToCMS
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogAutoForwardToCMS))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.chkAutoForwardToCMS = New System.Windows.Forms.CheckBox()
        Me.chkEnableAutoMailCheck = New System.Windows.Forms.CheckBox()
        Me.txtIncomingMailMinutes = New System.Windows.Forms.TextBox()
        Me.lblIncomingMailMinutes = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnManageLocalUsers = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbTelnetPollMinutes = New System.Windows.Forms.ComboBox()
        Me.lblTelnetPollMinutes = New System.Windows.Forms.Label()
        Me.chkHoldLocalUserMail = New System.Windows.Forms.CheckBox()
        Me.chkEnableForwardToCMS = New System.Windows.Forms.CheckBox()
        Me.lblIncomingMailNote = New System.Windows.Forms.Label()
        Me.chkEnableIncomingMailCheck = New System.Windows.Forms.CheckBox()
        Me.btnForwardToAnyRMS = New System.Windows.Forms.RadioButton()
        Me.btnForwardToSelectedRMS = New System.Windows.Forms.RadioButton()
        Me.chkRMSforwardList = New System.Windows.Forms.CheckedListBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.txtMinDistance = New System.Windows.Forms.TextBox()
        Me.lblMinDistance = New System.Windows.Forms.Label()
        Me.btnSelNoRMS = New System.Windows.Forms.Button()
        Me.btnSelectAllRMS = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.btnHelp = New System.Windows.Forms.Button()
        Me.btnForceCMSConnection = New System.Windows.Forms.Button()
        Me.lblMinCMSPollingMinutes = New System.Windows.Forms.Label()
        Me.txtMinCMSPollingMinutes = New System.Windows.Forms.TextBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(34, 21)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(405, 16)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Control forwarding messages to a CMS and polling a CMS"
        '
        'chkAutoForwardToCMS
        '
        Me.chkAutoForwardToCMS.AutoSize = True
        Me.chkAutoForwardToCMS.Location = New System.Drawing.Point(20, 40)
        Me.chkAutoForwardToCMS.Name = "chkAutoForwardToCMS"
        Me.chkAutoForwardToCMS.Size = New System.Drawing.Size(163, 17)
        Me.chkAutoForwardToCMS.TabIndex = 1
        Me.chkAutoForwardToCMS.Text = "Enable automatic forwarding "
        Me.chkAutoForwardToCMS.UseVisualStyleBackColor = True
        '
        'chkEnableAutoMailCheck
        '
        Me.chkEnableAutoMailCheck.AutoSize = True
        Me.chkEnableAutoMailCheck.Location = New System.Drawing.Point(20, 97)
        Me.chkEnableAutoMailCheck.Name = "chkEnableAutoMailCheck"
        Me.chkEnableAutoMailCheck.Size = New System.Drawing.Size(274, 17)
        Me.chkEnableAutoMailCheck.TabIndex = 2
        Me.chkEnableAutoMailCheck.Text = "Enable automatic polling for new incoming messages"
        Me.chkEnableAutoMailCheck.UseVisualStyleBackColor = True
        '
        'txtIncomingMailMinutes
        '
        Me.txtIncomingMailMinutes.Location = New System.Drawing.Point(293, 149)
        Me.txtIncomingMailMinutes.Name = "txtIncomingMailMinutes"
        Me.txtIncomingMailMinutes.Size = New System.Drawing.Size(34, 20)
        Me.txtIncomingMailMinutes.TabIndex = 3
        '
        'lblIncomingMailMinutes
        '
        Me.lblIncomingMailMinutes.AutoSize = True
        Me.lblIncomingMailMinutes.Location = New System.Drawing.Point(24, 152)
        Me.lblIncomingMailMinutes.Name = "lblIncomingMailMinutes"
        Me.lblIncomingMailMinutes.Size = New System.Drawing.Size(265, 13)
        Me.lblIncomingMailMinutes.TabIndex = 4
        Me.lblIncomingMailMinutes.Text = "Minutes between radio checks for incoming messages:"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.txtMinCMSPollingMinutes)
        Me.GroupBox1.Controls.Add(Me.lblMinCMSPollingMinutes)
        Me.GroupBox1.Controls.Add(Me.btnManageLocalUsers)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.cmbTelnetPollMinutes)
        Me.GroupBox1.Controls.Add(Me.lblTelnetPollMinutes)
        Me.GroupBox1.Controls.Add(Me.chkHoldLocalUserMail)
        Me.GroupBox1.Controls.Add(Me.chkEnableForwardToCMS)
        Me.GroupBox1.Controls.Add(Me.lblIncomingMailNote)
        Me.GroupBox1.Controls.Add(Me.lblIncomingMailMinutes)
        Me.GroupBox1.Controls.Add(Me.chkEnableIncomingMailCheck)
        Me.GroupBox1.Controls.Add(Me.txtIncomingMailMinutes)
        Me.GroupBox1.Controls.Add(Me.chkEnableAutoMailCheck)
        Me.GroupBox1.Controls.Add(Me.chkAutoForwardToCMS)
        Me.GroupBox1.Location = New System.Drawing.Point(25, 50)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(402, 246)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Automatic forwarding controls"
        '
        'btnManageLocalUsers
        '
        Me.btnManageLocalUsers.Location = New System.Drawing.Point(264, 52)
        Me.btnManageLocalUsers.Name = "btnManageLocalUsers"
        Me.btnManageLocalUsers.Size = New System.Drawing.Size(125, 25)
        Me.btnManageLocalUsers.TabIndex = 12
        Me.btnManageLocalUsers.Text = "Manage Local Users"
        Me.btnManageLocalUsers.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(24, 171)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(197, 13)
        Me.Label2.TabIndex = 11
        Me.Label2.Text = "Specify 0 minutes to disable radio polling"
        '
        'cmbTelnetPollMinutes
        '
        Me.cmbTelnetPollMinutes.FormattingEnabled = True
        Me.cmbTelnetPollMinutes.Items.AddRange(New Object() {"Disabled", "Automatic", "30 Minutes", "1 Hour", "2 Hours", "4 Hours", "6 Hours", "8 Hours", "12 Hours", "24 Hours"})
        Me.cmbTelnetPollMinutes.Location = New System.Drawing.Point(293, 120)
        Me.cmbTelnetPollMinutes.Name = "cmbTelnetPollMinutes"
        Me.cmbTelnetPollMinutes.Size = New System.Drawing.Size(95, 21)
        Me.cmbTelnetPollMinutes.TabIndex = 10
        '
        'lblTelnetPollMinutes
        '
        Me.lblTelnetPollMinutes.AutoSize = True
        Me.lblTelnetPollMinutes.Location = New System.Drawing.Point(21, 123)
        Me.lblTelnetPollMinutes.Name = "lblTelnetPollMinutes"
        Me.lblTelnetPollMinutes.Size = New System.Drawing.Size(268, 13)
        Me.lblTelnetPollMinutes.TabIndex = 9
        Me.lblTelnetPollMinutes.Text = "Minutes between telnet checks for incoming messages:"
        '
        'chkHoldLocalUserMail
        '
        Me.chkHoldLocalUserMail.AutoSize = True
        Me.chkHoldLocalUserMail.Location = New System.Drawing.Point(20, 78)
        Me.chkHoldLocalUserMail.Name = "chkHoldLocalUserMail"
        Me.chkHoldLocalUserMail.Size = New System.Drawing.Size(247, 17)
        Me.chkHoldLocalUserMail.TabIndex = 8
        Me.chkHoldLocalUserMail.Text = "Hold messages for Local Users for local pickup"
        Me.chkHoldLocalUserMail.UseVisualStyleBackColor = True
        '
        'chkEnableForwardToCMS
        '
        Me.chkEnableForwardToCMS.AutoSize = True
        Me.chkEnableForwardToCMS.Location = New System.Drawing.Point(20, 21)
        Me.chkEnableForwardToCMS.Name = "chkEnableForwardToCMS"
        Me.chkEnableForwardToCMS.Size = New System.Drawing.Size(158, 17)
        Me.chkEnableForwardToCMS.TabIndex = 6
        Me.chkEnableForwardToCMS.Text = "Enable forwarding to a CMS"
        Me.chkEnableForwardToCMS.UseVisualStyleBackColor = True
        '
        'lblIncomingMailNote
        '
        Me.lblIncomingMailNote.AutoSize = True
        Me.lblIncomingMailNote.Location = New System.Drawing.Point(24, 219)
        Me.lblIncomingMailNote.Name = "lblIncomingMailNote"
        Me.lblIncomingMailNote.Size = New System.Drawing.Size(284, 13)
        Me.lblIncomingMailNote.TabIndex = 5
        Me.lblIncomingMailNote.Text = "(Please do not check for mail more often unless necessary)"
        '
        'chkEnableIncomingMailCheck
        '
        Me.chkEnableIncomingMailCheck.AutoSize = True
        Me.chkEnableIncomingMailCheck.Location = New System.Drawing.Point(20, 59)
        Me.chkEnableIncomingMailCheck.Name = "chkEnableIncomingMailCheck"
        Me.chkEnableIncomingMailCheck.Size = New System.Drawing.Size(226, 17)
        Me.chkEnableIncomingMailCheck.TabIndex = 7
        Me.chkEnableIncomingMailCheck.Text = "Get incoming mail for local users from CMS"
        Me.chkEnableIncomingMailCheck.UseVisualStyleBackColor = True
        '
        'btnForwardToAnyRMS
        '
        Me.btnForwardToAnyRMS.AutoSize = True
        Me.btnForwardToAnyRMS.Location = New System.Drawing.Point(25, 19)
        Me.btnForwardToAnyRMS.Name = "btnForwardToAnyRMS"
        Me.btnForwardToAnyRMS.Size = New System.Drawing.Size(122, 17)
        Me.btnForwardToAnyRMS.TabIndex = 6
        Me.btnForwardToAnyRMS.TabStop = True
        Me.btnForwardToAnyRMS.Text = "Allow use of all RMS"
        Me.btnForwardToAnyRMS.UseVisualStyleBackColor = True
        '
        'btnForwardToSelectedRMS
        '
        Me.btnForwardToSelectedRMS.AutoSize = True
        Me.btnForwardToSelectedRMS.Location = New System.Drawing.Point(25, 38)
        Me.btnForwardToSelectedRMS.Name = "btnForwardToSelectedRMS"
        Me.btnForwardToSelectedRMS.Size = New System.Drawing.Size(174, 17)
        Me.btnForwardToSelectedRMS.TabIndex = 7
        Me.btnForwardToSelectedRMS.TabStop = True
        Me.btnForwardToSelectedRMS.Text = "Allow use of only selected RMS"
        Me.btnForwardToSelectedRMS.UseVisualStyleBackColor = True
        '
        'chkRMSforwardList
        '
        Me.chkRMSforwardList.CheckOnClick = True
        Me.chkRMSforwardList.FormattingEnabled = True
        Me.chkRMSforwardList.Location = New System.Drawing.Point(25, 62)
        Me.chkRMSforwardList.Name = "chkRMSforwardList"
        Me.chkRMSforwardList.Size = New System.Drawing.Size(186, 214)
        Me.chkRMSforwardList.TabIndex = 8
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtMinDistance)
        Me.GroupBox2.Controls.Add(Me.lblMinDistance)
        Me.GroupBox2.Controls.Add(Me.btnSelNoRMS)
        Me.GroupBox2.Controls.Add(Me.btnSelectAllRMS)
        Me.GroupBox2.Controls.Add(Me.chkRMSforwardList)
        Me.GroupBox2.Controls.Add(Me.btnForwardToSelectedRMS)
        Me.GroupBox2.Controls.Add(Me.btnForwardToAnyRMS)
        Me.GroupBox2.Location = New System.Drawing.Point(458, 49)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(241, 360)
        Me.GroupBox2.TabIndex = 9
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "RMS to forward through"
        '
        'txtMinDistance
        '
        Me.txtMinDistance.Location = New System.Drawing.Point(185, 325)
        Me.txtMinDistance.Name = "txtMinDistance"
        Me.txtMinDistance.Size = New System.Drawing.Size(38, 20)
        Me.txtMinDistance.TabIndex = 12
        '
        'lblMinDistance
        '
        Me.lblMinDistance.AutoSize = True
        Me.lblMinDistance.Location = New System.Drawing.Point(17, 328)
        Me.lblMinDistance.Name = "lblMinDistance"
        Me.lblMinDistance.Size = New System.Drawing.Size(166, 13)
        Me.lblMinDistance.TabIndex = 11
        Me.lblMinDistance.Text = "RMS must be this many km away:"
        '
        'btnSelNoRMS
        '
        Me.btnSelNoRMS.Location = New System.Drawing.Point(122, 291)
        Me.btnSelNoRMS.Name = "btnSelNoRMS"
        Me.btnSelNoRMS.Size = New System.Drawing.Size(63, 23)
        Me.btnSelNoRMS.TabIndex = 10
        Me.btnSelNoRMS.Text = "None"
        Me.btnSelNoRMS.UseVisualStyleBackColor = True
        '
        'btnSelectAllRMS
        '
        Me.btnSelectAllRMS.Location = New System.Drawing.Point(50, 291)
        Me.btnSelectAllRMS.Name = "btnSelectAllRMS"
        Me.btnSelectAllRMS.Size = New System.Drawing.Size(63, 23)
        Me.btnSelectAllRMS.TabIndex = 9
        Me.btnSelectAllRMS.Text = "All"
        Me.btnSelectAllRMS.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(97, 384)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(72, 26)
        Me.btnSave.TabIndex = 10
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(185, 384)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 26)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(273, 384)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(72, 26)
        Me.btnHelp.TabIndex = 14
        Me.btnHelp.Text = "Help"
        Me.btnHelp.UseVisualStyleBackColor = True
        '
        'btnForceCMSConnection
        '
        Me.btnForceCMSConnection.Location = New System.Drawing.Point(126, 319)
        Me.btnForceCMSConnection.Name = "btnForceCMSConnection"
        Me.btnForceCMSConnection.Size = New System.Drawing.Size(131, 38)
        Me.btnForceCMSConnection.TabIndex = 19
        Me.btnForceCMSConnection.Text = "Force Immediate Check for Incoming Mail"
        Me.btnForceCMSConnection.UseVisualStyleBackColor = True
        '
        'lblMinCMSPollingMinutes
        '
        Me.lblMinCMSPollingMinutes.AutoSize = True
        Me.lblMinCMSPollingMinutes.Location = New System.Drawing.Point(56, 193)
        Me.lblMinCMSPollingMinutes.Name = "lblMinCMSPollingMinutes"
        Me.lblMinCMSPollingMinutes.Size = New System.Drawing.Size(233, 13)
        Me.lblMinCMSPollingMinutes.TabIndex = 13
        Me.lblMinCMSPollingMinutes.Text = "Minutes to retry CMS polling if connection failed:"
        '
        'txtMinCMSPollingMinutes
        '
        Me.txtMinCMSPollingMinutes.Location = New System.Drawing.Point(293, 190)
        Me.txtMinCMSPollingMinutes.Name = "txtMinCMSPollingMinutes"
        Me.txtMinCMSPollingMinutes.Size = New System.Drawing.Size(34, 20)
        Me.txtMinCMSPollingMinutes.TabIndex = 14
        '
        'DialogAutoForwardToCMS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(727, 435)
        Me.Controls.Add(Me.btnForceCMSConnection)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogAutoForwardToCMS"
        Me.Text = "Automatic Forwarding to a CMS and Polling via Telnet or Radio"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents chkAutoForwardToCMS As CheckBox
    Friend WithEvents chkEnableAutoMailCheck As CheckBox
    Friend WithEvents txtIncomingMailMinutes As TextBox
    Friend WithEvents lblIncomingMailMinutes As Label
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents btnForwardToAnyRMS As RadioButton
    Friend WithEvents btnForwardToSelectedRMS As RadioButton
    Friend WithEvents chkRMSforwardList As CheckedListBox
    Friend WithEvents GroupBox2 As GroupBox
    Friend WithEvents btnSave As Button
    Friend WithEvents btnCancel As Button
    Friend WithEvents lblIncomingMailNote As Label
    Friend WithEvents chkEnableForwardToCMS As CheckBox
    Friend WithEvents btnSelNoRMS As Button
    Friend WithEvents btnSelectAllRMS As Button
    Friend WithEvents chkEnableIncomingMailCheck As CheckBox
    Friend WithEvents btnHelp As Button
    Friend WithEvents btnForceCMSConnection As Button
    Friend WithEvents chkHoldLocalUserMail As CheckBox
    Friend WithEvents cmbTelnetPollMinutes As ComboBox
    Friend WithEvents lblTelnetPollMinutes As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents lblMinDistance As Label
    Friend WithEvents txtMinDistance As TextBox
    Friend WithEvents btnManageLocalUsers As Button
    Friend WithEvents txtMinCMSPollingMinutes As TextBox
    Friend WithEvents lblMinCMSPollingMinutes As Label
End Class
