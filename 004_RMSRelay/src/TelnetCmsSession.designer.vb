<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TelnetCmsSession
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TelnetCmsSession))
        Me.mnuForwarding = New System.Windows.Forms.MenuStrip()
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtTelnetProgress = New System.Windows.Forms.TextBox()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.mnuForwarding.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuForwarding
        '
        Me.mnuForwarding.AutoSize = False
        Me.mnuForwarding.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuStop})
        Me.mnuForwarding.Location = New System.Drawing.Point(0, 0)
        Me.mnuForwarding.Name = "mnuForwarding"
        Me.mnuForwarding.Size = New System.Drawing.Size(675, 36)
        Me.mnuForwarding.TabIndex = 0
        '
        'mnuStop
        '
        Me.mnuStop.Name = "mnuStop"
        Me.mnuStop.Size = New System.Drawing.Size(43, 32)
        Me.mnuStop.Text = "Stop"
        '
        'txtTelnetProgress
        '
        Me.txtTelnetProgress.BackColor = System.Drawing.SystemColors.Window
        Me.txtTelnetProgress.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtTelnetProgress.Location = New System.Drawing.Point(0, 36)
        Me.txtTelnetProgress.Multiline = True
        Me.txtTelnetProgress.Name = "txtTelnetProgress"
        Me.txtTelnetProgress.ReadOnly = True
        Me.txtTelnetProgress.Size = New System.Drawing.Size(675, 324)
        Me.txtTelnetProgress.TabIndex = 1
        '
        'tmrPoll
        '
        Me.tmrPoll.Enabled = True
        '
        'TelnetCmsSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(675, 360)
        Me.Controls.Add(Me.txtTelnetProgress)
        Me.Controls.Add(Me.mnuForwarding)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuForwarding
        Me.MaximizeBox = False
        Me.Name = "TelnetCmsSession"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Telnet CMS Check for Incoming Messages"
        Me.mnuForwarding.ResumeLayout(False)
        Me.mnuForwarding.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuForwarding As MenuStrip
    Friend WithEvents mnuStop As ToolStripMenuItem
    Friend WithEvents txtTelnetProgress As TextBox
    Friend WithEvents tmrPoll As Timer
End Class
