<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ViewLocalUsers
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ViewLocalUsers))
        Me.lstDisplayUsers = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'lstDisplayUsers
        '
        Me.lstDisplayUsers.BackColor = System.Drawing.SystemColors.Control
        Me.lstDisplayUsers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstDisplayUsers.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstDisplayUsers.FormattingEnabled = True
        Me.lstDisplayUsers.ItemHeight = 16
        Me.lstDisplayUsers.Location = New System.Drawing.Point(0, 0)
        Me.lstDisplayUsers.Name = "lstDisplayUsers"
        Me.lstDisplayUsers.Size = New System.Drawing.Size(179, 364)
        Me.lstDisplayUsers.TabIndex = 1
        '
        'ViewLocalUsers
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(179, 364)
        Me.Controls.Add(Me.lstDisplayUsers)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ViewLocalUsers"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Users"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstDisplayUsers As System.Windows.Forms.ListBox

End Class
