<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ViewHybridRMSStatus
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ViewHybridRMSStatus))
        Me.lblInstructions = New System.Windows.Forms.Label()
        Me.grdHybridRMS = New System.Windows.Forms.DataGridView()
        Me.colCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.colOptions = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnClose = New System.Windows.Forms.Button()
        CType(Me.grdHybridRMS, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblInstructions
        '
        Me.lblInstructions.AutoSize = True
        Me.lblInstructions.Location = New System.Drawing.Point(12, 12)
        Me.lblInstructions.Name = "lblInstructions"
        Me.lblInstructions.Size = New System.Drawing.Size(234, 13)
        Me.lblInstructions.TabIndex = 0
        Me.lblInstructions.Text = "Double-click an RMS to show its status."
        '
        'grdHybridRMS
        '
        Me.grdHybridRMS.AllowUserToAddRows = False
        Me.grdHybridRMS.AllowUserToDeleteRows = False
        Me.grdHybridRMS.AllowUserToResizeRows = False
        Me.grdHybridRMS.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdHybridRMS.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdHybridRMS.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.colCallsign, Me.colOptions})
        Me.grdHybridRMS.Location = New System.Drawing.Point(12, 32)
        Me.grdHybridRMS.MultiSelect = False
        Me.grdHybridRMS.Name = "grdHybridRMS"
        Me.grdHybridRMS.ReadOnly = True
        Me.grdHybridRMS.RowHeadersVisible = False
        Me.grdHybridRMS.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.grdHybridRMS.Size = New System.Drawing.Size(276, 320)
        Me.grdHybridRMS.TabIndex = 1
        '
        'colCallsign
        '
        Me.colCallsign.HeaderText = "Callsign"
        Me.colCallsign.Name = "colCallsign"
        Me.colCallsign.ReadOnly = True
        Me.colCallsign.Width = 120
        '
        'colOptions
        '
        Me.colOptions.HeaderText = "Options"
        Me.colOptions.Name = "colOptions"
        Me.colOptions.ReadOnly = True
        Me.colOptions.Width = 135
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(105, 362)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(90, 25)
        Me.btnClose.TabIndex = 2
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'ViewHybridRMSStatus
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(300, 398)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.grdHybridRMS)
        Me.Controls.Add(Me.lblInstructions)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ViewHybridRMSStatus"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Hybrid RMS"
        CType(Me.grdHybridRMS, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblInstructions As System.Windows.Forms.Label
    Friend WithEvents grdHybridRMS As System.Windows.Forms.DataGridView
    Friend WithEvents colCallsign As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colOptions As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents btnClose As System.Windows.Forms.Button
End Class
