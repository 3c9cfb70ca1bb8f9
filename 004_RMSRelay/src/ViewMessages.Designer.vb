<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ViewMessages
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
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ViewMessages))
        Me.mnuViewMessages = New System.Windows.Forms.MenuStrip()
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRefresh = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAttachments = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFowardedTo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResetPath = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuComputeRoute = New System.Windows.Forms.ToolStripMenuItem()
        Me.sbrViewMessages = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.objSplitter = New System.Windows.Forms.SplitContainer()
        Me.grdMessageList = New System.Windows.Forms.DataGridView()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.txtMessage = New System.Windows.Forms.TextBox()
        Me.tmrView = New System.Windows.Forms.Timer(Me.components)
        Me.tmrGetMessage = New System.Windows.Forms.Timer(Me.components)
        Me.tmrRefresh = New System.Windows.Forms.Timer(Me.components)
        Me.mnuViewMessages.SuspendLayout()
        Me.sbrViewMessages.SuspendLayout()
        Me.objSplitter.Panel1.SuspendLayout()
        Me.objSplitter.Panel2.SuspendLayout()
        Me.objSplitter.SuspendLayout()
        CType(Me.grdMessageList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'mnuViewMessages
        '
        Me.mnuViewMessages.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuClose, Me.mnuRefresh, Me.mnuDelete, Me.mnuAttachments, Me.mnuFowardedTo, Me.mnuResetPath, Me.mnuComputeRoute})
        Me.mnuViewMessages.Location = New System.Drawing.Point(0, 0)
        Me.mnuViewMessages.Name = "mnuViewMessages"
        Me.mnuViewMessages.Size = New System.Drawing.Size(899, 24)
        Me.mnuViewMessages.TabIndex = 0
        Me.mnuViewMessages.Text = "MenuStrip1"
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.Size = New System.Drawing.Size(48, 20)
        Me.mnuClose.Text = "Close"
        '
        'mnuRefresh
        '
        Me.mnuRefresh.Name = "mnuRefresh"
        Me.mnuRefresh.Size = New System.Drawing.Size(58, 20)
        Me.mnuRefresh.Text = "Refresh"
        '
        'mnuDelete
        '
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.Size = New System.Drawing.Size(103, 20)
        Me.mnuDelete.Text = "Delete Selection"
        '
        'mnuAttachments
        '
        Me.mnuAttachments.Name = "mnuAttachments"
        Me.mnuAttachments.Size = New System.Drawing.Size(87, 20)
        Me.mnuAttachments.Text = "Attachments"
        '
        'mnuFowardedTo
        '
        Me.mnuFowardedTo.Name = "mnuFowardedTo"
        Me.mnuFowardedTo.Size = New System.Drawing.Size(92, 20)
        Me.mnuFowardedTo.Text = "Forwarded To"
        '
        'mnuResetPath
        '
        Me.mnuResetPath.Name = "mnuResetPath"
        Me.mnuResetPath.Size = New System.Drawing.Size(74, 20)
        Me.mnuResetPath.Text = "Reset Path"
        '
        'mnuComputeRoute
        '
        Me.mnuComputeRoute.Name = "mnuComputeRoute"
        Me.mnuComputeRoute.Size = New System.Drawing.Size(103, 20)
        Me.mnuComputeRoute.Text = "Compute Route"
        '
        'sbrViewMessages
        '
        Me.sbrViewMessages.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus})
        Me.sbrViewMessages.Location = New System.Drawing.Point(0, 475)
        Me.sbrViewMessages.Name = "sbrViewMessages"
        Me.sbrViewMessages.Size = New System.Drawing.Size(899, 22)
        Me.sbrViewMessages.TabIndex = 1
        Me.sbrViewMessages.Text = " "
        '
        'lblStatus
        '
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(0, 17)
        '
        'objSplitter
        '
        Me.objSplitter.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.objSplitter.Dock = System.Windows.Forms.DockStyle.Fill
        Me.objSplitter.Location = New System.Drawing.Point(0, 24)
        Me.objSplitter.Name = "objSplitter"
        Me.objSplitter.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'objSplitter.Panel1
        '
        Me.objSplitter.Panel1.Controls.Add(Me.grdMessageList)
        Me.objSplitter.Panel1.Controls.Add(Me.DataGridView1)
        '
        'objSplitter.Panel2
        '
        Me.objSplitter.Panel2.Controls.Add(Me.txtMessage)
        Me.objSplitter.Size = New System.Drawing.Size(899, 451)
        Me.objSplitter.SplitterDistance = 216
        Me.objSplitter.TabIndex = 3
        '
        'grdMessageList
        '
        Me.grdMessageList.AllowUserToAddRows = False
        Me.grdMessageList.AllowUserToDeleteRows = False
        Me.grdMessageList.AllowUserToOrderColumns = True
        Me.grdMessageList.AllowUserToResizeRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.grdMessageList.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.grdMessageList.BackgroundColor = System.Drawing.Color.White
        Me.grdMessageList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.grdMessageList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdMessageList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdMessageList.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.grdMessageList.GridColor = System.Drawing.SystemColors.ControlText
        Me.grdMessageList.Location = New System.Drawing.Point(0, 0)
        Me.grdMessageList.Name = "grdMessageList"
        Me.grdMessageList.ReadOnly = True
        Me.grdMessageList.RowHeadersVisible = False
        Me.grdMessageList.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.grdMessageList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdMessageList.Size = New System.Drawing.Size(899, 216)
        Me.grdMessageList.TabIndex = 1
        '
        'DataGridView1
        '
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(156, 167)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.Size = New System.Drawing.Size(8, 8)
        Me.DataGridView1.TabIndex = 0
        '
        'txtMessage
        '
        Me.txtMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtMessage.Location = New System.Drawing.Point(0, 0)
        Me.txtMessage.Multiline = True
        Me.txtMessage.Name = "txtMessage"
        Me.txtMessage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtMessage.Size = New System.Drawing.Size(899, 231)
        Me.txtMessage.TabIndex = 0
        '
        'tmrView
        '
        Me.tmrView.Interval = 1000
        '
        'tmrGetMessage
        '
        Me.tmrGetMessage.Interval = 1000
        '
        'tmrRefresh
        '
        Me.tmrRefresh.Enabled = True
        Me.tmrRefresh.Interval = 1000
        '
        'ViewMessages
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(899, 497)
        Me.Controls.Add(Me.objSplitter)
        Me.Controls.Add(Me.sbrViewMessages)
        Me.Controls.Add(Me.mnuViewMessages)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.mnuViewMessages
        Me.MaximizeBox = False
        Me.Name = "ViewMessages"
        Me.Text = "RMS Relay Pending Messages"
        Me.mnuViewMessages.ResumeLayout(False)
        Me.mnuViewMessages.PerformLayout()
        Me.sbrViewMessages.ResumeLayout(False)
        Me.sbrViewMessages.PerformLayout()
        Me.objSplitter.Panel1.ResumeLayout(False)
        Me.objSplitter.Panel2.ResumeLayout(False)
        Me.objSplitter.Panel2.PerformLayout()
        Me.objSplitter.ResumeLayout(False)
        CType(Me.grdMessageList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents mnuViewMessages As MenuStrip
    Friend WithEvents sbrViewMessages As StatusStrip
    Friend WithEvents objSplitter As SplitContainer
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents grdMessageList As DataGridView
    Friend WithEvents txtMessage As TextBox
    Friend WithEvents mnuClose As ToolStripMenuItem
    Friend WithEvents mnuAttachments As ToolStripMenuItem
    Friend WithEvents mnuFowardedTo As ToolStripMenuItem
    Friend WithEvents tmrView As Timer
    Friend WithEvents tmrGetMessage As Timer
    Friend WithEvents lblStatus As ToolStripStatusLabel
    Friend WithEvents mnuDelete As ToolStripMenuItem
    Friend WithEvents mnuRefresh As ToolStripMenuItem
    Friend WithEvents tmrRefresh As Timer
    Friend WithEvents mnuResetPath As ToolStripMenuItem
    Friend WithEvents mnuComputeRoute As ToolStripMenuItem
End Class
