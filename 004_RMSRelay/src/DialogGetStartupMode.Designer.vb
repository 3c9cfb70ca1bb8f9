<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DialogGetStartupMode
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DialogGetStartupMode))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.btnOperateWinlink = New System.Windows.Forms.RadioButton()
        Me.btnOperateStandAlone = New System.Windows.Forms.RadioButton()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.chkPostOfficePasswords = New System.Windows.Forms.CheckBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(19, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(390, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "It appears that this is the initial setup.  Please select how RMS Relay will be u" &
    "sed."
        '
        'btnOperateWinlink
        '
        Me.btnOperateWinlink.AutoSize = True
        Me.btnOperateWinlink.Checked = True
        Me.btnOperateWinlink.Location = New System.Drawing.Point(20, 24)
        Me.btnOperateWinlink.Name = "btnOperateWinlink"
        Me.btnOperateWinlink.Size = New System.Drawing.Size(351, 17)
        Me.btnOperateWinlink.TabIndex = 1
        Me.btnOperateWinlink.TabStop = True
        Me.btnOperateWinlink.Text = "Operate as a normal Winlink server that is part of the Winlink network"
        Me.btnOperateWinlink.UseVisualStyleBackColor = True
        '
        'btnOperateStandAlone
        '
        Me.btnOperateStandAlone.AutoSize = True
        Me.btnOperateStandAlone.Location = New System.Drawing.Point(20, 49)
        Me.btnOperateStandAlone.Name = "btnOperateStandAlone"
        Me.btnOperateStandAlone.Size = New System.Drawing.Size(363, 17)
        Me.btnOperateStandAlone.TabIndex = 2
        Me.btnOperateStandAlone.Text = "Operate as a stand-alone network ""post office"" storing messages locally"
        Me.btnOperateStandAlone.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkPostOfficePasswords)
        Me.GroupBox1.Controls.Add(Me.btnOperateStandAlone)
        Me.GroupBox1.Controls.Add(Me.btnOperateWinlink)
        Me.GroupBox1.Location = New System.Drawing.Point(19, 46)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(451, 102)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Type of Operation"
        '
        'chkPostOfficePasswords
        '
        Me.chkPostOfficePasswords.AutoSize = True
        Me.chkPostOfficePasswords.Location = New System.Drawing.Point(40, 73)
        Me.chkPostOfficePasswords.Name = "chkPostOfficePasswords"
        Me.chkPostOfficePasswords.Size = New System.Drawing.Size(407, 17)
        Me.chkPostOfficePasswords.TabIndex = 3
        Me.chkPostOfficePasswords.Text = "Check callsign passwords for connections to post-office station (requires Interne" &
    "t)"
        Me.chkPostOfficePasswords.UseVisualStyleBackColor = True
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(120, 171)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(89, 29)
        Me.btnSave.TabIndex = 4
        Me.btnSave.Text = "Next"
        Me.btnSave.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(274, 171)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(89, 29)
        Me.btnExit.TabIndex = 5
        Me.btnExit.TabStop = False
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'DialogGetStartupMode
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(496, 222)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "DialogGetStartupMode"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Select Initial Operating Mode"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents btnOperateWinlink As System.Windows.Forms.RadioButton
    Friend WithEvents btnOperateStandAlone As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents chkPostOfficePasswords As System.Windows.Forms.CheckBox
    Friend WithEvents btnExit As System.Windows.Forms.Button
End Class
