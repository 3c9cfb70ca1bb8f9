<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogAllMPSUsers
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogAllMPSUsers))
        Me.btnClose = New System.Windows.Forms.Button()
        Me.grdMPSUsers = New System.Windows.Forms.DataGridView()
        Me.lstUser = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.lstMPS = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.grdMPSUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(219, 467)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(115, 26)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'grdMPSUsers
        '
        Me.grdMPSUsers.AllowUserToAddRows = False
        Me.grdMPSUsers.AllowUserToDeleteRows = False
        Me.grdMPSUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdMPSUsers.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.lstUser, Me.lstMPS})
        Me.grdMPSUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdMPSUsers.Location = New System.Drawing.Point(0, 0)
        Me.grdMPSUsers.MultiSelect = False
        Me.grdMPSUsers.Name = "grdMPSUsers"
        Me.grdMPSUsers.ReadOnly = True
        Me.grdMPSUsers.RowHeadersVisible = False
        Me.grdMPSUsers.Size = New System.Drawing.Size(299, 512)
        Me.grdMPSUsers.TabIndex = 1
        '
        'lstUser
        '
        Me.lstUser.HeaderText = "User"
        Me.lstUser.Name = "lstUser"
        Me.lstUser.ReadOnly = True
        Me.lstUser.Width = 80
        '
        'lstMPS
        '
        Me.lstMPS.HeaderText = "Message Pickup Stations"
        Me.lstMPS.Name = "lstMPS"
        Me.lstMPS.ReadOnly = True
        Me.lstMPS.Width = 200
        '
        'DialogAllMPSUsers
        '
        Me.AcceptButton = Me.btnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(299, 512)
        Me.Controls.Add(Me.grdMPSUsers)
        Me.Controls.Add(Me.btnClose)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogAllMPSUsers"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "All Message Pickup Station (MPS) Selections"
        CType(Me.grdMPSUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents grdMPSUsers As System.Windows.Forms.DataGridView
    Friend WithEvents lstUser As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lstMPS As System.Windows.Forms.DataGridViewTextBoxColumn
End Class
