<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ViewRMSstatus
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ViewRMSstatus))
        Me.mnuReleaseHold = New System.Windows.Forms.MenuStrip()
        Me.ReleaseHoldToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAllowRetry = New System.Windows.Forms.ToolStripMenuItem()
        Me.grdRMSList = New System.Windows.Forms.DataGridView()
        Me.colRMScallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colStatus = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colFailures = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNotes = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tmrRMSstatus = New System.Windows.Forms.Timer(Me.components)
        Me.txtStatus = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.tmrStartup = New System.Windows.Forms.Timer(Me.components)
        Me.mnuReleaseAllHeldRMS = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuReleaseHold.SuspendLayout()
        CType(Me.grdRMSList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.txtStatus.SuspendLayout()
        Me.SuspendLayout()
        '
        'mnuReleaseHold
        '
        Me.mnuReleaseHold.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReleaseHoldToolStripMenuItem, Me.mnuAllowRetry, Me.mnuReleaseAllHeldRMS})
        Me.mnuReleaseHold.Location = New System.Drawing.Point(0, 0)
        Me.mnuReleaseHold.Name = "mnuReleaseHold"
        Me.mnuReleaseHold.Size = New System.Drawing.Size(690, 24)
        Me.mnuReleaseHold.TabIndex = 0
        Me.mnuReleaseHold.Text = "Release hold"
        '
        'ReleaseHoldToolStripMenuItem
        '
        Me.ReleaseHoldToolStripMenuItem.Name = "ReleaseHoldToolStripMenuItem"
        Me.ReleaseHoldToolStripMenuItem.Size = New System.Drawing.Size(85, 20)
        Me.ReleaseHoldToolStripMenuItem.Text = "Release hold"
        '
        'mnuAllowRetry
        '
        Me.mnuAllowRetry.Name = "mnuAllowRetry"
        Me.mnuAllowRetry.Size = New System.Drawing.Size(76, 20)
        Me.mnuAllowRetry.Text = "Allow retry"
        '
        'grdRMSList
        '
        Me.grdRMSList.AllowUserToAddRows = False
        Me.grdRMSList.AllowUserToDeleteRows = False
        Me.grdRMSList.AllowUserToResizeRows = False
        Me.grdRMSList.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdRMSList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.grdRMSList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdRMSList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colRMScallsign, Me.colStatus, Me.colFailures, Me.colNotes})
        Me.grdRMSList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdRMSList.Location = New System.Drawing.Point(0, 24)
        Me.grdRMSList.MultiSelect = False
        Me.grdRMSList.Name = "grdRMSList"
        Me.grdRMSList.ReadOnly = True
        Me.grdRMSList.RowHeadersVisible = False
        Me.grdRMSList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdRMSList.Size = New System.Drawing.Size(690, 504)
        Me.grdRMSList.TabIndex = 1
        '
        'colRMScallsign
        '
        Me.colRMScallsign.HeaderText = "RMS"
        Me.colRMScallsign.Name = "colRMScallsign"
        Me.colRMScallsign.ReadOnly = True
        Me.colRMScallsign.Width = 55
        '
        'colStatus
        '
        Me.colStatus.HeaderText = "Status"
        Me.colStatus.Name = "colStatus"
        Me.colStatus.ReadOnly = True
        Me.colStatus.Width = 75
        '
        'colFailures
        '
        Me.colFailures.HeaderText = "Failures"
        Me.colFailures.Name = "colFailures"
        Me.colFailures.ReadOnly = True
        Me.colFailures.Width = 50
        '
        'colNotes
        '
        Me.colNotes.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.colNotes.HeaderText = "Notes"
        Me.colNotes.Name = "colNotes"
        Me.colNotes.ReadOnly = True
        '
        'tmrRMSstatus
        '
        Me.tmrRMSstatus.Interval = 1000
        '
        'txtStatus
        '
        Me.txtStatus.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.txtStatus.Location = New System.Drawing.Point(0, 528)
        Me.txtStatus.Name = "txtStatus"
        Me.txtStatus.Size = New System.Drawing.Size(690, 22)
        Me.txtStatus.TabIndex = 2
        Me.txtStatus.Text = "StatusStrip1"
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 17)
        '
        'mnuReleaseAllHeldRMS
        '
        Me.mnuReleaseAllHeldRMS.Name = "mnuReleaseAllHeldRMS"
        Me.mnuReleaseAllHeldRMS.Size = New System.Drawing.Size(126, 20)
        Me.mnuReleaseAllHeldRMS.Text = "Release all held RMS"
        '
        'ViewRMSstatus
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(690, 550)
        Me.Controls.Add(Me.grdRMSList)
        Me.Controls.Add(Me.txtStatus)
        Me.Controls.Add(Me.mnuReleaseHold)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuReleaseHold
        Me.MaximizeBox = False
        Me.Name = "ViewRMSstatus"
        Me.Text = "RMS Status"
        Me.mnuReleaseHold.ResumeLayout(False)
        Me.mnuReleaseHold.PerformLayout()
        CType(Me.grdRMSList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.txtStatus.ResumeLayout(False)
        Me.txtStatus.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents mnuReleaseHold As System.Windows.Forms.MenuStrip
    Friend WithEvents grdRMSList As System.Windows.Forms.DataGridView
    Friend WithEvents tmrRMSstatus As System.Windows.Forms.Timer
    Friend WithEvents txtStatus As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents tmrStartup As System.Windows.Forms.Timer
    Friend WithEvents ReleaseHoldToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAllowRetry As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents colRMScallsign As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colStatus As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colFailures As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colNotes As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents mnuReleaseAllHeldRMS As ToolStripMenuItem
End Class
