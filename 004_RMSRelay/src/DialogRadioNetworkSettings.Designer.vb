<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogRadioNetworkSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogRadioNetworkSettings))
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.lblLatestSFI = New System.Windows.Forms.Label()
        Me.txtAutoNetFileGenerationTime = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.chkAutoGenerateNetworkFiles = New System.Windows.Forms.CheckBox()
        Me.lblMPSFileDate = New System.Windows.Forms.Label()
        Me.lblPropagationFileDate = New System.Windows.Forms.Label()
        Me.btnMakePropagationFile = New System.Windows.Forms.Button()
        Me.btnListMPSUsers = New System.Windows.Forms.Button()
        Me.btnListAllMPS = New System.Windows.Forms.Button()
        Me.chkAllowControlMessages = New System.Windows.Forms.CheckBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.cmbSound = New System.Windows.Forms.ComboBox()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.txtForwardingEmail = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.chkRepeatForwardingSound = New System.Windows.Forms.CheckBox()
        Me.btnMakeMPSSysopFile = New System.Windows.Forms.Button()
        Me.btnMakeHamBootstrap = New System.Windows.Forms.Button()
        Me.btnMakeMARSBootstrap = New System.Windows.Forms.Button()
        Me.btnHybridOnlySysopFile = New System.Windows.Forms.CheckBox()
        Me.btnMakeSHARESBootstrap = New System.Windows.Forms.Button()
        Me.btnRmsNoSysop = New System.Windows.Forms.Button()
        Me.btnTestUpdate = New System.Windows.Forms.Button()
        Me.chkStorePartialMessages = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TextBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(70, 11)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(489, 45)
        Me.TextBox1.TabIndex = 1
        Me.TextBox1.TabStop = False
        Me.TextBox1.Text = "Parameters specified on this screen control the operation of RMS Relay when it is" & _
    " functioning as a station in the Hybrid Winlink Network." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.TextBox1.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(248, 409)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(92, 28)
        Me.btnSave.TabIndex = 4
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(381, 409)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(92, 28)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.lblLatestSFI)
        Me.GroupBox2.Controls.Add(Me.txtAutoNetFileGenerationTime)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.chkAutoGenerateNetworkFiles)
        Me.GroupBox2.Controls.Add(Me.lblMPSFileDate)
        Me.GroupBox2.Controls.Add(Me.lblPropagationFileDate)
        Me.GroupBox2.Controls.Add(Me.btnMakePropagationFile)
        Me.GroupBox2.Location = New System.Drawing.Point(23, 72)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(314, 170)
        Me.GroupBox2.TabIndex = 8
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Propagation and Routing Control Files"
        '
        'lblLatestSFI
        '
        Me.lblLatestSFI.AutoSize = True
        Me.lblLatestSFI.Location = New System.Drawing.Point(12, 52)
        Me.lblLatestSFI.Name = "lblLatestSFI"
        Me.lblLatestSFI.Size = New System.Drawing.Size(58, 13)
        Me.lblLatestSFI.TabIndex = 41
        Me.lblLatestSFI.Text = "Latest SFI:"
        '
        'txtAutoNetFileGenerationTime
        '
        Me.txtAutoNetFileGenerationTime.Location = New System.Drawing.Point(212, 141)
        Me.txtAutoNetFileGenerationTime.Name = "txtAutoNetFileGenerationTime"
        Me.txtAutoNetFileGenerationTime.Size = New System.Drawing.Size(40, 20)
        Me.txtAutoNetFileGenerationTime.TabIndex = 14
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 144)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(197, 13)
        Me.Label8.TabIndex = 13
        Me.Label8.Text = "Time of day (hh:mm, 24 hour, local time):"
        '
        'chkAutoGenerateNetworkFiles
        '
        Me.chkAutoGenerateNetworkFiles.AutoSize = True
        Me.chkAutoGenerateNetworkFiles.Location = New System.Drawing.Point(12, 121)
        Me.chkAutoGenerateNetworkFiles.Name = "chkAutoGenerateNetworkFiles"
        Me.chkAutoGenerateNetworkFiles.Size = New System.Drawing.Size(203, 17)
        Me.chkAutoGenerateNetworkFiles.TabIndex = 12
        Me.chkAutoGenerateNetworkFiles.Text = "Automatically generate files every day"
        Me.chkAutoGenerateNetworkFiles.UseVisualStyleBackColor = True
        '
        'lblMPSFileDate
        '
        Me.lblMPSFileDate.AutoSize = True
        Me.lblMPSFileDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMPSFileDate.Location = New System.Drawing.Point(12, 34)
        Me.lblMPSFileDate.Name = "lblMPSFileDate"
        Me.lblMPSFileDate.Size = New System.Drawing.Size(86, 15)
        Me.lblMPSFileDate.TabIndex = 11
        Me.lblMPSFileDate.Text = "MPS File Date"
        '
        'lblPropagationFileDate
        '
        Me.lblPropagationFileDate.AutoSize = True
        Me.lblPropagationFileDate.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPropagationFileDate.Location = New System.Drawing.Point(12, 17)
        Me.lblPropagationFileDate.Name = "lblPropagationFileDate"
        Me.lblPropagationFileDate.Size = New System.Drawing.Size(163, 15)
        Me.lblPropagationFileDate.TabIndex = 10
        Me.lblPropagationFileDate.Text = "Propagation Matrix File Date"
        '
        'btnMakePropagationFile
        '
        Me.btnMakePropagationFile.Location = New System.Drawing.Point(35, 74)
        Me.btnMakePropagationFile.Name = "btnMakePropagationFile"
        Me.btnMakePropagationFile.Size = New System.Drawing.Size(197, 38)
        Me.btnMakePropagationFile.TabIndex = 8
        Me.btnMakePropagationFile.Text = "Make Propagation Matrix and Message Pickup Station Files"
        Me.btnMakePropagationFile.UseVisualStyleBackColor = True
        '
        'btnListMPSUsers
        '
        Me.btnListMPSUsers.Location = New System.Drawing.Point(35, 256)
        Me.btnListMPSUsers.Name = "btnListMPSUsers"
        Me.btnListMPSUsers.Size = New System.Drawing.Size(229, 26)
        Me.btnListMPSUsers.TabIndex = 21
        Me.btnListMPSUsers.Text = "List users selecting this RMS as their MPS"
        Me.btnListMPSUsers.UseVisualStyleBackColor = True
        '
        'btnListAllMPS
        '
        Me.btnListAllMPS.Location = New System.Drawing.Point(35, 289)
        Me.btnListAllMPS.Name = "btnListAllMPS"
        Me.btnListAllMPS.Size = New System.Drawing.Size(229, 26)
        Me.btnListAllMPS.TabIndex = 22
        Me.btnListAllMPS.Text = "List all user MPS selections"
        Me.btnListAllMPS.UseVisualStyleBackColor = True
        '
        'chkAllowControlMessages
        '
        Me.chkAllowControlMessages.AutoSize = True
        Me.chkAllowControlMessages.Location = New System.Drawing.Point(15, 20)
        Me.chkAllowControlMessages.Name = "chkAllowControlMessages"
        Me.chkAllowControlMessages.Size = New System.Drawing.Size(218, 17)
        Me.chkAllowControlMessages.TabIndex = 23
        Me.chkAllowControlMessages.Text = "Allow diagnostic information to be sent to"
        Me.chkAllowControlMessages.UseVisualStyleBackColor = True
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(34, 36)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(156, 13)
        Me.Label5.TabIndex = 24
        Me.Label5.Text = "the Winlink Development Team"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Label5)
        Me.GroupBox4.Controls.Add(Me.chkAllowControlMessages)
        Me.GroupBox4.Location = New System.Drawing.Point(364, 166)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(336, 63)
        Me.GroupBox4.TabIndex = 25
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "System diagnostic control"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(5, 24)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(121, 13)
        Me.Label6.TabIndex = 26
        Me.Label6.Text = "Forward-pending sound:"
        '
        'cmbSound
        '
        Me.cmbSound.AllowDrop = True
        Me.cmbSound.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSound.FormattingEnabled = True
        Me.cmbSound.Items.AddRange(New Object() {"(none)", "Asterisk", "Beep", "Exclamation", "Stop", "Question"})
        Me.cmbSound.Location = New System.Drawing.Point(130, 21)
        Me.cmbSound.Name = "cmbSound"
        Me.cmbSound.Size = New System.Drawing.Size(94, 21)
        Me.cmbSound.TabIndex = 27
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.txtForwardingEmail)
        Me.GroupBox5.Controls.Add(Me.Label7)
        Me.GroupBox5.Controls.Add(Me.chkRepeatForwardingSound)
        Me.GroupBox5.Controls.Add(Me.cmbSound)
        Me.GroupBox5.Controls.Add(Me.Label6)
        Me.GroupBox5.Location = New System.Drawing.Point(364, 72)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(336, 83)
        Me.GroupBox5.TabIndex = 28
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Notification when forwarding pending"
        '
        'txtForwardingEmail
        '
        Me.txtForwardingEmail.Location = New System.Drawing.Point(123, 50)
        Me.txtForwardingEmail.Name = "txtForwardingEmail"
        Me.txtForwardingEmail.Size = New System.Drawing.Size(200, 20)
        Me.txtForwardingEmail.TabIndex = 30
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(4, 53)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(118, 13)
        Me.Label7.TabIndex = 29
        Me.Label7.Text = "E-mail/Text notification:"
        '
        'chkRepeatForwardingSound
        '
        Me.chkRepeatForwardingSound.AutoSize = True
        Me.chkRepeatForwardingSound.Location = New System.Drawing.Point(235, 24)
        Me.chkRepeatForwardingSound.Name = "chkRepeatForwardingSound"
        Me.chkRepeatForwardingSound.Size = New System.Drawing.Size(61, 17)
        Me.chkRepeatForwardingSound.TabIndex = 28
        Me.chkRepeatForwardingSound.Text = "Repeat"
        Me.chkRepeatForwardingSound.UseVisualStyleBackColor = True
        '
        'btnMakeMPSSysopFile
        '
        Me.btnMakeMPSSysopFile.Location = New System.Drawing.Point(354, 328)
        Me.btnMakeMPSSysopFile.Name = "btnMakeMPSSysopFile"
        Me.btnMakeMPSSysopFile.Size = New System.Drawing.Size(126, 25)
        Me.btnMakeMPSSysopFile.TabIndex = 29
        Me.btnMakeMPSSysopFile.TabStop = False
        Me.btnMakeMPSSysopFile.Text = "Make MPS Sysop File"
        Me.btnMakeMPSSysopFile.UseVisualStyleBackColor = True
        Me.btnMakeMPSSysopFile.Visible = False
        '
        'btnMakeHamBootstrap
        '
        Me.btnMakeHamBootstrap.Location = New System.Drawing.Point(486, 343)
        Me.btnMakeHamBootstrap.Name = "btnMakeHamBootstrap"
        Me.btnMakeHamBootstrap.Size = New System.Drawing.Size(145, 25)
        Me.btnMakeHamBootstrap.TabIndex = 30
        Me.btnMakeHamBootstrap.Text = "Make ham bootstrap"
        Me.btnMakeHamBootstrap.UseVisualStyleBackColor = True
        '
        'btnMakeMARSBootstrap
        '
        Me.btnMakeMARSBootstrap.Location = New System.Drawing.Point(486, 371)
        Me.btnMakeMARSBootstrap.Name = "btnMakeMARSBootstrap"
        Me.btnMakeMARSBootstrap.Size = New System.Drawing.Size(145, 25)
        Me.btnMakeMARSBootstrap.TabIndex = 31
        Me.btnMakeMARSBootstrap.Text = "Make MARS bootstrap"
        Me.btnMakeMARSBootstrap.UseVisualStyleBackColor = True
        '
        'btnHybridOnlySysopFile
        '
        Me.btnHybridOnlySysopFile.AutoSize = True
        Me.btnHybridOnlySysopFile.Location = New System.Drawing.Point(354, 307)
        Me.btnHybridOnlySysopFile.Name = "btnHybridOnlySysopFile"
        Me.btnHybridOnlySysopFile.Size = New System.Drawing.Size(78, 17)
        Me.btnHybridOnlySysopFile.TabIndex = 32
        Me.btnHybridOnlySysopFile.Text = "Hybrid only"
        Me.btnHybridOnlySysopFile.UseVisualStyleBackColor = True
        '
        'btnMakeSHARESBootstrap
        '
        Me.btnMakeSHARESBootstrap.Location = New System.Drawing.Point(486, 400)
        Me.btnMakeSHARESBootstrap.Name = "btnMakeSHARESBootstrap"
        Me.btnMakeSHARESBootstrap.Size = New System.Drawing.Size(145, 25)
        Me.btnMakeSHARESBootstrap.TabIndex = 33
        Me.btnMakeSHARESBootstrap.Text = "Make SHARES bootstrap"
        Me.btnMakeSHARESBootstrap.UseVisualStyleBackColor = True
        Me.btnMakeSHARESBootstrap.Visible = False
        '
        'btnRmsNoSysop
        '
        Me.btnRmsNoSysop.Location = New System.Drawing.Point(34, 412)
        Me.btnRmsNoSysop.Name = "btnRmsNoSysop"
        Me.btnRmsNoSysop.Size = New System.Drawing.Size(86, 25)
        Me.btnRmsNoSysop.TabIndex = 34
        Me.btnRmsNoSysop.Text = "RMS no sysop"
        Me.btnRmsNoSysop.UseVisualStyleBackColor = True
        Me.btnRmsNoSysop.Visible = False
        '
        'btnTestUpdate
        '
        Me.btnTestUpdate.Location = New System.Drawing.Point(486, 315)
        Me.btnTestUpdate.Name = "btnTestUpdate"
        Me.btnTestUpdate.Size = New System.Drawing.Size(145, 25)
        Me.btnTestUpdate.TabIndex = 40
        Me.btnTestUpdate.Text = "Test update"
        Me.btnTestUpdate.UseVisualStyleBackColor = True
        Me.btnTestUpdate.Visible = False
        '
        'chkStorePartialMessages
        '
        Me.chkStorePartialMessages.AutoSize = True
        Me.chkStorePartialMessages.Location = New System.Drawing.Point(17, 20)
        Me.chkStorePartialMessages.Name = "chkStorePartialMessages"
        Me.chkStorePartialMessages.Size = New System.Drawing.Size(244, 17)
        Me.chkStorePartialMessages.TabIndex = 41
        Me.chkStorePartialMessages.Text = "Store partial messages on incomplete transfers"
        Me.chkStorePartialMessages.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkStorePartialMessages)
        Me.GroupBox1.Location = New System.Drawing.Point(364, 241)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(336, 48)
        Me.GroupBox1.TabIndex = 42
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "If transmission is broken, use partial message for restart"
        '
        'DialogRadioNetworkSettings
        '
        Me.AcceptButton = Me.btnSave
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(719, 464)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnTestUpdate)
        Me.Controls.Add(Me.btnRmsNoSysop)
        Me.Controls.Add(Me.btnMakeSHARESBootstrap)
        Me.Controls.Add(Me.btnHybridOnlySysopFile)
        Me.Controls.Add(Me.btnMakeMARSBootstrap)
        Me.Controls.Add(Me.btnMakeHamBootstrap)
        Me.Controls.Add(Me.btnMakeMPSSysopFile)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.btnListAllMPS)
        Me.Controls.Add(Me.btnListMPSUsers)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.GroupBox4)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DialogRadioNetworkSettings"
        Me.Padding = New System.Windows.Forms.Padding(4)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Radio Network Settings"
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents btnMakePropagationFile As System.Windows.Forms.Button
    Friend WithEvents lblPropagationFileDate As System.Windows.Forms.Label
    Friend WithEvents lblMPSFileDate As System.Windows.Forms.Label
    Friend WithEvents txtAutoNetFileGenerationTime As System.Windows.Forms.TextBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents chkAutoGenerateNetworkFiles As System.Windows.Forms.CheckBox
    Friend WithEvents btnListMPSUsers As System.Windows.Forms.Button
    Friend WithEvents btnListAllMPS As System.Windows.Forms.Button
    Friend WithEvents chkAllowControlMessages As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents cmbSound As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents chkRepeatForwardingSound As System.Windows.Forms.CheckBox
    Friend WithEvents btnMakeMPSSysopFile As System.Windows.Forms.Button
    Friend WithEvents btnMakeHamBootstrap As System.Windows.Forms.Button
    Friend WithEvents btnMakeMARSBootstrap As System.Windows.Forms.Button
    Friend WithEvents btnHybridOnlySysopFile As System.Windows.Forms.CheckBox
    Friend WithEvents btnMakeSHARESBootstrap As System.Windows.Forms.Button
    Friend WithEvents btnRmsNoSysop As System.Windows.Forms.Button
    Friend WithEvents txtForwardingEmail As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnTestUpdate As System.Windows.Forms.Button
    Friend WithEvents lblLatestSFI As System.Windows.Forms.Label
    Friend WithEvents chkStorePartialMessages As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
End Class
