Imports System.Windows.Forms

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShowComputedRoute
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShowComputedRoute))
        Me.txtComputedRoute = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txtComputedRoute
        '
        Me.txtComputedRoute.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtComputedRoute.Location = New System.Drawing.Point(0, 0)
        Me.txtComputedRoute.Multiline = True
        Me.txtComputedRoute.Name = "txtComputedRoute"
        Me.txtComputedRoute.ReadOnly = True
        Me.txtComputedRoute.Size = New System.Drawing.Size(582, 243)
        Me.txtComputedRoute.TabIndex = 0
        '
        'ShowComputedRoute
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(582, 243)
        Me.Controls.Add(Me.txtComputedRoute)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "ShowComputedRoute"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Computed Route"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtComputedRoute As System.Windows.Forms.TextBox
End Class
