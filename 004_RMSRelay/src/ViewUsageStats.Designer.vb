<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ViewUsageStats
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ViewUsageStats))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.mnuExport = New System.Windows.Forms.ToolStripMenuItem()
        Me.grdStats = New System.Windows.Forms.DataGridView()
        Me.colMonth = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTotalConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colCMSConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colRadioConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colSMTPConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPOPConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colIncomingRadio = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOutgoingCMS = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOutgoingRadio = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colPoSyncOutgoing = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOutgingUser = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.grdStats, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuExport})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(833, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'mnuExport
        '
        Me.mnuExport.Name = "mnuExport"
        Me.mnuExport.Size = New System.Drawing.Size(105, 20)
        Me.mnuExport.Text = "Export to csv file"
        '
        'grdStats
        '
        Me.grdStats.AllowUserToAddRows = False
        Me.grdStats.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleCenter
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.grdStats.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.grdStats.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdStats.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colMonth, Me.colTotalConnections, Me.colCMSConnections, Me.colRadioConnections, Me.colSMTPConnections, Me.colPOPConnections, Me.colIncomingRadio, Me.colOutgoingCMS, Me.colOutgoingRadio, Me.colPoSyncOutgoing, Me.colOutgingUser})
        Me.grdStats.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdStats.Location = New System.Drawing.Point(0, 24)
        Me.grdStats.MultiSelect = False
        Me.grdStats.Name = "grdStats"
        Me.grdStats.ReadOnly = True
        Me.grdStats.RowHeadersVisible = False
        Me.grdStats.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdStats.ShowEditingIcon = False
        Me.grdStats.Size = New System.Drawing.Size(833, 301)
        Me.grdStats.TabIndex = 1
        '
        'colMonth
        '
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colMonth.DefaultCellStyle = DataGridViewCellStyle2
        Me.colMonth.HeaderText = "Month"
        Me.colMonth.Name = "colMonth"
        Me.colMonth.ReadOnly = True
        Me.colMonth.Width = 70
        '
        'colTotalConnections
        '
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colTotalConnections.DefaultCellStyle = DataGridViewCellStyle3
        Me.colTotalConnections.HeaderText = "Total Connections"
        Me.colTotalConnections.Name = "colTotalConnections"
        Me.colTotalConnections.ReadOnly = True
        Me.colTotalConnections.Width = 75
        '
        'colCMSConnections
        '
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colCMSConnections.DefaultCellStyle = DataGridViewCellStyle4
        Me.colCMSConnections.HeaderText = "Winlink Connections"
        Me.colCMSConnections.Name = "colCMSConnections"
        Me.colCMSConnections.ReadOnly = True
        Me.colCMSConnections.Width = 75
        '
        'colRadioConnections
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colRadioConnections.DefaultCellStyle = DataGridViewCellStyle5
        Me.colRadioConnections.HeaderText = "Radio-only Connections"
        Me.colRadioConnections.Name = "colRadioConnections"
        Me.colRadioConnections.ReadOnly = True
        Me.colRadioConnections.Width = 75
        '
        'colSMTPConnections
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colSMTPConnections.DefaultCellStyle = DataGridViewCellStyle6
        Me.colSMTPConnections.HeaderText = "SMTP Connections"
        Me.colSMTPConnections.Name = "colSMTPConnections"
        Me.colSMTPConnections.ReadOnly = True
        Me.colSMTPConnections.Width = 75
        '
        'colPOPConnections
        '
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colPOPConnections.DefaultCellStyle = DataGridViewCellStyle7
        Me.colPOPConnections.HeaderText = "POP Connections"
        Me.colPOPConnections.Name = "colPOPConnections"
        Me.colPOPConnections.ReadOnly = True
        Me.colPOPConnections.Width = 75
        '
        'colIncomingRadio
        '
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colIncomingRadio.DefaultCellStyle = DataGridViewCellStyle8
        Me.colIncomingRadio.HeaderText = "Received Radio-only"
        Me.colIncomingRadio.Name = "colIncomingRadio"
        Me.colIncomingRadio.ReadOnly = True
        Me.colIncomingRadio.Width = 75
        '
        'colOutgoingCMS
        '
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colOutgoingCMS.DefaultCellStyle = DataGridViewCellStyle9
        Me.colOutgoingCMS.HeaderText = "Sent Winlink"
        Me.colOutgoingCMS.Name = "colOutgoingCMS"
        Me.colOutgoingCMS.ReadOnly = True
        Me.colOutgoingCMS.Width = 75
        '
        'colOutgoingRadio
        '
        DataGridViewCellStyle10.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colOutgoingRadio.DefaultCellStyle = DataGridViewCellStyle10
        Me.colOutgoingRadio.HeaderText = "Sent Radio-only"
        Me.colOutgoingRadio.Name = "colOutgoingRadio"
        Me.colOutgoingRadio.ReadOnly = True
        Me.colOutgoingRadio.Width = 75
        '
        'colPoSyncOutgoing
        '
        Me.colPoSyncOutgoing.HeaderText = "Post Office Sync"
        Me.colPoSyncOutgoing.Name = "colPoSyncOutgoing"
        Me.colPoSyncOutgoing.ReadOnly = True
        Me.colPoSyncOutgoing.Width = 82
        '
        'colOutgingUser
        '
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        Me.colOutgingUser.DefaultCellStyle = DataGridViewCellStyle11
        Me.colOutgingUser.HeaderText = "Local User Downloads"
        Me.colOutgingUser.Name = "colOutgingUser"
        Me.colOutgingUser.ReadOnly = True
        Me.colOutgingUser.Width = 75
        '
        'ViewUsageStats
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(833, 325)
        Me.Controls.Add(Me.grdStats)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "ViewUsageStats"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Usage Statistics"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.grdStats, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuExport As Windows.Forms.ToolStripMenuItem
    Friend WithEvents grdStats As Windows.Forms.DataGridView
    Friend WithEvents colMonth As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTotalConnections As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colCMSConnections As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colRadioConnections As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colSMTPConnections As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPOPConnections As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colIncomingRadio As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOutgoingCMS As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOutgoingRadio As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colPoSyncOutgoing As Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOutgingUser As Windows.Forms.DataGridViewTextBoxColumn
End Class
