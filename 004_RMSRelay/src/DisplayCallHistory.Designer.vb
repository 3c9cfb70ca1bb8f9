<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DisplayCallHistory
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
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DisplayCallHistory))
        Me.dgvHistory = New System.Windows.Forms.DataGridView()
        Me.colCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colTotalConnections = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNumSuccessful = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colUnsuccessful = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colNumIncoming = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colBias = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastCall = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastSuccess = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colLastUnsuccessful = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tmrStart = New System.Windows.Forms.Timer(Me.components)
        CType(Me.dgvHistory, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgvHistory
        '
        Me.dgvHistory.AllowUserToAddRows = False
        Me.dgvHistory.AllowUserToDeleteRows = False
        Me.dgvHistory.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvHistory.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCallsign, Me.colTotalConnections, Me.colNumSuccessful, Me.colUnsuccessful, Me.colNumIncoming, Me.colBias, Me.colLastCall, Me.colLastSuccess, Me.colLastUnsuccessful})
        Me.dgvHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvHistory.Location = New System.Drawing.Point(0, 0)
        Me.dgvHistory.MultiSelect = False
        Me.dgvHistory.Name = "dgvHistory"
        Me.dgvHistory.ReadOnly = True
        Me.dgvHistory.RowHeadersVisible = False
        Me.dgvHistory.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvHistory.Size = New System.Drawing.Size(809, 335)
        Me.dgvHistory.TabIndex = 0
        '
        'colCallsign
        '
        Me.colCallsign.HeaderText = "RMS"
        Me.colCallsign.Name = "colCallsign"
        Me.colCallsign.ReadOnly = True
        Me.colCallsign.Width = 80
        '
        'colTotalConnections
        '
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle5.Format = "N0"
        DataGridViewCellStyle5.NullValue = "0"
        Me.colTotalConnections.DefaultCellStyle = DataGridViewCellStyle5
        Me.colTotalConnections.HeaderText = "# Calls"
        Me.colTotalConnections.Name = "colTotalConnections"
        Me.colTotalConnections.ReadOnly = True
        Me.colTotalConnections.Width = 70
        '
        'colNumSuccessful
        '
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle6.Format = "N0"
        DataGridViewCellStyle6.NullValue = "0"
        Me.colNumSuccessful.DefaultCellStyle = DataGridViewCellStyle6
        Me.colNumSuccessful.HeaderText = "# Successful"
        Me.colNumSuccessful.Name = "colNumSuccessful"
        Me.colNumSuccessful.ReadOnly = True
        Me.colNumSuccessful.Width = 75
        '
        'colUnsuccessful
        '
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle7.Format = "N0"
        DataGridViewCellStyle7.NullValue = "0"
        Me.colUnsuccessful.DefaultCellStyle = DataGridViewCellStyle7
        Me.colUnsuccessful.HeaderText = "# Fails"
        Me.colUnsuccessful.Name = "colUnsuccessful"
        Me.colUnsuccessful.ReadOnly = True
        Me.colUnsuccessful.Width = 70
        '
        'colNumIncoming
        '
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle8.Format = "N0"
        DataGridViewCellStyle8.NullValue = "0"
        Me.colNumIncoming.DefaultCellStyle = DataGridViewCellStyle8
        Me.colNumIncoming.HeaderText = "# Incoming"
        Me.colNumIncoming.Name = "colNumIncoming"
        Me.colNumIncoming.ReadOnly = True
        Me.colNumIncoming.Width = 85
        '
        'colBias
        '
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleRight
        DataGridViewCellStyle9.Format = "N0"
        DataGridViewCellStyle9.NullValue = "0"
        Me.colBias.DefaultCellStyle = DataGridViewCellStyle9
        Me.colBias.HeaderText = "Propagation bias"
        Me.colBias.Name = "colBias"
        Me.colBias.ReadOnly = True
        Me.colBias.Width = 115
        '
        'colLastCall
        '
        Me.colLastCall.HeaderText = "Last call"
        Me.colLastCall.Name = "colLastCall"
        Me.colLastCall.ReadOnly = True
        '
        'colLastSuccess
        '
        Me.colLastSuccess.HeaderText = "Last success"
        Me.colLastSuccess.Name = "colLastSuccess"
        Me.colLastSuccess.ReadOnly = True
        '
        'colLastUnsuccessful
        '
        Me.colLastUnsuccessful.HeaderText = "Last fail"
        Me.colLastUnsuccessful.Name = "colLastUnsuccessful"
        Me.colLastUnsuccessful.ReadOnly = True
        '
        'tmrStart
        '
        '
        'DisplayCallHistory
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(809, 335)
        Me.Controls.Add(Me.dgvHistory)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "DisplayCallHistory"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Radio-Only Connection Statistics"
        CType(Me.dgvHistory, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgvHistory As System.Windows.Forms.DataGridView
    Friend WithEvents tmrStart As System.Windows.Forms.Timer
    Friend WithEvents colCallsign As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colTotalConnections As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colNumSuccessful As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colUnsuccessful As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colNumIncoming As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colBias As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLastCall As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLastSuccess As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colLastUnsuccessful As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
