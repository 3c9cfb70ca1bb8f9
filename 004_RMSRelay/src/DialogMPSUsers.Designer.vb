<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogMPSUsers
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogMPSUsers))
        Me.grdMPSUsers = New System.Windows.Forms.DataGridView()
        Me.txtCallsign = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.grdMPSUsers, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'grdMPSUsers
        '
        Me.grdMPSUsers.AllowUserToAddRows = False
        Me.grdMPSUsers.AllowUserToDeleteRows = False
        Me.grdMPSUsers.BackgroundColor = System.Drawing.SystemColors.Window
        Me.grdMPSUsers.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.grdMPSUsers.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.txtCallsign})
        Me.grdMPSUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grdMPSUsers.Location = New System.Drawing.Point(0, 0)
        Me.grdMPSUsers.Name = "grdMPSUsers"
        Me.grdMPSUsers.ReadOnly = True
        Me.grdMPSUsers.RowHeadersVisible = False
        Me.grdMPSUsers.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.grdMPSUsers.ShowEditingIcon = False
        Me.grdMPSUsers.Size = New System.Drawing.Size(141, 391)
        Me.grdMPSUsers.TabIndex = 0
        '
        'txtCallsign
        '
        Me.txtCallsign.HeaderText = "Callsign"
        Me.txtCallsign.Name = "txtCallsign"
        Me.txtCallsign.ReadOnly = True
        Me.txtCallsign.Width = 120
        '
        'DialogMPSUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(141, 391)
        Me.Controls.Add(Me.grdMPSUsers)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogMPSUsers"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "MPS Users"
        CType(Me.grdMPSUsers, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents grdMPSUsers As DataGridView
    Friend WithEvents txtCallsign As DataGridViewTextBoxColumn
End Class
