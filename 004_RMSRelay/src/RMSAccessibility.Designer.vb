<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RMSAccessibility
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RMSAccessibility))
        Me.txtRMSlist = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txtRMSlist
        '
        Me.txtRMSlist.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtRMSlist.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtRMSlist.Location = New System.Drawing.Point(0, 0)
        Me.txtRMSlist.Multiline = True
        Me.txtRMSlist.Name = "txtRMSlist"
        Me.txtRMSlist.ReadOnly = True
        Me.txtRMSlist.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtRMSlist.Size = New System.Drawing.Size(598, 492)
        Me.txtRMSlist.TabIndex = 0
        '
        'RMSAccessibility
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(598, 492)
        Me.Controls.Add(Me.txtRMSlist)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "RMSAccessibility"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "RMS Accessible by Radio-Only Message Forwarding"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtRMSlist As TextBox
End Class
