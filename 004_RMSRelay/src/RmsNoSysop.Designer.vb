<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RmsNoSysop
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
        Me.txtSysopFile = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnMakeFiles = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtSysopFile
        '
        Me.txtSysopFile.Location = New System.Drawing.Point(77, 25)
        Me.txtSysopFile.Name = "txtSysopFile"
        Me.txtSysopFile.Size = New System.Drawing.Size(302, 20)
        Me.txtSysopFile.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(18, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(59, 13)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Sysop info:"
        '
        'btnMakeFiles
        '
        Me.btnMakeFiles.Location = New System.Drawing.Point(73, 74)
        Me.btnMakeFiles.Name = "btnMakeFiles"
        Me.btnMakeFiles.Size = New System.Drawing.Size(106, 24)
        Me.btnMakeFiles.TabIndex = 4
        Me.btnMakeFiles.Text = "Make files"
        Me.btnMakeFiles.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(232, 74)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(106, 24)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'RmsNoSysop
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(411, 125)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnMakeFiles)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtSysopFile)
        Me.Name = "RmsNoSysop"
        Me.Text = "Identify RMS Callsigns That Have No Sysop Record"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtSysopFile As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnMakeFiles As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
