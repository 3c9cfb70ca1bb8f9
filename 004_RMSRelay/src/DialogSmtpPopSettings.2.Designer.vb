<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogSmtpPopSettings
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogSmtpPopSettings))
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkEnableSmtp = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtImapPort = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtPopPort = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbSmtpIPAddress = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtSmtpPort = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtSmtpIPRestriction = New System.Windows.Forms.TextBox()
        Me.btnSmtpAllowRegistered = New System.Windows.Forms.RadioButton()
        Me.btnSmtpAllowSpecific = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.grdAuthorizedCallsigns = New System.Windows.Forms.DataGridView()
        Me.ColCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnAddCallsign = New System.Windows.Forms.Button()
        Me.btnRemoveCallsign = New System.Windows.Forms.Button()
        Me.btnEditCallsign = New System.Windows.Forms.Button()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.chkEmailForceRadioOnly = New System.Windows.Forms.CheckBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.grdAuthorizedCallsigns, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(90, 514)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(93, 28)
        Me.btnSave.TabIndex = 0
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(225, 514)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(93, 28)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkEnableSmtp
        '
        Me.chkEnableSmtp.AutoSize = True
        Me.chkEnableSmtp.Location = New System.Drawing.Point(20, 20)
        Me.chkEnableSmtp.Name = "chkEnableSmtp"
        Me.chkEnableSmtp.Size = New System.Drawing.Size(206, 17)
        Me.chkEnableSmtp.TabIndex = 2
        Me.chkEnableSmtp.Text = "Enable SMTP/IMAP/POP Mail Server"
        Me.chkEnableSmtp.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.txtImapPort)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtPopPort)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.cmbSmtpIPAddress)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.txtSmtpPort)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(19, 86)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(373, 127)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "IP Address and Ports for SMTP/IMAP/POP connections"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(134, 98)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(66, 13)
        Me.Label9.TabIndex = 12
        Me.Label9.Text = "(default 143)"
        '
        'txtImapPort
        '
        Me.txtImapPort.Location = New System.Drawing.Point(81, 95)
        Me.txtImapPort.Name = "txtImapPort"
        Me.txtImapPort.Size = New System.Drawing.Size(48, 20)
        Me.txtImapPort.TabIndex = 11
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(22, 97)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(58, 13)
        Me.Label8.TabIndex = 10
        Me.Label8.Text = "IMAP Port:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(134, 74)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(66, 13)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "(default 110)"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(134, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "(default 25)"
        '
        'txtPopPort
        '
        Me.txtPopPort.Location = New System.Drawing.Point(81, 71)
        Me.txtPopPort.Name = "txtPopPort"
        Me.txtPopPort.Size = New System.Drawing.Size(48, 20)
        Me.txtPopPort.TabIndex = 7
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(26, 73)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(54, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "POP Port:"
        '
        'cmbSmtpIPAddress
        '
        Me.cmbSmtpIPAddress.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSmtpIPAddress.FormattingEnabled = True
        Me.cmbSmtpIPAddress.Location = New System.Drawing.Point(189, 22)
        Me.cmbSmtpIPAddress.Name = "cmbSmtpIPAddress"
        Me.cmbSmtpIPAddress.Size = New System.Drawing.Size(158, 21)
        Me.cmbSmtpIPAddress.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(18, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(171, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "IP address to receive connections:"
        '
        'txtSmtpPort
        '
        Me.txtSmtpPort.Location = New System.Drawing.Point(81, 47)
        Me.txtSmtpPort.Name = "txtSmtpPort"
        Me.txtSmtpPort.Size = New System.Drawing.Size(48, 20)
        Me.txtSmtpPort.TabIndex = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 49)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(62, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "SMTP Port:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(21, 22)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(97, 13)
        Me.Label6.TabIndex = 6
        Me.Label6.Text = "Client IP restriction:"
        '
        'txtSmtpIPRestriction
        '
        Me.txtSmtpIPRestriction.Location = New System.Drawing.Point(120, 20)
        Me.txtSmtpIPRestriction.Name = "txtSmtpIPRestriction"
        Me.txtSmtpIPRestriction.Size = New System.Drawing.Size(138, 20)
        Me.txtSmtpIPRestriction.TabIndex = 7
        '
        'btnSmtpAllowRegistered
        '
        Me.btnSmtpAllowRegistered.AutoSize = True
        Me.btnSmtpAllowRegistered.Location = New System.Drawing.Point(21, 85)
        Me.btnSmtpAllowRegistered.Name = "btnSmtpAllowRegistered"
        Me.btnSmtpAllowRegistered.Size = New System.Drawing.Size(264, 17)
        Me.btnSmtpAllowRegistered.TabIndex = 9
        Me.btnSmtpAllowRegistered.TabStop = True
        Me.btnSmtpAllowRegistered.Text = "Allow connections from registered Winlink callsigns"
        Me.btnSmtpAllowRegistered.UseVisualStyleBackColor = True
        '
        'btnSmtpAllowSpecific
        '
        Me.btnSmtpAllowSpecific.AutoSize = True
        Me.btnSmtpAllowSpecific.Location = New System.Drawing.Point(21, 103)
        Me.btnSmtpAllowSpecific.Name = "btnSmtpAllowSpecific"
        Me.btnSmtpAllowSpecific.Size = New System.Drawing.Size(302, 17)
        Me.btnSmtpAllowSpecific.TabIndex = 10
        Me.btnSmtpAllowSpecific.TabStop = True
        Me.btnSmtpAllowSpecific.Text = "Allow connections only by specific callsigns (specify below)"
        Me.btnSmtpAllowSpecific.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label10)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.btnSmtpAllowSpecific)
        Me.GroupBox2.Controls.Add(Me.btnSmtpAllowRegistered)
        Me.GroupBox2.Controls.Add(Me.txtSmtpIPRestriction)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Location = New System.Drawing.Point(19, 226)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(373, 132)
        Me.GroupBox2.TabIndex = 11
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Access Controls"
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(21, 66)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(274, 13)
        Me.Label10.TabIndex = 12
        Me.Label10.Text = "(Client connections must provide account and password)"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(21, 43)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(270, 13)
        Me.Label7.TabIndex = 11
        Me.Label7.Text = "(Use '*' for wildcard.  For example 192.168.*.* or 10.*.*.*)"
        '
        'grdAuthorizedCallsigns
        '
        Me.grdAuthorizedCallsigns.AllowUserToAddRows = False
        Me.grdAuthorizedCallsigns.AllowUserToDeleteRows = False
        Me.grdAuthorizedCallsigns.AllowUserToResizeColumns = False
        Me.grdAuthorizedCallsigns.AllowUserToResizeRows = False
        Me.grdAuthorizedCallsigns.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdAuthorizedCallsigns.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.grdAuthorizedCallsigns.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdAuthorizedCallsigns.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColCallsign})
        Me.grdAuthorizedCallsigns.Location = New System.Drawing.Point(21, 28)
        Me.grdAuthorizedCallsigns.MultiSelect = False
        Me.grdAuthorizedCallsigns.Name = "grdAuthorizedCallsigns"
        Me.grdAuthorizedCallsigns.ReadOnly = True
        Me.grdAuthorizedCallsigns.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.grdAuthorizedCallsigns.RowHeadersVisible = False
        Me.grdAuthorizedCallsigns.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.grdAuthorizedCallsigns.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.grdAuthorizedCallsigns.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdAuthorizedCallsigns.Size = New System.Drawing.Size(203, 83)
        Me.grdAuthorizedCallsigns.TabIndex = 12
        Me.grdAuthorizedCallsigns.TabStop = False
        '
        'ColCallsign
        '
        Me.ColCallsign.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.ColCallsign.HeaderText = "Callsign"
        Me.ColCallsign.Name = "ColCallsign"
        Me.ColCallsign.ReadOnly = True
        '
        'btnAddCallsign
        '
        Me.btnAddCallsign.Location = New System.Drawing.Point(236, 28)
        Me.btnAddCallsign.Name = "btnAddCallsign"
        Me.btnAddCallsign.Size = New System.Drawing.Size(109, 23)
        Me.btnAddCallsign.TabIndex = 13
        Me.btnAddCallsign.Text = "Add Account"
        Me.btnAddCallsign.UseVisualStyleBackColor = True
        '
        'btnRemoveCallsign
        '
        Me.btnRemoveCallsign.Location = New System.Drawing.Point(236, 58)
        Me.btnRemoveCallsign.Name = "btnRemoveCallsign"
        Me.btnRemoveCallsign.Size = New System.Drawing.Size(109, 23)
        Me.btnRemoveCallsign.TabIndex = 14
        Me.btnRemoveCallsign.Text = "Remove Account"
        Me.btnRemoveCallsign.UseVisualStyleBackColor = True
        '
        'btnEditCallsign
        '
        Me.btnEditCallsign.Location = New System.Drawing.Point(236, 88)
        Me.btnEditCallsign.Name = "btnEditCallsign"
        Me.btnEditCallsign.Size = New System.Drawing.Size(109, 23)
        Me.btnEditCallsign.TabIndex = 15
        Me.btnEditCallsign.Text = "Change Password"
        Me.btnEditCallsign.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.btnEditCallsign)
        Me.GroupBox3.Controls.Add(Me.btnRemoveCallsign)
        Me.GroupBox3.Controls.Add(Me.btnAddCallsign)
        Me.GroupBox3.Controls.Add(Me.grdAuthorizedCallsigns)
        Me.GroupBox3.Location = New System.Drawing.Point(21, 374)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(370, 128)
        Me.GroupBox3.TabIndex = 16
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Authorized Callsigns and Tactical Addresses"
        '
        'chkEmailForceRadioOnly
        '
        Me.chkEmailForceRadioOnly.AutoSize = True
        Me.chkEmailForceRadioOnly.Location = New System.Drawing.Point(20, 38)
        Me.chkEmailForceRadioOnly.Name = "chkEmailForceRadioOnly"
        Me.chkEmailForceRadioOnly.Size = New System.Drawing.Size(287, 17)
        Me.chkEmailForceRadioOnly.TabIndex = 17
        Me.chkEmailForceRadioOnly.Text = "Force messages to be sent via radio-only HF forwarding"
        Me.chkEmailForceRadioOnly.UseVisualStyleBackColor = True
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.chkEmailForceRadioOnly)
        Me.GroupBox4.Controls.Add(Me.chkEnableSmtp)
        Me.GroupBox4.Location = New System.Drawing.Point(19, 12)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(373, 64)
        Me.GroupBox4.TabIndex = 18
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "SMTP/POP Server Options"
        '
        'DialogSmtpPopSettings
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(408, 560)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogSmtpPopSettings"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "SMTP/IMAP/POP E-mail Interface Server"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.grdAuthorizedCallsigns, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
