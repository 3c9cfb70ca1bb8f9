<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HFSetup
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HFSetup))
        Me.btnClose = New System.Windows.Forms.Button()
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.grpSettings = New System.Windows.Forms.GroupBox()
        Me.grpInbound = New System.Windows.Forms.GroupBox()
        Me.rdoInboundRestricted = New System.Windows.Forms.RadioButton()
        Me.rdoInboundUnrestricted = New System.Windows.Forms.RadioButton()
        Me.grpOutbound = New System.Windows.Forms.GroupBox()
        Me.rdoOutboundRestricted = New System.Windows.Forms.RadioButton()
        Me.rdoOutboundUnrestricted = New System.Windows.Forms.RadioButton()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtHFMessageSize = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.grpSettings.SuspendLayout()
        Me.grpInbound.SuspendLayout()
        Me.grpOutbound.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(318, 258)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(129, 33)
        Me.btnClose.TabIndex = 14
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(159, 258)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(129, 33)
        Me.btnUpdate.TabIndex = 13
        Me.btnUpdate.Text = "Update"
        Me.btnUpdate.UseVisualStyleBackColor = True
        '
        'grpSettings
        '
        Me.grpSettings.Controls.Add(Me.grpInbound)
        Me.grpSettings.Controls.Add(Me.grpOutbound)
        Me.grpSettings.Controls.Add(Me.Label9)
        Me.grpSettings.Controls.Add(Me.txtHFMessageSize)
        Me.grpSettings.Controls.Add(Me.Label8)
        Me.grpSettings.Location = New System.Drawing.Point(16, 10)
        Me.grpSettings.Name = "grpSettings"
        Me.grpSettings.Size = New System.Drawing.Size(571, 213)
        Me.grpSettings.TabIndex = 15
        Me.grpSettings.TabStop = False
        Me.grpSettings.Text = "HF Backup Send/Receive Settings"
        '
        'grpInbound
        '
        Me.grpInbound.Controls.Add(Me.rdoInboundRestricted)
        Me.grpInbound.Controls.Add(Me.rdoInboundUnrestricted)
        Me.grpInbound.Location = New System.Drawing.Point(21, 119)
        Me.grpInbound.Name = "grpInbound"
        Me.grpInbound.Size = New System.Drawing.Size(529, 75)
        Me.grpInbound.TabIndex = 9
        Me.grpInbound.TabStop = False
        Me.grpInbound.Text = "Inbound Messages"
        '
        'rdoInboundRestricted
        '
        Me.rdoInboundRestricted.Location = New System.Drawing.Point(32, 33)
        Me.rdoInboundRestricted.Name = "rdoInboundRestricted"
        Me.rdoInboundRestricted.Size = New System.Drawing.Size(422, 39)
        Me.rdoInboundRestricted.TabIndex = 6
        Me.rdoInboundRestricted.Text = "Restrict inbound messages to those callsigns and tactical addresses included in t" & _
    "he ""HF Inbound.txt"" file"
        Me.rdoInboundRestricted.UseVisualStyleBackColor = True
        '
        'rdoInboundUnrestricted
        '
        Me.rdoInboundUnrestricted.AutoSize = True
        Me.rdoInboundUnrestricted.Checked = True
        Me.rdoInboundUnrestricted.Location = New System.Drawing.Point(32, 18)
        Me.rdoInboundUnrestricted.Name = "rdoInboundUnrestricted"
        Me.rdoInboundUnrestricted.Size = New System.Drawing.Size(260, 17)
        Me.rdoInboundUnrestricted.TabIndex = 5
        Me.rdoInboundUnrestricted.TabStop = True
        Me.rdoInboundUnrestricted.Text = "Do not restrict inbound message addresses on HF"
        Me.rdoInboundUnrestricted.UseVisualStyleBackColor = True
        '
        'grpOutbound
        '
        Me.grpOutbound.Controls.Add(Me.rdoOutboundRestricted)
        Me.grpOutbound.Controls.Add(Me.rdoOutboundUnrestricted)
        Me.grpOutbound.Location = New System.Drawing.Point(21, 42)
        Me.grpOutbound.Name = "grpOutbound"
        Me.grpOutbound.Size = New System.Drawing.Size(529, 74)
        Me.grpOutbound.TabIndex = 8
        Me.grpOutbound.TabStop = False
        Me.grpOutbound.Text = "Outbound Messages"
        '
        'rdoOutboundRestricted
        '
        Me.rdoOutboundRestricted.Location = New System.Drawing.Point(32, 32)
        Me.rdoOutboundRestricted.Name = "rdoOutboundRestricted"
        Me.rdoOutboundRestricted.Size = New System.Drawing.Size(481, 39)
        Me.rdoOutboundRestricted.TabIndex = 6
        Me.rdoOutboundRestricted.Text = "Restrict message addresses forwared on HF to callsigns and tactical addresses inc" & _
    "luded in the ""HF Outbound.txt"" file or to SMTP (Internet mail) addresses"
        Me.rdoOutboundRestricted.UseVisualStyleBackColor = True
        '
        'rdoOutboundUnrestricted
        '
        Me.rdoOutboundUnrestricted.AutoSize = True
        Me.rdoOutboundUnrestricted.Checked = True
        Me.rdoOutboundUnrestricted.Location = New System.Drawing.Point(32, 17)
        Me.rdoOutboundUnrestricted.Name = "rdoOutboundUnrestricted"
        Me.rdoOutboundUnrestricted.Size = New System.Drawing.Size(269, 17)
        Me.rdoOutboundUnrestricted.TabIndex = 5
        Me.rdoOutboundUnrestricted.TabStop = True
        Me.rdoOutboundUnrestricted.Text = "Do not restrict message addresses forwarded on HF"
        Me.rdoOutboundUnrestricted.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(318, 21)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(98, 13)
        Me.Label9.TabIndex = 7
        Me.Label9.Text = "bytes (compressed)"
        '
        'txtHFMessageSize
        '
        Me.txtHFMessageSize.Location = New System.Drawing.Point(264, 18)
        Me.txtHFMessageSize.Name = "txtHFMessageSize"
        Me.txtHFMessageSize.Size = New System.Drawing.Size(52, 20)
        Me.txtHFMessageSize.TabIndex = 6
        Me.txtHFMessageSize.Text = "120000"
        Me.txtHFMessageSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(48, 21)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(214, 13)
        Me.Label8.TabIndex = 5
        Me.Label8.Text = "Limit messages sent or received using HF to"
        '
        'HFSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(601, 323)
        Me.Controls.Add(Me.grpSettings)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.btnClose)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "HFSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "HF Forwarding Message Settings"
        Me.grpSettings.ResumeLayout(False)
        Me.grpSettings.PerformLayout()
        Me.grpInbound.ResumeLayout(False)
        Me.grpInbound.PerformLayout()
        Me.grpOutbound.ResumeLayout(False)
        Me.grpOutbound.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
