<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AskMakePropagationMatrix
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AskMakePropagationMatrix))
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.btnRebuild = New System.Windows.Forms.Button()
        Me.btnWaitTillLater = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TextBox1
        '
        Me.TextBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(49, 22)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.ReadOnly = True
        Me.TextBox1.Size = New System.Drawing.Size(250, 72)
        Me.TextBox1.TabIndex = 0
        Me.TextBox1.TabStop = False
        Me.TextBox1.Text = "Changes you've made require a rebuild of the propagation matrix for optimal opera" & _
            "tion. Do you want to rebuild the propagation matrix now?"
        '
        'btnRebuild
        '
        Me.btnRebuild.Location = New System.Drawing.Point(23, 111)
        Me.btnRebuild.Name = "btnRebuild"
        Me.btnRebuild.Size = New System.Drawing.Size(142, 32)
        Me.btnRebuild.TabIndex = 1
        Me.btnRebuild.Text = "Rebuild propagation matrix"
        Me.btnRebuild.UseVisualStyleBackColor = True
        '
        'btnWaitTillLater
        '
        Me.btnWaitTillLater.Location = New System.Drawing.Point(184, 111)
        Me.btnWaitTillLater.Name = "btnWaitTillLater"
        Me.btnWaitTillLater.Size = New System.Drawing.Size(142, 32)
        Me.btnWaitTillLater.TabIndex = 2
        Me.btnWaitTillLater.Text = "Wait till later"
        Me.btnWaitTillLater.UseVisualStyleBackColor = True
        '
        'AskMakePropagationMatrix
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(349, 166)
        Me.Controls.Add(Me.btnWaitTillLater)
        Me.Controls.Add(Me.btnRebuild)
        Me.Controls.Add(Me.TextBox1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "AskMakePropagationMatrix"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Rebuild Propagation Matrix"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents btnRebuild As System.Windows.Forms.Button
    Friend WithEvents btnWaitTillLater As System.Windows.Forms.Button
End Class
