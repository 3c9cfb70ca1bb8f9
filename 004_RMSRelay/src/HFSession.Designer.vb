<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class HFSession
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HFSession))
        Me.mnuForwarding = New System.Windows.Forms.MenuStrip()
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem()
        Me.txtHFProgress = New System.Windows.Forms.TextBox()
        Me.stsBusy = New System.Windows.Forms.StatusStrip()
        Me.lblBusyStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tmrPoll = New System.Windows.Forms.Timer(Me.components)
        Me.mnuForwarding.SuspendLayout()
        Me.stsBusy.SuspendLayout()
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
        'txtHFProgress
        '
        Me.txtHFProgress.BackColor = System.Drawing.SystemColors.Window
        Me.txtHFProgress.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtHFProgress.Location = New System.Drawing.Point(0, 36)
        Me.txtHFProgress.Multiline = True
        Me.txtHFProgress.Name = "txtHFProgress"
        Me.txtHFProgress.ReadOnly = True
        Me.txtHFProgress.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtHFProgress.Size = New System.Drawing.Size(675, 302)
        Me.txtHFProgress.TabIndex = 1
        '
        'stsBusy
        '
        Me.stsBusy.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblBusyStatus})
        Me.stsBusy.Location = New System.Drawing.Point(0, 338)
        Me.stsBusy.Name = "stsBusy"
        Me.stsBusy.Size = New System.Drawing.Size(675, 22)
        Me.stsBusy.TabIndex = 2
        '
        'lblBusyStatus
        '
        Me.lblBusyStatus.Name = "lblBusyStatus"
        Me.lblBusyStatus.Size = New System.Drawing.Size(660, 17)
        Me.lblBusyStatus.Spring = True
        Me.lblBusyStatus.Text = ""
        Me.lblBusyStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tmrPoll
        '
        Me.tmrPoll.Enabled = True
        '
        'HFSession
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(675, 360)
        Me.Controls.Add(Me.txtHFProgress)
        Me.Controls.Add(Me.stsBusy)
        Me.Controls.Add(Me.mnuForwarding)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuForwarding
        Me.MaximizeBox = False
        Me.Name = "HFSession"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "HF message forwarding"
        Me.mnuForwarding.ResumeLayout(False)
        Me.mnuForwarding.PerformLayout()
        Me.stsBusy.ResumeLayout(False)
        Me.stsBusy.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents mnuForwarding As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents txtHFProgress As System.Windows.Forms.TextBox
    Friend WithEvents stsBusy As System.Windows.Forms.StatusStrip
    Friend WithEvents lblBusyStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tmrPoll As System.Windows.Forms.Timer
End Class
