<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RecipientList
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RecipientList))
        Me.Recipients = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'Recipients
        '
        Me.Recipients.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Recipients.FormattingEnabled = True
        Me.Recipients.Location = New System.Drawing.Point(0, 0)
        Me.Recipients.Name = "Recipients"
        Me.Recipients.Size = New System.Drawing.Size(261, 274)
        Me.Recipients.Sorted = True
        Me.Recipients.TabIndex = 0
        '
        'RecipientList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(261, 274)
        Me.Controls.Add(Me.Recipients)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "RecipientList"
        Me.Text = "Recipients"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Recipients As System.Windows.Forms.ListBox
End Class
