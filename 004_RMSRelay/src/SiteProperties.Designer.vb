<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class SiteProperties
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SiteProperties))
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.btnExitDialog = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtBaseCallsign = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtGridSquare = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtTimeToLive = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.txtServiceCodes = New System.Windows.Forms.TextBox()
        Me.btnEnterKey = New System.Windows.Forms.Button()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.txtLogFileExpiration = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtMessageExpiration = New System.Windows.Forms.TextBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.btnPurgeAllLocalUsers = New System.Windows.Forms.Button()
        Me.txtIncomingConnectionPort = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.chkAutoupdateTest = New System.Windows.Forms.CheckBox()
        Me.chkInhibitAutoupdate = New System.Windows.Forms.CheckBox()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.chkShowPassword = New System.Windows.Forms.CheckBox()
        Me.cmbIncomingIPAddress = New System.Windows.Forms.ComboBox()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(162, 389)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(114, 27)
        Me.btnUpdate.TabIndex = 8
        Me.btnUpdate.Tag = ""
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(391, 12)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(154, 20)
        Me.txtPassword.TabIndex = 3
        Me.txtPassword.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'btnExitDialog
        '
        Me.btnExitDialog.Location = New System.Drawing.Point(294, 389)
        Me.btnExitDialog.Name = "btnExitDialog"
        Me.btnExitDialog.Size = New System.Drawing.Size(114, 27)
        Me.btnExitDialog.TabIndex = 9
        Me.btnExitDialog.Tag = ""
        Me.btnExitDialog.Text = "Cancel"
        Me.btnExitDialog.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(333, 15)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 13)
        Me.Label2.TabIndex = 165
        Me.Label2.Text = "Password:"
        '
        'txtBaseCallsign
        '
        Me.txtBaseCallsign.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtBaseCallsign.Location = New System.Drawing.Point(159, 12)
        Me.txtBaseCallsign.Name = "txtBaseCallsign"
        Me.txtBaseCallsign.Size = New System.Drawing.Size(154, 20)
        Me.txtBaseCallsign.TabIndex = 0
        Me.txtBaseCallsign.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(37, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(116, 13)
        Me.Label1.TabIndex = 164
        Me.Label1.Text = "Site Callsign (no SSID):"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtGridSquare
        '
        Me.txtGridSquare.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtGridSquare.Location = New System.Drawing.Point(159, 38)
        Me.txtGridSquare.Name = "txtGridSquare"
        Me.txtGridSquare.Size = New System.Drawing.Size(154, 20)
        Me.txtGridSquare.TabIndex = 2
        Me.txtGridSquare.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(66, 41)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(87, 13)
        Me.Label3.TabIndex = 173
        Me.Label3.Text = "Site Grid Square:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(187, 23)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(98, 13)
        Me.Label7.TabIndex = 176
        Me.Label7.Text = "days after last seen"
        '
        'txtTimeToLive
        '
        Me.txtTimeToLive.Location = New System.Drawing.Point(145, 20)
        Me.txtTimeToLive.Name = "txtTimeToLive"
        Me.txtTimeToLive.Size = New System.Drawing.Size(41, 20)
        Me.txtTimeToLive.TabIndex = 175
        Me.txtTimeToLive.Text = "21"
        Me.txtTimeToLive.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(17, 23)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(127, 13)
        Me.Label6.TabIndex = 174
        Me.Label6.Text = "Keep local users listed for"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(75, 69)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(78, 13)
        Me.Label4.TabIndex = 177
        Me.Label4.Text = "Service codes:"
        '
        'txtServiceCodes
        '
        Me.txtServiceCodes.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.txtServiceCodes.Location = New System.Drawing.Point(159, 66)
        Me.txtServiceCodes.Name = "txtServiceCodes"
        Me.txtServiceCodes.Size = New System.Drawing.Size(386, 20)
        Me.txtServiceCodes.TabIndex = 178
        '
        'btnEnterKey
        '
        Me.btnEnterKey.Location = New System.Drawing.Point(179, 346)
        Me.btnEnterKey.Name = "btnEnterKey"
        Me.btnEnterKey.Size = New System.Drawing.Size(212, 26)
        Me.btnEnterKey.TabIndex = 180
        Me.btnEnterKey.Text = "Enter optional off-line authorization code"
        Me.btnEnterKey.UseVisualStyleBackColor = True
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(17, 82)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(226, 13)
        Me.Label8.TabIndex = 181
        Me.Label8.Text = "Expire and delete log files after this many days:"
        '
        'txtLogFileExpiration
        '
        Me.txtLogFileExpiration.Location = New System.Drawing.Point(243, 80)
        Me.txtLogFileExpiration.Name = "txtLogFileExpiration"
        Me.txtLogFileExpiration.Size = New System.Drawing.Size(27, 20)
        Me.txtLogFileExpiration.TabIndex = 182
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(17, 51)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(238, 13)
        Me.Label9.TabIndex = 183
        Me.Label9.Text = "Expire and delete messages after this many days:"
        '
        'txtMessageExpiration
        '
        Me.txtMessageExpiration.Location = New System.Drawing.Point(255, 49)
        Me.txtMessageExpiration.Name = "txtMessageExpiration"
        Me.txtMessageExpiration.Size = New System.Drawing.Size(27, 20)
        Me.txtMessageExpiration.TabIndex = 184
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.btnPurgeAllLocalUsers)
        Me.GroupBox1.Controls.Add(Me.txtMessageExpiration)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.txtLogFileExpiration)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.txtTimeToLive)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Location = New System.Drawing.Point(60, 211)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(430, 121)
        Me.GroupBox1.TabIndex = 185
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Expiration Periods"
        '
        'btnPurgeAllLocalUsers
        '
        Me.btnPurgeAllLocalUsers.Location = New System.Drawing.Point(288, 19)
        Me.btnPurgeAllLocalUsers.Name = "btnPurgeAllLocalUsers"
        Me.btnPurgeAllLocalUsers.Size = New System.Drawing.Size(114, 21)
        Me.btnPurgeAllLocalUsers.TabIndex = 185
        Me.btnPurgeAllLocalUsers.Text = "Purge all local users"
        Me.btnPurgeAllLocalUsers.UseVisualStyleBackColor = True
        '
        'txtIncomingConnectionPort
        '
        Me.txtIncomingConnectionPort.Location = New System.Drawing.Point(159, 95)
        Me.txtIncomingConnectionPort.Name = "txtIncomingConnectionPort"
        Me.txtIncomingConnectionPort.Size = New System.Drawing.Size(62, 20)
        Me.txtIncomingConnectionPort.TabIndex = 186
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Location = New System.Drawing.Point(23, 98)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(130, 13)
        Me.Label10.TabIndex = 187
        Me.Label10.Text = "Incoming connection port:"
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Location = New System.Drawing.Point(227, 99)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(84, 13)
        Me.Label11.TabIndex = 188
        Me.Label11.Text = "(Default is 8772)"
        '
        'chkAutoupdateTest
        '
        Me.chkAutoupdateTest.AutoSize = True
        Me.chkAutoupdateTest.Location = New System.Drawing.Point(77, 155)
        Me.chkAutoupdateTest.Name = "chkAutoupdateTest"
        Me.chkAutoupdateTest.Size = New System.Drawing.Size(298, 17)
        Me.chkAutoupdateTest.TabIndex = 320
        Me.chkAutoupdateTest.TabStop = False
        Me.chkAutoupdateTest.Text = "Automaticaly install field-test (beta) versions of RMS Relay"
        Me.chkAutoupdateTest.UseVisualStyleBackColor = True
        '
        'chkInhibitAutoupdate
        '
        Me.chkInhibitAutoupdate.AutoSize = True
        Me.chkInhibitAutoupdate.Location = New System.Drawing.Point(77, 177)
        Me.chkInhibitAutoupdate.Name = "chkInhibitAutoupdate"
        Me.chkInhibitAutoupdate.Size = New System.Drawing.Size(144, 17)
        Me.chkInhibitAutoupdate.TabIndex = 321
        Me.chkInhibitAutoupdate.Text = "Inhibit automatic updates"
        Me.chkInhibitAutoupdate.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(430, 34)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(81, 13)
        Me.Label12.TabIndex = 322
        Me.Label12.Text = "(Case sensitive)"
        '
        'chkShowPassword
        '
        Me.chkShowPassword.AutoSize = True
        Me.chkShowPassword.Location = New System.Drawing.Point(391, 45)
        Me.chkShowPassword.Name = "chkShowPassword"
        Me.chkShowPassword.Size = New System.Drawing.Size(101, 17)
        Me.chkShowPassword.TabIndex = 323
        Me.chkShowPassword.Text = "Show password"
        Me.chkShowPassword.UseVisualStyleBackColor = True
        '
        'cmbIncomingIPAddress
        '
        Me.cmbIncomingIPAddress.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbIncomingIPAddress.FormattingEnabled = True
        Me.cmbIncomingIPAddress.Location = New System.Drawing.Point(195, 123)
        Me.cmbIncomingIPAddress.Name = "cmbIncomingIPAddress"
        Me.cmbIncomingIPAddress.Size = New System.Drawing.Size(116, 21)
        Me.cmbIncomingIPAddress.TabIndex = 325
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(23, 125)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(171, 13)
        Me.Label13.TabIndex = 324
        Me.Label13.Text = "IP address to receive connections:"
        '
        'SiteProperties
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(570, 440)
        Me.Controls.Add(Me.cmbIncomingIPAddress)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.chkShowPassword)
        Me.Controls.Add(Me.Label12)
        Me.Controls.Add(Me.chkInhibitAutoupdate)
        Me.Controls.Add(Me.chkAutoupdateTest)
        Me.Controls.Add(Me.Label11)
        Me.Controls.Add(Me.Label10)
        Me.Controls.Add(Me.txtIncomingConnectionPort)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnEnterKey)
        Me.Controls.Add(Me.txtServiceCodes)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtGridSquare)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtBaseCallsign)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnExitDialog)
        Me.Controls.Add(Me.btnUpdate)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SiteProperties"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Tag = "3"
        Me.Text = "RMS Relay Site Properties"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnUpdate As Button
    Friend WithEvents btnExitDialog As System.Windows.Forms.Button
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtBaseCallsign As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtGridSquare As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents txtTimeToLive As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtServiceCodes As System.Windows.Forms.TextBox
    Friend WithEvents btnEnterKey As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents txtLogFileExpiration As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents txtMessageExpiration As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnPurgeAllLocalUsers As System.Windows.Forms.Button
    Friend WithEvents txtIncomingConnectionPort As System.Windows.Forms.TextBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As Label
    Friend WithEvents chkAutoupdateTest As CheckBox
    Friend WithEvents chkInhibitAutoupdate As CheckBox
    Friend WithEvents Label12 As Label
    Friend WithEvents chkShowPassword As CheckBox
    Friend WithEvents cmbIncomingIPAddress As ComboBox
    Friend WithEvents Label13 As Label
End Class
