<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogMasterRMS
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogMasterRMS))
        Me.chkMasterRMS = New System.Windows.Forms.CheckBox()
        Me.lblMasterList = New System.Windows.Forms.Label()
        Me.grdMasterRMS = New System.Windows.Forms.DataGridView()
        Me.colCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colEnabled = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.colLastUpdate = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnAddRMS = New System.Windows.Forms.Button()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        CType(Me.grdMasterRMS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'chkMasterRMS
        '
        Me.chkMasterRMS.AutoSize = True
        Me.chkMasterRMS.Location = New System.Drawing.Point(12, 12)
        Me.chkMasterRMS.Name = "chkMasterRMS"
        Me.chkMasterRMS.Size = New System.Drawing.Size(188, 17)
        Me.chkMasterRMS.TabIndex = 0
        Me.chkMasterRMS.Text = "This station is a master RMS"
        Me.chkMasterRMS.UseVisualStyleBackColor = True
        '
        'lblMasterList
        '
        Me.lblMasterList.AutoSize = True
        Me.lblMasterList.Location = New System.Drawing.Point(12, 40)
        Me.lblMasterList.Name = "lblMasterList"
        Me.lblMasterList.Size = New System.Drawing.Size(402, 13)
        Me.lblMasterList.TabIndex = 1
        Me.lblMasterList.Text = "Master RMS known to this station (clear Enabled to stop using one):"
        '
        'grdMasterRMS
        '
        Me.grdMasterRMS.AllowUserToAddRows = False
        Me.grdMasterRMS.AllowUserToDeleteRows = False
        Me.grdMasterRMS.AllowUserToResizeRows = False
        Me.grdMasterRMS.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdMasterRMS.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdMasterRMS.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCallsign, Me.colEnabled, Me.colLastUpdate})
        Me.grdMasterRMS.Location = New System.Drawing.Point(12, 58)
        Me.grdMasterRMS.Name = "grdMasterRMS"
        Me.grdMasterRMS.RowHeadersVisible = False
        Me.grdMasterRMS.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdMasterRMS.Size = New System.Drawing.Size(376, 200)
        Me.grdMasterRMS.TabIndex = 2
        '
        'colCallsign
        '
        Me.colCallsign.HeaderText = "Callsign"
        Me.colCallsign.Name = "colCallsign"
        Me.colCallsign.ReadOnly = True
        Me.colCallsign.Width = 110
        '
        'colEnabled
        '
        Me.colEnabled.HeaderText = "Enabled"
        Me.colEnabled.Name = "colEnabled"
        Me.colEnabled.Width = 70
        '
        'colLastUpdate
        '
        Me.colLastUpdate.HeaderText = "Last update (UTC)"
        Me.colLastUpdate.Name = "colLastUpdate"
        Me.colLastUpdate.ReadOnly = True
        Me.colLastUpdate.Width = 175
        '
        'btnAddRMS
        '
        Me.btnAddRMS.Location = New System.Drawing.Point(12, 270)
        Me.btnAddRMS.Name = "btnAddRMS"
        Me.btnAddRMS.Size = New System.Drawing.Size(90, 25)
        Me.btnAddRMS.TabIndex = 3
        Me.btnAddRMS.Text = "Add RMS..."
        Me.btnAddRMS.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(188, 270)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(90, 25)
        Me.btnSave.TabIndex = 4
        Me.btnSave.Text = "Save"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(298, 270)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(90, 25)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'DialogMasterRMS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(400, 308)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.btnAddRMS)
        Me.Controls.Add(Me.grdMasterRMS)
        Me.Controls.Add(Me.lblMasterList)
        Me.Controls.Add(Me.chkMasterRMS)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogMasterRMS"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Master Station Control"
        CType(Me.grdMasterRMS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents chkMasterRMS As System.Windows.Forms.CheckBox
    Friend WithEvents lblMasterList As System.Windows.Forms.Label
    Friend WithEvents grdMasterRMS As System.Windows.Forms.DataGridView
    Friend WithEvents colCallsign As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colEnabled As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colLastUpdate As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnAddRMS As System.Windows.Forms.Button
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
